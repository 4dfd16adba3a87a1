Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Holds one parsed text line before it is resolved to a card. SetCode and Number stay empty unless
''' the line carries a "(SET) number" suffix.
''' </summary>
Public Class ParsedLine
    Public Qty As Integer
    Public Name As String
    Public SetCode As String = ""
    Public Number As String = ""
    Public Board As String = "Main"
End Class

Public Module DeckIO
    ''' <summary>
    ''' A cached card is written as "qty Name (SET) number". An uncached entry falls back to its
    ''' stored name or to "Unknown Card #id".
    ''' </summary>
    Private Sub AppendEntries(sb As StringBuilder, list As List(Of DeckEntry))
        For Each e In list
            Dim c = CardService.Instance.TryGetCached(e.ArenaId)
            If c IsNot Nothing Then
                sb.AppendLine(e.Qty & " " & c.Name & " (" & c.SetCode.ToUpperInvariant() & ") " & c.CollectorNumber)
            Else
                sb.AppendLine(e.Qty & " " & If(e.Name <> "", e.Name, "Unknown Card #" & e.ArenaId))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sections are written in this order: Commander, Companion, Deck, Sideboard, separated by
    ''' blank lines. The "Deck" header is written even when the main list is empty. ParseText
    ''' recognizes these same headers when the text is read back.
    ''' </summary>
    Public Function ToMtgaText(d As Deck) As String
        Dim sb As New StringBuilder()
        If d.Command.Count > 0 Then
            sb.AppendLine("Commander")
            AppendEntries(sb, d.Command)
            sb.AppendLine()
        End If
        If d.Companion.Count > 0 Then
            sb.AppendLine("Companion")
            AppendEntries(sb, d.Companion)
            sb.AppendLine()
        End If
        sb.AppendLine("Deck")
        AppendEntries(sb, d.Main)
        If d.Side.Count > 0 Then
            sb.AppendLine()
            sb.AppendLine("Sideboard")
            AppendEntries(sb, d.Side)
        End If
        Return sb.ToString()
    End Function

    Public Function ToNamesText(d As Deck) As String
        Dim sb As New StringBuilder()
        ' Rows come from DeckView.BuildRows(d, False). No board headers are written, so all boards
        ' come out as one flat list.
        For Each r In DeckView.BuildRows(d, False)
            sb.AppendLine(r.Entry.Qty & " " & r.DisplayName)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' A field containing a comma, quote or line feed is wrapped in quotes, with inner quotes
    ''' doubled. For example, a"b,c becomes "a""b,c".
    ''' </summary>
    Private Function Csv(s As String) As String
        If s Is Nothing Then Return ""
        If s.Contains(",") OrElse s.Contains("""") OrElse s.Contains(vbLf) Then
            Return """" & s.Replace("""", """""") & """"
        End If
        Return s
    End Function

    Public Function ToCsv(d As Deck) As String
        Dim sb As New StringBuilder()
        ' All eleven columns are written for every row. Card-derived cells are left empty when the
        ' row has no card.
        sb.AppendLine("Board,Qty,Name,Set,Number,ManaCost,Cmc,Type,Rarity,PriceUSD,ArenaId")
        For Each r In DeckView.BuildRows(d, False)
            Dim c = r.Card
            sb.AppendLine(String.Join(",", New Object() {Csv(r.Board), r.Entry.Qty, Csv(r.DisplayName),
                                            Csv(If(c Is Nothing, "", c.SetCode.ToUpperInvariant())),
                                            Csv(If(c Is Nothing, "", c.CollectorNumber)),
                                            Csv(If(c Is Nothing, "", c.ManaCost)),
                                            If(c Is Nothing, "", c.Cmc.ToString(Globalization.CultureInfo.InvariantCulture)),
                                            Csv(If(c Is Nothing, "", c.TypeLine)),
                                            Csv(If(c Is Nothing, "", c.Rarity)),
                                            If(c Is Nothing, "", c.PriceUsd.ToString("0.00", Globalization.CultureInfo.InvariantCulture)),
                                            r.Entry.ArenaId}))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Entries without a name are filled from the local card cache when available
    ''' before the deck is serialized.</summary>
    Public Function ToJson(d As Deck) As String
        ' HydrateDeckNames changes the entries of the deck passed in, so the caller's deck also
        ' gains the cached names.
        HydrateDeckNames(d)
        Return Jx.Serialize(d.ToDict())
    End Function

    ''' <summary>
    ''' Only empty names are filled, and only for cards found in the cache. Names that are already
    ''' set are never replaced.
    ''' </summary>
    Public Sub HydrateDeckNames(d As Deck)
        For Each e In d.AllEntries()
            If e.Name = "" Then
                Dim c = CardService.Instance.TryGetCached(e.ArenaId)
                If c IsNot Nothing Then e.Name = c.Name
            End If
        Next
    End Sub

    ''' <summary>
    ''' deckName is changed only when a "name" line appears. Headers are matched case-insensitively,
    ''' with a trailing colon removed. Without any header, the first blank line after a main-deck
    ''' card switches to the sideboard. An "SB:" prefix sends only that one line to the sideboard.
    ''' </summary>
    Public Function ParseText(text As String, ByRef deckName As String) As List(Of ParsedLine)
        Dim lines As New List(Of ParsedLine)
        Dim currentBoard = "Main"
        Dim explicitBoard = False
        ' The pattern captures a quantity, an optional x, the name, and optionally a set code of 2
        ' to 6 letters or digits in parentheses plus a collector number. For example, "4x Some
        ' Card (ABC) 12" gives 4, "Some Card", "ABC" and "12"; "1 Island" gives only a quantity
        ' and a name.
        Dim rx = New Regex("^(\d+)\s*[xX]?\s+(.+?)(?:\s+\(([A-Za-z0-9]{2,6})\)\s*([A-Za-z0-9\-★]+))?\s*$")
        Dim mainSeen = False
        Dim rawLines = text.Replace(vbCr, "").Split(ChrW(10))
        For Each raw In rawLines
            Dim line = raw.Trim()
            If line = "" Then
                ' Once any header has been seen, blank lines no longer change the board.
                If mainSeen AndAlso Not explicitBoard AndAlso currentBoard = "Main" Then currentBoard = "Sideboard"
                Continue For
            End If
            Dim low = line.TrimEnd(":"c).ToLowerInvariant()
            If low = "deck" OrElse low = "maindeck" OrElse low = "main deck" OrElse low = "main" Then currentBoard = "Main" : explicitBoard = True : Continue For
            If low = "sideboard" OrElse low = "side" OrElse low = "side board" Then currentBoard = "Sideboard" : explicitBoard = True : Continue For
            If low = "commander" Then currentBoard = "Commander" : explicitBoard = True : Continue For
            If low = "companion" Then currentBoard = "Companion" : explicitBoard = True : Continue For
            If low = "about" Then Continue For
            ' Substring(5) removes "name:" or "name " and keeps the rest in its original case.
            If low.StartsWith("name:") OrElse low.StartsWith("name ") Then deckName = line.Substring(5).Trim() : Continue For
            Dim board = currentBoard
            If line.StartsWith("SB:", StringComparison.OrdinalIgnoreCase) Then line = line.Substring(3).Trim() : board = "Sideboard"
            Dim m = rx.Match(line)
            ' Lines without a leading quantity, such as free text, are skipped silently.
            If Not m.Success Then Continue For
            Dim pl As New ParsedLine With {.Qty = Integer.Parse(m.Groups(1).Value), .Name = m.Groups(2).Value.Trim(), .Board = board}
            If m.Groups(3).Success Then pl.SetCode = m.Groups(3).Value
            If m.Groups(4).Success Then pl.Number = m.Groups(4).Value
            If board = "Main" Then mainSeen = True
            lines.Add(pl)
        Next
        Return lines
    End Function

    ''' <summary>
    ''' Each line is resolved through CardService. Lines that resolve to nothing or throw are added
    ''' to unresolved as "qty name". Resolved cards are merged by ArenaId within their board. cancel
    ''' is checked before each line and leaves a partial deck, and progress gets the count done and
    ''' the total after each line.
    ''' </summary>
    Public Function BuildDeckFromText(text As String, fallbackName As String, unresolved As List(Of String),
                                      progress As Action(Of Integer, Integer), cancel As Func(Of Boolean)) As Deck
        Dim nm = fallbackName
        Dim lines = ParseText(text, nm)
        Dim deck As New Deck With {.Name = nm, .Source = "Imported from text"}
        Dim done = 0
        For Each pl In lines
            If cancel IsNot Nothing AndAlso cancel() Then Exit For
            Dim card As CardInfo = Nothing
            Try
                card = CardService.Instance.ResolveByName(pl.Name, pl.SetCode, pl.Number)
            Catch ex As Exception
                card = Nothing
            End Try
            If card Is Nothing Then
                unresolved.Add(pl.Qty & " " & pl.Name)
            Else
                Dim list = deck.ListFor(pl.Board)
                Dim ex = list.FirstOrDefault(Function(e) e.ArenaId = card.ArenaId)
                If ex Is Nothing Then
                    list.Add(New DeckEntry With {.ArenaId = card.ArenaId, .Name = card.Name, .Qty = pl.Qty})
                Else
                    ex.Qty += pl.Qty
                End If
            End If
            done += 1
            If progress IsNot Nothing Then progress(done, lines.Count)
        Next
        ' FlushMap runs after the loop, whether or not the import was cancelled.
        CardService.Instance.FlushMap()
        ' The format is set only when there is a commander. If MainCount plus the commander
        ' quantities reaches 90 or more, the format is Historic Brawl; otherwise it is Brawl. For
        ' example, 99+1=100 gives Historic Brawl and 59+1=60 gives Brawl.
        If deck.Command.Count > 0 Then deck.Format = If(deck.MainCount + deck.Command.Sum(Function(e) e.Qty) >= 90, "Historic Brawl", "Brawl")
        Return deck
    End Function
End Module
