Imports System.IO

''' <summary>
''' Edits the saved settings for the log path, automatic backups and backup retention, and shows and
''' clears the card cache. The constructor places the controls at fixed coordinates, wires every
''' edit to Persist, and then calls LoadValues. The loading flag stops the change events that
''' LoadValues itself triggers from writing a half-filled form back. Clearing a cache ends by
''' raising DeckStore's change notification so other pages reload.
''' </summary>
Public Class SettingsPage
    Inherits UserControl

    Private txtLog As TextBox
    Private chkSync, chkExit As CheckBox
    Private numKeep As NumericUpDown
    Private lblCache As Label
    Private loading As Boolean

    ''' <summary>
    ''' Builds a gold section heading at the fixed left margin of 28; the caller supplies only the
    ''' vertical position.
    ''' </summary>
    Private Function Header(ByVal text As String, ByVal y As Integer) As Label
        Dim l = Theme.MakeLabel(text, False, Theme.FontBold)
        l.ForeColor = Theme.Gold
        l.Location = New Point(28, y)
        Return l
    End Function

    Public Sub New()
        BackColor = Theme.BgDark
        ' Controls sit at fixed coordinates down to about y 490, so scrolling lets a short window
        ' still reach the lower sections.
        AutoScroll = True

        Dim title = Theme.MakeLabel("Settings", False, Theme.FontHuge)
        title.Location = New Point(24, 14)

        '-- MTG Arena log --
        Dim h1 = Header("MTG ARENA", 80)
        Dim lbl1 = Theme.MakeLabel("Player.log location (leave empty to auto-detect)", True, Nothing)
        lbl1.Location = New Point(28, 106)
        txtLog = New TextBox()
        txtLog.SetBounds(28, 128, 560, 26)
        Theme.StyleInput(txtLog)
        Dim bBrowse = Theme.MakeButton("Browse...", False, 90)
        bBrowse.Location = New Point(598, 125)
        Dim bAuto = Theme.MakeButton("Auto-detect", False, 100)
        bAuto.Location = New Point(696, 125)
        Dim tip = Theme.MakeLabel("Tip: in MTG Arena open Options > Account and enable 'Detailed Logs (Plugin Support)' so your decks are written to the log.", True, Theme.FontSmall)
        tip.Location = New Point(28, 162)

        '-- backups --
        Dim h2 = Header("BACKUPS", 208)
        chkSync = Theme.MakeCheck("Make a safety backup automatically before importing from MTG Arena", False)
        chkSync.Location = New Point(28, 236)
        chkExit = Theme.MakeCheck("Make a backup every time I close Deck Vault", False)
        chkExit.Location = New Point(28, 264)
        Dim lbl2 = Theme.MakeLabel("Keep this many backups", True, Nothing)
        lbl2.Location = New Point(28, 296)
        numKeep = New NumericUpDown()
        numKeep.SetBounds(200, 292, 70, 26)
        numKeep.Minimum = 1
        numKeep.Maximum = 500
        Theme.StyleInput(numKeep)

        '-- card cache --
        Dim h3 = Header("CARD CACHE", 344)
        lblCache = Theme.MakeLabel("", True, Nothing)
        lblCache.Location = New Point(28, 372)
        Dim bCacheImg = Theme.MakeButton("Clear image cache", False, 150)
        bCacheImg.Location = New Point(28, 402)
        Dim bCacheData = Theme.MakeButton("Clear all card data", False, 150)
        bCacheData.Location = New Point(188, 402)
        Dim bDataDir = Theme.MakeButton("Open data folder", False, 140)
        bDataDir.Location = New Point(348, 402)

        '-- about --
        Dim h4 = Header("ABOUT", 462)
        Dim bAbout = Theme.MakeButton("About Deck Vault", False, 150)
        bAbout.Location = New Point(28, 490)

        Controls.AddRange(New Control() {title, h1, lbl1, txtLog, bBrowse, bAuto, tip,
                                         h2, chkSync, chkExit, lbl2, numKeep,
                                         h3, lblCache, bCacheImg, bCacheData, bDataDir,
                                         h4, bAbout})

        ' -- persist changes --
        AddHandler txtLog.Leave, Sub(s, e) Persist()
        ' The path saves only when its box loses focus, not on every keystroke, while the check
        ' boxes and the counter save on each change.
        AddHandler chkSync.CheckedChanged, Sub(s, e) Persist()
        AddHandler chkExit.CheckedChanged, Sub(s, e) Persist()
        AddHandler numKeep.ValueChanged, Sub(s, e) Persist()

        AddHandler bBrowse.Click, Sub(s, e)
                                      Using d = New OpenFileDialog()
                                          d.Filter = "MTGA log (Player.log)|Player.log;*.log|All files (*.*)|*.*"
                                          If d.ShowDialog(FindForm()) = DialogResult.OK Then
                                              txtLog.Text = d.FileName
                                              Persist()
                                          End If
                                      End Using
                                  End Sub
        AddHandler bAuto.Click, Sub(s, e)
                                    ' An empty path is the stored value that asks for
                                    ' auto-detection; the message then shows the path that
                                    ' DefaultLogPath reports.
                                    txtLog.Text = ""
                                    Persist()
                                    MessageBox.Show(FindForm(), "Using the default location:" & vbCrLf & MtgaLogImporter.DefaultLogPath(), "MTGA Deck Vault")
                                End Sub
        AddHandler bCacheImg.Click, Sub(s, e) ClearDir(Paths.ImagesDir, False)
        ' Clearing card data also removes the map file, while clearing images does not.
        AddHandler bCacheData.Click, Sub(s, e) ClearDir(Paths.CardsDir, True)
        AddHandler bDataDir.Click, Sub(s, e)
                                       Try : Process.Start("explorer.exe", """" & Paths.DataDir & """") : Catch : End Try
                                   End Sub
        AddHandler bAbout.Click, Sub(s, e) MainForm.Current.ShowAbout()

        LoadValues()
    End Sub

    Public Sub LoadValues()
        ' Setting Checked and Value below fires the change handlers, and this flag makes Persist
        ' return early so nothing is saved while only some fields are loaded.
        loading = True
        txtLog.Text = AppSettings.Current.LogPath
        chkSync.Checked = AppSettings.Current.AutoBackupOnSync
        chkExit.Checked = AppSettings.Current.AutoBackupOnExit
        ' NumericUpDown throws when given a value outside its 1 to 500 range, so the stored count
        ' is clamped first: 0 becomes 1 and 900 becomes 500.
        numKeep.Value = Math.Max(1, Math.Min(500, AppSettings.Current.KeepBackups))
        loading = False
        UpdateCacheLabel()
    End Sub

    Private Sub Persist()
        If loading Then Return
        ' Every field is written and saved on each single change; the path is trimmed, so a box
        ' holding only spaces is saved as empty.
        AppSettings.Current.LogPath = txtLog.Text.Trim()
        AppSettings.Current.AutoBackupOnSync = chkSync.Checked
        AppSettings.Current.AutoBackupOnExit = chkExit.Checked
        AppSettings.Current.KeepBackups = CInt(numKeep.Value)
        AppSettings.Save()
    End Sub

    Private Sub UpdateCacheLabel()
        Dim imgs = Paths.FolderSize(Paths.ImagesDir)
        Dim data = Paths.FolderSize(Paths.CardsDir)
        lblCache.Text = "Card images: " & Paths.FormatBytes(imgs) & "     Card data: " & Paths.FormatBytes(data) & "     (cached in " & Paths.DataDir & ")"
    End Sub

    Private Sub ClearDir(ByVal dir As String, ByVal alsoMap As Boolean)
        If MessageBox.Show(FindForm(), "Clear this cache? Cards and images are downloaded again when needed.", "MTGA Deck Vault", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            ' Only files directly inside the folder are deleted; a file that cannot be removed is
            ' skipped and the rest are still deleted.
            For Each f In Directory.GetFiles(dir)
                Try : File.Delete(f) : Catch : End Try
            Next
            If alsoMap AndAlso File.Exists(Paths.MapFile) Then File.Delete(Paths.MapFile)
            CardService.Instance.ClearMemory()
        Catch ex As Exception
            ' Other failures, such as a missing folder making GetFiles throw, are logged rather
            ' than shown.
            Program.LogError(ex)
        End Try
        ' The size label and other pages refresh even after a failure; RaiseChanged reaches
        ' BackupsPage through its DeckStore.Changed handler.
        UpdateCacheLabel()
        DeckStore.RaiseChanged()
    End Sub

End Class
