''' <summary>
''' One deck line with card id, name and copy count; Clone returns an independent copy.
''' </summary>
Public Class DeckEntry
    Public ArenaId As Integer
    Public Name As String = ""
    Public Qty As Integer = 1

    Public Function Clone() As DeckEntry
        Return New DeckEntry() With {.ArenaId = ArenaId, .Name = Name, .Qty = Qty}
    End Function

End Class
