Imports System.Drawing.Drawing2D

''' <summary>
''' Draws a titled, rounded panel with one vertical bar per value, scaled against the largest value,
''' and a label under each slot. SetData replaces labels, values and colours together and repaints;
''' all positions are worked out again on each paint from the control's size.
''' </summary>
Public Class BarChart
    Inherits Control

    Private labels As New List(Of String)
    Private values As New List(Of Double)
    Private cols As New List(Of Color)
    Public Title As String = ""

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        BackColor = Theme.BgPanel
        Size = New Size(260, 170)
    End Sub

    ''' <summary>
    ''' Each value needs a label at the same index; colours are optional per index and fall back to
    ''' gold.
    ''' </summary>
    Public Sub SetData(lbls As IEnumerable(Of String), vals As IEnumerable(Of Double), colors As IEnumerable(Of Color))
        labels = lbls.ToList()
        values = vals.ToList()
        cols = colors.ToList()
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        Theme.HQ(g)
        ' Clearing to the parent's colour makes the area outside the rounded panel match its
        ' surroundings.
        g.Clear(Parent.BackColor)
        Dim r As New RectangleF(0, 0, Width - 1, Height - 1)
        Theme.FillRounded(g, Theme.BgPanel, r, 8)
        Theme.StrokeRounded(g, Theme.BorderCol, r, 8, 1)
        Theme.Txt(g, Title, Theme.FontBold, Theme.Gold, New RectangleF(12, 6, Width - 24, 22), StringAlignment.Near, StringAlignment.Center, False)
        If values.Count = 0 Then Return

        ' botPad is the baseline's y; with the default height of 170 the bars have 144 - 34 = 110
        ' px to grow.
        Dim topPad As Single = 34, botPad As Single = Height - 26
        Dim px As Single = 12, pw As Single = Width - 24
        ' Scaling against at least 1 avoids dividing by zero when all values are 0 and keeps
        ' fractions below 1 from filling the whole height.
        Dim maxV = Math.Max(1, values.Max())
        Dim n = values.Count
        Dim slot = pw / n
        ' Bars take 62% of their slot, capped at 44 px: a width of 260 with 2 values gives slots
        ' of 118 and bars of 44.
        Dim bw = Math.Min(44.0F, slot * 0.62F)

        For i = 0 To n - 1
            Dim barH = CSng((botPad - topPad) * values(i) / maxV)
            Dim x = px + slot * i + (slot - bw) / 2
            Dim c = If(i < cols.Count, cols(i), Theme.Gold)
            ' Zero or negative values draw no bar and no number, but still get their label; a tiny
            ' positive value is drawn at least 2 px tall, up from the baseline.
            If values(i) > 0 Then
                Dim br = New RectangleF(x, botPad - Math.Max(2.0F, barH), bw, Math.Max(2.0F, barH))
                ' The 90-degree gradient runs from a lightened shade at the top to a darkened
                ' shade at the bottom.
                Using b As New LinearGradientBrush(br, ControlPaint.Light(c, 0.25F), ControlPaint.Dark(c, 0.15F), 90.0F)
                    g.FillRectangle(b, br)
                End Using
                ' The number above the bar is rounded with CInt, so fractional values appear as
                ' whole numbers.
                Theme.Txt(g, CInt(values(i)).ToString(), Theme.FontSmallBold, Theme.TextMain,
                          New RectangleF(x - 10, botPad - barH - 17, bw + 20, 16), StringAlignment.Center, StringAlignment.Center, False)
            End If
            Theme.Txt(g, labels(i), Theme.FontSmall, Theme.TextDim, New RectangleF(px + slot * i, botPad + 4, slot, 18), StringAlignment.Center, StringAlignment.Center, False)
        Next

        Using p = New Pen(Theme.BorderCol)
            g.DrawLine(p, px, botPad, pw + px, botPad)
        End Using
    End Sub

End Class
