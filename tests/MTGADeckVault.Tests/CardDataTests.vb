''' <summary>
''' Covers the card service, the deck rules, the statistics and the list view. The card service
''' fetches queued cards in the background, raises events, caches JSON and images on disk, and
''' reports a network failure only once per notice window. DeckRules normalises formats and checks
''' size, copy, legality and colour-identity limits. DeckStats computes counts, and DeckView orders
''' the display rows. The Loaded helper fills card data synchronously first, because rules and stats
''' read it.
''' </summary>
<Collection("Vault")>
Public Class CardDataTests
    Public Sub New()
        TestHome.Reset()
        UseScryfall()
    End Sub

    ''' <summary>
    ''' EnsureDeckCards is called with Nothing for both callbacks and fills the deck's card data
    ''' before returning.
    ''' </summary>
    Private Shared Function Loaded(d As Deck) As Deck
        CardService.Instance.EnsureDeckCards(d, Nothing, Nothing)
        Return d
    End Function

    Private Shared Function Errors(d As Deck) As String()
        Return DeckRules.Validate(Loaded(d)).Errors.ToArray()
    End Function

    <Fact>
    Public Sub J32_QueuedCardsArriveInTheBackgroundAndAreCachedOnDisk()
        ' The CardLoaded event can be raised off the test thread, so the ids are collected in a
        ' concurrent queue. The handler is removed in Finally so later tests don't receive it from
        ' the shared instance.
        Dim loaded As New Collections.Concurrent.ConcurrentQueue(Of Integer)
        Dim h As CardService.CardLoadedEventHandler = Sub(id) loaded.Enqueue(id)
        AddHandler CardService.Instance.CardLoaded, h
        Try
            CardService.Instance.QueueDeck(NewDeck("x", "Standard", 87012, 4, 87034, 1))
            ' The test waits for both the empty queue and two events; an empty queue alone does
            ' not guarantee the last event has been delivered.
            WaitFor(Function() CardService.Instance.PendingCount() = 0 AndAlso loaded.Count = 2)
        Finally
            RemoveHandler CardService.Instance.CardLoaded, h
        End Try
        Assert.Equal({87012, 87034}, loaded.OrderBy(Function(i) i).ToArray())
        Dim delver = CardService.Instance.Peek(87034)
        Assert.True(delver.HasBackFace)
        Assert.Equal("{U}", delver.ManaCost)
        Assert.True(File.Exists(Path.Combine(Paths.CardsDir, delver.ScryfallId & ".json")))
        ' The map file is read only after FlushMap. It maps the arena id, as a string key, to the
        ' Scryfall id.
        CardService.Instance.FlushMap()
        Assert.Contains("""87034"":""" & delver.ScryfallId & """", File.ReadAllText(Paths.MapFile))
        Dim url = delver.ImageUrl(False, True)
        ' The first GetImage call returns Nothing and the image arrives later, so PeekImage is
        ' polled until it is set.
        Assert.Null(CardService.Instance.GetImage(url))
        WaitFor(Function() CardService.Instance.PeekImage(url) IsNot Nothing)
        Assert.Equal(146, CardService.Instance.PeekImage(url).Width)
    End Sub

    <Fact>
    Public Sub J32_ANetworkFailureIsReportedOnce()
        AppSettings.Current.ApiBase = "http://127.0.0.1:9"
        ' Another test's failure may have used up the one notice every 20 seconds.
        GetType(CardService).GetField("lastNetNotice", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(CardService.Instance, DateTime.MinValue)
        Dim said As New Collections.Concurrent.ConcurrentQueue(Of String)
        Dim h As CardService.NetworkProblemEventHandler = Sub(msg) said.Enqueue(msg)
        AddHandler CardService.Instance.NetworkProblem, h
        Try
            CardService.Instance.Queue(86001)
            CardService.Instance.Queue(86002)
            WaitFor(Function() CardService.Instance.PendingCount() = 0)
        Finally
            RemoveHandler CardService.Instance.NetworkProblem, h
        End Try
        ' Two failing cards in a row produce a single notice.
        Assert.Single(said)
        ' A failed fetch leaves nothing in the cache.
        Assert.Null(CardService.Instance.TryGetCached(86001))
    End Sub

    <Fact>
    Public Sub J14_PropertiesNormaliseTheFormatAndSaveTagsAndFavorite()
        Dim d = NewDeck("Old", "Standard")
        Using dlg As New DeckPropsDialog(d, "Deck properties")
            Field(Of TextBox)(dlg, "txtName").Text = " New name "
            Field(Of ComboBox)(dlg, "cmbFormat").Text = "historic-brawl"
            Field(Of TextBox)(dlg, "txtTags").Text = " combo "
            Field(Of CheckBox)(dlg, "chkFav").Checked = True
            dlg.ApplyTo(d)
        End Using
        ' The name and tags are trimmed, and "historic-brawl" becomes "Historic Brawl".
        Assert.Equal({"New name", "Historic Brawl", "combo"}, {d.Name, d.Format, d.Tags})
        Assert.True(d.Favorite)
    End Sub

    <Fact>
    Public Sub Rules_NormalizeFormatChecksHistoricBrawlBeforeItsParts()
        ' "HistoricBrawl" must map to Historic Brawl, not to Historic or Brawl. Unknown inputs
        ' also map: "QuickDraft" becomes Limited, whitespace becomes Other, and Cube is kept.
        Assert.Equal({"Historic Brawl", "Brawl", "Timeless", "Explorer", "Historic", "Standard", "Limited", "Other", "Cube"},
                     {"HistoricBrawl", "standard_brawl", "Timeless", "explorer", "HISTORIC", "Standard", "QuickDraft", " ", "Cube"}.
                        Select(Function(f) DeckRules.NormalizeFormat(f)).ToArray())
    End Sub

    <Fact>
    Public Sub Rules_DeckSizesPerFormat()
        Assert.Empty(Errors(NewDeck("s", "Standard", 87000, 60)))
        ' An Explorer deck with 59 main and 16 side cards breaks both limits. The errors come main
        ' first, then sideboard.
        Assert.Equal({"Main deck needs at least 60 cards (you have 59).", "Sideboard can have at most 15 cards (you have 16)."},
                     Errors(NewDeck("s", "Explorer", 87000, 59).With(Sub(d) d.Side.Add(New DeckEntry With {.ArenaId = 87001, .Qty = 16}))))
        Assert.Equal({"Limited decks need at least 40 cards (you have 39)."}, Errors(NewDeck("l", "Limited", 87000, 39)))
        ' Other has no size rule, so a single card passes.
        Assert.Empty(Errors(NewDeck("o", "Other", 87000, 1)))
        ' A Brawl deck without a commander gets two errors. The count excludes the missing
        ' commander, so it reads 59.
        Assert.Equal({"Choose a commander (right-click a card > Set as Commander).", "Brawl decks need exactly 60 cards including the commander (you have 59)."},
                     Errors(NewDeck("b", "Brawl", 87000, 59)))
    End Sub

    <Fact>
    Public Sub Rules_CopyLimitsSpareBasicsAndRestrictTimeless()
        Assert.Equal({"Too many copies: Serra Angel x5 (max 4)"}, Errors(NewDeck("s", "Standard", 87000, 55, 87012, 5)))
        ' Timeless allows only one copy of the card its message names, while Historic accepts two.
        Assert.Equal({"Too many copies: Oko, Thief of Crowns x2 (max 1)"}, Errors(NewDeck("t", "Timeless", 87000, 58, 87033, 2)))
        Assert.Empty(Errors(NewDeck("h", "Historic", 87000, 58, 87033, 2)))
    End Sub

    <Fact>
    Public Sub Rules_LegalityAndCommanderColourIdentity()
        Assert.Equal({"Not legal in Standard: Goblin Guide"}, Errors(NewDeck("s", "Standard", 87003, 56, 87022, 4)))
        ' The main deck holds 30 + 28 + 1 = 59 cards. The commander added next makes 60, so only
        ' the identity error remains.
        Dim brawl = NewDeck("b", "Brawl", 87001, 30, 87003, 28, 87019, 1)
        brawl.Command.Add(New DeckEntry With {.ArenaId = 87031, .Qty = 1})
        Assert.Equal({"Outside the commander's color identity: Vampire Nighthawk"}, Errors(brawl))
    End Sub

    <Fact>
    Public Sub Stats_CurveColoursPipsTypesPriceAndWildcards()
        ' Only Main is counted: the sideboard copy adds nothing to the curve, the types or the
        ' wildcards.
        Dim d = Loaded(NewDeck("s", "Standard", 87012, 6, 87030, 2, 87027, 1, 87028, 1, 87000, 10))
        d.Side.Add(New DeckEntry With {.ArenaId = 87012, .Qty = 1})
        Dim s = DeckStats.Compute(d)
        ' The curve totals 10, matching the nonland copies. AvgCmc 4.2 is their mana-value total
        ' divided by those 10.
        Assert.Equal({1, 0, 2, 0, 0, 6, 0, 1}, s.Curve)
        Assert.Equal({10, 10, 20}, {s.Lands, s.Nonlands, s.Total})
        Assert.Equal(4.2, s.AvgCmc, 3)
        Assert.Equal({8, 2, 2}, {"W", "R", "C"}.Select(Function(c) s.CountOf(s.CardsByColor, c)).ToArray())
        ' The six Serra Angels at {3}{W}{W} give 12 white pips. The other 2 come from the
        ' remaining main cards.
        Assert.Equal({14, 2}, {"W", "R"}.Select(Function(c) s.CountOf(s.Pips, c)).ToArray())
        Assert.Equal(8, s.CountOf(s.Types, "Creature"))
        Assert.Equal(2.55, s.PriceUsd, 3)
        ' Wild("common") is 2 although Main also holds 10 copies of card 87000, so those copies
        ' add nothing to the wildcard counts.
        Assert.Equal({2, 6, 0}, {s.Wild("common"), s.Wild("uncommon"), s.Wild("rare")})
    End Sub

    <Fact>
    Public Sub View_RowsRunCommanderTypesByCostThenNameAndSideboardLast()
        Dim d = Loaded(NewDeck("v", "Brawl", 87000, 1, 87014, 1, 87013, 1, 87016, 1, 87012, 1, 87027, 1, 12345678, 1))
        d.Command.Add(New DeckEntry With {.ArenaId = 87031, .Qty = 1})
        d.Side.Add(New DeckEntry With {.ArenaId = 87021, .Qty = 1})
        Dim rows = DeckView.BuildRows(d, False)
        ' The unknown id 12345678 gets its own "Loading card data..." group before the sideboard.
        Assert.Equal({"Commander", "Creatures", "Creatures", "Creatures", "Sorceries", "Enchantments", "Lands", "Loading card data...", "Sideboard"},
                     rows.Select(Function(r) r.Group).ToArray())
        ' Creatures sort by cost and then by name.
        Assert.Equal({"Ornithopter", "Air Elemental", "Serra Angel"}, rows.Skip(1).Take(3).Select(Function(r) r.DisplayName).ToArray())
        Assert.Equal("Card #12345678", rows(7).DisplayName)
    End Sub
End Class

''' <summary>
''' With runs a change on a deck and returns the same deck, so setup can happen inside an
''' expression.
''' </summary>
Friend Module DeckExtensions
    <Runtime.CompilerServices.Extension>
    Public Function [With](d As Deck, change As Action(Of Deck)) As Deck
        change(d)
        Return d
    End Function
End Module
