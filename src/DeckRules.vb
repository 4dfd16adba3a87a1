Option Strict On

''' <summary>
''' Deck-building rules per format (minimum deck sizes, sideboard size,
''' copy limits, brawl commander requirements etc).
''' </summary>
Public Module DeckRules

    ''' <summary>
    ''' Canonical format names. NormalizeFormat returns one of these for recognised input, and
    ''' Validate compares against the exact spellings "Brawl", "Historic Brawl", "Limited",
    ''' "Timeless" and "Other".
    ''' </summary>
    Public ReadOnly Formats As String() =
        {"Standard", "Historic", "Explorer", "Timeless", "Alchemy", "Brawl", "Historic Brawl", "Limited", "Other"}

    ''' <summary>Normalizes a deck's free-text format into the canonical name.</summary>
    Public Function NormalizeFormat(ByVal s As String) As String
        If String.IsNullOrWhiteSpace(s) Then Return "Other"
        ' Lowercasing and stripping spaces, underscores and hyphens lets variants match the same
        ' keyword, so "Historic_Brawl" and "historic brawl" both become "historicbrawl".
        Dim t = s.ToLowerInvariant().Replace(" ", "").Replace("_", "").Replace("-", "")
        ' Order matters: "historicbrawl" must be tested before "brawl" and "historic", or it would
        ' map to Brawl. Likewise "standardbrawl" hits the brawl test before "standard".
        If t.Contains("historicbrawl") Then Return "Historic Brawl"
        If t.Contains("brawl") Then Return "Brawl"
        If t.Contains("timeless") Then Return "Timeless"
        If t.Contains("explorer") Then Return "Explorer"
        If t.Contains("alchemy") Then Return "Alchemy"
        If t.Contains("historic") Then Return "Historic"
        If t.Contains("standard") Then Return "Standard"
        If t.Contains("limited") OrElse t.Contains("draft") OrElse t.Contains("sealed") Then Return "Limited"
        ' The original string is returned untrimmed and uncased, so LegalityKey yields "" for it
        ' and Validate applies the default 60-card rules to it.
        Return s ' pass custom formats through unchanged
    End Function

    ''' <summary>Scryfall legality key ("" if not in a standard Scryfall format).</summary>
    Public Function LegalityKey(ByVal fmt As String) As String
        ' Brawl maps to Scryfall's "standardbrawl" and Historic Brawl to "brawl". Limited, Other
        ' and custom names get "", which makes Validate skip the legality lookup.
        Select Case fmt
            Case "Standard" : Return "standard"
            Case "Historic" : Return "historic"
            Case "Explorer" : Return "explorer"
            Case "Timeless" : Return "timeless"
            Case "Alchemy" : Return "alchemy"
            Case "Brawl" : Return "standardbrawl"
            Case "Historic Brawl" : Return "brawl"
            Case Else : Return ""
        End Select
    End Function

    Public Function IsBrawl(ByVal fmt As String) As Boolean
        ' Exact, case-sensitive match, so callers must pass a normalized name.
        Return fmt = "Brawl" OrElse fmt = "Historic Brawl"
    End Function

    Public Class Result
        Public Errors As New List(Of String)
        Public Notes As New List(Of String)
        Public ReadOnly Property IsValid As Boolean
            Get
                ' Only Errors decide validity; Notes are informational.
                Return Errors.Count = 0
            End Get
        End Property
    End Class

    ''' <summary>Validates a deck against its format's rules.</summary>
    Public Function Validate(ByVal d As Deck) As Result
        Dim res As New Result
        Dim fmt = d.Format
        Dim mainCt = d.MainCount
        ' Commander count is the sum of quantities, not the number of command-zone entries.
        Dim cmdCt = d.Command.Sum(Function(e) e.Qty)
        Dim sideCt = d.SideCount
        Dim legKey = LegalityKey(fmt)
        Dim brawl = IsBrawl(fmt)

        ' ---------- deck size ----------
        If brawl Then
            ' The target includes the commander. For example, 99 main cards plus 1 commander gives
            ' exactly 100 for Historic Brawl.
            Dim target = If(fmt = "Historic Brawl", 100, 60)
            If cmdCt = 0 Then res.Errors.Add("Choose a commander (right-click a card > Set as Commander).")
            If mainCt + cmdCt <> target Then
                res.Errors.Add(fmt & " decks need exactly " & target & " cards including the commander " &
                               "(you have " & (mainCt + cmdCt) & ").")
            End If
        ElseIf fmt = "Limited" Then
            If mainCt < 40 Then res.Errors.Add("Limited decks need at least 40 cards (you have " & mainCt & ").")
        ElseIf fmt = "Other" Then
            ' no size rules
        Else
            ' The 15-card sideboard cap is only checked here; Brawl and Limited sideboards are not
            ' size-checked.
            If mainCt < 60 Then res.Errors.Add("Main deck needs at least 60 cards (you have " & mainCt & ").")
            If sideCt > 15 Then res.Errors.Add("Sideboard can have at most 15 cards (you have " & sideCt & ").")
        End If

        ' ---------- per-card checks ----------
        Dim totals As New Dictionary(Of String, Integer)
        Dim unresolved = 0
        ' Union of every commander's colour-identity characters. Commanders not yet cached add
        ' nothing to it.
        Dim commanderCI As New HashSet(Of Char)
        For Each ce In d.Command
            Dim cc = CardService.Instance.TryGetCached(ce.ArenaId)
            If cc IsNot Nothing Then
                For Each ch In cc.ColorIdentity : commanderCI.Add(ch) : Next
            End If
        Next

        Dim illegal As New List(Of String)
        Dim tooMany As New List(Of String)
        Dim offColor As New List(Of String)
        ' The command and companion zones also feed the name totals and the legality checks, so a
        ' commander counts toward its own copy limit.
        For Each zone In New List(Of List(Of DeckEntry)) From {d.Main, d.Side, d.Command, d.Companion}
            For Each e In zone
                Dim c = CardService.Instance.TryGetCached(e.ArenaId)
                If c Is Nothing Then
                    ' This counts unresolved entries, not copies, and such entries are left out of
                    ' all later checks.
                    unresolved += 1
                    Continue For
                End If
                Dim cur As Integer = 0
                ' When the name is absent, TryGetValue leaves cur at 0. Keying by name merges
                ' different printings, so 2 of one printing plus 3 of another gives 5.
                totals.TryGetValue(c.Name, cur)
                totals(c.Name) = cur + e.Qty

                If legKey <> "" Then
                    Dim st = c.IsLegalIn(legKey)
                    If st = "not_legal" OrElse st = "banned" Then
                        ' Names are de-duplicated so a card listed in several zones is reported
                        ' once.
                        If Not illegal.Contains(c.Name) Then illegal.Add(c.Name)
                    End If
                End If

                ' brawl: card outside the commander's color identity
                ' (command-zone cards don't need to be in their own identity)
                If brawl AndAlso d.Command.Count > 0 AndAlso Not ReferenceEquals(zone, d.Command) Then
                    ' A card is flagged if any identity character is missing from the commander
                    ' set. Cards with an empty identity are never flagged.
                    For Each ch In c.ColorIdentity
                        If Not commanderCI.Contains(ch) Then
                            If Not offColor.Contains(c.Name) Then offColor.Add(c.Name)
                            Exit For
                        End If
                    Next
                End If
            Next
        Next

        ' copy limits (basic lands are unlimited; 1 in brawl; 4 elsewhere)
        For Each kv In totals
            ' Finds a card object for this name by peeking each entry's ArenaId; it is needed for
            ' the basic-land and restricted checks.
            Dim repr = d.AllEntries().Select(Function(e) CardService.Instance.Peek(e.ArenaId)).
                                     FirstOrDefault(Function(c) c IsNot Nothing AndAlso c.Name = kv.Key)
            If repr Is Nothing OrElse repr.IsBasicLand Then Continue For
            Dim limit = If(brawl, 1, 4)
            ' Cards restricted in Timeless drop to a limit of one.
            If fmt = "Timeless" AndAlso repr.IsLegalIn("timeless") = "restricted" Then limit = 1
            ' Other and Limited decks have no copy limit.
            If fmt <> "Other" AndAlso fmt <> "Limited" AndAlso kv.Value > limit Then
                tooMany.Add(kv.Key & " x" & kv.Value & " (max " & limit & ")")
            End If
        Next

        If illegal.Count > 0 Then res.Errors.Add("Not legal in " & fmt & ": " & Trunc(illegal))
        If tooMany.Count > 0 Then res.Errors.Add("Too many copies: " & Trunc(tooMany))
        If offColor.Count > 0 Then res.Errors.Add("Outside the commander's color identity: " & Trunc(offColor))
        ' The count reported here is of entries, matching the unresolved counter above.
        If unresolved > 0 Then res.Notes.Add(unresolved & " card(s) still loading - legality check is incomplete.")
        If fmt = "Other" Then res.Notes.Add("No format rules are applied to ""Other"" decks.")
        Return res
    End Function

    Private Function Trunc(ByVal items As List(Of String)) As String
        ' Long lists are shortened to four names. For example, six items give "a, b, c, d and 2
        ' more".
        If items.Count > 4 Then
            Return String.Join(", ", items.Take(4)) & " and " & (items.Count - 4) & " more"
        End If
        Return String.Join(", ", items)
    End Function

End Module
