Imports System.Threading

''' <summary>
''' Starts the desktop app: it sets network defaults, installs global exception handlers, prepares
''' the data folders, loads settings and the deck library, runs the main window, and flushes the
''' card map once that window closes. Both handlers write to the error log under DataDir.
''' </summary>
Public Module Program

    <STAThread>
    Public Sub Main()
        Try
            ' Assigning replaces the whole protocol set rather than adding to it; the empty Catch
            ' lets startup continue if the platform rejects the setting.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            System.Net.ServicePointManager.DefaultConnectionLimit = 16
        Catch
        End Try

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' CatchException makes UI-thread exceptions raise ThreadException instead of ending the
        ' process, so OnThreadException can log them and keep running; it must be set before any
        ' form is created.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, AddressOf OnThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnDomainException

        ' Folders are created before settings and library load so later reads and writes under
        ' DataDir find them.
        Paths.EnsureDirs()
        AppSettings.Load()
        DeckStore.Load()

        Application.Run(New MainForm())

        ' Runs only after the main window closes; any failure is swallowed so exit is never
        ' blocked.
        Try : CardService.Instance.FlushMap() : Catch : End Try
    End Sub

    Private Sub OnThreadException(sender As Object, e As ThreadExceptionEventArgs)
        LogError(e.Exception)
        MessageBox.Show("Something unexpected happened, but the app will keep running." & vbCrLf & vbCrLf &
                        e.Exception.Message, "MTGA Deck Vault", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Sub OnDomainException(sender As Object, e As UnhandledExceptionEventArgs)
        ' ExceptionObject need not be an Exception; then TryCast gives Nothing and LogError writes
        ' nothing.
        Try : LogError(TryCast(e.ExceptionObject, Exception)) : Catch : End Try
    End Sub

    ''' <summary>
    ''' Appends an entry stamped in sortable "s" format; write failures are swallowed so logging
    ''' never throws from inside a handler.
    ''' </summary>
    Public Sub LogError(ex As Exception)
        Try
            If ex Is Nothing Then Return
            IO.File.AppendAllText(IO.Path.Combine(Paths.DataDir, "error.log"),
                                  DateTime.Now.ToString("s") & vbCrLf & ex.ToString() & vbCrLf & vbCrLf)
        Catch : End Try
    End Sub

End Module
