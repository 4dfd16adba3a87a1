''' <summary>
''' Puts three decks in the store, fetches their card data from the server UseScryfall starts, and
''' opens the main window on the Deck Library page. Each test then drives that page through its
''' private controls. It begins from the constructor's state, where the first listed deck, Azorius
''' Fliers, is the one shown. The helpers read the page's fields by name through reflection, so a
''' renamed field fails at run time, not at compile time.
''' </summary>
<Collection("Vault")>
Public Class LibraryTests
    Implements IDisposable
    Private ReadOnly m As OpenMain
    Private ReadOnly page As LibraryPage

    ''' <summary>Three decks with their card data, and the main window on the Deck Library.</summary>
    Public Sub New()
        ' Reset must come first because it replaces the settings and empties the store.
        ' UseScryfall then points ApiBase at the local server, so EnsureDeckCards below fetches
        ' from it.
        TestHome.Reset()
        UseScryfall()
        ' Each pair after the format is an Arena id and a quantity. The six pairs come to
        ' 4+4+4+4+22+22 = 60 main cards, the total the header and statistics tests expect.
        Dim fliers = NewDeck("Azorius Fliers", "Standard", 87012, 4, 87016, 4, 87018, 4, 87013, 4, 87000, 22, 87001, 22)
        ' The Modified dates make Mono Red newest, Niv Wheel next and this deck oldest, and the
        ' sort checks in the format test rely on that.
        fliers.Tags = "tempo, fliers" : fliers.Modified = Date.Now.AddDays(-2)
        Dim red = NewDeck("Mono Red Aggro", "Standard", 87023, 4, 87027, 4, 87003, 20)
        red.Modified = Date.Now
        ' Main is 1+40+50 = 91. With the commander added below, the deck holds 92, the number the
        ' validation message in the header test quotes.
        Dim brawl = NewDeck("Niv Wheel", "Historic Brawl", 87017, 1, 87001, 40, 87003, 50)
        brawl.Command.Add(New DeckEntry With {.ArenaId = 87031, .Qty = 1})
        brawl.Modified = Date.Now.AddDays(-1)
        ' The decks go into the store before the window is built, so they are there when the
        ' window first builds its pages.
        For Each d In {fliers, red, brawl}
            CardService.Instance.EnsureDeckCards(d, Nothing, Nothing)
            DeckStore.Decks.Add(d)
        Next
        m = New OpenMain()
        m.Form.ShowPage("Library")
        ' Lets the page switch and any queued UI work run before the page's fields are read.
        Application.DoEvents()
        page = m.Page(Of LibraryPage)("libraryPage")
    End Sub

    Private Function Decks() As DeckListBox
        Return Field(Of DeckListBox)(page, "lstDecks")
    End Function

    Private Function Current() As Deck
        Return Field(Of Deck)(page, "cur")
    End Function

    Private Function Names() As String()
        ' Reads the list box items in their shown order, so the result reflects the current filter
        ' and sort.
        Return Decks().Items.Cast(Of Deck).Select(Function(d) d.Name).ToArray()
    End Function

    <Fact>
    Public Sub J7_EveryDeckIsListedFromTheTopAndSearchFiltersByNameOrTag()
        ' With no filter, all three decks show in name order and the list sits scrolled to the
        ' top.
        Assert.Equal({"Azorius Fliers", "Mono Red Aggro", "Niv Wheel"}, Names())
        Assert.Equal(0, Decks().TopIndex)
        ' Search ignores case and matches tags as well as names: TEMPO finds the fliers deck only
        ' through its tag.
        Field(Of TextBox)(page, "txtSearch").Text = "TEMPO"
        Assert.Equal({"Azorius Fliers"}, Names())
        Field(Of TextBox)(page, "txtSearch").Text = "aggro"
        Assert.Equal({"Mono Red Aggro"}, Names())
    End Sub

    <Fact>
    Public Sub J7_FormatFilterComesFromTheDecksAndSortOrdersApply()
        Dim fmt = Field(Of ComboBox)(page, "cmbFormat")
        ' The format list is an All entry followed by the distinct formats of the stored decks, in
        ' name order.
        Assert.Equal({"All formats", "Historic Brawl", "Standard"}, fmt.Items.Cast(Of String).ToArray())
        fmt.SelectedItem = "Historic Brawl"
        Assert.Equal({"Niv Wheel"}, Names())
        fmt.SelectedIndex = 0
        Dim sort = Field(Of ComboBox)(page, "cmbSort")
        ' Sort indexes are checked only by the order they produce. Index 1 puts the most recently
        ' modified deck first. Index 2 matches the main counts 91, 60 and 28 from largest down.
        sort.SelectedIndex = 1
        Assert.Equal("Mono Red Aggro", Names()(0))
        sort.SelectedIndex = 2
        Assert.Equal({"Niv Wheel", "Azorius Fliers", "Mono Red Aggro"}, Names())
        sort.SelectedIndex = 3
        Assert.Equal("Niv Wheel", Names()(0))
        ' Store index 1 is Mono Red Aggro, so marking it favourite must move it ahead of the
        ' others under sort 4.
        DeckStore.Decks(1).Favorite = True
        sort.SelectedIndex = 4
        Assert.Equal("Mono Red Aggro", Names()(0))
    End Sub

    <Fact>
    Public Sub J8_HeaderShowsCountsTagsCommanderAndValidation()
        Assert.Equal("Azorius Fliers", Field(Of Label)(page, "lblName").Text)
        Assert.Equal("Standard   -   60 main   -   tempo, fliers", Field(Of Label)(page, "lblSub").Text)
        Assert.Equal("Deck looks legal for Standard", Field(Of Label)(page, "lblValid").Text)
        page.SelectDeck(DeckStore.Decks(2))
        ' The 91 leaves out the commander, which the validator does count, giving 92. This deck
        ' has no tags and shows Commander in that place.
        Assert.Equal("Historic Brawl   -   91 main   -   Commander", Field(Of Label)(page, "lblSub").Text)
        Assert.Equal("1 issue(s): Historic Brawl decks need exactly 100 cards including the commander (you have 92).", Field(Of Label)(page, "lblValid").Text)
    End Sub

    <Fact>
    Public Sub J9_VisualTilesAreGroupedByTypeScrollAndTheCardSizeIsKept()
        Dim grid = Field(Of CardGridControl)(page, "grid")
        ' There is one tile per deck entry, not per card, ordered by type group. The groups come
        ' from the card data fetched in the constructor.
        Assert.Equal({"Creatures", "Creatures", "Sorceries", "Enchantments", "Lands", "Lands"}, grid.Items.Select(Function(i) i.Group).ToArray())
        Assert.Equal({4, 4, 4, 4, 22, 22}, grid.Items.Select(Function(i) i.Count).ToArray())
        ' The content is taller than the visible area, so the grid has to scroll.
        Assert.True(grid.AutoScrollMinSize.Height > grid.ClientSize.Height)
        ' Shrinks the window to 300 by 200 and grows it back to run the layout at an extreme size.
        ' Any exception this raises on the UI thread is caught in UiErrors, which is checked at
        ' the end.
        m.Form.Size = New Size(300, 200)
        Application.DoEvents()
        m.Form.Size = New Size(1360, 820)
        Application.DoEvents()
        Dim zoom = Field(Of TrackBar)(page, "zoom")
        ' Setting Value raises the track bar's change handling, which must reach both the grid and
        ' the stored setting.
        zoom.Value = 220
        Assert.Equal(220, grid.TileWidth)
        Assert.Equal(220, AppSettings.Current.TileWidth)
        Assert.Empty(UiErrors)
    End Sub

    <Fact>
    Public Sub J10_ListViewRowsShowQuantityNameCostTypeRarityAndPrice()
        Dim lv = Field(Of DeckListView)(page, "listView")
        ' Row 0 is a group header whose count, 8, is the sum of the two creature entries of 4.
        Assert.Equal("Creatures  (8)", lv.Items(0).Text)
        ' Row 1 is the first card of that group. Its sub items run quantity, name, cost, type
        ' line, rarity and price, all from the fetched card data.
        Dim row = lv.Items(1).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray()
        Assert.Equal({"4", "Air Elemental", "{3}{U}{U}", "Creature — Elemental", "Uncommon", "0.10"}, row)
    End Sub

    <Fact>
    Public Sub J11_StatisticsTilesAndCharts()
        ' SetMode is private and takes the mode's shown name.
        CallPrivate(page, "SetMode", "Statistics")
        Dim tiles = Field(Of StatTiles)(page, "statTiles").Tiles.Select(Function(t) t.Value).ToArray()
        ' 60 is the main total. 44 and 16 match the two 22-card land entries and the four 4-card
        ' entries.
        Assert.Equal({"60", "44 / 16", "3.75", "$1.60", "8/8/0/0"}, tiles)
        Dim shown = Field(Of StatTiles)(page, "statTiles")
        ' The tiles must fit within their parent's width instead of running past its right edge.
        Assert.True(shown.Right <= shown.Parent.ClientSize.Width)
    End Sub

    <Fact>
    Public Sub J12_SampleHandDealsMulligansDrawsAndBottoms()
        CallPrivate(page, "SetMode", "Sample hand")
        ' The list is read only once, so the later counts show the page changing this same list
        ' object in place.
        Dim hand = Field(Of List(Of CardInfo))(page, "hand")
        Dim handGrid = Field(Of CardGridControl)(page, "handGrid")
        Assert.Equal(7, handGrid.Items.Count)
        ' A mulligan deals a fresh seven and counts one mulligan.
        Find(Of Button)(page, "Mulligan").PerformClick()
        Assert.Equal(7, hand.Count)
        Assert.Equal(1, Field(Of Integer)(page, "mulls"))
        Find(Of Button)(page, "Draw a card").PerformClick()
        Assert.Equal(8, hand.Count)
        ' After the draw, 8 of the 60 cards are out of the library, which leaves 52.
        Assert.Contains("Library: 52", Field(Of Label)(page, "lblHand").Text)
        ' Two double-clicks at the first tile's spot take two cards out of the hand, from 8 down
        ' to 6.
        CallPrivate(handGrid, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 20, 20, 0))
        CallPrivate(handGrid, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 20, 20, 0))
        Assert.Equal(6, hand.Count)
        ' A third double-click at the same spot must change nothing once the hand is at 6.
        CallPrivate(handGrid, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 20, 20, 0))
        Assert.Equal(6, hand.Count)
        ' New hand starts over with the mulligan count back at 0.
        Find(Of Button)(page, "New hand").PerformClick()
        Assert.Equal(0, Field(Of Integer)(page, "mulls"))
    End Sub

    <Fact>
    Public Sub J13_NotesAreSavedWhenLeavingThePage()
        CallPrivate(page, "SetMode", "Notes")
        ' Leaving the page must write the typed notes both to the deck in memory and to the
        ' library file on disk.
        Field(Of TextBox)(page, "txtNotes").Text = "Side in Duress vs control"
        m.Form.ShowPage("Dashboard")
        Assert.Equal("Side in Duress vs control", DeckStore.Decks(0).Notes)
        Assert.Contains("Side in Duress vs control", File.ReadAllText(Paths.LibraryFile))
        ' For a deck made in code rather than imported from a log, the meta line starts with this
        ' source text.
        Assert.StartsWith("Source: Created in Deck Vault", Field(Of Label)(page, "lblMeta").Text)
    End Sub

    <Fact>
    Public Sub J15_DuplicateMakesASelectedCopyWithANewId()
        ' Duplicate stores a copy with a suffixed name and a new Id, selects it in the list and
        ' makes it the page's current deck.
        Find(Of Button)(page, "Duplicate").PerformClick()
        Dim copy = Current()
        Assert.Equal("Azorius Fliers (Copy)", copy.Name)
        Assert.NotEqual(DeckStore.Decks(0).Id, copy.Id)
        Assert.Same(copy, Decks().SelectedItem)
        Assert.Equal(4, DeckStore.Decks.Count)
    End Sub

    <Fact>
    Public Sub J16_FavoriteTogglesAndIsSaved()
        Dim fav = Field(Of Button)(page, "btnFav")
        ' Each click flips Favorite, saves the library file and renames the button.
        fav.PerformClick()
        Assert.True(DeckStore.Decks(0).Favorite)
        Assert.Contains("""favorite"":true", File.ReadAllText(Paths.LibraryFile))
        Assert.Equal("Unfavorite", fav.Text)
        fav.PerformClick()
        Assert.False(DeckStore.Decks(0).Favorite)
    End Sub

    <Fact>
    Public Sub J17_DeleteRemovesTheDeckFromStoreAndList()
        ' Removing through the store, not through the page, must still refresh the list and move
        ' the selection on to the next deck.
        DeckStore.Remove(Current())
        Assert.Equal({"Mono Red Aggro", "Niv Wheel"}, Names())
        Assert.DoesNotContain("Azorius Fliers", File.ReadAllText(Paths.LibraryFile))
        Assert.Equal("Mono Red Aggro", Current().Name)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each test builds its own window, so this disposes the one the constructor opened.
        m.Dispose()
    End Sub
End Class
