Imports System.Text.RegularExpressions

Public Class DeckStats
    ''' <summary>
    ''' Eight buckets, indexes 0 through 7; the last collects every card of mana value 7 or more.
    ''' </summary>
    Public Curve(7) As Integer           'cmc buckets 0..7+ (main deck nonland)
    Public CardsByColor As New Dictionary(Of String, Integer)
    Public Pips As New Dictionary(Of String, Integer)
    Public Types As New Dictionary(Of String, Integer)
    Public RarityCopies As New Dictionary(Of String, Integer)   'copies
    Public Wildcards As New Dictionary(Of String, Integer)      'copies to craft, per rarity
    Public AvgCmc As Double
    Public Lands As Integer
    Public Nonlands As Integer
    Public Total As Integer
    ''' <summary>
    ''' Counts main-deck copies with no cached card data; they are included in Total but in no other
    ''' tally.
    ''' </summary>
    Public Unknown As Integer
    Public PriceUsd As Double

    ''' <summary>
    ''' Adds n to a key, starting from 0 when the key is absent.
    ''' </summary>
    Private Shared Sub Bump(dict As Dictionary(Of String, Integer), key As String, n As Integer)
        Dim v As Integer = 0
        dict.TryGetValue(key, v) : dict(key) = v + n
    End Sub

    Public Shared Function Compute(deck As Deck) As DeckStats
        Dim s As New DeckStats()
        Dim cmcSum As Double = 0
        Dim pipRe As New Regex("\{([^}]+)\}")

        For Each e In deck.Main
            s.Total += e.Qty
            Dim ci = CardService.Instance.TryGetCached(e.ArenaId)
            If ci Is Nothing Then s.Unknown += e.Qty : Continue For
            s.PriceUsd += ci.PriceUsd * e.Qty
            Bump(s.Types, ci.PrimaryType, e.Qty)
            Bump(s.RarityCopies, ci.Rarity, e.Qty)
            ' Lands still count toward Types, RarityCopies and price, but not toward the curve,
            ' colors, pips or average.
            If ci.IsLand Then s.Lands += e.Qty : Continue For
            s.Nonlands += e.Qty
            cmcSum += ci.Cmc * e.Qty
            ' e.g. Cmc 2.5 goes to bucket 2 and Cmc 9 to bucket 7.
            Dim idx = Math.Min(7, CInt(Math.Floor(ci.Cmc)))
            s.Curve(idx) += e.Qty
            If ci.Colors = "" Then
                Bump(s.CardsByColor, "C", e.Qty)
            Else
                ' A multicolored card counts under each of its colors, so these counts can add up
                ' to more than Nonlands.
                For Each c In ci.Colors : Bump(s.CardsByColor, c.ToString(), e.Qty) : Next
            End If
            ' Each {...} symbol is split on "/" so each single colored half of a hybrid counts:
            ' for cost {1}{W}{W/U} with Qty 2, W gains 4 and U gains 2, while {1} adds nothing.
            For Each m As Match In pipRe.Matches(ci.ManaCost)
                For Each part In m.Groups(1).Value.Split("/"c)
                    If part.Length = 1 AndAlso "WUBRG".Contains(part) Then Bump(s.Pips, part, e.Qty)
                Next
            Next
        Next
        ' The average covers nonland cards only and stays 0 when there are none.
        If s.Nonlands > 0 Then s.AvgCmc = cmcSum / s.Nonlands

        'wildcards = copies (at most 4) of each non-basic card across all boards, by rarity
        Dim copiesByName As New Dictionary(Of String, Integer)()
        Dim rarityByName As New Dictionary(Of String, String)()
        For Each lst In New List(Of List(Of DeckEntry)) From {deck.Main, deck.Side, deck.Command, deck.Companion}
            For Each e In lst
                Dim ci = CardService.Instance.TryGetCached(e.ArenaId)
                If ci Is Nothing OrElse ci.IsBasicLand Then Continue For
                Bump(copiesByName, ci.Name, e.Qty)
                ' Copies are merged by card name across all boards and capped at 4 below, e.g. 3
                ' in Main and 2 in Side count as 4 wildcards of that card's rarity; the last entry
                ' seen sets the rarity.
                rarityByName(ci.Name) = ci.Rarity
            Next
        Next
        For Each kv As KeyValuePair(Of String, Integer) In copiesByName
            Bump(s.Wildcards, rarityByName(kv.Key), Math.Min(4, kv.Value))
        Next
        Return s
    End Function

    ''' <summary>
    ''' Returns 0 for a rarity with nothing to craft.
    ''' </summary>
    Public Function Wild(rarity As String) As Integer
        Dim v As Integer = 0 : Wildcards.TryGetValue(rarity, v) : Return v
    End Function
    ''' <summary>
    ''' Returns 0 for a key that was never bumped.
    ''' </summary>
    Public Function CountOf(dict As Dictionary(Of String, Integer), key As String) As Integer
        Dim v As Integer = 0 : dict.TryGetValue(key, v) : Return v
    End Function
End Class
