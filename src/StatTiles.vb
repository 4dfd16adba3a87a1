Imports System.Drawing.Drawing2D

''' <summary>
''' Draws a horizontal strip of equal-width summary tiles, each with an accent bar, a large value
''' and an upper-cased caption. StatTile holds one tile's data; StatTiles keeps the list and lays
''' the tiles out again on every paint from the current width.
''' </summary>
Public Class StatTile
    Public Caption As String
    Public Value As String
    Public Accent As Color = Theme.Gold
End Class

Public Class StatTiles
    Inherits Control

    Public Tiles As New List(Of StatTile)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        Height = 78
    End Sub

    Public Sub SetTiles(list As IEnumerable(Of StatTile))
        ' The sequence is copied into a new list, so later changes to the caller's collection do
        ' not show.
        Tiles = list.ToList()
        Invalidate()
    End Sub

    Public Sub Add(caption As String, value As String, Optional accent As Color? = Nothing)
        ' Add does not repaint; callers must invalidate after adding tiles.
        Tiles.Add(New StatTile With {.Caption = caption, .Value = value,
                                     .Accent = If(accent.HasValue, accent.Value, Theme.Gold)})
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        Theme.HQ(g)
        ' Clearing to the parent's colour lets the rounded corners blend into the surrounding
        ' panel.
        g.Clear(If(Me.Parent Is Nothing, Theme.BgDark, Me.Parent.BackColor))
        If Tiles.Count = 0 Then Return

        Dim gap As Single = 10
        ' Gaps are taken out before sharing the width: Width 430 with 3 tiles gives (430 - 20) / 3
        ' ≈ 136.7 px per tile.
        Dim tw As Single = (Me.Width - gap * (Tiles.Count - 1)) / Tiles.Count
        For i = 0 To Tiles.Count - 1
            Dim r As New RectangleF(i * (tw + gap), 0, tw, Me.Height - 1)
            Theme.FillRounded(g, Theme.BgPanel, r, 8)
            Theme.StrokeRounded(g, Theme.BorderCol, r, 8, 1)
            Using b As New SolidBrush(Tiles(i).Accent)
                g.FillRectangle(b, r.X + 12, r.Y + 12, 3, r.Height - 24)
            End Using
            Theme.Txt(g, Tiles(i).Value, Theme.FontTitle, Theme.TextMain, New RectangleF(r.X + 24, r.Y + 8, r.Width - 30, 38), StringAlignment.Near, StringAlignment.Center, False)
            Theme.Txt(g, Tiles(i).Caption.ToUpperInvariant(), Theme.FontSmall, Theme.TextDim,
                      New RectangleF(r.X + 24, r.Y + 46, r.Width - 30, 20), StringAlignment.Near, StringAlignment.Center, False)
        Next
    End Sub

End Class
