Imports System.Drawing.Drawing2D

''' <summary>
''' Shows a list of grid items as a scrollable grid of card-image tiles, with optional group
''' headers, copy-count badges, hover and selection borders, and mouse events for selecting,
''' activating, hovering and opening a context menu. DoLayout works out a rectangle for every item
''' and every header in scrolled content coordinates. OnPaint and HitTest both read those
''' rectangles, so layout must be redone whenever the items, the width or the tile size change.
''' Repaints are also triggered whenever the card service reports a loaded card or image, because
''' tiles show placeholders until both are ready.
''' </summary>
Public Class CardGridControl
    Inherits Panel

    Public Event ItemSelected(item As GridItem)
    Public Event ItemActivated(item As GridItem)
    Public Event ItemHover(item As GridItem)
    Public Event ItemContext(item As GridItem, pt As Point)

    ''' <summary>
    ''' Public and replaceable, so OnPaint re-runs DoLayout when the number of rectangles no longer
    ''' matches the number of items.
    ''' </summary>
    Public Items As New List(Of GridItem)
    Public ShowCounts As Boolean = True
    Public ShowGroups As Boolean = False
    Public SelectedIndex As Integer = -1

    ''' <summary>
    ''' Tile rectangles in content coordinates, with the same index as Items; headers hold their own
    ''' rectangle plus the caption text.
    ''' </summary>
    Private rects As New List(Of Rectangle)
    Private headers As New List(Of KeyValuePair(Of Rectangle, String))
    Private tileW As Integer = 150
    Private hoverIdx As Integer = -1
    Private emptyText As String = "Nothing to show"

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                    ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
        Me.TabStop = True
        Me.AutoScroll = True
        Me.BackColor = Theme.BgDark
        AddHandler CardService.Instance.ImageLoaded, AddressOf OnImg
        AddHandler CardService.Instance.CardLoaded, AddressOf OnCard
    End Sub
    Public Property EmptyMessage As String
        Get
            Return emptyText
        End Get
        Set(value As String)
            emptyText = value
            Invalidate()
        End Set
    End Property


    Public Property TileWidth As Integer
        Get
            Return tileW
        End Get
        Set(value As Integer)
            ' Clamped to 80..300, so setting 350 gives 300 and setting 50 gives 80; layout is
            ' redone at once because the row and column positions depend on the width.
            tileW = Math.Max(80, Math.Min(300, value))
            DoLayout()
            Invalidate()
        End Set
    End Property


    ''' <summary>
    ''' The URL and id are ignored, so any loaded image or card repaints the whole visible grid.
    ''' </summary>
    Private Sub OnImg(url As String)
        Theme.UI(Me, Sub() Invalidate())
    End Sub

    Private Sub OnCard(id As Integer)
        Theme.UI(Me, Sub() Invalidate())
    End Sub

    ''' <summary>The service outlives the control, so its handlers are taken off here.</summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler CardService.Instance.ImageLoaded, AddressOf OnImg
            RemoveHandler CardService.Instance.CardLoaded, AddressOf OnCard
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Sub SetItems(list As List(Of GridItem))
        ' The caller's list is kept by reference, not copied; hover and selection are reset
        ' because their old indexes may point at different items.
        Items = list
        SelectedIndex = -1
        hoverIdx = -1
        DoLayout()
        Invalidate()
    End Sub

    Public Function SelectedItem() As GridItem
        ' The bounds check guards against Items having been replaced or shrunk since the click
        ' that set SelectedIndex.
        If SelectedIndex >= 0 AndAlso SelectedIndex < Items.Count Then Return Items(SelectedIndex)
        Return Nothing
    End Function

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        DoLayout()
    End Sub

    Private Sub DoLayout()
        rects.Clear()
        headers.Clear()
        Dim w = Math.Max(120, Me.ClientSize.Width)
        ' Height follows a fixed aspect ratio: a width of 150 gives CInt(209.25) = 209.
        Dim tw = tileW, th As Integer = CInt(tw * 1.395)
        Dim gp = 10, left = 12
        ' Example: a client width of 800 gives (800 - 24 + 10) \ 160 = 4 columns; at least one
        ' column is always kept.
        Dim cols = Math.Max(1, (w - left * 2 + gp) \ (tw + gp))
        Dim y = left, c = 0
        Dim cur As String = Nothing
        Dim counts As New Dictionary(Of String, Integer)
        ' Header totals add each item's Count, with 0 counted as 1, so the header shows copies
        ' rather than distinct items.
        If ShowGroups Then
            For Each it In Items
                Dim v = 0
                counts.TryGetValue(it.Group, v)
                counts(it.Group) = v + Math.Max(1, it.Count)
            Next
        End If
        For i = 0 To Items.Count - 1
            Dim it = Items(i)
            ' A header is emitted whenever the group changes from the previous item, so items of
            ' one group must be adjacent or that group gets several headers.
            If ShowGroups AndAlso it.Group <> cur Then
                ' A part-filled row is closed before the header so the new group starts on a fresh
                ' row.
                If c > 0 Then
                    y += th + gp + 6
                    c = 0
                End If
                headers.Add(New KeyValuePair(Of Rectangle, String)(New Rectangle(left, y, w - left * 2, 26),
                                                                   it.Group & "  (" & counts(it.Group) & ")"))
                y += 34
                cur = it.Group
            End If
            Dim x = left + c * (tw + gp)
            rects.Add(New Rectangle(x, y, tw, th))
            c += 1
            If c >= cols Then
                c = 0
                ' Each row advances by the tile height plus 16 (gap plus 6), e.g. 209 + 16 = 225.
                y += th + gp + 6
            End If
        Next
        If c > 0 Then y += th + gp + 6
        ' A width of 1 offers vertical scrolling only; a width of 0 gives Mono's horizontal scroll
        ' bar a Maximum of -1 while the grid is narrower than a scroll bar, and its next resize then
        ' fails to reset the bar's Value to 0.
        Me.AutoScrollMinSize = New Size(1, y + left)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(Me.BackColor)
        Theme.HQ(g)
        If rects.Count <> Items.Count Then DoLayout()

        If Items.Count = 0 Then
            Theme.Txt(g, emptyText, Theme.FontUI, Theme.TextDim, New RectangleF(0, 0, Me.ClientSize.Width, Me.ClientSize.Height), StringAlignment.Center, StringAlignment.Center, False)
            Return
        End If

        ' AutoScrollPosition is zero or negative, so this shifts content coordinates into view;
        ' vis is the viewport in content coordinates and is used to skip off-screen tiles.
        g.TranslateTransform(Me.AutoScrollPosition.X, Me.AutoScrollPosition.Y)
        Dim vis As New Rectangle(-Me.AutoScrollPosition.X, -Me.AutoScrollPosition.Y,
                                 Me.ClientSize.Width, Me.ClientSize.Height)

        For Each kv In headers
            If Not kv.Key.IntersectsWith(vis) Then Continue For
            Theme.Txt(g, kv.Value, Theme.FontBold, Theme.Gold, kv.Key, StringAlignment.Near, StringAlignment.Center, False)
            Using p = New Pen(Theme.BorderCol)
                g.DrawLine(p, kv.Key.X, kv.Key.Bottom, kv.Key.Right, kv.Key.Bottom)
            End Using
        Next

        For i = 0 To Items.Count - 1
            If Not rects(i).IntersectsWith(vis) Then Continue For
            DrawTile(g, i)
        Next
    End Sub

    Private Sub DrawTile(g As Graphics, i As Integer)
        Dim r = rects(i), it = Items(i)
        it.Resolve()
        Dim img As Image = Nothing
        If it.Card IsNot Nothing Then
            ' Wide tiles ask for the larger image and fall back to the small one through PeekImage
            ' while the large one is missing.
            If tileW >= 200 Then
                img = CardService.Instance.GetImage(it.Card.ImgNormal)
                If img Is Nothing Then img = CardService.Instance.PeekImage(it.Card.ImgSmall)
            Else
                img = CardService.Instance.GetImage(it.Card.ImgSmall)
            End If
        End If
        Using path = Theme.RoundedPath(r, 7)
            If img IsNot Nothing Then
                g.SetClip(path)
                g.DrawImage(img, r)
                g.ResetClip()
            Else
                Using b = New SolidBrush(Theme.BgRaised)
                    g.FillPath(b, path)
                End Using
                ' The caption uses the loaded card's name, then the item's own name, then "Card #"
                ' plus ArenaId; the second line tells whether card data or only the image is still
                ' pending.
                Dim nm = If(it.Card IsNot Nothing, it.Card.Name, If(it.Name <> "", it.Name, "Card #" & it.ArenaId))
                Dim tr = New RectangleF(r.X + 8, r.Y + 10, r.Width - 16, r.Height - 20)
                Theme.Txt(g, nm, Theme.FontBold, Theme.TextMain, New RectangleF(tr.X, tr.Y, tr.Width, 44), StringAlignment.Center, StringAlignment.Near, True)
                Theme.Txt(g, If(it.Card Is Nothing, "Loading card data...", "Loading image..."),
                          Theme.FontSmall, Theme.TextDim, tr, StringAlignment.Center, StringAlignment.Center, False)
            End If
            Dim sel = (i = SelectedIndex), hover = (i = hoverIdx)
            ' Selection wins over hover: 3 px bright gold, then 2 px gold, otherwise a 1 px grey
            ' outline.
            Using p = New Pen(If(sel, Theme.GoldBright, If(hover, Theme.Gold, Color.FromArgb(70, 76, 98))),
                              If(sel, 3.0F, If(hover, 2.0F, 1.0F)))
                g.DrawPath(p, path)
            End Using
        End Using

        If ShowCounts AndAlso it.Count >= 1 Then
            Dim bw As Single = 40, bh As Single = 22
            ' The 40x22 badge is centred horizontally and sits 8 px above the tile's bottom edge.
            Dim br = New RectangleF(r.X + (r.Width - bw) / 2, r.Bottom - bh - 8, bw, bh)
            Theme.FillRounded(g, Color.FromArgb(225, 12, 14, 20), br, 11)
            Theme.StrokeRounded(g, Theme.Gold, br, 11, 1.2F)
            Theme.Txt(g, "x" & it.Count, Theme.FontBold, Theme.GoldBright, br, StringAlignment.Center, StringAlignment.Center, False)
        End If
    End Sub

    Private Function HitTest(pt As Point) As Integer
        ' Turns a client point into content coordinates: scrolled 300 px down, a click at y = 50
        ' tests y = 350.
        Dim p = New Point(pt.X - Me.AutoScrollPosition.X, pt.Y - Me.AutoScrollPosition.Y)
        For i = 0 To rects.Count - 1
            If rects(i).Contains(p) Then Return i
        Next
        Return -1
    End Function


    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        ' Takes focus on hover only when the form already has focus and the active control is not
        ' a text box, combo box or numeric box, so typing elsewhere is not interrupted.
        If Not Me.ContainsFocus Then
            Dim f = Me.FindForm()
            If f IsNot Nothing AndAlso f.ContainsFocus Then
                Dim act = f.ActiveControl
                If TypeOf act IsNot TextBox AndAlso TypeOf act IsNot ComboBox AndAlso TypeOf act IsNot NumericUpDown Then
                    Me.Focus()
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim i = HitTest(e.Location)
        ' Work is done only when the hovered index changes; ItemHover fires on entering a tile,
        ' never on moving to empty space.
        If i <> hoverIdx Then
            hoverIdx = i
            Me.Cursor = If(i >= 0, Cursors.Hand, Cursors.Default)
            Invalidate()
            If i >= 0 Then RaiseEvent ItemHover(Items(i))
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        If hoverIdx <> -1 Then
            hoverIdx = -1
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Dim i = HitTest(e.Location)
        If i < 0 Then Return
        ' Any mouse button selects; a right click then also raises ItemContext with the
        ' client-coordinate point, after ItemSelected.
        SelectedIndex = i
        Invalidate()
        RaiseEvent ItemSelected(Items(i))
        If e.Button = Windows.Forms.MouseButtons.Right Then RaiseEvent ItemContext(Items(i), e.Location)
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        ' Selection has already been set by the preceding OnMouseDown, so only activation is
        ' raised here.
        If e.Button <> Windows.Forms.MouseButtons.Left Then Return
        Dim i = HitTest(e.Location)
        If i >= 0 Then RaiseEvent ItemActivated(Items(i))
    End Sub

End Class
