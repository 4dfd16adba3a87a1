Option Explicit On
Imports System.Drawing.Drawing2D

Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Shared reference to the most recently constructed form, assigned first thing in the
    ''' constructor.
    ''' </summary>
    Public Shared Current As MainForm

    Private nav As Panel
    Private host As Panel
    Private header As Panel
    Private menuBar As MenuStrip
    Private status As StatusStrip
    Private lblStatus As ToolStripStatusLabel
    Private lblWork As ToolStripStatusLabel

    ''' <summary>
    ''' Keyed by the same strings as pages. ShowPage recolors every entry, and each button's Paint
    ''' handler compares its own key with currentKey to decide whether to draw the gold marker.
    ''' </summary>
    Private navButtons As New Dictionary(Of String, Button)
    ''' <summary>
    ''' Page keys are Dashboard, Library, Builder, Backups and Settings. ShowPage indexes this
    ''' dictionary directly, so any key passed to it must be one of these.
    ''' </summary>
    Private pages As New Dictionary(Of String, Control)
    Private dash As DashboardPage
    Private libraryPage As LibraryPage
    Private builder As BuilderPage
    Private backups As BackupsPage
    Private settings As SettingsPage
    ''' <summary>
    ''' Starts empty so that the constructor's first ShowPage("Dashboard") is not rejected as a
    ''' repeat of the current page.
    ''' </summary>
    Private currentKey As String = ""
    ''' <summary>
    ''' A Windows Forms timer, so OnTick runs on the UI thread and may write the status label
    ''' directly.
    ''' </summary>
    Private ReadOnly tick As New Timer

    Public Sub New()
        Current = Me
        Text = "MTGA Deck Vault"
        ClientSize = New Size(1360, 820)
        MinimumSize = New Size(1180, 700)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Theme.BgDark
        ForeColor = Theme.TextMain
        Font = Theme.FontUI
        ' The icon is decoration only; any failure while building it leaves the default form icon
        ' in place.
        Try
            Icon = MakeIcon()
        Catch
            ' keep the default form icon
        End Try

        host = New Panel With {.Dock = DockStyle.Fill, .BackColor = Theme.BgDark}
        dash = New DashboardPage
        libraryPage = New LibraryPage
        builder = New BuilderPage
        backups = New BackupsPage
        settings = New SettingsPage
        pages("Dashboard") = dash
        pages("Library") = libraryPage
        pages("Builder") = builder
        pages("Backups") = backups
        pages("Settings") = settings
        ' Every page is created up front, docked to fill the host and hidden. ShowPage then only
        ' toggles visibility instead of recreating controls, so each page keeps its state while
        ' the user moves between pages.
        For Each c In pages.Values
            c.Dock = DockStyle.Fill
            c.Visible = False
            host.Controls.Add(c)
        Next

        BuildNav()
        BuildHeader()
        BuildMenu()
        BuildStatus()

        ' Docking is resolved from the last-added control backward, so the menu bar claims the top
        ' edge first, then the status strip the bottom, the header sits under the menu and the nav
        ' takes the left side. The host fills whatever remains, so reordering these Adds changes
        ' the layout.
        Controls.Add(host)
        Controls.Add(nav)
        Controls.Add(header)
        Controls.Add(status)
        Controls.Add(menuBar)
        MainMenuStrip = menuBar

        ' The card service reports fetch failures through this event. The handler goes through
        ' Theme.UI with this form before touching the status label, since card data is fetched in
        ' the background.
        AddHandler CardService.Instance.NetworkProblem, Sub(m) Theme.UI(Me, Sub() SetStatus($"Network problem while fetching card data: {m}"))

        ' Polls the card service's queue every 800 ms to update the work indicator beside the
        ' status message.
        tick.Interval = 800
        AddHandler tick.Tick, AddressOf OnTick
        tick.Start()

        ' Runs last because ShowPage recolors the nav buttons and refreshes the dashboard, both of
        ' which must already exist.
        ShowPage("Dashboard")
    End Sub

    ''' <summary>
    ''' Draws an eight-point star on a dark rounded square and turns the 32x32 bitmap into the
    ''' window icon.
    ''' </summary>
    Private Function MakeIcon() As Icon
        Using bmp As New Bitmap(32, 32)
            Using g As Graphics = Graphics.FromImage(bmp)
                Theme.HQ(g)
                Theme.FillRounded(g, Color.FromArgb(18, 20, 30), New RectangleF(0, 0, 31, 31), 7)
                Dim pts(7) As PointF
                ' Points alternate between radius 13 and 4.5 around (16,16), stepping 45 degrees
                ' clockwise from straight up. For example, i=0 gives (16,3) and i=1 gives about
                ' (19.2,12.8).
                For i = 0 To 7
                    Dim rad As Double = If(i Mod 2 = 0, 13, 4.5)
                    Dim ang As Double = i * Math.PI / 4 - Math.PI / 2
                    pts(i) = New PointF(CSng(16 + Math.Cos(ang) * rad), CSng(16 + Math.Sin(ang) * rad))
                Next
                Using br As New SolidBrush(Theme.Gold)
                    g.FillPolygon(br, pts)
                End Using
            End Using
            Return Icon.FromHandle(bmp.GetHicon())
        End Using
    End Function

    ' ---------- layout ----------
    Private Sub BuildNav()
        nav = New Panel With {.Dock = DockStyle.Left, .Width = 200, .BackColor = Theme.BgPanel}
        Dim defs As New List(Of String()) From {
            New String() {"Dashboard", "Dashboard"},
            New String() {"Library", "Deck Library"},
            New String() {"Builder", "Deck Builder"},
            New String() {"Backups", "Backups & Sync"},
            New String() {"Settings", "Settings"}
        }
        ' Top-docked controls stack with the last-added one at the top, so the list is walked
        ' backward to leave Dashboard first and Settings lowest.
        For i = defs.Count - 1 To 0 Step -1
            ' Declared inside the loop so that each button's Click and Paint lambdas capture their
            ' own key rather than one shared variable.
            Dim key As String = defs(i)(0)
            Dim b As New Button With {.Text = defs(i)(1), .Dock = DockStyle.Top, .Height = 48, .FlatStyle = FlatStyle.Flat}
            b.FlatAppearance.BorderSize = 0
            b.FlatAppearance.MouseOverBackColor = Theme.BgHover
            b.FlatAppearance.MouseDownBackColor = Theme.BgRaised
            b.UseVisualStyleBackColor = False
            b.TextAlign = ContentAlignment.MiddleLeft
            b.Padding = New Padding(22, 0, 0, 0)
            b.Font = New Font("Segoe UI Semibold", 10.5F)
            b.Cursor = Cursors.Hand
            b.BackColor = Theme.BgPanel
            b.ForeColor = Theme.TextDim
            AddHandler b.Click, Sub() ShowPage(key)
            ' Paints a 4-pixel gold bar on the left edge of the button whose key matches
            ' currentKey. ShowPage invalidates every button, so the bar moves when the page
            ' changes.
            AddHandler b.Paint, Sub(s, e)
                                    If currentKey = key Then
                                        Using br As New SolidBrush(Theme.Gold)
                                            e.Graphics.FillRectangle(br, 0, 0, 4, b.Height)
                                        End Using
                                    End If
                                End Sub
            navButtons(key) = b
            nav.Controls.Add(b)
        Next
        ' Docked to the bottom, so it stays below the page buttons however many there are.
        Dim ab As New Button With {.Text = "About", .Dock = DockStyle.Bottom, .Height = 44, .FlatStyle = FlatStyle.Flat}
        ab.FlatAppearance.BorderSize = 0
        ab.FlatAppearance.MouseOverBackColor = Theme.BgHover
        ab.UseVisualStyleBackColor = False
        ab.BackColor = Theme.BgPanel
        ab.ForeColor = Theme.TextDim
        ab.TextAlign = ContentAlignment.MiddleLeft
        ab.Padding = New Padding(22, 0, 0, 0)
        ab.Cursor = Cursors.Hand
        AddHandler ab.Click, Sub() ShowAbout()
        nav.Controls.Add(ab)
    End Sub

    Private Sub BuildHeader()
        header = New Panel With {.Dock = DockStyle.Top, .Height = 62, .BackColor = Theme.BgDark}
        ' The logo and titles are painted rather than placed as controls; only the action buttons
        ' are real child controls of the header.
        AddHandler header.Paint, Sub(s, e)
                                     Dim g = e.Graphics
                                     Theme.HQ(g)
                                     Dim pts(7) As PointF
                                     ' Uses the same star construction as the icon, centered at
                                     ' (36,31) with radii 17 and 6. For example, i=0 lands at
                                     ' (36,14), the top point.
                                     For i = 0 To 7
                                         Dim r As Double = If(i Mod 2 = 0, 17, 6)
                                         Dim a As Double = i * Math.PI / 4 - Math.PI / 2
                                         pts(i) = New PointF(CSng(36 + Math.Cos(a) * r), CSng(31 + Math.Sin(a) * r))
                                     Next
                                     ' A 90-degree gradient angle runs the two golds from top to
                                     ' bottom across the star's 36-pixel box.
                                     Using br As New LinearGradientBrush(New Rectangle(18, 12, 36, 36), Theme.GoldBright, Color.FromArgb(176, 128, 40), 90)
                                         g.FillPolygon(br, pts)
                                     End Using
                                     Using titleFont As New Font("Segoe UI Semibold", 15)
                                         Theme.Txt(g, "MTGA DECK VAULT", titleFont, Theme.GoldBright, New RectangleF(66, 8, 400, 28), StringAlignment.Near, StringAlignment.Center, False)
                                     End Using
                                     Theme.Txt(g, "Deck manager, backup & builder for MTG Arena", Theme.FontSmall, Theme.TextDim, New RectangleF(68, 36, 400, 18), StringAlignment.Near, StringAlignment.Center, False)
                                     Using p As New Pen(Theme.BorderCol)
                                         g.DrawLine(p, 0, header.Height - 1, header.Width, header.Height - 1)
                                     End Using
                                 End Sub
        ' With right-to-left flow, the first added button sits at the right edge, so Sync from
        ' MTGA is rightmost and New deck leftmost.
        Dim actionPanel As New FlowLayoutPanel With {.Dock = DockStyle.Right, .Width = 420,
            .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(0, 14, 16, 0),
            .BackColor = Color.Transparent}
        Dim syncB = Theme.MakeButton("Sync from MTGA", True, 150)
        Dim backB = Theme.MakeButton("Back up now", False, 120)
        Dim newB = Theme.MakeButton("New deck", False, 100)
        AddHandler syncB.Click, Sub() Actions.SyncFromMtga()
        AddHandler backB.Click, Sub() Actions.BackupNow()
        AddHandler newB.Click, Sub() Actions.NewDeck()
        actionPanel.Controls.AddRange(New Control() {syncB, backB, newB})
        header.Controls.Add(actionPanel)
    End Sub

    ''' <summary>
    ''' Wraps an action in a menu item that runs it on click. A shortcut is assigned only when one
    ''' other than Keys.None is given.
    ''' </summary>
    Private Function Mi(text As String, act As Action, Optional shortcut As Keys = Keys.None) As ToolStripMenuItem
        Dim m As New ToolStripMenuItem(text)
        If shortcut <> Keys.None Then m.ShortcutKeys = shortcut
        AddHandler m.Click, Sub() act()
        Return m
    End Function

    Private Sub BuildMenu()
        menuBar = New MenuStrip With {.Renderer = New DarkRenderer,
            .BackColor = Theme.BgDark, .ForeColor = Theme.TextMain, .Padding = New Padding(6, 2, 0, 2)}

        Dim file As New ToolStripMenuItem("&File")
        ' Ctrl+Shift+S syncs here while plain Ctrl+S saves in the builder, so the two shortcuts do
        ' not collide.
        file.DropDownItems.Add(Mi("Sync decks from MTG Arena...", AddressOf Actions.SyncFromMtga, Keys.Control Or Keys.Shift Or Keys.S))
        file.DropDownItems.Add(New ToolStripSeparator)
        file.DropDownItems.Add(Mi("Import deck from clipboard...", AddressOf Actions.ImportFromClipboard, Keys.Control Or Keys.Shift Or Keys.V))
        file.DropDownItems.Add(Mi("Import deck from text...", Sub() Actions.ImportFromText("", ""), Keys.None))
        file.DropDownItems.Add(Mi("Import deck from file...", AddressOf Actions.ImportFromFile, Keys.Control Or Keys.O))
        file.DropDownItems.Add(New ToolStripSeparator)
        file.DropDownItems.Add(Mi("Back up now", AddressOf Actions.BackupNow, Keys.Control Or Keys.B))
        file.DropDownItems.Add(Mi("Export all decks as text...", AddressOf Actions.ExportAllText))
        file.DropDownItems.Add(New ToolStripSeparator)
        file.DropDownItems.Add(Mi("Exit", Sub() Close()))

        Dim deckMenu As New ToolStripMenuItem("&Deck")
        deckMenu.DropDownItems.Add(Mi("New deck...", AddressOf Actions.NewDeck, Keys.Control Or Keys.N))
        ' Calls SaveDeck on the builder even when another page is showing.
        deckMenu.DropDownItems.Add(Mi("Save deck in builder", Sub() builder.SaveDeck(), Keys.Control Or Keys.S))

        Dim view As New ToolStripMenuItem("&View")
        view.DropDownItems.Add(Mi("Dashboard", Sub() ShowPage("Dashboard"), Keys.Control Or Keys.D1))
        view.DropDownItems.Add(Mi("Deck Library", Sub() ShowPage("Library"), Keys.Control Or Keys.D2))
        view.DropDownItems.Add(Mi("Deck Builder", Sub() ShowPage("Builder"), Keys.Control Or Keys.D3))
        view.DropDownItems.Add(Mi("Backups & Sync", Sub() ShowPage("Backups"), Keys.Control Or Keys.D4))
        view.DropDownItems.Add(Mi("Settings", Sub() ShowPage("Settings"), Keys.Control Or Keys.D5))

        Dim tools As New ToolStripMenuItem("&Tools")
        tools.DropDownItems.Add(Mi("Open data folder", Sub() OpenPath(Paths.DataDir)))
        tools.DropDownItems.Add(Mi("Open backups folder", Sub() OpenPath(Paths.BackupsDir)))
        ' Opens the folder that contains the effective log path, not the log file itself.
        tools.DropDownItems.Add(Mi("Open MTG Arena log folder", Sub() OpenPath(IO.Path.GetDirectoryName(AppSettings.Current.EffectiveLogPath()))))

        Dim help As New ToolStripMenuItem("&Help")
        help.DropDownItems.Add(Mi("Getting started", AddressOf ShowGettingStarted, Keys.F1))
        help.DropDownItems.Add(Mi("Scryfall search syntax (for the builder)", Sub() OpenPath("https://scryfall.com/docs/syntax")))
        help.DropDownItems.Add(Mi("Visit Sam Rivers's website", Sub() OpenPath(AppInfo.Website)))
        help.DropDownItems.Add(New ToolStripSeparator)
        help.DropDownItems.Add(Mi("About MTGA Deck Vault", AddressOf ShowAbout))

        menuBar.Items.AddRange(New ToolStripItem() {file, deckMenu, view, tools, help})
    End Sub

    Private Sub BuildStatus()
        status = New StatusStrip With {.Renderer = New DarkRenderer, .BackColor = Theme.BgDark, .SizingGrip = False}
        ' Spring lets the message label take all spare width, which pushes the work indicator and
        ' the credit to the right end.
        lblStatus = New ToolStripStatusLabel("Ready") With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Theme.TextDim}
        ' Stays empty until OnTick finds pending card fetches.
        lblWork = New ToolStripStatusLabel("") With {.ForeColor = Theme.Gold}
        Dim credit As New ToolStripStatusLabel("MTGA Deck Vault 1.0.0  -  by Sam Rivers") With {.ForeColor = Theme.TextDim}
        status.Items.AddRange(New ToolStripItem() {lblStatus, lblWork, credit})
    End Sub

    ' ---------- navigation ----------
    Public Sub ShowPage(key As String)
        ' Asking for the page already shown does nothing, which also skips the refresh calls at
        ' the end.
        If key = currentKey Then Return
        ' If the builder refuses to be left, nothing changes, including currentKey and button
        ' colors.
        If currentKey = "Builder" AndAlso Not builder.ConfirmLeave() Then Return
        ' The library's hide hook runs before currentKey moves on; OnFormClosing calls the same
        ' hook.
        If currentKey = "Library" Then libraryPage.OnPageHidden()
        ' Set before the buttons are invalidated, because their Paint handlers read currentKey to
        ' place the gold bar.
        currentKey = key
        For Each kv In pages
            kv.Value.Visible = (kv.Key = key)
        Next
        ' Only one page is visible at a time, and bringing it to the front keeps it on top within
        ' the host.
        pages(key).BringToFront()
        For Each kv In navButtons
            kv.Value.ForeColor = If(kv.Key = key, Theme.GoldBright, Theme.TextDim)
            kv.Value.BackColor = If(kv.Key = key, Theme.BgRaised, Theme.BgPanel)
            kv.Value.Invalidate()
        Next
        ' Only the page being shown refreshes, and it does so each time it is shown, so data
        ' changed on other pages is picked up on arrival.
        If key = "Backups" Then backups.RefreshData()
        If key = "Dashboard" Then dash.RefreshData()
        If key = "Settings" Then settings.LoadValues()
    End Sub

    ''' <summary>
    ''' Switches first, then selects the deck. Passing Nothing just shows the library.
    ''' </summary>
    Public Sub ShowLibrary(d As Deck)
        ShowPage("Library")
        If d IsNot Nothing Then libraryPage.SelectDeck(d)
    End Sub

    ''' <summary>
    ''' The deck is opened before switching, so it still loads when the builder is already current
    ''' and ShowPage returns early.
    ''' </summary>
    Public Sub ShowBuilder(d As Deck)
        If d IsNot Nothing Then builder.OpenDeck(d)
        ShowPage("Builder")
    End Sub

    Public Sub ShowAbout()
        Using f As New AboutForm
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ShowGettingStarted()
        MessageBox.Show(Me,
            "Getting your decks out of MTG Arena" & vbCrLf & vbCrLf &
            "1.  In MTG Arena open Options > Account and tick 'Detailed Logs (Plugin Support)'." & vbCrLf &
            "2.  Restart Arena (or log out and back in) and open the Decks screen once." & vbCrLf &
            "3.  Here, click 'Sync from MTGA' and choose the decks to import." & vbCrLf & vbCrLf &
            "Card names, images and prices are downloaded from Scryfall and cached on disk." & vbCrLf &
            "To put a deck back into Arena: Export > Copy for MTG Arena import, then use Arena's Decks > Import." & vbCrLf & vbCrLf &
            "Your library and backups live in:" & vbCrLf & Paths.DataDir,
            "Getting started", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Hands a folder path or link to the shell. Any failure, such as a missing folder, is
    ''' swallowed and nothing is shown.
    ''' </summary>
    Private Sub OpenPath(p As String)
        Try
            Process.Start(New ProcessStartInfo(p) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    Public Sub SetStatus(msg As String)
        lblStatus.Text = msg
    End Sub

    ''' <summary>
    ''' With 3 queued fetches the label reads "Fetching card data: 3 left"; at 0 the text is emptied
    ''' and the indicator disappears.
    ''' </summary>
    Private Sub OnTick(sender As Object, e As EventArgs)
        Dim n = CardService.Instance.PendingCount()
        lblWork.Text = If(n > 0, "Fetching card data: " & n & " left", "")
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Closing is subject to the same builder veto as leaving the builder page; a refusal
        ' cancels the close and skips everything below.
        If Not builder.ConfirmLeave() Then
            e.Cancel = True
            Return
        End If
        ' Gives the library the same hide hook it gets when the user navigates away.
        libraryPage.OnPageHidden()
        Try
            ' An automatic backup is taken only when the setting is on and the library holds at
            ' least one deck; the card map is flushed afterward. If either throws, the error is
            ' logged and the form still closes, though a failed backup also skips the flush.
            If AppSettings.Current.AutoBackupOnExit AndAlso DeckStore.Decks.Count > 0 Then DeckStore.CreateBackup("auto")
            CardService.Instance.FlushMap()
        Catch ex As Exception
            Program.LogError(ex)
        End Try
        ' Reached only when the close was not vetoed, so the base class raises FormClosing with
        ' Cancel still false.
        MyBase.OnFormClosing(e)
    End Sub
End Class
