Option Strict On
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>ListBox that owner-draws each Deck as a two-row card item.</summary>
Public Class DeckListBox
    Inherits ListBox

    Public Sub New()
        ' Fixed owner-draw gives every row the 56 px ItemHeight that OnDrawItem's layout assumes:
        ' a name band at Y+6 that is 22 tall, a subtitle band at Y+30 that is 18 tall, and a
        ' separator on the last pixel row.
        DrawMode = DrawMode.OwnerDrawFixed
        ItemHeight = 56
        BorderStyle = Windows.Forms.BorderStyle.None
        IntegralHeight = False
        BackColor = Theme.BgPanel
        ForeColor = Theme.TextMain
        DoubleBuffered = True
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' Mono's ListBox scrolls to its focused row when its window is made, and on a page that
        ' has not been laid out yet that leaves the selected first deck above the top; the list is
        ' brought back so the selected row shows.
        If SelectedIndex >= 0 AndAlso TopIndex > SelectedIndex Then TopIndex = SelectedIndex
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        ' An empty list can raise a draw call with index -1; that call and any item that is not a
        ' Deck are skipped without drawing.
        If e.Index < 0 OrElse e.Index >= Items.Count Then Return
        Dim d = TryCast(Items(e.Index), Deck)
        If d Is Nothing Then Return

        Dim g = e.Graphics
        Theme.HQ(g)
        Dim b = e.Bounds
        Dim selected = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        ' Selected rows use the hover colour; other rows alternate by index parity, so row 0 gets
        ' BgPanel and row 1 gets BgPanelAlt.
        Using bg = New SolidBrush(If(selected, Theme.BgHover,
                                  If(e.Index Mod 2 = 0, Theme.BgPanel, Theme.BgPanelAlt)))
            g.FillRectangle(bg, b)
        End Using
        If selected Then
            Using acc = New SolidBrush(Theme.Gold)
                g.FillRectangle(acc, b.X, b.Y, 4, b.Height)
            End Using
        End If

        Dim cols As String = d.GetColors()
        ' Each pip reserves 19 px from the right edge, so three colours take 57 px and leave the
        ' name b.Width - nx - 57 - 14 wide.
        Dim pipW As Integer = cols.Length * 19
        Dim nx As Integer = b.X + 14
        If d.Favorite Then
            Theme.Txt(g, "*", Theme.FontBold, Theme.GoldBright,
                      New RectangleF(b.X + 8, b.Y + 6, 12, 22), StringAlignment.Near, StringAlignment.Center, False)
            ' Moves the name 12 px right so it clears the star.
            nx += 12
        End If
        Theme.Txt(g, d.Name, Theme.FontBold, Theme.TextMain,
                  New RectangleF(nx, b.Y + 6, b.Width - nx - pipW - 14, 22), StringAlignment.Near, StringAlignment.Center, False)
        ' The side count is appended only when it is positive, for example "Standard  -  60 cards
        ' + 15 side".
        Dim subtitle As String = d.Format & "  -  " & d.MainCount & " cards" & If(d.SideCount > 0, " + " & d.SideCount & " side", "")
        Theme.Txt(g, subtitle, Theme.FontSmall, Theme.TextDim,
                  New RectangleF(b.X + 14, b.Y + 30, b.Width - 28, 18), StringAlignment.Near, StringAlignment.Center, False)
        Theme.DrawPips(g, cols, b.Right - pipW - 6, b.Y + 9, 16)

        ' With no border on the control, this one-pixel line is the only divider between rows.
        Using pen = New Pen(Theme.BorderCol)
            g.DrawLine(pen, b.X, b.Bottom - 1, b.Right, b.Bottom - 1)
        End Using
    End Sub
End Class
