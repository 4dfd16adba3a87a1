''' <summary>
''' One tile of a CardGridControl: the card it shows (filled in from the card service once its data
''' arrives), the name and count printed on it, the group header it falls under, its board, and in
''' Tag whatever the page keeps behind it.
''' </summary>
Public Class GridItem
    Public Card As CardInfo
    Public ArenaId As Integer
    Public Name As String = ""
    Public Count As Integer
    Public Group As String = ""
    Public Board As String = ""
    Public Tag As Object

    ''' <summary>
    ''' Called before each tile is drawn, so a tile made before its card data arrived shows the card
    ''' once the service has it.
    ''' </summary>
    Public Sub Resolve()
        If Card Is Nothing AndAlso ArenaId > 0 Then Card = CardService.Instance.TryGetCached(ArenaId)
    End Sub
End Class
