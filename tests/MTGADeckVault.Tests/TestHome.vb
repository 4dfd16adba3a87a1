Imports System.Net
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>All test classes share one collection, whose fixture stops the Scryfall stand-in at the end.</summary>
<CollectionDefinition("Vault")>
Public Class VaultCollection
    Implements ICollectionFixture(Of ScryfallStandIn)
End Class

Public Class ScryfallStandIn
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        TestHome.StopScryfall()
    End Sub
End Class

''' <summary>
''' Shared set-up for the tests: a temporary home folder that Paths takes as its data folder, a
''' clean library and settings for each test, the Scryfall stand-in started once on a free port, and
''' access to the private controls of the pages the program builds.
''' </summary>
Public Module TestHome
    Private home As String
    Private stub As Process
    Private stubBase As String

    ''' <summary>
    ''' Exceptions raised on the UI thread while a test ran, which the program would report in its
    ''' "Something unexpected happened" box.
    ''' </summary>
    Public ReadOnly UiErrors As New List(Of Exception)

    ''' <summary>
    ''' Points the data folder at a new temporary home before Paths is first read, then empties the
    ''' library, settings, backups and card caches so each test starts as a new user.
    ''' </summary>
    Public Sub Reset()
        If home Is Nothing Then
            home = Path.Combine(Path.GetTempPath(), "vault-tests-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(home)
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(home, ".config"))
            AddHandler Application.ThreadException, Sub(s, e) UiErrors.Add(e.Exception)
        End If
        UiErrors.Clear()
        ' Kept in a method of its own: Mono may set up Paths as soon as a method that reads it is
        ' compiled, which must come after the variable above is set.
        ResetData()
    End Sub

    Private Sub ResetData()
        Assert.StartsWith(home, Paths.DataDir)
        ' Image downloads of the last test may still be writing into the cache, so this retries.
        For i = 1 To 10
            Try
                If Directory.Exists(Paths.DataDir) Then Directory.Delete(Paths.DataDir, True)
                Exit For
            Catch ex As IOException
                Threading.Thread.Sleep(200)
            End Try
        Next
        Paths.EnsureDirs()
        AppSettings.Current = New AppSettings()
        If stubBase IsNot Nothing Then AppSettings.Current.ApiBase = stubBase
        DeckStore.Decks = New List(Of Deck)
        CardService.Instance.ClearMemory()
    End Sub

    Public ReadOnly Property DataHome As String
        Get
            Return home
        End Get
    End Property

    ''' <summary>
    ''' Starts the Scryfall stand-in the way stubs/start does, once for the whole run, and points
    ''' ApiBase at it.
    ''' </summary>
    Public Sub UseScryfall()
        If stub Is Nothing Then
            Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
            l.Start()
            Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
            Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScryfallStub.exe")
            stub = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            stubBase = "http://127.0.0.1:" & port
            For i = 1 To 100
                Try
                    Using c As New Sockets.TcpClient("127.0.0.1", port)
                    End Using
                    Exit For
                Catch
                    Threading.Thread.Sleep(100)
                End Try
            Next
        End If
        AppSettings.Current.ApiBase = stubBase
    End Sub

    Public Sub StopScryfall()
        If stub Is Nothing Then Return
        Try
            stub.Kill()
        Catch
        End Try
        stub = Nothing
        stubBase = Nothing
    End Sub

    Public Function RepoFile(ParamArray parts As String()) As String
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, ".gitignore"))
            dir = dir.Parent
        End While
        Return Path.Combine({dir.FullName}.Concat(parts).ToArray())
    End Function

    ''' <summary>A private field of one of the program's own forms or pages.</summary>
    Public Function Field(Of T)(owner As Object, name As String) As T
        Return CType(owner.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(owner), T)
    End Function

    ''' <summary>Calls a private method of one of the program's own forms or pages.</summary>
    Public Function CallPrivate(owner As Object, name As String, ParamArray args As Object()) As Object
        Return owner.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(owner, args)
    End Function

    ''' <summary>Lets queued UI work and background card fetches finish, up to a limit.</summary>
    Public Sub WaitFor(done As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim until = DateTime.UtcNow.AddSeconds(seconds)
        While Not done() AndAlso DateTime.UtcNow < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Application.DoEvents()
    End Sub

    ''' <summary>The first control of type T inside root whose text is the one given, if any.</summary>
    Public Function Find(Of T As Control)(root As Control, Optional text As String = Nothing) As T
        For Each c As Control In root.Controls
            If TypeOf c Is T AndAlso (text Is Nothing OrElse c.Text = text) Then Return CType(c, T)
            Dim inner = Find(Of T)(c, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Answers the next modal dialog of this type that the program opens: a timer on the UI thread
    ''' clicks the button with this text. In Mono's folder dialog, folder is chosen in its tree first.
    ''' </summary>
    Public Sub Answer(formType As String, button As String, Optional folder As String = Nothing)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(o) o.GetType().Name = formType).ToList()
                                   Dim b = Find(Of Button)(f, button)
                                   If b Is Nothing OrElse Not b.Visible Then Continue For
                                   t.Dispose()
                                   If folder IsNot Nothing Then
                                       Dim tree = Find(Of TreeView)(f)
                                       tree.GetType().GetProperty("SelectedPath", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(tree, folder)
                                   End If
                                   b.PerformClick()
                                   Return
                               Next
                           End Sub
        t.Start()
    End Sub

    Public Function NewDeck(name As String, format As String, ParamArray main As Integer()) As Deck
        Dim d As New Deck With {.Name = name, .Format = format}
        For i = 0 To main.Length - 2 Step 2
            d.Main.Add(New DeckEntry With {.ArenaId = main(i), .Qty = main(i + 1)})
        Next
        Return d
    End Function
End Module

''' <summary>The program's main window, built and shown as Program.Main does, for one test.</summary>
Public Class OpenMain
    Implements IDisposable
    Public ReadOnly Form As MainForm

    Public Sub New()
        Form = New MainForm()
        Form.Show()
        Application.DoEvents()
    End Sub

    Public Function Page(Of T)(name As String) As T
        Return Field(Of T)(Form, name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub
End Class
