''' <summary>
''' Draws menu bars, drop-downs, context menus and the status strip in the program's dark colours:
''' Theme backgrounds and borders, light text, and the item under the mouse highlighted.
''' </summary>
Public Class DarkRenderer
    Inherits ToolStripProfessionalRenderer

    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        Using b As New SolidBrush(If(TypeOf e.ToolStrip Is ToolStripDropDown, Theme.BgPanel, Theme.BgDark))
            e.Graphics.FillRectangle(b, e.AffectedBounds)
        End Using
    End Sub

    Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
        If Not TypeOf e.ToolStrip Is ToolStripDropDown Then Return
        Using p As New Pen(Theme.BorderCol)
            e.Graphics.DrawRectangle(p, 0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
        End Using
    End Sub

    Protected Overrides Sub OnRenderImageMargin(e As ToolStripRenderEventArgs)
        Using b As New SolidBrush(Theme.BgPanel)
            e.Graphics.FillRectangle(b, New Rectangle(0, 0, Math.Max(26, e.AffectedBounds.Right), e.ToolStrip.Height))
        End Using
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        ' Mono gives a menu's drop-down the bar's renderer only when the item is already on the bar
        ' as its drop-down is made, so the drop-down is handed this renderer as its item is drawn.
        Dim mi = TryCast(e.Item, ToolStripMenuItem)
        If mi IsNot Nothing AndAlso mi.HasDropDownItems AndAlso mi.DropDown.Renderer IsNot Me Then mi.DropDown.Renderer = Me
        Dim r As New Rectangle(Point.Empty, e.Item.Size)
        Dim hot = e.Item.Selected OrElse (mi IsNot Nothing AndAlso mi.HasDropDownItems AndAlso mi.DropDown.Visible)
        Using b As New SolidBrush(If(hot AndAlso e.Item.Enabled, Theme.BgHover, If(TypeOf e.ToolStrip Is ToolStripDropDown, Theme.BgPanel, Theme.BgDark)))
            e.Graphics.FillRectangle(b, r)
        End Using
    End Sub

    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        If TypeOf e.Item Is ToolStripMenuItem Then
            e.TextColor = If(Not e.Item.Enabled, Theme.TextDim, If(e.Item.Selected, Theme.GoldBright, Theme.TextMain))
        End If
        MyBase.OnRenderItemText(e)
    End Sub

    Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
        Dim y = e.Item.Height \ 2
        Using p As New Pen(Theme.BorderCol)
            e.Graphics.DrawLine(p, 4, y, e.Item.Width - 4, y)
        End Using
    End Sub

    Protected Overrides Sub OnRenderArrow(e As ToolStripArrowRenderEventArgs)
        e.ArrowColor = Theme.TextDim
        MyBase.OnRenderArrow(e)
    End Sub
End Class
