Imports System
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Holds the current deck in cur and keeps every right-hand view in step with it. The updating flag
''' guards against re-entry: while it is set, RefreshList returns at once, and list, combo and
''' store-change handlers skip their work. Routines that reload controls or save the store set the
''' flag first.
''' </summary>
Public Class LibraryPage
    Inherits UserControl

    ' left: deck list + filters
    Private txtSearch As TextBox
    Private cmbFormat As ComboBox
    Private cmbSort As ComboBox
    Private lstDecks As DeckListBox

    ' right pane
    Private pRight As Panel
    Private pHeader As Panel
    Private lblName As Label
    ''' <summary>
    ''' Filled by UpdateHeader with format, main and sideboard counts, a Commander marker and tags,
    ''' joined by "   -   ".
    ''' </summary>
    Private lblSub As Label          ' format / counts / tags
    Private lblValid As Label
    Private btnFav As Button
    Private lblEmpty As Label

    Private tabStrip As FlowLayoutPanel
    ''' <summary>
    ''' Keyed by the tab caption, which is also the mode string that SetMode compares against, so
    ''' the two must match exactly.
    ''' </summary>
    Private tabButtons As New Dictionary(Of String, Button)
    Private pContent As Panel

    ' browse host (visual + list + preview)
    Private pBrowse As Panel
    Private grid As CardGridControl
    Private listView As DeckListView
    Private preview As CardPreviewPanel
    Private pGridWrap As Panel
    Private zoom As TrackBar

    ' statistics
    Private pStats As Panel
    Private statTiles As StatTiles
    Private statFlow As FlowLayoutPanel
    Private chCurve As BarChart
    Private chColor As BarChart
    Private chPips As BarChart
    Private chTypes As BarChart
    Private chRarity As BarChart

    ' sample hand
    Private pHand As Panel
    Private handGrid As CardGridControl
    Private lblHand As Label
    Private pNotes As Panel
    Private txtNotes As TextBox
    Private lblMeta As Label

    ''' <summary>
    ''' The deck shown on the right, or Nothing when the list is empty or nothing is selected; every
    ''' action button checks it before acting.
    ''' </summary>
    Private cur As Deck
    ''' <summary>
    ''' One of "Visual", "List", "Statistics", "Sample hand" or "Notes". RebuildViews uses it to
    ''' refresh only the statistics or notes view that is on screen.
    ''' </summary>
    Private mode As String = "Visual"
    ''' <summary>
    ''' Re-entrancy guard, set while RefreshList repopulates controls, while SelectDeck resets the
    ''' filters and while CommitNotes saves.
    ''' </summary>
    Private updating As Boolean
    Private deb As Debouncer
    ''' <summary>
    ''' A single Random is reused for every shuffle, so quick repeated deals are not reseeded from
    ''' the same clock value.
    ''' </summary>
    Private rnd As New Random()

    ''' <summary>
    ''' The remaining library for the sample hand. Index 0 is the top card; Draw takes from the
    ''' front and bottomed cards are appended to the end.
    ''' </summary>
    Private libCards As New List(Of CardInfo)
    Private hand As New List(Of CardInfo)
    ''' <summary>
    ''' Mulligans taken since the last "New hand". ShowHand and the double-click handler use it to
    ''' work out how many cards may go to the bottom.
    ''' </summary>
    Private mulls As Integer

    Private exportMenu As ContextMenuStrip

    Public Sub New()
        BackColor = Theme.BgDark
        BuildLeft()
        BuildRight()

        ' The callback rebuilds views only while the page is visible. A hidden page is brought up
        ' to date by the next RefreshList or BindDeck.
        deb = New Debouncer(450, Sub() If Visible Then RebuildViews())

        ' When the store reports a change, the list is reloaded on the UI thread through Theme.UI.
        ' This is skipped while updating is set, which is the case during this page's own note
        ' save.
        AddHandler DeckStore.Changed, Sub()
                                          Theme.UI(Me, Sub()
                                                           If Not updating Then RefreshList()
                                                       End Sub)
                                      End Sub
        ' Each card-data load only triggers the debouncer, so a burst of loads for one deck leads
        ' to deferred rebuilds rather than one per card.
        AddHandler CardService.Instance.CardLoaded, Sub(id)
                                                        Theme.UI(Me, Sub() deb.Trigger())
                                                    End Sub
        RefreshList()
    End Sub

    Private Sub BuildLeft()
        Dim left As New Panel
        left.Dock = DockStyle.Left : left.Width = 330 : left.BackColor = Theme.BgPanel

        Dim filt As New Panel
        filt.Dock = DockStyle.Top : filt.Height = 88 : filt.BackColor = Theme.BgPanel
        txtSearch = New TextBox
        txtSearch.SetBounds(12, 12, 306, 26) : Theme.StyleInput(txtSearch)
        Theme.SetCue(txtSearch, "Search decks or tags...")
        cmbFormat = Theme.MakeCombo({"All formats"}, 150) : cmbFormat.SetBounds(12, 48, 150, 26)
        cmbSort = Theme.MakeCombo({"Name", "Recently modified", "Most cards", "Format", "Favorites first"}, 148)
        cmbSort.SetBounds(170, 48, 148, 26)
        filt.Controls.AddRange({txtSearch, cmbFormat, cmbSort})

        Dim bar As New Panel
        bar.Dock = DockStyle.Bottom : bar.Height = 54 : bar.BackColor = Theme.BgPanel
        Dim btnNew = Theme.MakeButton("New deck", True, 96) : btnNew.Location = New Point(12, 11)
        Dim btnImp = Theme.MakeButton("Import...", False, 96) : btnImp.Location = New Point(116, 11)
        Dim btnDel = Theme.MakeButton("Delete", False, 96) : btnDel.Location = New Point(220, 11)
        AddHandler btnNew.Click, Sub() Actions.NewDeck()
        AddHandler btnImp.Click, Sub() Actions.ImportFromClipboard()
        AddHandler btnDel.Click, Sub() If cur IsNot Nothing Then Actions.DeleteDeck(cur)
        bar.Controls.AddRange({btnNew, btnImp, btnDel})

        lstDecks = New DeckListBox
        lstDecks.Dock = DockStyle.Fill

        ' Docking works from the last-added control backwards. The filter panel therefore takes
        ' the top, the button bar the bottom, and the deck list fills what remains.
        left.Controls.Add(lstDecks)
        left.Controls.Add(bar)
        left.Controls.Add(filt)
        Controls.Add(left)

        ' Not guarded here; RefreshList itself returns early while updating is set, which is how
        ' SelectDeck clears the text without a second refresh.
        AddHandler txtSearch.TextChanged, Sub() RefreshList()
        AddHandler cmbFormat.SelectedIndexChanged, Sub() If Not updating Then RefreshList()
        AddHandler cmbSort.SelectedIndexChanged, Sub() If Not updating Then RefreshList()
        AddHandler lstDecks.SelectedIndexChanged, Sub()
                                                      If updating Then Return
                                                      ' A non-Deck or empty selection gives Nothing, and
                                                      ' BindDeck then shows the empty-state label.
                                                      BindDeck(TryCast(lstDecks.SelectedItem, Deck))
                                                  End Sub
        AddHandler lstDecks.DoubleClick, Sub() If cur IsNot Nothing Then MainForm.Current.ShowBuilder(cur)
    End Sub

    Private Sub BuildRight()
        pRight = New Panel : pRight.Dock = DockStyle.Fill : pRight.BackColor = Theme.BgDark

        pHeader = New Panel
        pHeader.Dock = DockStyle.Top : pHeader.Height = 134 : pHeader.BackColor = Theme.BgDark
        lblName = Theme.MakeLabel("", False, Theme.FontTitle)
        lblName.AutoSize = False : lblName.SetBounds(20, 12, 600, 34)
        lblSub = Theme.MakeLabel("", True, Nothing) : lblSub.AutoSize = False
        lblSub.SetBounds(22, 48, 700, 20)
        lblValid = Theme.MakeLabel("", False, Theme.FontSmallBold) : lblValid.AutoSize = False
        lblValid.SetBounds(22, 70, 900, 18)

        Dim acts As New FlowLayoutPanel
        acts.SetBounds(20, 94, 1000, 36) : acts.BackColor = Color.Transparent
        Dim bEdit = Theme.MakeButton("Edit in builder", True, 130)
        Dim bProp = Theme.MakeButton("Properties", False, 100)
        Dim bDup = Theme.MakeButton("Duplicate", False, 96)
        Dim bExp = Theme.MakeButton("Export  v", False, 100)
        btnFav = Theme.MakeButton("Favorite", False, 96)
        Dim bDel = Theme.MakeButton("Delete", False, 84)
        acts.Controls.AddRange({bEdit, bProp, bDup, bExp, btnFav, bDel})

        AddHandler bEdit.Click, Sub() If cur IsNot Nothing Then MainForm.Current.ShowBuilder(cur)
        AddHandler bProp.Click, Sub() If cur IsNot Nothing Then Actions.EditProps(cur)
        ' SelectDeck clears the search and format filter first, so the new copy is always in the
        ' list and can be selected.
        AddHandler bDup.Click, Sub() If cur IsNot Nothing Then SelectDeck(Actions.DuplicateDeck(cur))
        AddHandler bDel.Click, Sub() If cur IsNot Nothing Then Actions.DeleteDeck(cur)
        AddHandler btnFav.Click, Sub()
                                     If cur Is Nothing Then Return
                                     ' Only the flag is toggled and the store saved; the button
                                     ' caption is updated by UpdateHeader on the next rebuild.
                                     cur.Favorite = Not cur.Favorite : DeckStore.Save()
                                 End Sub

        exportMenu = New ContextMenuStrip : exportMenu.Renderer = New DarkRenderer()
        exportMenu.BackColor = Theme.BgPanel
        AddExport("Copy for MTG Arena import (clipboard)", "clipboard")
        AddExport("Copy card names only", "names")
        exportMenu.Items.Add(New ToolStripSeparator())
        AddExport("Save as text file...", "txt")
        AddExport("Save as CSV spreadsheet...", "csv")
        AddExport("Save as JSON...", "json")
        ' Opens the export menu directly below the button, at the button's bottom-left corner.
        AddHandler bExp.Click, Sub() exportMenu.Show(bExp, New Point(0, bExp.Height))

        pHeader.Controls.AddRange({lblName, lblSub, lblValid, acts})
        AddHandler pHeader.Paint, Sub(s, e)
                                      If cur Is Nothing Then Return
                                      Theme.HQ(e.Graphics)
                                      Dim cols As String = cur.GetColors()
                                      ' Pips are right-aligned at 24 px per character. For
                                      ' example, a 900 px header and the string "WU" start drawing
                                      ' at 900 - 24 - 48 = 828.
                                      Theme.DrawPips(e.Graphics, cols, pHeader.Width - 24 - cols.Length * 24, 18, 21)
                                  End Sub

        tabStrip = New FlowLayoutPanel
        tabStrip.Dock = DockStyle.Top : tabStrip.Height = 34 : tabStrip.BackColor = Theme.BgPanel
        tabStrip.Padding = New Padding(20, 4, 0, 0)
        For Each t In {"Visual", "List", "Statistics", "Sample hand", "Notes"}
            ' The per-iteration copy captured by the click handler, so each tab passes its own
            ' caption to SetMode.
            Dim tt = t
            Dim b = Theme.MakeTab(tt, If(tt = "Sample hand", 120, 96))
            AddHandler b.Click, Sub() SetMode(tt)
            tabButtons(tt) = b : tabStrip.Controls.Add(b)
        Next

        pContent = New Panel : pContent.Dock = DockStyle.Fill : pContent.BackColor = Theme.BgDark
        BuildBrowse() : BuildStats() : BuildHand() : BuildNotes()
        pContent.Controls.AddRange({pBrowse, pStats, pHand, pNotes})

        lblEmpty = Theme.MakeLabel("Select a deck on the left, or sync your decks from MTG Arena.", True, Theme.FontUI)
        lblEmpty.AutoSize = False : lblEmpty.Dock = DockStyle.Fill : lblEmpty.TextAlign = ContentAlignment.MiddleCenter

        ' Added in reverse docking order: the header docks first at the top, the tab strip below
        ' it, and the content fills the rest. The empty label covers everything when it is
        ' visible.
        pRight.Controls.Add(pContent)
        pRight.Controls.Add(tabStrip)
        pRight.Controls.Add(pHeader)
        pRight.Controls.Add(lblEmpty)
        Controls.Add(pRight)
        ' Keeps the empty-state label above the docked panels; ShowEmpty and BindDeck toggle
        ' visibility rather than z-order.
        pRight.BringToFront() : lblEmpty.BringToFront()

        SetMode("Visual")
    End Sub

    Private Sub AddExport(text As String, kind As String)
        Dim it = New ToolStripMenuItem(text)
        ' kind is passed through unchanged; the menu uses "clipboard", "names", "txt", "csv" and
        ' "json".
        AddHandler it.Click, Sub() If cur IsNot Nothing Then Actions.ExportDeck(cur, kind)
        exportMenu.Items.Add(it)
    End Sub

    ' ===== browse (grid + preview) =====
    Private Sub BuildBrowse()
        pBrowse = New Panel : pBrowse.Dock = DockStyle.Fill

        preview = New CardPreviewPanel
        ' Docked right and added to pBrowse after the centre panel, so it claims its 292 px before
        ' the centre fills the rest.
        preview.Dock = DockStyle.Right : preview.Width = 292

        pGridWrap = New Panel : pGridWrap.Dock = DockStyle.Fill
        grid = New CardGridControl
        grid.Dock = DockStyle.Fill : grid.ShowGroups = True
        grid.TileWidth = AppSettings.Current.TileWidth : grid.EmptyMessage = "This deck has no cards."

        Dim zoomBar As New Panel
        zoomBar.Dock = DockStyle.Bottom : zoomBar.Height = 34 : zoomBar.BackColor = Theme.BgPanel
        Dim zl = Theme.MakeLabel("Card size", True, Theme.FontSmall) : zl.Location = New Point(14, 9)
        zoom = New TrackBar
        zoom.Minimum = 90 : zoom.Maximum = 260 : zoom.TickStyle = TickStyle.None
        ' The saved width is clamped into the slider's 90-260 range, because a TrackBar rejects a
        ' Value outside Minimum..Maximum. For example, a stored 300 becomes 260.
        zoom.Value = Math.Max(90, Math.Min(260, AppSettings.Current.TileWidth)) : zoom.SetBounds(80, 3, 220, 28) : zoom.BackColor = Theme.BgPanel
        zoomBar.Controls.AddRange({zl, zoom})
        ' The grid and the in-memory setting follow every slider change; the settings file is
        ' written only on mouse-up.
        AddHandler zoom.ValueChanged, Sub()
                                          grid.TileWidth = zoom.Value
                                          AppSettings.Current.TileWidth = zoom.Value
                                      End Sub
        AddHandler zoom.MouseUp, Sub() AppSettings.Save()

        listView = New DeckListView : listView.Dock = DockStyle.Fill : listView.Visible = False

        pGridWrap.Controls.Add(grid)
        pGridWrap.Controls.Add(zoomBar)
        Dim center As New Panel : center.Dock = DockStyle.Fill
        ' The list view and the grid wrapper both fill the centre panel; SetMode makes exactly one
        ' of them visible.
        center.Controls.Add(listView) : center.Controls.Add(pGridWrap)

        pBrowse.Controls.Add(center)
        pBrowse.Controls.Add(preview)

        ' Hover, grid selection and list-row selection all drive the same preview panel.
        AddHandler grid.ItemHover, Sub(it) preview.ShowCard(it.Card)
        AddHandler grid.ItemSelected, Sub(it) preview.ShowCard(it.Card)
        AddHandler listView.RowSelected, Sub(r) preview.ShowCard(r.Card)
        AddHandler grid.ItemContext, Sub(it, pt) ShowCardMenu(it.Card, grid, pt)
    End Sub

    Private Sub ShowCardMenu(c As CardInfo, owner As Control, pt As Point)
        ' Right-clicking a tile with no card data shows no menu.
        If c Is Nothing Then Return
        Dim m As New ContextMenuStrip : m.Renderer = New DarkRenderer()
        Dim iCopy = New ToolStripMenuItem("Copy card name") : AddHandler iCopy.Click, Sub() Clipboard.SetText(c.Name)
        Dim iWeb = New ToolStripMenuItem("Open on Scryfall") : AddHandler iWeb.Click, Sub()
                                                                                          Try
                                                                                              ' The card's web address is opened through the
                                                                                              ' shell. Any failure to launch is silently ignored.
                                                                                              Process.Start(New ProcessStartInfo(c.ScryUri) With {.UseShellExecute = True})
                                                                                          Catch
                                                                                          End Try
                                                                                      End Sub
        m.Items.Add(iCopy) : m.Items.Add(iWeb)
        ' Disposed once closed, after any item's Click has run.
        AddHandler m.Closed, Sub() BeginInvoke(New MethodInvoker(AddressOf m.Dispose))
        m.Show(owner, pt)
    End Sub

    ' ===== statistics =====
    Private Sub BuildStats()
        pStats = New Panel : pStats.Dock = DockStyle.Fill : pStats.Visible = False
        ' Sized to hold the 800-pixel tiles and charts with a 20-pixel margin, so that their right
        ' and bottom anchors keep that margin when the panel takes the page's size.
        pStats.Size = New Size(840, 520)
        statTiles = New StatTiles : statTiles.SetBounds(20, 16, 800, 78) : statTiles.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        statFlow = New FlowLayoutPanel
        statFlow.SetBounds(20, 108, 800, 400) : statFlow.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        statFlow.AutoScroll = True : statFlow.BackColor = Theme.BgDark

        chCurve = NewChart("Mana curve (spells)")
        chColor = NewChart("Cards by color")
        chPips = NewChart("Mana symbols")
        chTypes = NewChart("Card types")
        chRarity = NewChart("Rarity (copies)")
        statFlow.Controls.AddRange({chCurve, chColor, chPips, chTypes, chRarity})

        pStats.Controls.AddRange({statTiles, statFlow})
    End Sub

    Private Function NewChart(title As String) As BarChart
        ' The right and bottom margins space the 330x200 charts as the flow panel wraps them.
        Dim c As New BarChart : c.Title = title : c.Size = New Size(330, 200) : c.Margin = New Padding(0, 0, 14, 14)
        Return c
    End Function

    ' ===== sample hand =====
    Private Sub BuildHand()
        pHand = New Panel : pHand.Dock = DockStyle.Fill : pHand.Visible = False
        Dim h As New Panel : h.Dock = DockStyle.Top : h.Height = 54 : h.BackColor = Theme.BgPanel
        Dim bNew = Theme.MakeButton("New hand", True, 110) : bNew.Location = New Point(16, 11)
        Dim bMul = Theme.MakeButton("Mulligan", False, 100) : bMul.Location = New Point(134, 11)
        Dim bDraw = Theme.MakeButton("Draw a card", False, 110) : bDraw.Location = New Point(242, 11)
        lblHand = Theme.MakeLabel("", True, Nothing) : lblHand.Location = New Point(372, 17)
        h.Controls.AddRange({bNew, bMul, bDraw, lblHand})

        handGrid = New CardGridControl
        handGrid.Dock = DockStyle.Fill : handGrid.ShowCounts = False : handGrid.TileWidth = 170
        handGrid.EmptyMessage = "Click 'New hand' to draw seven cards from this deck."
        pHand.Controls.Add(handGrid) : pHand.Controls.Add(h)

        AddHandler bNew.Click, Sub()
                                   ' A new hand resets the mulligan count and deals seven from a
                                   ' freshly shuffled library.
                                   mulls = 0
                                   DealHand()
                               End Sub
        AddHandler bMul.Click, Sub()
                                   ' A mulligan redeals a full seven cards. The extra card count
                                   ' shown afterwards comes from mulls, and the player removes
                                   ' those cards by double-clicking.
                                   mulls += 1
                                   DealHand()
                               End Sub
        AddHandler bDraw.Click, Sub()
                                    If libCards.Count > 0 Then
                                        ' Draws from the top (index 0) and does nothing once the
                                        ' library is empty.
                                        hand.Add(libCards(0)) : libCards.RemoveAt(0)
                                        ShowHand()
                                    End If
                                End Sub
        ' after mulliganing, double-click a drawn card to put it on the bottom
        AddHandler handGrid.ItemActivated, Sub(it)
                                               ' Allowed only while the hand holds more than 7 -
                                               ' mulls cards. With mulls = 1 and seven cards, 7 > 6
                                               ' lets one card go; at six the condition fails.
                                               ' Copies share one CardInfo reference, so Remove
                                               ' takes out one copy of that card.
                                               If mulls > 0 AndAlso hand.Count > 7 - mulls AndAlso it.Card IsNot Nothing Then
                                                   ' Appended to the library's end, so a bottomed card
                                                   ' is drawn last.
                                                   hand.Remove(it.Card) : libCards.Add(it.Card)
                                                   ShowHand()
                                               End If
                                           End Sub
    End Sub

    Private Sub BuildNotes()
        pNotes = New Panel : pNotes.Dock = DockStyle.Fill : pNotes.Visible = False : pNotes.Padding = New Padding(20)
        lblMeta = Theme.MakeLabel("", True, Nothing) : lblMeta.Dock = DockStyle.Top : lblMeta.AutoSize = False : lblMeta.Height = 30
        txtNotes = New TextBox
        txtNotes.Multiline = True : txtNotes.ScrollBars = ScrollBars.Vertical : txtNotes.Dock = DockStyle.Fill
        Theme.StyleInput(txtNotes) : txtNotes.Font = New Font("Segoe UI", 10.5!)
        pNotes.Controls.Add(txtNotes) : pNotes.Controls.Add(lblMeta)
        ' Notes are saved when the box loses focus. BindDeck, SetMode and OnPageHidden also
        ' commit, so a tab or deck change does not lose typed text.
        AddHandler txtNotes.Leave, Sub() CommitNotes()
    End Sub

    ' ===== deck operations =====
    Public Sub SelectDeck(d As Deck)
        ' Filters are reset under the guard so their change events do not refresh. Index 0 is
        ' always "All formats", so every stored deck is listed by the refresh that follows.
        updating = True : txtSearch.Text = "" : cmbFormat.SelectedIndex = 0 : updating = False
        RefreshList()
        If d Is Nothing Then Return
        For i = 0 To lstDecks.Items.Count - 1
            ' Matched by reference because the list holds the store's own Deck objects. Setting
            ' SelectedIndex fires the list handler, which binds the deck.
            If ReferenceEquals(lstDecks.Items(i), d) Then lstDecks.SelectedIndex = i : Exit For
        Next
    End Sub

    Public Sub RefreshList()
        If updating Then Return
        updating = True
        Dim prevSel As Deck
        Try
            Dim fmt = cmbFormat.Text
            ' The format choices are rebuilt from the decks present each time, so formats appear
            ' and disappear as decks change.
            Dim formats = DeckStore.Decks.Select(Function(d) d.Format).Distinct().OrderBy(Function(x) x).ToList()
            cmbFormat.Items.Clear() : cmbFormat.Items.Add("All formats")
            For Each f In formats
                cmbFormat.Items.Add(f)
            Next
            ' Restores the earlier choice by text. If no deck still uses that format, it falls
            ' back to index 0, "All formats".
            Dim idx = cmbFormat.Items.IndexOf(fmt)
            cmbFormat.SelectedIndex = If(idx >= 0, idx, 0)

            ' A trimmed, lower-cased query matched as a substring of the name or tags; an empty
            ' query matches every deck.
            Dim q = txtSearch.Text.Trim().ToLowerInvariant()
            Dim fm = cmbFormat.Text
            Dim items As IEnumerable(Of Deck) = DeckStore.Decks.Where(Function(d) (q = "" OrElse d.Name.ToLowerInvariant().Contains(q) OrElse d.Tags.ToLowerInvariant().Contains(q)) _
                                       AndAlso (fm = "All formats" OrElse d.Format = fm))
            ' Indices follow the order of the sort combo items. Case Else covers "Name" and also
            ' -1 when nothing is selected, and sorts names ordinal case-insensitively.
            Select Case cmbSort.SelectedIndex
                Case 1 : items = items.OrderByDescending(Function(d) d.Modified)
                Case 2 : items = items.OrderByDescending(Function(d) d.MainCount)
                Case 3 : items = items.OrderBy(Function(d) d.Format).ThenBy(Function(d) d.Name)
                ' Descending on the Boolean puts True first, so favourites lead and each group is
                ' ordered by name.
                Case 4 : items = items.OrderByDescending(Function(d) d.Favorite).ThenBy(Function(d) d.Name)
                Case Else : items = items.OrderBy(Function(d) d.Name, StringComparer.OrdinalIgnoreCase)
            End Select

            ' Captured before clearing so the same deck stays selected when it survives the new
            ' filter; otherwise the first row is selected.
            prevSel = cur
            lstDecks.BeginUpdate() : lstDecks.Items.Clear()
            For Each d In items : lstDecks.Items.Add(d) : Next
            If prevSel IsNot Nothing AndAlso lstDecks.Items.Contains(prevSel) Then
                lstDecks.SelectedItem = prevSel
            ElseIf lstDecks.Items.Count > 0 Then
                lstDecks.SelectedIndex = 0
            End If
            lstDecks.EndUpdate()
        Finally
            ' Always cleared, even when an exception occurs, so later events are not blocked for
            ' good.
            updating = False
        End Try

        ' The list's selection events were ignored while updating was set, so the result is
        ' applied here. A different deck is rebound; the same deck just has its views rebuilt with
        ' fresh data.
        Dim sel = TryCast(lstDecks.SelectedItem, Deck)
        If Not ReferenceEquals(sel, cur) Then BindDeck(sel) Else RebuildViews()
    End Sub

    Private Function SelectedGridEntry() As DeckEntry
        ' Returns the DeckEntry behind the selected tile, or Nothing when no tile is selected or
        ' its Tag is not a DeckRow.
        Dim it = grid.SelectedItem() : If it Is Nothing Then Return Nothing
        Dim rw = TryCast(it.Tag, DeckRow)
        Return If(rw Is Nothing, Nothing, rw.Entry)
    End Function

    Private Sub BindDeck(d As Deck)
        ' Must run before cur changes so that pending note edits are saved to the outgoing deck,
        ' not the new one.
        CommitNotes()
        cur = d
        If d Is Nothing Then ShowEmpty() : Return
        lblEmpty.Visible = False : pHeader.Visible = True : tabStrip.Visible = True : pContent.Visible = True
        ' Asks the card service to fetch this deck's card data; each CardLoaded event then
        ' triggers a debounced rebuild.
        CardService.Instance.QueueDeck(d)
        txtNotes.Text = d.Notes
        ' Sample-hand state belongs to the previous deck and is discarded; SetMode deals again
        ' when the tab is next entered with an empty hand.
        hand.Clear() : libCards.Clear() : mulls = 0 : handGrid.SetItems(New List(Of GridItem)) : lblHand.Text = ""
        RebuildViews()
    End Sub

    Private Sub ShowEmpty()
        lblEmpty.Visible = True : pHeader.Visible = False : tabStrip.Visible = False : pContent.Visible = False
    End Sub

    Private Sub RebuildViews()
        If cur Is Nothing Then ShowEmpty() : Return
        ' Grid items are recreated on every rebuild, so the selection is carried over by DeckEntry
        ' reference rather than by index.
        Dim keepEntry = SelectedGridEntry()

        Dim rows = DeckView.BuildRows(cur, True)
        Dim items As New List(Of GridItem)
        For Each r In rows
            items.Add(New GridItem With {.Card = r.Card, .ArenaId = r.Entry.ArenaId, .Name = r.DisplayName,
                        .Count = r.Entry.Qty, .Group = r.Group, .Board = r.Board, .Tag = r})
        Next
        grid.SetItems(items)
        If keepEntry IsNot Nothing Then
            For i = 0 To items.Count - 1
                ' Every item built above has a DeckRow in Tag, so the cast cannot fail here.
                If ReferenceEquals(CType(items(i).Tag, DeckRow).Entry, keepEntry) Then grid.SelectedIndex = i : Exit For
            Next
        End If

        listView.SetRows(rows, Nothing)
        UpdateHeader()
        ' Only the visible statistics or notes view is recomputed; SetMode refreshes the other one
        ' when its tab is opened.
        If mode = "Statistics" Then UpdateStats()
        If mode = "Notes" Then UpdateMeta()
    End Sub

    Private Sub UpdateHeader()
        If cur Is Nothing Then Return
        lblName.Text = cur.Name
        Dim sb As New StringBuilder()
        sb.Append(cur.Format).Append("   -   ").Append(cur.MainCount).Append(" main")
        If cur.SideCount > 0 Then sb.Append(" + ").Append(cur.SideCount).Append(" sideboard")
        If cur.Command.Count > 0 Then sb.Append("   -   Commander")
        If cur.Tags <> "" Then sb.Append("   -   ").Append(cur.Tags)
        lblSub.Text = sb.ToString()

        Dim v = DeckRules.Validate(cur)
        If v.IsValid Then
            lblValid.ForeColor = Theme.Good
            ' Only the first validation note is shown, in brackets; an invalid deck shows the
            ' error count and its first error.
            lblValid.Text = "Deck looks legal for " & cur.Format & If(v.Notes.Count > 0, "  (" & v.Notes(0) & ")", "")
        Else
            lblValid.ForeColor = Theme.Warn
            lblValid.Text = v.Errors.Count & " issue(s): " & v.Errors(0)
        End If
        btnFav.Text = If(cur.Favorite, "Unfavorite", "Favorite")
        ' Forces a repaint so the colour pips drawn by the header's Paint handler match the
        ' current deck.
        pHeader.Invalidate()
    End Sub

    Private Sub UpdateMeta()
        If cur Is Nothing Then Return
        lblMeta.Text = "Source: " & cur.Source & "     Created: " & cur.Created.ToString("g") & "     Modified: " & cur.Modified.ToString("g")
    End Sub

    Private Sub CommitNotes()
        If cur Is Nothing OrElse txtNotes Is Nothing Then Return
        ' Saves only when the text differs, and stamps Modified only then. The guard makes
        ' store-change handlers skip the list reload triggered by this page's own save.
        If cur.Notes <> txtNotes.Text Then
            cur.Notes = txtNotes.Text : cur.Modified = DateTime.Now
            updating = True
            Try
                DeckStore.Save()
            Finally
                updating = False
            End Try
        End If
    End Sub

    Private Sub SetMode(m As String)
        CommitNotes()
        mode = m
        For Each kv In tabButtons : Theme.SetTabActive(kv.Value, kv.Key = m) : Next
        ' Visual and List share the browse panel; inside it, the grid wrapper and the list view
        ' are switched on and off.
        pBrowse.Visible = (m = "Visual" OrElse m = "List")
        pGridWrap.Visible = (m = "Visual")
        listView.Visible = (m = "List")
        pStats.Visible = (m = "Statistics")
        pHand.Visible = (m = "Sample hand")
        pNotes.Visible = (m = "Notes")
        If m = "Statistics" Then UpdateStats()
        If m = "Notes" Then UpdateMeta()
        ' The first time the Sample hand tab is opened for a deck, a hand is dealt automatically;
        ' after that, the existing hand is kept.
        If m = "Sample hand" AndAlso hand.Count = 0 AndAlso cur IsNot Nothing Then mulls = 0 : DealHand()
    End Sub

    Public Sub OnPageHidden()
        CommitNotes()
    End Sub

    Private Sub UpdateStats()
        If cur Is Nothing Then Return
        Dim s = DeckStats.Compute(cur)

        statTiles.Tiles.Clear()
        ' Tiles are cleared and re-added in a fixed order on every call.
        statTiles.Add("Main deck", s.Total.ToString(), Nothing)
        statTiles.Add("Lands / spells", s.Lands & " / " & s.Nonlands, Theme.Good)
        statTiles.Add("Avg mana value", s.AvgCmc.ToString("0.00"), Color.FromArgb(110, 160, 255))
        ' Formatted to two decimals; for example, 12.5 is shown as "$12.50".
        statTiles.Add("Est. price (paper)", "$" & s.PriceUsd.ToString("0.00"), Color.FromArgb(200, 130, 240))
        statTiles.Add("Wildcards C/U/R/M", s.Wild("common") & "/" & s.Wild("uncommon") & "/" & s.Wild("rare") & "/" & s.Wild("mythic"), Theme.GoldBright)
        statTiles.Invalidate()

        Dim labels As New List(Of String), vals As New List(Of Double), cols As New List(Of Color)
        ' Eight mana-value buckets, 0 to 7, with the last labelled "7+". s.Curve is read at
        ' indices 0..7.
        For i = 0 To 7
            labels.Add(If(i = 7, "7+", i.ToString())) : vals.Add(s.Curve(i)) : cols.Add(Theme.Gold)
        Next
        chCurve.SetData(labels, vals, cols)

        Dim cks = {"W", "U", "B", "R", "G", "C"}
        chColor.SetData(cks, cks.Select(Function(l) CDbl(s.CountOf(s.CardsByColor, l))), cks.Select(Function(l) Theme.ManaColor(l)))
        ' Take(5) drops "C", so the mana-symbol chart shows only the five coloured symbols.
        chPips.SetData(cks.Take(5), cks.Take(5).Select(Function(l) CDbl(s.CountOf(s.Pips, l))), cks.Take(5).Select(Function(l) Theme.ManaColor(l)))

        ' Only types with a nonzero count are charted, in DeckView.TypeOrder order.
        Dim present = DeckView.TypeOrder.Where(Function(t) s.CountOf(s.Types, t) > 0).ToList()
        ' Labels longer than six characters are cut to five plus a dot. For example, "Creature"
        ' becomes "Creat." and "Instant" becomes "Insta.", while "Land" is unchanged.
        chTypes.SetData(present.Select(Function(t) If(t.Length > 6, t.Substring(0, 5) & ".", t)), present.Select(Function(t) CDbl(s.CountOf(s.Types, t))), present.Select(Function(t) Theme.Gold))

        Dim rar = {"common", "uncommon", "rare", "mythic"}
        ' The display labels are paired by position with the lower-case rarity keys used for
        ' counts and colours.
        chRarity.SetData({"Common", "Uncommon", "Rare", "Mythic"}, rar.Select(Function(r) CDbl(s.CountOf(s.RarityCopies, r))), rar.Select(Function(r) Theme.RarityColor(r)))
    End Sub

    Private Sub DealHand()
        If cur Is Nothing Then Return
        libCards.Clear()
        For Each e In cur.Main
            ' Only cards whose data is already cached enter the library; uncached entries are left
            ' out of the shuffle.
            Dim c = CardService.Instance.TryGetCached(e.ArenaId)
            If c Is Nothing Then Continue For
            ' Each copy adds the same CardInfo reference, so a four-of appears four times as one
            ' shared object.
            For i = 1 To e.Qty : libCards.Add(c) : Next
        Next
        ' If no card data is cached yet, the hand is cleared and a retry message is shown instead
        ' of an empty deal.
        If libCards.Count = 0 Then lblHand.Text = "Card data is still loading - try again in a moment." : handGrid.SetItems(New List(Of GridItem)) : Return
        ' Fisher-Yates shuffle: Next(i + 1) picks j in 0..i and swaps it with i. For example, with
        ' 60 cards the first swap picks from 0..59.
        For i = libCards.Count - 1 To 1 Step -1
            Dim j = rnd.Next(i + 1)
            Dim tmp = libCards(i) : libCards(i) = libCards(j) : libCards(j) = tmp
        Next
        hand.Clear()
        ' Decks with fewer than seven known cards deal all of them.
        Dim n = Math.Min(7, libCards.Count)
        For i = 1 To n
            hand.Add(libCards(0)) : libCards.RemoveAt(0)
        Next
        ShowHand()
    End Sub

    Private Sub ShowHand()
        Dim its As New List(Of GridItem)
        For Each c In hand
            its.Add(New GridItem With {.Card = c, .ArenaId = c.ArenaId, .Name = c.Name, .Count = 1})
        Next
        handGrid.SetItems(its)
        Dim lands = hand.Where(Function(c) c.IsLand).Count()
        Dim txt = "Hand: " & hand.Count & "   Lands: " & lands & "   Spells: " & (hand.Count - lands) & "   Library: " & libCards.Count
        ' The number to bottom is hand size minus 7 - mulls. For example, two mulligans with seven
        ' cards in hand prompt the player to bottom 2.
        If mulls > 0 Then txt &= "   Mulligans: " & mulls & If(hand.Count > 7 - mulls, "   - double-click " & (hand.Count - (7 - mulls)) & " card(s) to bottom them", "")
        lblHand.Text = txt
    End Sub
End Class
