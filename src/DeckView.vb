'Shared flattening/grouping used by both the deck editor and deck details
'so the two views always show identical structure.
Public Class DeckRow
    Public Entry As DeckEntry
    Public Board As String = "Main"         'Main / Sideboard / Commander / Companion
    Public Card As CardInfo
    Public Group As String = ""
    Public Order As Integer
    Public ReadOnly Property DisplayName As String
        Get
            If Card IsNot Nothing Then Return Card.Name
            ' Without card data, this falls back to the stored name, then to the numeric id.
            Return If(Entry.Name <> "", Entry.Name, "Card #" & Entry.ArenaId)
        End Get
    End Property
End Class

Public Module DeckView
    ''' <summary>
    ''' This order sets the main-deck group order: a type's index plus 2 becomes its row Order.
    ''' </summary>
    Public ReadOnly TypeOrder() As String = {"Creature", "Planeswalker", "Battle", "Instant", "Sorcery", "Artifact", "Enchantment", "Land", "Other"}

    ''' <summary>
    ''' e.g. "Creature" becomes "Creatures"; "Sorcery" and "Other" are handled separately.
    ''' </summary>
    Public Function PluralType(t As String) As String
        Select Case t
            Case "Sorcery" : Return "Sorceries"
            Case "Other" : Return "Other"
            Case Else : Return t & "s"
        End Select
    End Function

    Private Sub AddRows(rows As List(Of DeckRow), list As List(Of DeckEntry), board As String, queueMissing As Boolean)
        For Each e In list
            Dim r As New DeckRow With {.Entry = e, .Board = board}
            r.Card = CardService.Instance.TryGetCached(e.ArenaId)
            ' Missing card data is requested only when queueMissing is set; either way the row is
            ' still added.
            If r.Card Is Nothing AndAlso queueMissing Then CardService.Instance.Queue(e.ArenaId)
            ' Writes the card name back into the entry when it has none, so a later ToDict stores
            ' a readable name.
            If r.Card IsNot Nothing AndAlso e.Name = "" Then e.Name = r.Card.Name
            Select Case board
                Case "Commander" : r.Group = "Commander" : r.Order = 0
                Case "Companion" : r.Group = "Companion" : r.Order = 1
                ' Order values put Commander (0) and Companion (1) first, main-deck types at 2 to
                ' 10, unloaded main cards at 40 and the sideboard last at 50.
                Case "Sideboard" : r.Group = "Sideboard" : r.Order = 50
                Case Else
                    If r.Card Is Nothing Then
                        r.Group = "Loading card data..." : r.Order = 40
                    Else
                        Dim t = r.Card.PrimaryType : r.Group = PluralType(t) : r.Order = 2 + Array.IndexOf(TypeOrder, t)
                    End If
            End Select
            rows.Add(r)
        Next
    End Sub

    ''' <summary>
    ''' Returns an empty list for a null deck.
    ''' </summary>
    Public Function BuildRows(d As Deck, Optional queueMissing As Boolean = True) As List(Of DeckRow)
        Dim rows As New List(Of DeckRow)()
        If d Is Nothing Then Return rows
        AddRows(rows, d.Command, "Commander", queueMissing)
        AddRows(rows, d.Companion, "Companion", queueMissing)
        AddRows(rows, d.Main, "Main", queueMissing)
        AddRows(rows, d.Side, "Sideboard", queueMissing)
        ' Sorts by group Order, then by mana value with unloaded cards treated as 0, then by name
        ' ignoring case.
        rows.Sort(Function(a, b)
                      Dim c = a.Order.CompareTo(b.Order) : If c <> 0 Then Return c
                      Dim ca = If(a.Card Is Nothing, 0.0, a.Card.Cmc), cb = If(b.Card Is Nothing, 0.0, b.Card.Cmc)
                      c = ca.CompareTo(cb) : If c <> 0 Then Return c
                      Return String.Compare(a.DisplayName, b.DisplayName, StringComparison.OrdinalIgnoreCase)
                  End Function)
        Return rows
    End Function
End Module
