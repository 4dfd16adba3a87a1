Imports System.Text
Imports System.Text.RegularExpressions

Public Class MtgaLogImporter

    ''' <summary>
    ''' Builds the default log location from the user profile folder. Nothing here checks whether
    ''' the file exists; Scan skips missing files.
    ''' </summary>
    Public Shared Function DefaultLogPath() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
                               "AppData", "LocalLow", "Wizards Of The Coast", "MTGA", "Player.log")
    End Function

    ''' <summary>
    ''' The file is opened with ReadWrite and Delete sharing, so it can be read while another
    ''' process still has it open for writing or renames it. The whole file is decoded as UTF-8 into
    ''' one string.
    ''' </summary>
    Private Shared Function ReadShared(path As String) As String
        Using fs = New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
            Using sr = New IO.StreamReader(fs, Encoding.UTF8)
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>Scans current and previous logs for MTGA deck payloads.</summary>
    Public Shared Function Scan(logPath As String, messages As List(Of String)) As List(Of Deck)
        ' found holds one Deck per deck Id and keeps the latest copy, while order records each Id
        ' the first time it is seen. Both are filled by BuildDeck through ScanText.
        Dim found As New Dictionary(Of String, Deck)()
        Dim order As New List(Of String)()
        Dim files As New List(Of String)()
        ' The previous log is queued before the current one. BuildDeck overwrites entries by Id,
        ' so a deck that appears in both logs ends up with the current log's copy. The equality
        ' check stops the same file from being read twice when logPath itself points at the
        ' previous log.
        Dim prev = IO.Path.Combine(IO.Path.GetDirectoryName(logPath), "Player-prev.log")
        If IO.File.Exists(prev) AndAlso Not String.Equals(prev, logPath, StringComparison.OrdinalIgnoreCase) Then files.Add(prev)
        If IO.File.Exists(logPath) Then files.Add(logPath)

        For Each f In files
            ' A read failure is added to messages and scanning moves on to the next file, so
            ' messages must not be Nothing.
            Try
                Dim text = ReadShared(f)
                ' The size passed to Paths.FormatBytes is the character count of the decoded text.
                messages.Add("Read " & IO.Path.GetFileName(f) & " (" & Paths.FormatBytes(text.Length) & ")")
                ScanText(text, found, order)
            Catch ex As Exception
                messages.Add("Could not read " & IO.Path.GetFileName(f) & ": " & ex.Message)
            End Try
        Next

        Dim ordered As New List(Of Deck)
        For Each id In order
            ordered.Add(found(id))
        Next
        ' OrderBy is a stable sort, so decks whose names match case-insensitively keep their
        ' first-seen order.
        Return ordered.OrderBy(Function(d) d.Name, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Private Shared Sub ScanText(text As String, found As Dictionary(Of String, Deck), order As List(Of String))
        ' Each marker is searched for independently across the whole text. A payload after either
        ' marker is extracted from the position just past the marker.
        Dim markers = New String() {"Deck.GetDeckListsV3", "StartHook"}
        For Each m In markers
            Dim idx = 0
            While True
                ' idx is moved past the marker after every hit, so the next search starts after it
                ' and the loop always ends.
                idx = text.IndexOf(m, idx, StringComparison.Ordinal)
                If idx < 0 Then Exit While
                idx += m.Length
                ' The search runs backward from the start of the marker to the previous line feed.
                ' If there is none, lineStart is -1 and the prefix starts at position 0. For
                ' example, in "x\n==> Deck.GetDeckListsV3 {..}" the prefix is "==> ", so that hit
                ' is skipped.
                Dim lineStart = text.LastIndexOf(ChrW(10), idx - m.Length)
                Dim prefix = text.Substring(lineStart + 1, idx - m.Length - (lineStart + 1))
                If prefix.Contains("==>") Then
                    ' skip
                Else
                    Dim payload = ExtractJson(text, idx)
                    If payload IsNot Nothing Then ProcessPayload(payload, found, order)
                End If
            End While
        Next
    End Sub

    ''' <summary>
    ''' A payload must start with a brace or bracket within 160 characters after the marker.
    ''' Brackets and braces share one depth counter and their kinds are not matched against each
    ''' other. Characters inside quoted strings, including escaped quotes, are ignored. For example,
    ''' from {"a":"}"} the quoted } is skipped and the final } brings depth to 0, so the whole
    ''' object is returned. Nothing is returned if no opener is found or the text ends first.
    ''' </summary>
    Private Shared Function ExtractJson(text As String, start As Integer) As String
        Dim limit = Math.Min(text.Length, start + 160)
        Dim begin = -1
        For i = start To limit - 1
            If text(i) = "{"c OrElse text(i) = "["c Then begin = i : Exit For
        Next
        If begin < 0 Then Return Nothing
        Dim depth = 0, inStr = False, esc = False
        For j = begin To text.Length - 1
            Dim c = text(j)
            If inStr Then
                If esc Then
                    esc = False
                ElseIf c = "\"c Then
                    esc = True
                ElseIf c = """"c Then
                    inStr = False
                End If
            Else
                If c = """"c Then
                    inStr = True
                ElseIf c = "{"c OrElse c = "["c Then
                    depth += 1
                ElseIf c = "}"c OrElse c = "]"c Then
                    depth -= 1
                    If depth = 0 Then Return text.Substring(begin, j - begin + 1)
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A payload that makes Jx.Parse throw is dropped without any message.
    ''' </summary>
    Private Shared Sub ProcessPayload(js As String, found As Dictionary(Of String, Deck), order As List(Of String))
        Dim node As Object = Nothing
        Try
            node = Jx.Parse(js)
        Catch
            Return
        End Try
        Walk(node, 0, found, order)
    End Sub

    ''' <summary>
    ''' Recursion stops once depth passes 4, so only nodes at levels 0 to 4 are inspected. An object
    ''' with a "Decks" key is treated as a deck-list response, and an object with "mainDeck" as a
    ''' single deck. Any other object has each of its values walked one level deeper.
    ''' </summary>
    Private Shared Sub Walk(node As Object, depth As Integer, found As Dictionary(Of String, Deck), order As List(Of String))
        If depth > 4 OrElse node Is Nothing Then Return
        Dim d = Jx.AsDict(node)
        If d IsNot Nothing Then
            If Jx.HasKey(d, "Decks") Then
                ' Summaries are indexed by DeckId so they can supply a name and format to decks
                ' that lack them. A missing DeckId is stored under the empty key, and later
                ' duplicates replace earlier ones.
                Dim summaries = New Dictionary(Of String, Dictionary(Of String, Object))
                Dim sumNode = Jx.Find(d, "DeckSummariesV2")
                ' The V2 summaries are used when present. The older key is read only if the V2 key
                ' is absent.
                If sumNode Is Nothing Then sumNode = Jx.Find(d, "DeckSummaries")
                For Each s In Jx.AsList(sumNode)
                    Dim sd = Jx.AsDict(s)
                    If sd IsNot Nothing Then summaries(Jx.GetS(sd, "DeckId", "")) = sd
                Next
                Dim decksNode = Jx.Find(d, "Decks")
                Dim dict = Jx.AsDict(decksNode)
                ' Decks can come as an object keyed by deck id or as a list. In a list, each
                ' element carries its own "id" or "deckId".
                If dict IsNot Nothing Then
                    For Each kv In dict
                        Dim dv = Jx.AsDict(kv.Value)
                        Dim sm As Dictionary(Of String, Object) = Nothing
                        summaries.TryGetValue(kv.Key, sm)
                        If dv IsNot Nothing Then BuildDeck(kv.Key, dv, sm, found, order)
                    Next
                Else
                    For Each e In Jx.AsList(decksNode)
                        Dim dv = Jx.AsDict(e)
                        If dv Is Nothing Then Continue For
                        ' "id" is preferred and "deckId" is the fallback. If both are missing, the
                        ' id is "" and BuildDeck later generates one.
                        Dim id = Jx.GetS(dv, "id", Jx.GetS(dv, "deckId", ""))
                        Dim sm As Dictionary(Of String, Object) = Nothing
                        summaries.TryGetValue(id, sm)
                        BuildDeck(id, dv, sm, found, order)
                    Next
                End If
            ElseIf Jx.HasKey(d, "mainDeck") Then
                BuildDeck(Jx.GetS(d, "id", Jx.GetS(d, "deckId", "")), d, Nothing, found, order)
            Else
                For Each v In d.Values
                    Walk(v, depth + 1, found, order)
                Next
            End If
        Else
            ' Elements that carry "mainDeck" are built as decks directly; every other element is
            ' walked one level deeper.
            For Each e In Jx.AsList(node)
                Dim ed = Jx.AsDict(e)
                If ed IsNot Nothing AndAlso Jx.HasKey(ed, "mainDeck") Then
                    BuildDeck(Jx.GetS(ed, "id", Jx.GetS(ed, "deckId", "")), ed, Nothing, found, order)
                Else
                    Walk(e, depth + 1, found, order)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ids or quantities of zero or less are ignored. A repeated card adds its quantity to the
    ''' existing entry, so each ArenaId appears at most once in a list.
    ''' </summary>
    Private Shared Sub AddMerged(list As List(Of DeckEntry), id As Integer, qty As Integer)
        If id <= 0 OrElse qty <= 0 Then Return
        Dim ex = list.FirstOrDefault(Function(e) e.ArenaId = id)
        If ex Is Nothing Then
            list.Add(New DeckEntry With {.ArenaId = id, .Qty = qty})
        Else
            ex.Qty += qty
        End If
    End Sub

    ''' <summary>
    ''' The layout is chosen from the first element. Objects give cardId, falling back to grpId,
    ''' plus quantity. Otherwise the array alternates id and quantity: [123,4,456,1] yields 4 of 123
    ''' and 1 of 456. A trailing odd element is ignored because the loop stops at Count-2.
    ''' </summary>
    Private Shared Function ReadCards(node As Object) As List(Of DeckEntry)
        Dim arr = Jx.AsList(node)
        Dim outList As New List(Of DeckEntry)
        If arr.Count = 0 Then Return outList
        If Jx.AsDict(arr(0)) IsNot Nothing Then
            For Each e In arr
                Dim ed = Jx.AsDict(e)
                If ed Is Nothing Then Continue For
                Dim id = Jx.GetI(ed, "cardId", 0)
                If id = 0 Then id = Jx.GetI(ed, "grpId", 0)
                AddMerged(outList, id, Jx.GetI(ed, "quantity", 0))
            Next
        Else
            For i = 0 To arr.Count - 2 Step 2
                AddMerged(outList, Jx.ToInt(arr(i)), Jx.ToInt(arr(i + 1)))
            Next
        End If
        Return outList
    End Function

    ''' <summary>
    ''' Only names starting with the "?=?Loc/" prefix are rewritten: the last path segment is kept,
    ''' underscores become spaces, and a leading "Precon " becomes "Precon: ". For example,
    ''' "?=?Loc/A/Precon_Red_Deck" becomes "Precon: Red Deck". Other names are only trimmed, and
    ''' Nothing becomes "".
    ''' </summary>
    Public Shared Function CleanName(n As String) As String
        If n Is Nothing Then Return ""
        If n.StartsWith("?=?Loc/", StringComparison.Ordinal) Then
            Dim idx = n.LastIndexOf("/"c)
            n = n.Substring(idx + 1).Replace("_", " ")
            n = Regex.Replace(n, "^Precon\s+", "Precon: ")
        End If
        Return n.Trim()
    End Function

    Private Shared Sub BuildDeck(id As String, d As Dictionary(Of String, Object), summary As Dictionary(Of String, Object), found As Dictionary(Of String, Deck), order As List(Of String))
        Dim main = ReadCards(Jx.Find(d, "mainDeck"))
        Dim side = ReadCards(Jx.Find(d, "sideboard"))
        Dim cmd = ReadCards(Jx.Find(d, "commandZone"))
        Dim comp = ReadCards(Jx.Find(d, "companions"))
        ' Entries with no main-deck or command-zone cards are not treated as decks and add
        ' nothing.
        If main.Count + cmd.Count = 0 Then Return
        ' A generated GUID makes every id-less occurrence a separate deck, even if the same
        ' payload is scanned twice.
        If String.IsNullOrEmpty(id) Then id = Guid.NewGuid().ToString("N")
        Dim name = Jx.GetS(d, "name", "")
        If name = "" AndAlso summary IsNot Nothing Then name = Jx.GetS(summary, "Name", "")
        ' This is the last fallback after the deck's own name and the summary's Name. For example,
        ' id "abcdef123" gives "MTGA Deck abcdef".
        If name = "" Then name = "MTGA Deck " & id.Substring(0, Math.Min(6, id.Length))
        Dim fmt = Jx.GetS(d, "format", "")
        ' The format comes from a summary attribute named "Format", matched case-insensitively. If
        ' several match, the last one wins.
        If fmt = "" AndAlso summary IsNot Nothing Then
            For Each a In Jx.GetList(summary, "Attributes")
                Dim ad = Jx.AsDict(a)
                If ad IsNot Nothing AndAlso String.Equals(Jx.GetS(ad, "name", ""), "Format", StringComparison.OrdinalIgnoreCase) Then fmt = Jx.GetS(ad, "value", "")
            Next
        End If
        Dim deck As New Deck With {
            .Id = "mtga-" & id,
            .MtgaId = id,
            .Name = CleanName(name),
            .Format = DeckRules.NormalizeFormat(fmt),
            .Main = main,
            .Side = side,
            .Command = cmd,
            .Companion = comp,
            .Source = "Imported from MTG Arena"
        }
        ' Only the first sighting of an Id adds it to order. Later sightings replace the deck's
        ' content but keep its original position.
        If Not found.ContainsKey(deck.Id) Then order.Add(deck.Id)
        found(deck.Id) = deck
    End Sub
End Class
