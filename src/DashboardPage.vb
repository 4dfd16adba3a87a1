''' <summary>
''' Builds the dashboard's controls once in the constructor, sizes them in Relayout on every Resize
''' and fills them from DeckStore in RefreshData. Deck store changes call RefreshData through
''' Theme.UI straight away, while card-load events go through deb.Trigger instead of refreshing
''' directly. The buttons only hand off to Actions and MainForm. The recent-deck list and the
''' empty-state label share the same bounds, and RefreshData makes exactly one of them visible.
''' </summary>
Public Class DashboardPage
    Inherits UserControl

    Private lblTitle, lblSub As Label
    Private tiles As StatTiles
    Private flowBtns As FlowLayoutPanel
    Private lblRecent As Label
    Private lstRecent As DeckListBox
    Private lblEmpty As Label
    Private chartFormats, chartColors As BarChart
    Private deb As Debouncer

    Public Sub New()
        BackColor = Theme.BgDark
        Padding = New Padding(24)

        lblTitle = Theme.MakeLabel("Welcome to MTGA Deck Vault", False, Theme.FontHuge)
        lblTitle.Location = New Point(24, 16)
        lblSub = Theme.MakeLabel("Back up, browse and build your MTG Arena decks - all in one place.", True)
        lblSub.Location = New Point(28, 64)

        tiles = New StatTiles()
        tiles.Location = New Point(24, 98)
        tiles.Height = 78

        flowBtns = New FlowLayoutPanel()
        flowBtns.Location = New Point(24, 192)
        flowBtns.Size = New Size(900, 40)
        flowBtns.BackColor = Color.Transparent
        Dim bSync = Theme.MakeButton("Sync from MTGA", True, 160)
        Dim bBackup = Theme.MakeButton("Back up now", False, 120)
        Dim bNew = Theme.MakeButton("New deck", False, 110)
        Dim bImport = Theme.MakeButton("Import from clipboard", False, 170)
        Dim bAbout = Theme.MakeButton("About", False, 90)
        AddHandler bSync.Click, Sub() Actions.SyncFromMtga()
        AddHandler bBackup.Click, Sub() Actions.BackupNow()
        AddHandler bNew.Click, Sub() Actions.NewDeck()
        AddHandler bImport.Click, Sub() Actions.ImportFromClipboard()
        AddHandler bAbout.Click, Sub() MainForm.Current.ShowAbout()
        flowBtns.Controls.AddRange(New Control() {bSync, bBackup, bNew, bImport, bAbout})

        lblRecent = Theme.MakeLabel("Recently updated decks", False, Theme.FontBold)
        lstRecent = New DeckListBox()
        ' Double-clicking with nothing selected, or on an item that is not a Deck, does nothing.
        AddHandler lstRecent.DoubleClick, Sub()
                                              Dim d = TryCast(lstRecent.SelectedItem, Deck)
                                              If d IsNot Nothing Then MainForm.Current.ShowLibrary(d)
                                          End Sub
        lblEmpty = Theme.MakeLabel("No decks in your vault yet." & vbCrLf & vbCrLf &
            "1.  In MTG Arena open Options > Account and tick" & vbCrLf &
            "     'Detailed Logs (Plugin Support)'." & vbCrLf &
            "2.  Restart Arena and open the Decks screen once." & vbCrLf &
            "3.  Click  Sync from MTGA  above." & vbCrLf & vbCrLf &
            "Or start fresh with New deck, or paste a deck list.", True)
        ' AutoSize is off so that the bounds set in Relayout, not the text, decide the panel's
        ' size.
        lblEmpty.AutoSize = False
        lblEmpty.BackColor = Theme.BgPanel
        lblEmpty.Padding = New Padding(18)

        chartFormats = New BarChart()
        chartFormats.Title = "Decks by format"
        chartColors = New BarChart()
        chartColors.Title = "Decks by color"

        ' lstRecent and lblEmpty are stacked on the same rectangle; only one is visible at a time.
        Controls.AddRange(New Control() {lblTitle, lblSub, tiles, flowBtns, lblRecent,
                          lstRecent, lblEmpty, chartFormats, chartColors})
        AddHandler Me.Resize, Sub() Relayout()

        deb = New Debouncer(500, AddressOf RefreshData)
        AddHandler DeckStore.Changed, Sub() Theme.UI(Me, Sub() RefreshData())
        ' Card loads trigger the Debouncer built with 500 and RefreshData rather than refreshing
        ' immediately like store changes do.
        AddHandler CardService.Instance.CardLoaded, Sub(cid) Theme.UI(Me, Sub() deb.Trigger())
        ' If the starting client width leaves under 400 usable pixels, Relayout returns at once
        ' and nothing is placed until a later Resize.
        Relayout()
        RefreshData()
    End Sub

    Private Sub Relayout()
        ' The 48 is the 24-pixel margin on each side.
        Dim w = ClientSize.Width - 48
        If w < 400 Then Return
        tiles.Width = w
        Dim listTop = 250
        ' For a 1000x700 client: w=952, leftW=468, h=426, so the list is 468x398 at y=278, charts
        ' start at x=508 with width 468, ch=207, and the second chart sits at y=469.
        Dim leftW = CInt(w * 0.5) - 8
        Dim h = Math.Max(120, ClientSize.Height - listTop - 24)
        lblRecent.Location = New Point(24, listTop)
        lstRecent.SetBounds(24, listTop + 28, leftW, h - 28)
        lblEmpty.SetBounds(24, listTop + 28, leftW, h - 28)
        Dim cx = 24 + leftW + 16
        Dim cw = w - leftW - 16
        ' Integer division splits the height left after the 12-pixel gap between the two charts,
        ' with a 110-pixel minimum each.
        Dim ch = Math.Max(110, (h - 12) \ 2)
        chartFormats.SetBounds(cx, listTop, cw, ch)
        chartColors.SetBounds(cx, listTop + ch + 12, cw, ch)
    End Sub

    Public Sub RefreshData()
        Dim decks = DeckStore.Decks
        ' Tiles are rebuilt from scratch every refresh, so Invalidate is needed to repaint them.
        tiles.Tiles.Clear()
        tiles.Add("Decks", decks.Count.ToString())
        tiles.Add("Cards tracked", decks.Sum(Function(d) d.TotalCards).ToString("N0"))
        tiles.Add("Favorites", decks.Where(Function(d) d.Favorite).Count().ToString(), Theme.GoldBright)
        tiles.Add("Formats", decks.Select(Function(d) d.Format).Distinct().Count().ToString(), Theme.Good)
        ' An empty stored time is shown as "never".
        tiles.Add("Last MTGA sync", If(AppSettings.Current.LastSync = "", "never", AppSettings.Current.LastSync),
                  Color.FromArgb(110, 160, 255))
        tiles.Add("Last backup", If(AppSettings.Current.LastBackup = "", "never", AppSettings.Current.LastBackup),
                  Color.FromArgb(200, 130, 240))
        tiles.Invalidate()

        ' The selection is restored only if an item equal to it is still among the newest 12 decks
        ' after the rebuild.
        Dim keep = TryCast(lstRecent.SelectedItem, Deck)
        ' BeginUpdate/EndUpdate hold back repainting while the list is cleared and refilled.
        lstRecent.BeginUpdate()
        lstRecent.Items.Clear()
        For Each d In decks.OrderByDescending(Function(x) x.Modified).Take(12)
            lstRecent.Items.Add(d)
        Next
        If keep IsNot Nothing AndAlso lstRecent.Items.Contains(keep) Then lstRecent.SelectedItem = keep
        lstRecent.EndUpdate()
        lblEmpty.Visible = decks.Count = 0
        lstRecent.Visible = decks.Count > 0

        ' Only the seven most common formats are charted; OrderByDescending is stable, so tied
        ' formats keep their first-seen order.
        Dim groups = decks.GroupBy(Function(d) d.Format).OrderByDescending(Function(g) g.Count()).Take(7).ToList()
        ' Names longer than nine characters become eight characters plus a dot, so a ten-character
        ' name shows as nine; a nine-character name stays whole.
        chartFormats.SetData(groups.Select(Function(g) If(g.Key.Length > 9, g.Key.Substring(0, 8) & ".", g.Key)),
                             groups.Select(Function(g) CDbl(g.Count())),
                             groups.Select(Function(g) Theme.Gold))

        Dim cols = {"W", "U", "B", "R", "G"}
        ' A multicolor deck counts toward every color it contains, so the five bars can add up to
        ' more than the deck count.
        Dim vals = cols.Select(Function(l) CDbl(decks.Where(Function(d) d.GetColors().Contains(l)).Count())).ToList()
        ' Labels and mana colors follow the same W, U, B, R, G order as vals.
        chartColors.SetData({"White", "Blue", "Black", "Red", "Green"}, vals, cols.Select(Function(l) Theme.ManaColor(l)))
    End Sub
End Class
