''' <summary>
''' Covers start-up and the top-level windows: the pages of the main window, navigation, the
''' dashboard, the automatic backup made on close, the About box and the Help menu. Each test calls
''' Reset, so the store is empty and the settings are defaults unless the test sets them.
''' </summary>
<Collection("Vault")>
Public Class StartTests
    Public Sub New()
        TestHome.Reset()
    End Sub

    <Fact>
    Public Sub J1_StartShowsDashboardAndCloseMakesAutoBackup()
        ' Writes the settings and one deck to disk, then replaces the in-memory settings and loads
        ' everything back, so the window starts from files.
        AppSettings.Current.AutoBackupOnExit = True
        AppSettings.Save()
        DeckStore.Decks.Add(NewDeck("Mono Red", "Standard", 87003, 20))
        DeckStore.Save()
        AppSettings.Current = New AppSettings()
        Paths.EnsureDirs()
        AppSettings.Load()
        DeckStore.Load()
        ' The window is closed, not only disposed, because closing is what makes the automatic
        ' backup checked afterwards.
        Using f As New MainForm()
            f.Show()
            Application.DoEvents()
            Assert.True(Field(Of DashboardPage)(f, "dash").Visible)
            f.Close()
        End Using
        Assert.Single(Directory.GetFiles(Paths.BackupsDir, "*_auto.zip"))
    End Sub

    <Fact>
    Public Sub J1_CloseWithoutDecksMakesNoBackup()
        ' Backup on exit is set only in memory. With an empty store, closing must still write no
        ' backup file.
        AppSettings.Current.AutoBackupOnExit = True
        Using f As New MainForm()
            f.Show()
            f.Close()
        End Using
        Assert.Empty(Directory.GetFiles(Paths.BackupsDir))
    End Sub

    <Fact>
    Public Sub J2_NavigateShowsPageAndRefreshesBackupsOnArrival()
        Using m As New OpenMain()
            ' The backup is made after the window is built, so the list showing it proves the page
            ' reloads when it is navigated to.
            DeckStore.CreateBackup("manual")
            m.Form.ShowPage("Backups")
            Assert.True(m.Page(Of BackupsPage)("backups").Visible)
            Assert.False(m.Page(Of DashboardPage)("dash").Visible)
            Assert.Equal(1, Field(Of ListView)(m.Page(Of BackupsPage)("backups"), "lv").Items.Count)
            ' The button of the active page is drawn in Theme.BgRaised.
            Assert.Equal(Theme.BgRaised, m.Page(Of Dictionary(Of String, Button))("navButtons")("Backups").BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub J3_DashboardShowsTilesAndTwelveNewestDecks()
        For i = 1 To 13
            ' Modified rises with i, so Deck 13 is newest. Only Deck 1 is a favourite, and the
            ' formats alternate, with even numbers Standard.
            DeckStore.Decks.Add(New Deck With {.Name = "Deck " & i, .Format = If(i Mod 2 = 0, "Standard", "Historic"), .Modified = Date.Now.AddMinutes(i), .Favorite = (i = 1)})
        Next
        Using m As New OpenMain()
            Dim dash = m.Page(Of DashboardPage)("dash")
            Dim tiles = Field(Of StatTiles)(dash, "tiles").Tiles
            Assert.Equal({"13", "0", "1", "2", "never", "never"}, tiles.Select(Function(t) t.Value).ToArray())
            Dim recent = Field(Of DeckListBox)(dash, "lstRecent")
            ' The recent list holds the 12 newest of the 13 decks, newest first.
            Assert.Equal(12, recent.Items.Count)
            Assert.Equal("Deck 13", CType(recent.Items(0), Deck).Name)
            Assert.False(Field(Of Label)(dash, "lblEmpty").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub J3_DashboardWithoutDecksShowsTheEmptyState()
        Using m As New OpenMain()
            Dim dash = m.Page(Of DashboardPage)("dash")
            Assert.True(Field(Of Label)(dash, "lblEmpty").Visible)
            Assert.False(Field(Of DeckListBox)(dash, "lstRecent").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub J30_AboutShowsVersionAndItsDiscBursts()
        Using f As New AboutForm()
            f.Show()
            Assert.Contains(AppInfo.Version, CStr(CallPrivate(f, "SystemInfoText")))
            Dim parts = Field(Of Collections.IList)(f, "parts")
            Dim before = parts.Count
            CallPrivate(f, "Burst")
            ' A single Burst adds 81 parts to the list.
            Assert.Equal(before + 81, parts.Count)
            ' The same button answers both Enter and Escape.
            Assert.Same(f.CancelButton, f.AcceptButton)
        End Using
    End Sub

    <Fact>
    Public Sub J31_GettingStartedIsOnHelpWithF1()
        Using m As New OpenMain()
            Dim help = m.Page(Of MenuStrip)("menuBar").Items.Cast(Of ToolStripMenuItem).Single(Function(i) i.Text = "&Help")
            Dim item = help.DropDownItems.OfType(Of ToolStripMenuItem).First()
            Assert.Equal("Getting started", item.Text)
            Assert.Equal(Keys.F1, item.ShortcutKeys)
        End Using
    End Sub
End Class
