Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' Paints one card: its image, with a flip between faces on click, and, unless ImageOnly is set,
''' its name, cost, type line, oracle text and a footer with rarity, set, price and legal formats.
''' </summary>
Public Class CardPreviewPanel
    Inherits Control
    Private card As CardInfo
    Private showBack As Boolean
    Public ImageOnly As Boolean
    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        Me.BackColor = Theme.BgPanel
        ' Every ImageLoaded event repaints the panel whatever URL it carries, so an image that
        ' GetImage lacked during an earlier paint appears on a later one.
        AddHandler CardService.Instance.ImageLoaded, AddressOf OnImg
    End Sub
    Private Sub OnImg(url As String)
        Theme.UI(Me, Sub() Invalidate())
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The service outlives the panel, so its handler is taken off here.
        If disposing Then RemoveHandler CardService.Instance.ImageLoaded, AddressOf OnImg
        MyBase.Dispose(disposing)
    End Sub
    Public Sub ShowCard(c As CardInfo)
        ' Showing a new card always resets the view to the front face.
        Me.card = c : Me.showBack = False
        Me.Cursor = If(c IsNot Nothing AndAlso c.HasBackFace, Cursors.Hand, Cursors.Default)
        Invalidate()
    End Sub
    Public ReadOnly Property CurrentCard As CardInfo
        Get
            Return card
        End Get
    End Property

    ''' <summary>
    ''' Fits a card with a height-to-width ratio of 1.395 into the padded area, using only 58% of
    ''' the height when text follows. For example, at 300×600 without ImageOnly, availH is 348, so h
    ''' is 348, w is 249 and x is 25.
    ''' </summary>
    Private Function ImageRect() As Rectangle
        Dim pad As Integer = 10
        Dim availW As Integer = Me.Width - pad * 2
        Dim availH As Integer = If(ImageOnly, Me.Height - pad * 2, CInt(Me.Height * 0.58))
        Dim h As Integer = Math.Min(availH, CInt(availW * 1.395))
        Dim w As Integer = CInt(h / 1.395)
        Return New Rectangle((Me.Width - w) \ 2, pad, Math.Max(10, w), Math.Max(10, h))
    End Function

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        ' Flips only when the card has a back face and the click lands inside the image.
        If card IsNot Nothing AndAlso card.HasBackFace AndAlso ImageRect().Contains(e.Location) Then showBack = Not showBack : Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics : Theme.HQ(g)
        g.Clear(Me.BackColor)
        If card Is Nothing Then
            Theme.Txt(g, "Select a card to preview", Theme.FontUI, Theme.TextDim, New RectangleF(0, 0, Me.Width, Me.Height), StringAlignment.Center, StringAlignment.Center, False)
            Exit Sub
        End If
        Dim imgR As Rectangle = ImageRect()
        ' The image for the first URL is used if GetImage has it, otherwise the second. If neither
        ' is available, the rounded placeholder is drawn instead.
        Dim url As String = card.ImageUrl(True, showBack AndAlso card.HasBackFace), fb As String = card.ImageUrl(False, showBack AndAlso card.HasBackFace)
        Dim img As Image = CardService.Instance.GetImage(url)
        If img Is Nothing Then img = CardService.Instance.GetImage(fb)
        Using path As GraphicsPath = Theme.RoundedPath(imgR, 9)
            If img IsNot Nothing Then
                g.SetClip(path) : g.DrawImage(img, imgR) : g.ResetClip()
            Else
                Using b As New SolidBrush(Theme.BgRaised) : g.FillPath(b, path) : End Using
                Theme.Txt(g, "Loading image...", Theme.FontSmall, Theme.TextDim, imgR, StringAlignment.Center, StringAlignment.Center, False)
            End If
            Using pen As New Pen(Theme.BorderCol, 1.5F) : g.DrawPath(pen, path) : End Using
        End Using
        If card.HasBackFace Then Theme.Txt(g, "click image to flip", Theme.FontSmall, Theme.TextDim, New RectangleF(imgR.X, imgR.Bottom + 2, imgR.Width, 14), StringAlignment.Center, StringAlignment.Center, False)

        If ImageOnly Then Exit Sub

        Dim pad As Integer = 12
        ' Text starts below the image: 18 pixels down when the 14-pixel flip hint sits at +2,
        ' otherwise 8.
        Dim y As Integer = imgR.Bottom + If(card.HasBackFace, 18, 8)
        Dim mcw As Single = Theme.ManaWidth(card.ManaCost, 15.0F)
        ' The name's width leaves room for the right-aligned mana symbols plus a 6-pixel gap.
        Theme.Txt(g, card.Name, Theme.FontBold, Theme.GoldBright, New RectangleF(pad, y, Me.Width - pad * 2 - mcw - 6, 22), StringAlignment.Near, StringAlignment.Center, False)
        Theme.DrawMana(g, card.ManaCost, Me.Width - pad - mcw, y + 3, 15.0F)
        y += 22
        Theme.Txt(g, card.TypeLine & If(card.PowerToughness <> "", "   " & card.PowerToughness, ""), Theme.FontSmall, Theme.TextDim, New RectangleF(pad, y, Me.Width - pad * 2, 18), StringAlignment.Near, StringAlignment.Center, False)
        y += 20

        Dim footerH As Integer = 34
        ' Oracle text fills the space between the type line and the 34-pixel footer. It is skipped
        ' when that space is 10 pixels or less.
        Dim textH As Integer = Me.Height - y - footerH
        If textH > 10 Then Theme.Txt(g, card.OracleText, Theme.FontSmall, Theme.TextMain, New RectangleF(pad, y, Me.Width - pad * 2, textH), StringAlignment.Near, StringAlignment.Near, True)

        Dim legal As New List(Of String)
        For Each fmt As String In {"Standard", "Historic", "Explorer", "Timeless", "Alchemy"}
            ' Only formats reported exactly as "legal" are listed; any other status is left out.
            If card.IsLegalIn(DeckRules.LegalityKey(fmt)) = "legal" Then legal.Add(fmt)
        Next
        Dim meta As String = card.Rarity.ToUpperInvariant() & "  -  " & card.SetCode.ToUpperInvariant() & " #" & card.CollectorNumber & If(card.PriceUsd > 0, "  -  $" & card.PriceUsd.ToString("0.00"), "")
        Theme.Txt(g, meta, Theme.FontSmallBold, Theme.RarityColor(card.Rarity), New RectangleF(pad, Me.Height - footerH, Me.Width - pad * 2, 16), StringAlignment.Near, StringAlignment.Center, False)
        Theme.Txt(g, "Legal: " & If(legal.Count = 0, "none of the MTGA formats", String.Join(", ", legal)), Theme.FontSmall, Theme.TextDim, New RectangleF(pad, Me.Height - footerH + 16, Me.Width - pad * 2, 16), StringAlignment.Near, StringAlignment.Center, False)
    End Sub
End Class
