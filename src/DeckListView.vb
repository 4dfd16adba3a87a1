Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Owner-drawn details list that shows deck rows under group header rows. Header items carry a
''' Nothing Tag and card items carry their DeckRow, and drawing, selection and events all tell the
''' two apart that way.
''' </summary>
Public Class DeckListView
    Inherits ListView
    Public Sub New()
        MyBase.New()
        Me.View = View.Details : Me.FullRowSelect = True : Me.HideSelection = False : Me.MultiSelect = False
        Me.HeaderStyle = ColumnHeaderStyle.Nonclickable : Me.OwnerDraw = True : Me.BorderStyle = BorderStyle.None
        Me.BackColor = Theme.BgPanel : Me.ForeColor = Theme.TextMain : Me.Font = Theme.FontUI
        Me.DoubleBuffered = True
        ' The 1-pixel-wide, 26-pixel-high image list sets every row to 26 pixels high, because a
        ' details ListView takes its item height from SmallImageList.
        Dim il As New ImageList With {.ImageSize = New Size(1, 26)} : Me.SmallImageList = il
        ' The order of these columns is relied on: OnSizeChanged and OnDrawSubItem address them by
        ' index 0 to 5.
        Me.Columns.Add("Qty", 44)
        Me.Columns.Add("Card", 200)
        Me.Columns.Add("Cost", 112)
        Me.Columns.Add("Type", 150)
        Me.Columns.Add("Rarity", 70)
        Me.Columns.Add("USD", 56)
    End Sub

    Public Event RowSelected(row As DeckRow)
    Public Event RowActivated(row As DeckRow)

    ''' <summary>
    ''' Rows must already be sorted by group, because a header is emitted each time a row's group
    ''' differs from the one before it. If keepSelectionOf is given, the item whose Entry is that
    ''' same object is selected again and scrolled into view.
    ''' </summary>
    Public Sub SetRows(rows As List(Of DeckRow), Optional keepSelectionOf As DeckEntry = Nothing)
        Dim keep As ListViewItem = Nothing
        Me.BeginUpdate()
        Try
            Me.Items.Clear()
            Dim lastGroup As String = Nothing
            ' The first pass sums quantities per group so the header shows the card count rather
            ' than the row count. For example, entries of 4 and 2 in "Creatures" give "Creatures
            ' (6)".
            Dim groupCount As New Dictionary(Of String, Integer)
            For Each r As DeckRow In rows
                Dim c As Integer = 0
                groupCount.TryGetValue(r.Group, c)
                groupCount(r.Group) = c + r.Entry.Qty
            Next

            For Each r As DeckRow In rows
                If r.Group <> lastGroup Then
                    Dim gi As New ListViewItem(r.Group & "  (" & groupCount(r.Group) & ")")
                    ' The five empty subitems give header rows a cell in every column. The Nothing
                    ' Tag is what OnDrawSubItem and SelectedRow test for.
                    gi.Tag = Nothing : gi.SubItems.Add("") : gi.SubItems.Add("") : gi.SubItems.Add("") : gi.SubItems.Add("") : gi.SubItems.Add("")
                    Me.Items.Add(gi) : lastGroup = r.Group
                End If
                Dim it As New ListViewItem(r.Entry.Qty.ToString())
                it.SubItems.Add(r.DisplayName)
                it.SubItems.Add(If(r.Card Is Nothing, "", r.Card.ManaCost))
                it.SubItems.Add(If(r.Card Is Nothing, "", ShortType(r.Card.TypeLine)))
                ' Capitalises only the first letter, so "mythic" becomes "Mythic".
                it.SubItems.Add(If(r.Card Is Nothing, "", Char.ToUpper(r.Card.Rarity(0)) & r.Card.Rarity.Substring(1)))
                ' The price cell is left blank for rows with no card and for prices of zero or
                ' below.
                it.SubItems.Add(If(r.Card IsNot Nothing AndAlso r.Card.PriceUsd > 0, r.Card.PriceUsd.ToString("0.00"), ""))
                it.Tag = r
                Me.Items.Add(it)
                ' The match is by reference, so a different entry with equal values does not get
                ' the selection back.
                If keepSelectionOf IsNot Nothing AndAlso Object.ReferenceEquals(r.Entry, keepSelectionOf) Then keep = it
            Next
            If keep IsNot Nothing Then keep.Selected = True : keep.EnsureVisible()
        Finally
            Me.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps only the front face of a split type line, cutting at the first "//" when it is not at
    ''' position 0. It then shortens common words, so "Legendary Creature — Elf // Land" becomes
    ''' "Leg. Creature — Elf" and "Basic Land" becomes "Land".
    ''' </summary>
    Private Shared Function ShortType(t As String) As String
        Dim idx As Integer = t.IndexOf("//", StringComparison.Ordinal)
        If idx > 0 Then t = t.Substring(0, idx).Trim()
        Return t.Replace("Legendary ", "Leg. ").Replace("Basic ", "")
    End Function

    ''' <summary>
    ''' Returns Nothing both when nothing is selected and when a group header is selected, since
    ''' TryCast of a Nothing Tag yields Nothing.
    ''' </summary>
    Public Function SelectedRow() As DeckRow
        If Me.SelectedItems.Count = 0 Then Return Nothing
        Return TryCast(Me.SelectedItems(0).Tag, DeckRow)
    End Function

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        ' Selecting a header, or clearing the selection, raises no event.
        Dim r As DeckRow = SelectedRow() : If r IsNot Nothing Then RaiseEvent RowSelected(r)
    End Sub
    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        Dim r As DeckRow = SelectedRow() : If r IsNot Nothing Then RaiseEvent RowActivated(r)
    End Sub
    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        ' Size changes can arrive before the constructor has added the six columns, and the
        ' indexing below needs all of them.
        If Me.Columns.Count < 6 Then Exit Sub
        ' The width left after the fixed columns is split between Card and Type. For example, a
        ' client width of 600 minus 44+112+70+56 leaves 318, so Card gets 179 (minimum 120) and
        ' Type gets 139 (minimum 80).
        Dim spare As Integer = Me.ClientSize.Width - (Me.Columns(0).Width + Me.Columns(2).Width + Me.Columns(4).Width + Me.Columns(5).Width)
        Me.Columns(1).Width = Math.Max(120, spare \ 2 + 20)
        Me.Columns(3).Width = Math.Max(80, spare - Me.Columns(1).Width)
    End Sub

    Protected Overrides Sub OnDrawColumnHeader(e As DrawListViewColumnHeaderEventArgs)
        Using b As New SolidBrush(Theme.BgRaised) : e.Graphics.FillRectangle(b, e.Bounds) : End Using
        Theme.Txt(e.Graphics, e.Header.Text, Theme.FontSmallBold, Theme.TextDim,
                  New RectangleF(e.Bounds.X + 6, e.Bounds.Y, e.Bounds.Width - 8, e.Bounds.Height), StringAlignment.Near, StringAlignment.Center, False)
        Using p As New Pen(Theme.BorderCol) : e.Graphics.DrawLine(p, e.Bounds.X, e.Bounds.Bottom - 1, e.Bounds.Right, e.Bounds.Bottom - 1) : End Using
    End Sub
    ''' <summary>
    ''' Left empty so whole rows are never drawn. All painting happens per cell in OnDrawSubItem.
    ''' </summary>
    Protected Overrides Sub OnDrawItem(e As DrawListViewItemEventArgs)
    End Sub
    Protected Overrides Sub OnDrawSubItem(e As DrawListViewSubItemEventArgs)
        Dim g As Graphics = e.Graphics : Theme.HQ(g)
        Dim full As Rectangle = e.Item.Bounds
        Dim isGroup As Boolean = e.Item.Tag Is Nothing
        Dim r As Rectangle = e.Bounds
        ' In details view, sub-item 0's bounds span the whole row, so they are narrowed to the
        ' first column's width.
        If e.ColumnIndex = 0 Then r = New Rectangle(full.X, full.Y, Me.Columns(0).Width, full.Height)

        If isGroup Then
            If e.ColumnIndex = 0 Then
                ' A header is painted once, from column 0, across the full client width. The other
                ' columns exit without drawing so they do not paint over it.
                Using bg As New SolidBrush(Theme.BgRaised) : g.FillRectangle(bg, New Rectangle(full.X, full.Y, Me.ClientSize.Width, full.Height)) : End Using
                Theme.Txt(g, e.Item.Text, Theme.FontBold, Theme.Gold, New RectangleF(full.X + 8, full.Y, Me.ClientSize.Width - 12, full.Height), StringAlignment.Near, StringAlignment.Center, False)
            End If
            Exit Sub
        End If

        Dim sel As Boolean = e.Item.Selected
        ' Stripe parity counts header rows too, because it uses the item index.
        Dim background As Color = If(sel, Color.FromArgb(66, 58, 36), If(e.ItemIndex Mod 2 = 0, Theme.BgPanel, Theme.BgPanelAlt))
        Using bg As New SolidBrush(background) : g.FillRectangle(bg, r) : End Using
        If sel AndAlso e.ColumnIndex = 0 Then
            ' Selected rows get a 3-pixel gold bar at their left edge.
            Using acc As New SolidBrush(Theme.Gold) : g.FillRectangle(acc, r.X, r.Y, 3, r.Height) : End Using
        End If

        Dim cellR As New RectangleF(r.X + 6, r.Y, r.Width - 8, r.Height)
        Dim row As DeckRow = TryCast(e.Item.Tag, DeckRow)
        Select Case e.ColumnIndex
            Case 0
                Theme.Txt(g, e.SubItem.Text, Theme.FontBold, Theme.GoldBright, cellR, StringAlignment.Near, StringAlignment.Center, False)
            Case 1
                ' Rows with no card data are drawn in the dim colour.
                Theme.Txt(g, e.SubItem.Text, Theme.FontUI, If(row IsNot Nothing AndAlso row.Card Is Nothing, Theme.TextDim, Theme.TextMain), cellR, StringAlignment.Near, StringAlignment.Center, False)
            Case 2
                DrawCostClipped(g, e.SubItem.Text, r)
            Case 3
                Theme.Txt(g, e.SubItem.Text, Theme.FontSmall, Theme.TextDim, cellR, StringAlignment.Near, StringAlignment.Center, False)
            Case 4
                If e.SubItem.Text <> "" AndAlso row IsNot Nothing AndAlso row.Card IsNot Nothing Then
                    Using dot As New SolidBrush(Theme.RarityColor(row.Card.Rarity))
                        ' An 8-pixel dot is centred vertically, and the rarity text starts 18
                        ' pixels in to clear it.
                        g.FillEllipse(dot, r.X + 6, r.Y + (r.Height - 8) \ 2, 8, 8)
                    End Using
                    Theme.Txt(g, e.SubItem.Text, Theme.FontSmall, Theme.TextDim, New RectangleF(r.X + 18, r.Y, r.Width - 18, r.Height), StringAlignment.Near, StringAlignment.Center, False)
                End If
            Case 5
                Theme.Txt(g, e.SubItem.Text, Theme.FontSmall, Theme.TextDim, cellR, StringAlignment.Near, StringAlignment.Center, False)
        End Select
    End Sub

    ''' <summary>
    ''' Clips to the cell so a long cost cannot spill into the Type column, then restores the
    ''' caller's clip.
    ''' </summary>
    Private Sub DrawCostClipped(g As Graphics, cost As String, r As Rectangle)
        If cost = "" Then Exit Sub
        Dim sz As Single = 15.0F
        Dim y As Single = r.Y + (r.Height - sz) / 2
        Dim clip As Region = g.Clip : g.SetClip(r)
        Theme.DrawMana(g, cost, r.X + 6, y, sz)
        g.Clip = clip
        clip.Dispose()
    End Sub
End Class
