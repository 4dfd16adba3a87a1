''' <summary>
''' Tests turning deck text into decks and decks back into text. Import uses ParseText to split
''' lines into boards, quantities, set codes and numbers, and BuildDeckFromText to resolve names
''' into cards and pick a format. Export writes Arena text, CSV and JSON for one deck, and plain
''' text files for the whole library. The last test cancels a card download to check that nothing is
''' written.
''' </summary>
<Collection("Vault")>
Public Class DeckTextTests
    Public Sub New()
        TestHome.Reset()
    End Sub

    <Fact>
    Public Sub J5_ImportBuildsTheDeckAndListsUnknownLines()
        UseScryfall()
        Dim notFound As New List(Of String)
        ' "Name:" sets the deck name, and "4x" is read as 4. The lower-case "divination" is
        ' resolved to the card's proper name. An unresolved line is kept verbatim in notFound, and
        ' the card after the blank line goes to the sideboard.
        Dim d = DeckIO.BuildDeckFromText("Name: Angels" & vbLf & "4 Serra Angel (FDN) 15" & vbLf & "4x Lightning Bolt" & vbLf &
                                         "20 Plains" & vbLf & "3 divination" & vbLf & "2 Totally Made Up Card" & vbLf & vbLf & "2 Duress",
                                         "Imported Deck", notFound, Nothing, Nothing)
        Assert.Equal("Angels", d.Name)
        Assert.Equal({87012, 87010, 87000, 87018}, d.Main.Select(Function(e) e.ArenaId).ToArray())
        Assert.Equal("Divination", d.Main(3).Name)
        Assert.Equal(87021, d.Side.Single().ArenaId)
        Assert.Equal({"2 Totally Made Up Card"}, notFound.ToArray())
        DeckStore.Add(d)
        Assert.Contains("""name"":""Angels""", File.ReadAllText(Paths.LibraryFile))
    End Sub

    <Fact>
    Public Sub J5_ImportWithACommanderBecomesBrawl()
        UseScryfall()
        Dim d = DeckIO.BuildDeckFromText("Commander" & vbLf & "1 Niv-Mizzet, Parun" & vbLf & vbLf & "Deck" & vbLf & "40 Island" & vbLf & "49 Mountain",
                                         "X", New List(Of String), Nothing, Nothing)
        Assert.Equal("Historic Brawl", d.Format)
        ' Only a quantity changes before the round trip. The re-imported deck becomes Brawl
        ' instead of Historic Brawl, so the format follows the card count.
        d.Main(1).Qty = 30
        Assert.Equal("Brawl", DeckIO.BuildDeckFromText(DeckIO.ToMtgaText(d), "X", New List(Of String), Nothing, Nothing).Format)
    End Sub

    <Fact>
    Public Sub ParseText_HeadersSideboardMarkersSetsAndNumbers()
        Dim name = "fallback"
        ' ParseText changes the caller's name variable, so it takes that argument ByRef. "Name My
        ' Deck" works without a colon.
        Dim lines = DeckIO.ParseText("About" & vbCrLf & "Name My Deck" & vbCrLf & "Companion" & vbCrLf & "1 Lurrus" & vbCrLf &
                                     "Deck" & vbCrLf & "4 Opt (XLN) 65" & vbCrLf & "SB: 2 Negate" & vbCrLf & vbCrLf & "3 Shock", name)
        Assert.Equal("My Deck", name)
        ' An explicit "Deck" header means the later blank line does not start a sideboard; only
        ' the "SB:" prefix does.
        Assert.Equal({"Companion", "Main", "Sideboard", "Main"}, lines.Select(Function(l) l.Board).ToArray())
        Assert.Equal({"XLN", "65"}, {lines(1).SetCode, lines(1).Number})
        Assert.Equal(2, lines(2).Qty)
    End Sub

    <Fact>
    Public Sub ParseText_BlankLineStartsTheSideboardOnlyAfterMainCardsWithoutHeaders()
        Dim n = ""
        ' A leading blank line is ignored. A blank line after main cards starts the sideboard only
        ' when no "Deck" header was seen.
        Assert.Equal({"Main", "Main", "Sideboard"}, DeckIO.ParseText(vbLf & "4 Opt" & vbLf & "2 Shock" & vbLf & vbLf & "1 Negate", n).Select(Function(l) l.Board).ToArray())
        Assert.Equal({"Main", "Main"}, DeckIO.ParseText("Deck" & vbLf & "4 Opt" & vbLf & vbLf & "1 Negate", n).Select(Function(l) l.Board).ToArray())
    End Sub

    <Fact>
    Public Sub J18_ExportWritesArenaTextCsvAndJson()
        UseScryfall()
        Dim d = NewDeck("Fliers", "Standard", 87012, 4, 87000, 20)
        d.Side.Add(New DeckEntry With {.ArenaId = 87021, .Qty = 2})
        d.Command.Add(New DeckEntry With {.ArenaId = 99999999, .Qty = 1, .Name = "Lost Card"})
        CardService.Instance.EnsureDeckCards(d, Nothing, Nothing)
        ' An unknown card is written with its stored name and no set or number. Sections are
        ' separated by blank lines, and the text ends with a newline.
        Assert.Equal("Commander|1 Lost Card||Deck|4 Serra Angel (FDN) 15|20 Plains (FDN) 272||Sideboard|2 Duress (FDN) 62|",
                     DeckIO.ToMtgaText(d).Replace(Environment.NewLine, "|"))
        Dim csv = DeckIO.ToCsv(d).Split({Environment.NewLine}, StringSplitOptions.None)
        ' The CSV columns are board, quantity, name, set, number, cost, mana value, type, rarity,
        ' price and arena id.
        Assert.Equal("Main,4,Serra Angel,FDN,15,{3}{W}{W},5,Creature — Angel,uncommon,0.20,87012", csv(2))
        Assert.Contains("""name"":""Serra Angel""", DeckIO.ToJson(d))
    End Sub

    <Fact>
    Public Sub ToCsv_QuotesCommasAndQuotes()
        Dim d As New Deck
        d.Main.Add(New DeckEntry With {.ArenaId = 99999998, .Qty = 1, .Name = "Ash, the ""Wise"""})
        ' A field holding a comma is quoted, and each inner quote is doubled.
        Assert.StartsWith("Main,1,""Ash, the """"Wise"""""",", DeckIO.ToCsv(d).Split({Environment.NewLine}, StringSplitOptions.None)(1))
    End Sub

    <Fact>
    Public Sub J27_ExportAllWritesOneTextFilePerDeckWithDistinctNames()
        DeckStore.Decks.Add(NewDeck("Burn", "Standard", 87003, 20))
        DeckStore.Decks.Add(NewDeck("burn", "Standard", 87003, 21))
        DeckStore.Decks.Add(NewDeck("A/B", "Standard", 87003, 22))
        Dim dir = Path.Combine(DataHome, "export-" & Guid.NewGuid().ToString("N"))
        DeckStore.ExportAllToFolder(dir)
        ' "/" becomes "_", and a name that clashes when case is ignored gets " (2)". The ordinal
        ' sort puts upper case before lower case.
        Assert.Equal({"A_B.txt", "Burn.txt", "burn (2).txt"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray())
        ' No card source is set up in this test, so the export writes the placeholder "Unknown
        ' Card #" plus the id.
        Assert.Contains("21 Unknown Card #87003", File.ReadAllText(Path.Combine(dir, "burn (2).txt")))
    End Sub

    <Fact>
    Public Sub J27_CancellingTheCardDownloadExportsNothing()
        UseScryfall()
        For i = 1 To 3
            DeckStore.Decks.Add(NewDeck("Deck " & i, "Standard", 70000 + i * 10, 1, 70001 + i * 10, 1, 70002 + i * 10, 1))
        Next
        Dim dir = Directory.CreateDirectory(Path.Combine(DataHome, "export-" & Guid.NewGuid().ToString("N"))).FullName
        Using New OpenMain()
            ' The folder dialog is answered with OK and the chosen folder, and the progress dialog
            ' with Cancel. After cancelling, the folder must stay empty.
            Answer("DialogForm", "OK", dir)
            Answer("ProgressForm", "Cancel")
            Actions.ExportAllText()
        End Using
        Assert.Empty(Directory.GetFiles(dir))
    End Sub
End Class
