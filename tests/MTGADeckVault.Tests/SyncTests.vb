''' <summary>
''' Tests importing decks from the Player logs. MtgaLogImporter.Scan reads the sample logs into Deck
''' objects, DeckStore.Status compares each one with the store, and MergeImported adds or updates
''' them. The scan tests pin down how log lines, ids, names and card entries are read. The last test
''' shows the Backups page reporting on the log path and the backups. SampleLogs must run before any
''' Scan of the sample files, because it copies them and sets LogPath.
''' </summary>
<Collection("Vault")>
Public Class SyncTests
    Public Sub New()
        TestHome.Reset()
    End Sub

    ''' <summary>Copies the sample MTG Arena logs into a folder of their own and points the settings there.</summary>
    Private Function SampleLogs() As String
        ' A new folder for each call keeps copies from different tests apart under the test home.
        Dim dir = Path.Combine(DataHome, "logs-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each n In {"Player.log", "Player-prev.log"}
            File.Copy(RepoFile("stubs", "mtga", n), Path.Combine(dir, n))
        Next
        ' LogPath names Player.log. Player-prev.log beside it is read as well, as the messages in
        ' the scan test show.
        AppSettings.Current.LogPath = Path.Combine(dir, "Player.log")
        Return AppSettings.Current.LogPath
    End Function

    Private Shared Function Scan(logPath As String, Optional messages As List(Of String) = Nothing) As List(Of Deck)
        ' When no list is given, a throwaway one takes the messages.
        Return MtgaLogImporter.Scan(logPath, If(messages, New List(Of String)))
    End Function

    <Fact>
    Public Sub J4_SyncListsNewDecksImportsThemAndThenFindsThemUnchanged()
        UseScryfall()
        Dim found = Scan(SampleLogs())
        Assert.Equal({"Azorius Fliers", "Mono Red Aggro", "Niv-Mizzet Wheel", "Precon: Green Stompy"}, found.Select(Function(d) d.Name).ToArray())
        ' Before the merge, every scanned deck is New to the empty store.
        Assert.All(found, Sub(d) Assert.Equal("New", DeckStore.Status(d)))
        Dim r = DeckStore.MergeImported(found)
        Assert.Equal({4, 0, 0}, {r.Added, r.Updated, r.Unchanged})
        For Each d In found
            ' The card names checked next come from the card data fetched here from the local
            ' server.
            CardService.Instance.EnsureDeckCards(DeckStore.Find(d.Id), Nothing, Nothing)
        Next
        Assert.Equal("Serra Angel", DeckStore.Find(found(0).Id).Main.Single(Function(e) e.ArenaId = 87012).Name)
        ' A second scan of the same logs must match the merged decks, so nothing is reported as
        ' changed.
        Assert.All(Scan(AppSettings.Current.LogPath), Sub(d) Assert.Equal("Unchanged", DeckStore.Status(d)))
    End Sub

    <Fact>
    Public Sub J4_SyncMergeKeepsNotesTagsFavoriteAndCreated()
        Dim mine = NewDeck("Old name", "Standard", 87003, 20)
        mine.Id = "mtga-x" : mine.Notes = "my notes" : mine.Tags = "aggro" : mine.Favorite = True : mine.Created = New Date(2020, 1, 1)
        DeckStore.Decks.Add(mine)
        Dim incoming = NewDeck("New name", "Standard", 87003, 24)
        incoming.Id = "mtga-x"
        ' The same Id with a different name and 24 cards instead of 20 makes the deck Changed.
        Assert.Equal("Changed", DeckStore.Status(incoming))
        Dim r = DeckStore.MergeImported({incoming})
        Assert.Equal(1, r.Updated)
        ' The merge takes the name and cards from the log but keeps the user's notes, tags,
        ' favourite flag and created date on the existing object.
        Assert.Equal({"New name", "my notes", "aggro"}, {mine.Name, mine.Notes, mine.Tags})
        Assert.True(mine.Favorite)
        Assert.Equal(New Date(2020, 1, 1), mine.Created)
        Assert.Equal(24, mine.MainCount)
    End Sub

    <Fact>
    Public Sub LogScan_SkipsRequestLinesAndTheCurrentLogWinsOverThePrevious()
        Dim messages As New List(Of String)
        Dim found = Scan(SampleLogs(), messages)
        ' A deck seen only in a request line must not be imported.
        Assert.DoesNotContain(found, Function(d) d.Name = "Request Echo")
        Assert.Equal(60, found.Single(Function(d) d.Name = "Mono Red Aggro").MainCount)
        Assert.Equal(3, found.Single(Function(d) d.Name = "Mono Red Aggro").Main.Single(Function(e) e.ArenaId = 87023).Qty)
        ' The previous log is read first and the current one second. The current log's Mono Red
        ' Aggro, with 3 copies of 87023 and 60 cards, is therefore the one kept.
        Assert.Equal({"Read Player-prev.log", "Read Player.log"}, messages.Select(Function(m) m.Substring(0, m.IndexOf(" ("))).ToArray())
    End Sub

    <Fact>
    Public Sub LogScan_ReadsKeyedDecksWithSummariesCommandZoneAndPreconNames()
        Dim found = Scan(SampleLogs())
        Dim brawl = found.Single(Function(d) d.MtgaId = "9b7d2c41-0003-4a55-8f2e-6a1f00000003")
        Assert.Equal("Niv-Mizzet Wheel", brawl.Name)
        Assert.Equal("Historic Brawl", brawl.Format)
        Assert.Equal(87031, brawl.Command.Single().ArenaId)
        ' Main holds 99 cards, with the commander kept apart in the command zone.
        Assert.Equal(99, brawl.MainCount)
        Dim precon = found.Single(Function(d) d.Name.StartsWith("Precon"))
        ' The deck Id is the log's deck id with mtga- in front.
        Assert.Equal("mtga-c02f6b19-0004-4d1a-a3c5-6a1f00000004", precon.Id)
        Assert.Equal(2, precon.SideCount)
    End Sub

    <Fact>
    Public Sub LogScan_IdFallbacksMergedCardsAndDecksWithoutCards()
        Dim log = Path.Combine(DataHome, "fallback.log")
        ' A response header line is followed by a JSON array of two decks. The first has only
        ' deckId and lists card 5 twice, once under grpId and once under cardId. The second has no
        ' cards.
        File.WriteAllText(log, "<== Deck.GetDeckListsV3(1)" & vbLf &
            "[{""deckId"":""abcdef123"",""mainDeck"":[{""grpId"":5,""quantity"":2},{""cardId"":5,""quantity"":1}]}," &
            "{""id"":""empty"",""name"":""Nothing"",""mainDeck"":[]}]" & vbLf)
        Dim d = Scan(log).Single()
        ' Without a name, the deck is called MTGA Deck plus the first six characters of its id.
        ' Without a format, it gets Other.
        Assert.Equal({"mtga-abcdef123", "MTGA Deck abcdef", "Other"}, {d.Id, d.Name, d.Format})
        ' The two entries for card 5 merge into one of 2+1 = 3, and the empty deck is dropped,
        ' which Single confirms.
        Assert.Equal(3, d.Main.Single().Qty)
    End Sub

    <Fact>
    Public Sub LogScan_CleanNameRewritesOnlyLocalisationKeys()
        ' Only names that start as localisation keys are rewritten. Other names are trimmed but
        ' keep their underscores, and Nothing gives an empty string.
        Assert.Equal("Precon: Red Deck", MtgaLogImporter.CleanName("?=?Loc/A/Precon_Red_Deck"))
        Assert.Equal("My_Deck", MtgaLogImporter.CleanName("  My_Deck "))
        Assert.Equal("", MtgaLogImporter.CleanName(Nothing))
    End Sub

    <Fact>
    Public Sub J24_BackupsPageShowsTheLogFoundAndTheBackups()
        SampleLogs()
        DeckStore.Decks.Add(NewDeck("A", "Standard", 87003, 20))
        DeckStore.CreateBackup("manual")
        Using m As New OpenMain()
            m.Form.ShowPage("Backups")
            Dim page = m.Page(Of BackupsPage)("backups")
            Assert.StartsWith("Found  -  2.5 KB", Field(Of Label)(page, "lblLogState").Text)
            Assert.StartsWith("1 deck(s) in your vault", Field(Of Label)(page, "lblVault").Text)
            Dim row = Field(Of ListView)(page, "lv").Items(0)
            ' Sub items 1, 2 and 4 hold the backup kind, its deck count and its file name.
            Assert.Equal({"Manual", "1"}, {row.SubItems(1).Text, row.SubItems(2).Text})
            Assert.EndsWith("_manual.zip", row.SubItems(4).Text)
            ' A log path in a folder that does not exist must show Not found once the page
            ' refreshes.
            AppSettings.Current.LogPath = Path.Combine(DataHome, "nowhere", "Player.log")
            page.RefreshData()
            Assert.StartsWith("Not found", Field(Of Label)(page, "lblLogState").Text)
        End Using
    End Sub
End Class
