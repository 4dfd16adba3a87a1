''' <summary>
''' The deck builder: search panel and results on the left, the open deck - list,
''' stats, validation and builder actions - docked on the right.
''' </summary>
Public Class BuilderPage
    Inherits UserControl

    ''' <summary>
    ''' original is the deck object the builder was opened on, and work is the Clone(True) copy that
    ''' every edit changes. Only SaveDeck copies work back into original, which is why Revert can
    ''' rebuild work from original.
    ''' </summary>
    Private original As Deck
    Private work As Deck
    ''' <summary>
    ''' MarkDirty sets dirty; LoadWork, SaveDeck and the No answer in ConfirmLeave clear it. It
    ''' drives the Save/Revert buttons, the warning title and the leave prompt.
    ''' </summary>
    Private dirty As Boolean
    ''' <summary>
    ''' LoadWork and SetCommander raise loadingUi while they write txtName and cmbFormat from code,
    ''' so the TextChanged and SelectedIndexChanged handlers ignore those writes instead of marking
    ''' the deck dirty.
    ''' </summary>
    Private loadingUi As Boolean

    ' --- search ---
    Private txtQuery As TextBox
    Private cmbType As ComboBox
    Private cmbRarity As ComboBox
    Private cmbCmc As ComboBox
    Private cmbMatch As ComboBox
    Private cmbLegal As ComboBox
    Private txtSet As TextBox
    ''' <summary>
    ''' Filled by ColorToggle under the letters W, U, B, R, G and C. BuildQuery indexes it by those
    ''' letters directly, so all six toggles must exist before any search runs.
    ''' </summary>
    Private colorBtns As New Dictionary(Of String, CheckBox)
    Private resultsGrid As CardGridControl
    Private preview As CardPreviewPanel
    Private lblResults As Label
    Private btnMore As Button
    ''' <summary>
    ''' Collects every card fetched across "Load more" pages; only a search started with reset
    ''' clears it.
    ''' </summary>
    Private results As New List(Of CardInfo)
    ''' <summary>
    ''' The results page is 1-based. "Load more" increments it before calling DoSearch(False).
    ''' </summary>
    Private page As Integer = 1
    ''' <summary>
    ''' Incremented by every DoSearch. OnSearchDone drops any reply whose token no longer matches,
    ''' so a slow earlier search cannot overwrite newer results.
    ''' </summary>
    Private searchToken As Integer
    Private lastHasMore As Boolean

    ' --- deck ---
    Private pOverlay As Panel
    Private lblTitle As Label
    Private txtName As TextBox
    Private cmbFormat As ComboBox
    Private lblCounts As Label
    Private lblValid As Label
    Private deckList As DeckListView
    Private curve As BarChart
    Private btnSave As Button
    Private btnRevert As Button
    ''' <summary>
    ''' Maps a basic land name to its resolved card, so repeated land adds skip the background
    ''' lookup.
    ''' </summary>
    Private basicCache As New Dictionary(Of String, CardInfo)
    ' --- deck panel (overlay layering) ---
    Private landMenu As ContextMenuStrip
    Private pDeckTop As Panel
    Private pDeckBtn As FlowLayoutPanel

    Public Sub New()
        BackColor = Theme.BgDark

        ' The Fill panel is added before the right-docked one because WinForms lays out docked
        ' controls from the end of the collection backwards. The deck panel therefore claims its
        ' 420 pixels first and the search side fills the rest.
        Dim pLeft As New Panel() With {.Dock = DockStyle.Fill}
        BuildLeft(pLeft)

        Dim pDeck As New Panel() With {.Dock = DockStyle.Right, .Width = 420, .BackColor = Theme.BgPanel}
        BuildDeck(pDeck)

        Controls.Add(pLeft)
        Controls.Add(pDeck)

        ' Passes Nothing so RefreshDeck keeps the current selection. The refresh is skipped when
        ' no deck is open or the page is hidden, and it goes through Theme.UI like the other
        ' background callbacks.
        AddHandler CardService.Instance.CardLoaded, Sub(id As Integer)
                                                        Theme.UI(Me, Sub()
                                                                         If work IsNot Nothing AndAlso Visible Then RefreshDeck(Nothing)
                                                                     End Sub)
                                                    End Sub
        ' The page starts with the overlay showing; LoadWork is the only place it switches to the
        ' deck view.
        SetOpenState(False)
    End Sub

#Region "search panel"
    ''' <summary>
    ''' Builds a button-style checkbox for one colour letter and registers it in colorBtns.
    ''' BuildQuery reads its Checked state, and a repeated letter would replace the earlier toggle
    ''' in the dictionary.
    ''' </summary>
    Private Function ColorToggle(letter As String) As CheckBox
        Dim b As New CheckBox() With {
            .Appearance = Appearance.Button,
            .FlatStyle = FlatStyle.Flat,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Text = letter,
            .Size = New Size(34, 28),
            .Margin = New Padding(0, 0, 4, 0),
            .Font = Theme.FontBold,
            .Cursor = Cursors.Hand
        }
        b.FlatAppearance.BorderColor = Theme.BorderCol
        b.FlatAppearance.CheckedBackColor = Theme.ManaColor(letter)
        b.BackColor = Theme.BgRaised
        b.ForeColor = Theme.TextMain
        AddHandler b.CheckedChanged, Sub(o, e)
                                         ' BackColor and ForeColor are set by hand on each change,
                                         ' so the look follows Checked both when the user clicks
                                         ' and when Clear unchecks it.
                                         b.BackColor = If(b.Checked, Theme.ManaColor(letter), Theme.BgRaised)
                                         ' dark text on the light mana colours; light text on the dark ones
                                         b.ForeColor = If(b.Checked AndAlso (letter = "W" OrElse letter = "C"), Color.FromArgb(30, 30, 34),
                                             If(b.Checked, Color.White, Theme.TextMain))
                                     End Sub
        colorBtns(letter) = b
        Return b
    End Function

    Private Sub BuildLeft(pLeft As Panel)
        ' --- controls, top down: keyword line, then color/colourless line ---
        Dim pSearch As New Panel() With {.Dock = DockStyle.Top, .Height = 90, .BackColor = Theme.BgPanel}
        Dim row1 As New FlowLayoutPanel() With {.BackColor = Color.Transparent, .WrapContents = False}
        ' The two rows sit at fixed positions inside the 90-pixel search panel: 8 to 44 and 48 to
        ' 84.
        row1.SetBounds(10, 8, 900, 36)
        txtQuery = New TextBox() With {.Width = 260, .Margin = New Padding(0, 3, 8, 0)}
        Theme.StyleInput(txtQuery)
        Theme.SetCue(txtQuery, "Card name or Scryfall syntax (o:draw t:elf)")
        Dim btnSearch = Theme.MakeButton("Search", True, 84)
        cmbType = Theme.MakeCombo(New String() {"Any type", "Creature", "Instant", "Sorcery", "Artifact", "Enchantment", "Planeswalker", "Land", "Battle"}, 120)
        cmbRarity = Theme.MakeCombo(New String() {"Any rarity", "Common", "Uncommon", "Rare", "Mythic"}, 108)
        cmbCmc = Theme.MakeCombo(New String() {"Any cost", "0", "1", "2", "3", "4", "5", "6", "7+"}, 90)
        For Each c As ComboBox In {cmbType, cmbRarity, cmbCmc}
            c.Margin = New Padding(0, 4, 8, 0)
        Next
        row1.Controls.AddRange(New Control() {txtQuery, btnSearch, cmbType, cmbRarity, cmbCmc})

        Dim row2 As New FlowLayoutPanel() With {.BackColor = Color.Transparent, .WrapContents = False}
        row2.SetBounds(10, 48, 900, 36)
        ' C is the colourless toggle. BuildQuery keeps it out of the colour letters and treats it
        ' separately.
        For Each l In {"W", "U", "B", "R", "G", "C"}
            row2.Controls.Add(ColorToggle(l))
        Next
        cmbMatch = Theme.MakeCombo(New String() {"Contains any", "Contains all", "Exactly"}, 118)
        cmbLegal = Theme.MakeCombo(New String() {"Any format", "Standard", "Historic", "Explorer", "Timeless", "Alchemy", "Brawl", "Historic Brawl"}, 120)
        txtSet = New TextBox() With {.Width = 62, .Margin = New Padding(0, 3, 8, 0)}
        Theme.StyleInput(txtSet)
        Theme.SetCue(txtSet, "Set")
        Dim btnClear = Theme.MakeButton("Clear", False, 70)
        cmbMatch.Margin = New Padding(8, 4, 8, 0)
        cmbLegal.Margin = New Padding(0, 4, 8, 0)
        row2.Controls.AddRange(New Control() {cmbMatch, cmbLegal, txtSet, btnClear})
        pSearch.Controls.AddRange(New Control() {row1, row2})

        ' --- status line at the bottom ---
        Dim pStatus As New Panel() With {.Dock = DockStyle.Bottom, .Height = 40, .BackColor = Theme.BgPanel}
        lblResults = Theme.MakeLabel("Search for cards above. Double-click a card to add it to your deck, right-click for more.",
                               True, Nothing)
        lblResults.Location = New Point(12, 11)
        btnMore = Theme.MakeButton("Load more", False, 110)
        btnMore.Dock = DockStyle.Right
        btnMore.Visible = False
        pStatus.Controls.AddRange(New Control() {lblResults, btnMore})

        ' --- the image + grid. The grid fills the space, the preview image sits on the right ---
        preview = New CardPreviewPanel() With {.Dock = DockStyle.Right, .Width = 270}
        resultsGrid = New CardGridControl() With {.Dock = DockStyle.Fill, .TileWidth = 150, .EmptyMessage = "No results yet - try a search, e.g.  t:creature c:g cmc<=3"}
        ' The grid is added first and the search bar last, so the search bar and status line take
        ' the full width. The preview then takes the right edge of what remains, and the grid
        ' fills the middle.
        pLeft.Controls.Add(resultsGrid)
        pLeft.Controls.Add(preview)
        pLeft.Controls.Add(pStatus)
        pLeft.Controls.Add(pSearch)

        ' --- wire ---
        AddHandler btnSearch.Click, Sub(s, e) DoSearch(True)
        ' Bumps the page before searching, and passes False so the new page is appended to the
        ' results already shown.
        AddHandler btnMore.Click, Sub(s, e)
                                      page += 1
                                      DoSearch(False)
                                  End Sub
        AddHandler txtQuery.KeyDown, Sub(s, e)
                                         If e.KeyCode = Keys.Enter Then
                                             ' Marking the key as handled stops the Enter from
                                             ' reaching the text box as input. The same applies to
                                             ' the set box below.
                                             e.SuppressKeyPress = True
                                             DoSearch(True)
                                         End If
                                     End Sub
        AddHandler txtSet.KeyDown, Sub(s, e)
                                       If e.KeyCode = Keys.Enter Then
                                           e.SuppressKeyPress = True
                                           DoSearch(True)
                                       End If
                                   End Sub
        ' Resets every filter to its "Any" entry and unchecks the colours, but does not run a new
        ' search.
        AddHandler btnClear.Click, Sub(s, e)
                                       txtQuery.Text = ""
                                       txtSet.Text = ""
                                       cmbType.SelectedIndex = 0
                                       cmbRarity.SelectedIndex = 0
                                       cmbCmc.SelectedIndex = 0
                                       cmbMatch.SelectedIndex = 0
                                       cmbLegal.SelectedIndex = 0
                                       For Each cb In colorBtns.Values
                                           cb.Checked = False
                                       Next
                                   End Sub

        AddHandler resultsGrid.ItemSelected, Sub(it) preview.ShowCard(it.Card)
        AddHandler resultsGrid.ItemHover, Sub(it) preview.ShowCard(it.Card)
        ' A double-click adds one copy to Main. AddCard itself tells the user to open a deck when
        ' none is open.
        AddHandler resultsGrid.ItemActivated, Sub(it)
                                                  If it.Card IsNot Nothing Then AddCard(it.Card, 1, "Main")
                                              End Sub
        AddHandler resultsGrid.ItemContext, Sub(it, pt) ShowResultMenu(it.Card, pt)
    End Sub
#End Region

#Region "deck panel"
    Private Sub BuildDeck(pDeck As Panel)
        ' --- the deck itself is always on screen; it never switches away ---
        pDeckTop = New Panel() With {.Dock = DockStyle.Top, .Height = 152, .BackColor = Theme.BgPanel}
        lblTitle = Theme.MakeLabel("DECK", True, Theme.FontSmallBold)
        lblTitle.Location = New Point(14, 10)
        txtName = New TextBox()
        ' The 392-pixel width plus a 14-pixel margin on each side fills the 420-pixel deck panel
        ' exactly.
        txtName.SetBounds(14, 30, 392, 28)
        Theme.StyleInput(txtName)
        txtName.Font = New Font("Segoe UI Semibold", 12)
        ' Lists DeckRules.Formats. LoadWork adds any deck format missing from this list so that
        ' selecting it works.
        cmbFormat = Theme.MakeCombo(DeckRules.Formats, 150)
        cmbFormat.Location = New Point(14, 66)
        lblCounts = Theme.MakeLabel("", False, Theme.FontBold)
        lblCounts.Location = New Point(176, 70)
        lblValid = Theme.MakeLabel("", False, Theme.FontSmall)
        lblValid.AutoSize = False
        lblValid.SetBounds(14, 98, 392, 50)
        pDeckTop.Controls.AddRange(New Control() {lblTitle, txtName, cmbFormat, lblCounts, lblValid})

        ' Ten buttons at a 6-pixel margin wrap into three rows within the 120-pixel height.
        pDeckBtn = New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 120, .BackColor = Theme.BgPanel}
        pDeckBtn.Padding = New Padding(14, 4, 0, 0)
        btnSave = Theme.MakeButton("Save deck", True, 96)
        btnRevert = Theme.MakeButton("Revert", False, 80)
        Dim btnPlus = Theme.MakeButton("+1", False, 44)
        Dim btnMinus = Theme.MakeButton("-1", False, 44)
        Dim btnMove = Theme.MakeButton("Main/Side", False, 90)
        Dim btnLands = Theme.MakeButton("Lands  v", False, 90)
        Dim btnClear = Theme.MakeButton("Clear", False, 66)
        Dim btnCopy = Theme.MakeButton("Copy for MTGA", False, 120)
        Dim btnPaste = Theme.MakeButton("Paste import", False, 110)
        Dim btnLibrary = Theme.MakeButton("Library", False, 84)
        For Each b In {btnSave, btnRevert, btnPlus, btnMinus, btnMove, btnLands, btnClear, btnCopy, btnPaste, btnLibrary}
            b.Margin = New Padding(0, 0, 6, 6)
        Next
        pDeckBtn.Controls.AddRange(New Control() {btnSave, btnRevert, btnPlus, btnMinus, btnMove, btnLands, btnClear, btnCopy, btnPaste, btnLibrary})

        curve = New BarChart() With {.Title = "Mana curve", .Dock = DockStyle.Bottom, .Height = 150}
        deckList = New DeckListView() With {.Dock = DockStyle.Fill}

        ' --- the centred 'nothing open yet' pane rides on top of the deck until a deck is shown ---
        BuildOverlay(pDeck)
        ' Fill is added first and the top panels last, so pDeckTop docks above pDeckBtn and the
        ' list fills the space left between them and the curve.
        pDeck.Controls.Add(deckList)
        pDeck.Controls.Add(curve)
        pDeck.Controls.Add(pDeckBtn)
        pDeck.Controls.Add(pDeckTop)
        pDeck.Controls.Add(pOverlay)
        ' The overlay also fills the panel. SetOpenState never shows it together with the deck
        ' controls, and BringToFront keeps it on top while it is visible.
        pOverlay.BringToFront()

        ' --- one-click basic-land menu, built once ---
        landMenu = New ContextMenuStrip() With {.Renderer = New DarkRenderer()}
        For Each nm In {"Plains", "Island", "Swamp", "Mountain", "Forest"}
            ' Each menu handler captures its own copy of the land name.
            Dim one = nm
            Dim addOne As New ToolStripMenuItem("Add " & one)
            AddHandler addOne.Click, Sub(s, e) AddByName(one, 1)
            landMenu.Items.Add(addOne)
            Dim addFive As New ToolStripMenuItem("Add 5 " & one)
            AddHandler addFive.Click, Sub(s, e) AddByName(one, 5)
            landMenu.Items.Add(addFive)
            landMenu.Items.Add(New ToolStripSeparator())
        Next
        ' Every land group ends with a separator, so removing the last item leaves separators only
        ' between groups.
        landMenu.Items.RemoveAt(landMenu.Items.Count - 1) ' drop the trailing separator

        ' --- actions ---
        AddHandler btnLands.Click, Sub(s, e) landMenu.Show(btnLands, New Point(0, btnLands.Height))
        AddHandler btnSave.Click, Sub(s, e) SaveDeck()
        AddHandler btnRevert.Click, Sub(s, e) RevertDeck()
        AddHandler btnPlus.Click, Sub(s, e) ChangeSelected(+1)
        AddHandler btnMinus.Click, Sub(s, e) ChangeSelected(-1)
        AddHandler btnMove.Click, Sub(s, e) MoveSelected()
        AddHandler btnClear.Click, Sub(s, e) ClearDeck()
        AddHandler btnCopy.Click, Sub(s, e)
                                      If work IsNot Nothing Then Actions.ExportDeck(work, "clipboard")
                                  End Sub
        AddHandler btnPaste.Click, Sub(s, e) Actions.ImportFromClipboard()
        AddHandler btnLibrary.Click, Sub(s, e)
                                         ' Prompts about unsaved edits before handing over to the
                                         ' library, passing the stored deck, which is Nothing when
                                         ' no deck was opened.
                                         If ConfirmLeave() Then MainForm.Current.ShowLibrary(original)
                                     End Sub

        ' --- deck identity edits ---
        AddHandler txtName.TextChanged, Sub(s, e)
                                            ' A name edit only marks the deck dirty, because the
                                            ' rows do not depend on it. A format change refreshes
                                            ' everything, since validation and legality depend on
                                            ' the format.
                                            If loadingUi OrElse work Is Nothing Then Return
                                            work.Name = txtName.Text
                                            MarkDirty(False)
                                        End Sub
        AddHandler cmbFormat.SelectedIndexChanged, Sub(s, e)
                                                       If loadingUi OrElse work Is Nothing Then Return
                                                       ' The combo text is stored through
                                                       ' DeckRules.NormalizeFormat, the same step SaveDeck
                                                       ' applies.
                                                       work.Format = DeckRules.NormalizeFormat(cmbFormat.Text)
                                                       MarkDirty(True)
                                                   End Sub

        AddHandler deckList.RowSelected, Sub(r) preview.ShowCard(r.Card)
        ' Activating a row adds a copy, just as "+1" does.
        AddHandler deckList.RowActivated, Sub(r) ChangeSelected(+1)
        AddHandler deckList.KeyDown, Sub(s, e)
                                         Select Case e.KeyCode
                                             ' The plus and minus keys change the selected row by
                                             ' one copy, and Delete removes the whole entry.
                                             Case Keys.Add, Keys.Oemplus : ChangeSelected(+1) : e.Handled = True
                                             Case Keys.Subtract, Keys.OemMinus : ChangeSelected(-1) : e.Handled = True
                                             Case Keys.Delete : RemoveSelected() : e.Handled = True
                                         End Select
                                     End Sub

        Dim rowMenu As New ContextMenuStrip() With {.Renderer = New DarkRenderer()}
        AddMenu(rowMenu, "Add a copy (+1)", Sub() ChangeSelected(+1))
        AddMenu(rowMenu, "Remove a copy (-1)", Sub() ChangeSelected(-1))
        AddMenu(rowMenu, "Remove all copies", Sub() RemoveSelected())
        rowMenu.Items.Add(New ToolStripSeparator())
        AddMenu(rowMenu, "Move one copy Main <-> Sideboard", Sub() MoveSelected())
        AddMenu(rowMenu, "Set as commander",
                Sub()
                    ' The row menu acts on whichever row is selected when the menu item is
                    ' clicked.
                    Dim r = deckList.SelectedRow()
                    If r IsNot Nothing AndAlso r.Card IsNot Nothing Then SetCommander(r.Card)
                End Sub)
        deckList.ContextMenuStrip = rowMenu
    End Sub

    ''' <summary>
    ''' Wraps a parameterless action as the Click handler of a new menu item and appends the item to
    ''' the menu.
    ''' </summary>
    Private Sub AddMenu(m As ContextMenuStrip, text As String, act As Action)
        Dim item As New ToolStripMenuItem(text)
        AddHandler item.Click, Sub(s, e) act()
        m.Items.Add(item)
    End Sub

    ' --- the centred, outlined "no deck open" pane that overlays the builder area ---
    Private Sub BuildOverlay(pDeck As Panel)
        ' All overlay contents use fixed positions. Its buttons lead either to a new deck or to
        ' the library with no deck to select.
        pOverlay = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Theme.BgPanel}

        Dim ovTitle = Theme.MakeLabel("No deck is open", False, Theme.FontTitle)
        ovTitle.Location = New Point(30, 140)
        Dim ovBody = Theme.MakeLabel("Create a new deck, or pick one from your library to edit.", True, Nothing)
        ovBody.Location = New Point(32, 184)
        Dim btnNew = Theme.MakeButton("New deck", True, 120)
        btnNew.Location = New Point(32, 224)
        Dim btnLib = Theme.MakeButton("Open library", False, 120)
        btnLib.Location = New Point(164, 224)
        AddHandler btnNew.Click, Sub(s, e) Actions.NewDeck()
        AddHandler btnLib.Click, Sub(s, e) MainForm.Current.ShowLibrary(Nothing)

        pOverlay.Controls.AddRange(New Control() {ovTitle, ovBody, btnNew, btnLib})
    End Sub

    ''' <summary>
    ''' Shows either the overlay or the four deck areas, never both.
    ''' </summary>
    Private Sub SetOpenState(isOpen As Boolean)
        ' the layer is always in place; just toggle what is revealed
        pOverlay.Visible = Not isOpen
        pDeckTop.Visible = isOpen
        pDeckBtn.Visible = isOpen
        curve.Visible = isOpen
        deckList.Visible = isOpen
    End Sub
#End Region

#Region "identity"
    Public ReadOnly Property HasDeck As Boolean
        Get
            ' True while a working copy is loaded, even if it has never been saved.
            Return work IsNot Nothing
        End Get
    End Property
#End Region

#Region "identity"
    ''' <summary>False cancels moving off an unsaved deck.</summary>
    Public Function ConfirmLeave() As Boolean
        ' With nothing unsaved, leaving is always allowed. Yes saves, No reloads the stored deck so
        ' the edits are dropped, and Cancel returns False so the caller stays on the deck.
        If Not dirty OrElse work Is Nothing Then Return True
        Dim ans = MessageBox.Show(FindForm(), "Save changes to """ & work.Name & """ before leaving the builder?",
                                  "MTGA Deck Vault", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If ans = DialogResult.Cancel Then Return False
        If ans = DialogResult.Yes Then SaveDeck() Else LoadWork(original.Clone(True))
        Return True
    End Function

    Public Sub OpenDeck(d As Deck)
        If d Is Nothing Then Return
        ' Reopening the same deck object keeps the current working copy and its unsaved edits
        ' instead of prompting.
        If ReferenceEquals(d, original) AndAlso work IsNot Nothing Then Return  ' already open
        If Not ConfirmLeave() Then Return
        original = d
        ' Edits go to a clone, so the stored deck only changes when SaveDeck copies work back into
        ' it.
        LoadWork(d.Clone(True))
    End Sub

    Private Sub LoadWork(w As Deck)
        ' Clears dirty before the controls are written, and loadingUi keeps the change handlers
        ' from setting it again.
        work = w
        dirty = False
        loadingUi = True
        txtName.Text = work.Name
        ' SelectedItem only takes values already in the list. Without this step, a deck format
        ' absent from DeckRules.Formats would leave the previous selection showing.
        If Not cmbFormat.Items.Contains(work.Format) Then cmbFormat.Items.Add(work.Format)
        cmbFormat.SelectedItem = work.Format
        loadingUi = False
        SetOpenState(True)
        ' The deck is queued with CardService, whose CardLoaded event later triggers RefreshDeck
        ' through the constructor's handler.
        CardService.Instance.QueueDeck(work)
        RefreshDeck()
        RefreshResultCounts()
    End Sub

    ''' <summary>
    ''' Callers that refresh with a specific entry to keep selected pass False, so the deck is not
    ''' rebuilt twice.
    ''' </summary>
    Private Sub MarkDirty(refresh As Boolean)
        dirty = True
        btnSave.Enabled = True
        btnRevert.Enabled = True
        lblTitle.Text = "DECK  -  UNSAVED CHANGES"
        lblTitle.ForeColor = Theme.Warn
        If refresh Then
            RefreshDeck()
            RefreshResultCounts()
        End If
    End Sub

    Public Sub SaveDeck()
        If work Is Nothing OrElse original Is Nothing Then Return
        ' A blank or whitespace-only name is saved as "Untitled Deck". The format is normalised
        ' again from the combo text.
        work.Name = If(txtName.Text.Trim() = "", "Untitled Deck", txtName.Text.Trim())
        work.Format = DeckRules.NormalizeFormat(cmbFormat.Text)
        ' Only now does the stored deck change. It is stamped and the store is saved before the
        ' flag is cleared.
        original.CopyFrom(work)
        original.Modified = DateTime.Now
        DeckStore.Save()
        dirty = False
        ' With dirty now False, this refresh disables Save and Revert and resets the title.
        RefreshDeck()
        MainForm.Current.SetStatus("Saved """ & original.Name & """.")
    End Sub

    Private Sub RevertDeck()
        ' Does nothing unless something is unsaved and the user confirms. A fresh clone of the
        ' stored deck then replaces the working copy.
        If original Is Nothing OrElse Not dirty Then Return
        If MessageBox.Show(FindForm(), "Discard all unsaved changes?", "MTGA Deck Vault",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        LoadWork(original.Clone(True))
    End Sub

    Private Sub ClearDeck()
        If work Is Nothing Then Return
        If MessageBox.Show(FindForm(), "Remove every card from this deck?", "MTGA Deck Vault",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' Empties all four lists of the working copy. The stored deck keeps its cards until a
        ' save.
        work.Main.Clear()
        work.Side.Clear()
        work.Command.Clear()
        work.Companion.Clear()
        MarkDirty(True)
    End Sub
#End Region

#Region "card editing"
    ''' <summary>
    ''' Returns the first entry in list order that matches by ArenaId or, failing that, by the same
    ''' non-empty name. An entry with another ArenaId but the same name is treated as the same card.
    ''' </summary>
    Private Function FindEntry(lst As List(Of DeckEntry), c As CardInfo) As DeckEntry
        For Each d In lst
            If d.ArenaId = c.ArenaId Then Return d
            ' fall back to matching by name
            If d.Name <> "" AndAlso d.Name = c.Name Then Return d
        Next
        Return Nothing
    End Function

    Public Sub AddCard(c As CardInfo, qty As Integer, board As String)
        If work Is Nothing Then
            MessageBox.Show(FindForm(), "Open or create a deck first.", "MTGA Deck Vault", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Return
        End If
        ' CardService.Persist receives the card before it enters the deck.
        CardService.Instance.Persist(c)
        Dim lst = work.ListFor(board)
        ' Copies merge into an existing entry. Adding 4 to a Main entry holding 2 gives 6; no copy
        ' limit is enforced here.
        Dim de = FindEntry(lst, c)
        If de Is Nothing Then
            de = New DeckEntry() With {.ArenaId = c.ArenaId, .Name = c.Name, .Qty = qty}
            lst.Add(de)
        Else
            de.Qty += qty
        End If
        MarkDirty(False)
        ' Keeps the changed or new entry selected after the rows are rebuilt.
        RefreshDeck(de)
        RefreshResultCounts()
    End Sub

    ''' <summary>One-click basic-land add; resolves the card once and caches it.</summary>
    Private Sub AddByName(nm As String, qty As Integer)
        If work Is Nothing Then Return
        Dim c As CardInfo = Nothing
        If basicCache.TryGetValue(nm, c) Then
            AddCard(c, qty, "Main")
            Return
        End If
        MainForm.Current.SetStatus("Looking up " & nm & "...")
        Task.Run(Sub()
                     Dim card As CardInfo = Nothing
                     Try
                         ' Any lookup exception is swallowed, leaving card as Nothing so the
                         ' "could not look up" status is shown.
                         card = CardService.Instance.ResolveByName(nm, "", "")
                     Catch ex As Exception
                     End Try
                     Theme.UI(Me, Sub()
                                      If card Is Nothing Then
                                          MainForm.Current.SetStatus("Could not look up " & nm & " - are you online?")
                                          Return
                                      End If
                                      ' The cache is written only from the UI callback and only on
                                      ' success, so a failed lookup is retried next time.
                                      basicCache(nm) = card
                                      AddCard(card, qty, "Main")
                                      MainForm.Current.SetStatus("Added " & qty & " " & nm & ".")
                                  End Sub)
                 End Sub)
    End Sub

    Private Sub ChangeSelected(delta As Integer)
        Dim r = deckList.SelectedRow()
        If r Is Nothing OrElse work Is Nothing Then Return
        ' The board's list is taken before the quantity changes, so a removal targets the list the
        ' row came from.
        Dim lst = work.ListFor(r.Board)
        r.Entry.Qty += delta
        Dim keep = r.Entry
        ' At zero or below the entry leaves the deck. With Qty 1 and delta -1, the entry is
        ' removed and no selection is kept.
        If r.Entry.Qty <= 0 Then
            lst.Remove(r.Entry)
            keep = Nothing
        End If
        MarkDirty(False)
        RefreshDeck(keep)
        RefreshResultCounts()
    End Sub

    Private Sub RemoveSelected()
        Dim r = deckList.SelectedRow()
        If r Is Nothing OrElse work Is Nothing Then Return
        ' Drops the whole entry whatever its quantity. MarkDirty(True) then rebuilds the rows and
        ' counts.
        work.ListFor(r.Board).Remove(r.Entry)
        MarkDirty(True)
    End Sub

    Private Sub MoveSelected()
        Dim r = deckList.SelectedRow()
        If r Is Nothing OrElse work Is Nothing Then Return
        ' Sideboard rows move to Main and Main rows move to Sideboard. Rows from any other board,
        ' such as commander, go to Main.
        Dim other As String = If(r.Board = "Sideboard", "Main", If(r.Board = "Main", "Sideboard", "Main"))
        Dim src = work.ListFor(r.Board)
        Dim dst = work.ListFor(other)
        ' Moves exactly one copy: from Main 3 it leaves Main 2 and adds 1 to the sideboard entry,
        ' creating it with Qty 1 if missing.
        r.Entry.Qty -= 1
        If r.Entry.Qty <= 0 Then src.Remove(r.Entry)
        ' Unlike FindEntry, the destination is matched by ArenaId only.
        Dim d As DeckEntry = dst.FirstOrDefault(Function(x) x.ArenaId = r.Entry.ArenaId)
        If d Is Nothing Then
            d = New DeckEntry() With {.ArenaId = r.Entry.ArenaId, .Name = r.Entry.Name, .Qty = 1}
            dst.Add(d)
        Else
            d.Qty += 1
        End If
        MarkDirty(False)
        RefreshDeck(d)
    End Sub

    Private Sub SetCommander(c As CardInfo)
        If work Is Nothing Then Return
        ' The commander copy is taken out of Main when Main holds the card, and the Main entry is
        ' dropped at zero.
        Dim main = FindEntry(work.Main, c)
        If main IsNot Nothing Then
            main.Qty -= 1
            If main.Qty <= 0 Then work.Main.Remove(main)
        End If
        ' Command never gets a second entry for the same card; a new commander entry always has
        ' Qty 1.
        If FindEntry(work.Command, c) Is Nothing Then
            work.Command.Add(New DeckEntry() With {.ArenaId = c.ArenaId, .Name = c.Name, .Qty = 1})
        End If
        ' Outside a Brawl format the deck is switched to "Historic Brawl". loadingUi stops the
        ' combo handler from doing its own normalise and refresh; MarkDirty(True) below does the
        ' refresh.
        If Not DeckRules.IsBrawl(work.Format) Then
            loadingUi = True
            cmbFormat.SelectedItem = "Historic Brawl"
            loadingUi = False
            work.Format = "Historic Brawl"
        End If
        MarkDirty(True)
    End Sub

    Private Function QtyInDeck(c As CardInfo) As Integer
        If work Is Nothing Then Return 0
        Dim q As Integer = 0
        ' Sums across all four lists, counting each entry that matches by ArenaId or name. 3 in
        ' Main plus 1 in Sideboard gives 4.
        For Each lst In {work.Main, work.Side, work.Command, work.Companion}
            For Each d In lst
                If d.ArenaId = c.ArenaId OrElse (d.Name <> "" AndAlso d.Name = c.Name) Then q += d.Qty
            Next
        Next
        Return q
    End Function

    Private Sub RefreshDeck(Optional keep As DeckEntry = Nothing)
        If work Is Nothing Then Return
        ' Uses the given entry if any, otherwise the entry of the currently selected row, so a
        ' plain refresh does not lose the user's selection.
        Dim sel = If(keep, If(deckList.SelectedRow() Is Nothing, Nothing, deckList.SelectedRow().Entry))
        deckList.SetRows(DeckView.BuildRows(work, True), sel)

        ' counts at a glance
        ' Reads, for example, "Main 60  +  Cmdr 1   Side 15". The commander part appears only when
        ' Command has entries.
        lblCounts.Text = "Main " & work.MainCount & If(work.Command.Count > 0, "  +  Cmdr " & work.Command.Sum(Function(e) e.Qty), "") & "   Side " & work.SideCount

        ' validity, one glance
        Dim res = DeckRules.Validate(work)
        ' A legal deck shows at most its first note. An illegal one shows up to three errors, one
        ' per line, in the 50-pixel label.
        If res.IsValid Then
            lblValid.ForeColor = Theme.Good
            lblValid.Text = "Legal for " & work.Format & "." & If(res.Notes.Count > 0, vbCrLf & res.Notes(0), "")
        Else
            lblValid.ForeColor = Theme.Warn
            lblValid.Text = String.Join(vbCrLf, res.Errors.Take(3))
        End If

        ' curve
        Dim stats = DeckStats.Compute(work)
        Dim labels As New List(Of String)
        Dim vals As New List(Of Double)
        Dim cols As New List(Of Color)
        ' Eight buckets 0 to 7, with the last labelled "7+", so stats.Curve must have at least
        ' eight entries.
        For i = 0 To 7
            labels.Add(If(i = 7, "7+", i.ToString()))
            vals.Add(stats.Curve(i))
            cols.Add(Theme.Gold)
        Next
        curve.Title = "Mana curve  -  avg " & stats.AvgCmc.ToString("0.00") & "  -  " & stats.Lands & " lands"
        curve.SetData(labels, vals, cols)

        ' The buttons follow dirty. The title is reset only when the deck is clean, because
        ' MarkDirty sets the warning title.
        btnSave.Enabled = dirty
        btnRevert.Enabled = dirty
        If Not dirty Then
            lblTitle.Text = "DECK"
            lblTitle.ForeColor = Theme.TextDim
        End If
    End Sub

    ''' <summary>Refresh the "copies in this deck" badge on the search results.</summary>
    Private Sub RefreshResultCounts()
        ' Recomputes the in-deck count for every result tile after a deck change, then repaints
        ' the grid.
        If resultsGrid Is Nothing OrElse resultsGrid.Items.Count = 0 Then Return
        For Each it In resultsGrid.Items
            If it.Card IsNot Nothing Then it.Count = QtyInDeck(it.Card)
        Next
        resultsGrid.Invalidate()
    End Sub
#End Region

#Region "search"
    ''' <summary>
    ''' Builds a query such as "game:arena elf t:creature r:rare cmc&gt;=7 (c:u or c:g or c:c)" from
    ''' "elf", Creature, Rare, 7+, blue, green and colourless with "Contains any". Colour letters
    ''' always follow the order W, U, B, R, G.
    ''' </summary>
    Private Function BuildQuery() As String
        Dim parts As New List(Of String)
        parts.Add("game:arena")   ' a deck builder is about Arena cards
        Dim txt = txtQuery.Text.Trim()
        If txt <> "" Then parts.Add(txt)

        ' Index 0 of each filter combo is its "Any" entry, which adds no term.
        If cmbType.SelectedIndex > 0 Then parts.Add("t:" & cmbType.Text.ToLowerInvariant())
        If cmbRarity.SelectedIndex > 0 Then parts.Add("r:" & cmbRarity.Text.ToLowerInvariant())
        If cmbCmc.SelectedIndex > 0 Then
            If cmbCmc.Text = "7+" Then parts.Add("cmc>=7") Else parts.Add("cmc=" & cmbCmc.Text)
        End If

        ' The legality term is skipped when DeckRules.LegalityKey returns an empty key.
        If cmbLegal.SelectedIndex > 0 Then
            Dim fk = DeckRules.LegalityKey(cmbLegal.Text)
            If fk <> "" Then parts.Add("f:" & fk)
        End If

        If txtSet.Text.Trim() <> "" Then parts.Add("s:" & txtSet.Text.Trim())

        Dim picked As New List(Of String)
        For Each l In {"W", "U", "B", "R", "G"}
            If colorBtns(l).Checked Then picked.Add(l.ToLowerInvariant())
        Next
        Dim wantC = colorBtns("C").Checked
        If picked.Count > 0 Then
            Select Case cmbMatch.SelectedIndex
                ' "Contains all" gives c>=ug and "Exactly" gives c=ug for blue and green. In these
                ' two modes the colourless toggle is ignored once any colour is picked.
                Case 1
                    parts.Add("c>=" & String.Join("", picked))
                Case 2
                    parts.Add("c=" & String.Join("", picked))
                Case Else
                    Dim terms As List(Of String) = picked.Select(Function(x) "c:" & x).ToList()
                    If wantC Then terms.Add("c:c")
                    parts.Add("(" & String.Join(" or ", terms) & ")")
            End Select
        ElseIf wantC Then
            ' With no colours picked, colourless alone becomes c:c in every match mode.
            parts.Add("c:c")   ' colorless
        End If

        Return String.Join(" ", parts)
    End Function

    Private Sub DoSearch(reset As Boolean)
        ' A new search resets to page 1 and empties both the collected results and the grid before
        ' the request goes out.
        If reset Then
            page = 1
            results.Clear()
            resultsGrid.SetItems(New List(Of GridItem)())
        End If
        Dim q = BuildQuery()
        ' The query, page and token are captured on the UI thread, so the worker never reads the
        ' controls.
        Dim p = page
        searchToken += 1
        Dim token = searchToken

        lblResults.Text = "Searching..."
        btnMore.Visible = False

        Task.Run(Sub()
                     Dim res As CardService.SearchResult = Nothing
                     Dim err As String = Nothing
                     Try
                         res = CardService.Instance.Search(q, p)
                     Catch ex As Exception
                         ' Failures are turned into a message rather than thrown, and both
                         ' outcomes reach OnSearchDone through Theme.UI.
                         err = ex.Message
                     End Try
                     Theme.UI(Me, Sub() OnSearchDone(token, res, err))
                 End Sub)
    End Sub

    Private Sub OnSearchDone(token As Integer, res As CardService.SearchResult, err As String)
        ' A reply from a superseded search is dropped. On error, the results already shown stay
        ' and "Load more" stays hidden.
        If token <> searchToken Then Return
        If err IsNot Nothing Then
            lblResults.Text = "Search failed - check your connection or query. (" & err & ")"
            Return
        End If
        ' New cards are appended, and the grid is rebuilt from the whole collection with fresh
        ' in-deck counts.
        results.AddRange(res.Cards)
        Dim items As New List(Of GridItem)
        For Each c In results
            items.Add(New GridItem() With {.Card = c, .ArenaId = c.ArenaId, .Name = c.Name, .Count = QtyInDeck(c)})
        Next
        resultsGrid.SetItems(items)
        lastHasMore = res.HasMore
        btnMore.Visible = res.HasMore
        ' With 40 cards loaded and a total of 175, the label shows "Showing 40 of 175 cards".
        lblResults.Text = If(results.Count = 0, "No cards matched that search.",
                             "Showing " & results.Count & " of " & res.Total & " cards")
    End Sub

    Private Sub ShowResultMenu(c As CardInfo, pt As Point)
        If c Is Nothing Then Return
        ' A fresh menu is built for each right-click, so the items capture the clicked card.
        Dim m As New ContextMenuStrip() With {.Renderer = New DarkRenderer()}
        AddMenu(m, "Add 1 to main deck", Sub() AddCard(c, 1, "Main"))
        AddMenu(m, "Add 4 to main deck (playset)", Sub() AddCard(c, 4, "Main"))
        AddMenu(m, "Add 1 to sideboard", Sub() AddCard(c, 1, "Sideboard"))
        AddMenu(m, "Set as commander", Sub() SetCommander(c))
        m.Items.Add(New ToolStripSeparator())
        AddMenu(m, "Open on Scryfall", Sub()
                                           Try
                                               ' Opens the card's link through the shell; any
                                               ' failure to start it is ignored.
                                               Process.Start(New ProcessStartInfo(c.ScryUri) With {.UseShellExecute = True})
                                           Catch ex As Exception
                                           End Try
                                       End Sub)
        ' Disposed once closed, after any item's Click has run.
        AddHandler m.Closed, Sub() BeginInvoke(New MethodInvoker(AddressOf m.Dispose))
        m.Show(resultsGrid, pt)
    End Sub
#End Region

End Class
