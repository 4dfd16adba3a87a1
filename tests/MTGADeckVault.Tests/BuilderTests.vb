''' <summary>
''' Drives the deck builder page of a main window that each test opens in its constructor and closes
''' in Dispose. Controls and methods the page keeps private are reached through the Field and
''' CallPrivate helpers. Searches finish in the background, so the Search helper waits until the
''' results label stops starting with "Searching". OpenNew stores the deck and then opens it, and
''' the tests use that deck to check that edits only reach it on save.
''' </summary>
<Collection("Vault")>
Public Class BuilderTests
    Implements IDisposable
    Private ReadOnly m As OpenMain
    Private ReadOnly page As BuilderPage

    ''' <summary>
    ''' TestHome.Reset and UseScryfall run before OpenMain, so the window is created in that state.
    ''' </summary>
    Public Sub New()
        TestHome.Reset()
        UseScryfall()
        m = New OpenMain()
        page = m.Page(Of BuilderPage)("builder")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m.Dispose()
    End Sub

    Private Function Results() As CardGridControl
        Return Field(Of CardGridControl)(page, "resultsGrid")
    End Function

    ''' <summary>
    ''' Sets the query box and calls DoSearch directly, passing reset through. It then polls the
    ''' label, because results and the count text appear after the call returns.
    ''' </summary>
    Private Sub Search(query As String, Optional reset As Boolean = True)
        Field(Of TextBox)(page, "txtQuery").Text = query
        CallPrivate(page, "DoSearch", reset)
        WaitFor(Function() Not Field(Of Label)(page, "lblResults").Text.StartsWith("Searching"))
    End Sub

    ''' <summary>
    ''' Card data is loaded before the deck is stored and shown. Later asserts use the returned deck
    ''' to show that the builder edits a separate "work" deck.
    ''' </summary>
    Private Function OpenNew(name As String, format As String, ParamArray main As Integer()) As Deck
        Dim d = NewDeck(name, format, main)
        CardService.Instance.EnsureDeckCards(d, Nothing, Nothing)
        DeckStore.Add(d)
        m.Form.ShowBuilder(d)
        Return d
    End Function

    <Fact>
    Public Sub J6_NewDeckFromThePropertiesDialogIsStoredAndOpenedInTheBuilder()
        Dim d As New Deck()
        Using dlg As New DeckPropsDialog(d, "New deck")
            ' A blank name becomes "Untitled Deck", and the lower-case "historic" is normalised to
            ' "Historic" when ApplyTo runs.
            Field(Of TextBox)(dlg, "txtName").Text = "  "
            Field(Of ComboBox)(dlg, "cmbFormat").Text = "historic"
            dlg.ApplyTo(d)
        End Using
        Assert.Equal({"Untitled Deck", "Historic"}, {d.Name, d.Format})
        DeckStore.Add(d)
        m.Form.ShowBuilder(d)
        Assert.True(page.Visible)
        Assert.True(page.HasDeck)
        Assert.Equal("Untitled Deck", Field(Of TextBox)(page, "txtName").Text)
    End Sub

    <Fact>
    Public Sub J19_SearchShowsAPageOfResultsAndLoadMoreAddsTheNext()
        m.Form.ShowPage("Builder")
        Field(Of ComboBox)(page, "cmbType").SelectedItem = "Creature"
        Search("")
        ' 16 creatures match, and the first page shows 10 of them.
        Assert.Equal(10, Results().Items.Count)
        Assert.Equal("Showing 10 of 16 cards", Field(Of Label)(page, "lblResults").Text)
        Dim more = Field(Of Button)(page, "btnMore")
        Assert.True(more.Visible)
        ' Load more adds the remaining 6 (10 + 6 = 16). The button hides once every match is
        ' shown.
        more.PerformClick()
        WaitFor(Function() Results().Items.Count = 16)
        Assert.Equal("Showing 16 of 16 cards", Field(Of Label)(page, "lblResults").Text)
        Assert.False(more.Visible)
    End Sub

    <Fact>
    Public Sub J19_FiltersBuildTheQueryAndAFailedSearchSaysSo()
        Field(Of Dictionary(Of String, CheckBox))(page, "colorBtns")("U").Checked = True
        Field(Of Dictionary(Of String, CheckBox))(page, "colorBtns")("C").Checked = True
        Field(Of ComboBox)(page, "cmbCmc").SelectedItem = "7+"
        Field(Of ComboBox)(page, "cmbLegal").SelectedItem = "Historic Brawl"
        Field(Of TextBox)(page, "txtQuery").Text = "sphinx"
        ' The query starts with game:arena, then the typed text, then cmc>=7 for "7+", then
        ' f:brawl for Historic Brawl, with the two colours ORed inside parentheses.
        Assert.Equal("game:arena sphinx cmc>=7 f:brawl (c:u or c:c)", CStr(CallPrivate(page, "BuildQuery")))
        Search("sphinx")
        Assert.Equal({"Sphinx of the Final Word"}, Results().Items.Select(Function(i) i.Name).ToArray())
        Search("nothing like this")
        Assert.Equal("No cards matched that search.", Field(Of Label)(page, "lblResults").Text)
        ' The API base is pointed at a local address the test expects to fail, so the label must
        ' report the failure instead of "no match".
        AppSettings.Current.ApiBase = "http://127.0.0.1:9"
        Search("sphinx")
        Assert.StartsWith("Search failed", Field(Of Label)(page, "lblResults").Text)
    End Sub

    <Fact>
    Public Sub J20_AddCardsFromResultsLandsAndCommander()
        Dim d = OpenNew("Builder deck", "Standard")
        Search("!""Niv-Mizzet, Parun""")
        Dim niv = Results().Items(0).Card
        page.AddCard(niv, 4, "Main")
        page.AddCard(niv, 1, "Sideboard")
        ' The result row counts copies on every board: 4 in Main plus 1 in Sideboard gives 5.
        Assert.Equal(5, Results().Items(0).Count)
        CallPrivate(page, "SetCommander", niv)
        Dim work = Field(Of Deck)(page, "work")
        ' Making the card commander takes one copy out of Main (4 to 3) and leaves the sideboard
        ' copy alone. It also switches the format to Historic Brawl.
        Assert.Equal({3, 1, 1}, {work.MainCount, work.SideCount, work.Command.Single().Qty})
        Assert.Equal("Historic Brawl", work.Format)
        CallPrivate(page, "AddByName", "Island", 5)
        ' AddByName completes in the background, so the test waits for the Island entry before
        ' checking its quantity.
        WaitFor(Function() work.Main.Any(Function(e) e.Name = "Island"))
        Assert.Equal(5, work.Main.Single(Function(e) e.Name = "Island").Qty)
        ' The stored deck still has an empty Main, because every change so far went to "work".
        Assert.Equal(0, d.MainCount)
    End Sub

    <Fact>
    Public Sub J21_EditTheDeckFromTheListAndTheCountsFollow()
        OpenNew("Edit me", "Standard", 87012, 4, 87000, 20)
        Dim list = Field(Of DeckListView)(page, "deckList")
        list.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(1).Text = "Serra Angel").Selected = True
        CallPrivate(page, "ChangeSelected", 1)
        CallPrivate(page, "MoveSelected")
        CallPrivate(page, "ChangeSelected", -1)
        Dim work = Field(Of Deck)(page, "work")
        ' Adding one copy, moving, then removing one copy nets back to 4 and 20 with an empty
        ' sideboard.
        Assert.Equal({4, 20, 0}, {work.Main(0).Qty, work.Main(1).Qty, work.SideCount})
        Assert.Equal("Main 24   Side 0", Field(Of Label)(page, "lblCounts").Text)
        ' Standard's 60-card minimum is reported against the 24 cards in Main.
        Assert.Equal("Main deck needs at least 60 cards (you have 24).", Field(Of Label)(page, "lblValid").Text)
        list.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(1).Text = "Plains").Selected = True
        CallPrivate(page, "RemoveSelected")
        Field(Of TextBox)(page, "txtName").Text = "Renamed"
        ' Typing in the name box renames "work" straight away. Removing Plains leaves Serra Angel
        ' as the only main entry.
        Assert.Equal({"Renamed", "Serra Angel"}, {work.Name, work.Main.Single().Name})
        Assert.True(Field(Of Button)(page, "btnSave").Enabled)
    End Sub

    <Fact>
    Public Sub J22_SaveWritesTheDeckIntoTheLibrary()
        Dim d = OpenNew("Save me", "Standard", 87012, 4)
        Field(Of TextBox)(page, "txtName").Text = "Saved deck"
        Field(Of ComboBox)(page, "cmbFormat").SelectedItem = "Timeless"
        ' Before the save, the stored deck keeps its old name.
        Assert.Equal("Save me", d.Name)
        Find(Of Button)(page, "Save deck").PerformClick()
        Assert.Equal({"Saved deck", "Timeless"}, {d.Name, d.Format})
        Assert.Contains("""name"":""Saved deck""", File.ReadAllText(Paths.LibraryFile))
        ' After the save, dirty is cleared, so ConfirmLeave returns True.
        Assert.False(Field(Of Boolean)(page, "dirty"))
        Assert.True(page.ConfirmLeave())
        Dim row = Field(Of FlowLayoutPanel)(page, "pDeckBtn")
        ' The Library and Paste import buttons must fit inside the button row's client height.
        Assert.True(Find(Of Button)(row, "Library").Bottom <= row.ClientSize.Height)
        Assert.True(Find(Of Button)(row, "Paste import").Bottom <= row.ClientSize.Height)
    End Sub

    <Fact>
    Public Sub J22_NoOnLeavingDropsTheEditsBeforeTheDeckIsReopened()
        Dim d = OpenNew("Keep me", "Standard", 87012, 4)
        page.AddCard(CardService.Instance.Peek(87012), 1, "Main")
        ' The "No" answer to the leave prompt must discard the added copy. The reopened builder
        ' and the stored deck both keep the original 4.
        Answer("MessageBoxForm", "No")
        Find(Of Button)(Field(Of FlowLayoutPanel)(page, "pDeckBtn"), "Library").PerformClick()
        m.Form.ShowBuilder(d)
        Assert.Equal(4, Field(Of Deck)(page, "work").Main.Single().Qty)
        Assert.Equal(4, d.Main.Single().Qty)
    End Sub
End Class
