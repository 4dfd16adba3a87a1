Imports System.Drawing.Drawing2D

''' <summary>
''' The program's dark look with gold accents: shared colours and fonts, factories for the styled
''' controls every page uses, drawing helpers for text, rounded shapes and mana symbols, and UI,
''' which hands work from any thread to the UI thread.
''' </summary>
Public Module Theme

    Public ReadOnly BgDark As Color = Color.FromArgb(17, 19, 27)
    Public ReadOnly BgPanel As Color = Color.FromArgb(25, 28, 39)
    Public ReadOnly BgPanelAlt As Color = Color.FromArgb(30, 33, 46)
    Public ReadOnly BgHover As Color = Color.FromArgb(42, 46, 64)
    Public ReadOnly BgRaised As Color = Color.FromArgb(35, 39, 54)
    Public ReadOnly BorderCol As Color = Color.FromArgb(54, 59, 80)
    Public ReadOnly TextMain As Color = Color.FromArgb(230, 232, 240)
    Public ReadOnly TextDim As Color = Color.FromArgb(148, 154, 176)
    Public ReadOnly Gold As Color = Color.FromArgb(212, 166, 74)
    Public ReadOnly GoldBright As Color = Color.FromArgb(246, 204, 104)
    Public ReadOnly Good As Color = Color.FromArgb(92, 190, 120)
    Public ReadOnly Warn As Color = Color.FromArgb(232, 170, 60)
    Public ReadOnly Bad As Color = Color.FromArgb(226, 86, 86)

    Public ReadOnly FontUI As New Font("Segoe UI", 9.5F)
    Public ReadOnly FontSmall As New Font("Segoe UI", 8.5F)
    Public ReadOnly FontBold As New Font("Segoe UI", 9.5F, FontStyle.Bold)
    Public ReadOnly FontSmallBold As New Font("Segoe UI", 8.5F, FontStyle.Bold)
    Public ReadOnly FontTitle As New Font("Segoe UI", 16.0F, FontStyle.Bold)
    Public ReadOnly FontHuge As New Font("Segoe UI", 20.0F, FontStyle.Bold)
    Public ReadOnly FontMono As New Font(FontFamily.GenericMonospace, 9.0F)

    ''' <summary>
    ''' The thread that first touched Theme, which is the one that builds the main window.
    ''' </summary>
    Private ReadOnly uiThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId

    ''' <summary>
    ''' Runs a on the thread that owns c. A control without a window yet is represented by its
    ''' nearest parent that has one, else by an open form. With no window anywhere, a runs only when
    ''' this is the UI thread; a worker's update is then dropped, since the page refreshes when it
    ''' is shown.
    ''' </summary>
    Public Sub UI(c As Control, a As Action)
        If c Is Nothing OrElse c.IsDisposed Then Return
        Dim target As Control = c
        While target IsNot Nothing AndAlso Not target.IsHandleCreated
            target = target.Parent
        End While
        If target Is Nothing AndAlso Application.OpenForms.Count > 0 Then target = Application.OpenForms(0)
        If target Is Nothing OrElse Not target.IsHandleCreated Then
            If Threading.Thread.CurrentThread.ManagedThreadId = uiThreadId Then a()
            Return
        End If
        If Not target.InvokeRequired Then
            a()
            Return
        End If
        Try
            target.BeginInvoke(a)
        Catch ex As InvalidOperationException
            ' The window closed between the check and the call.
        End Try
    End Sub

    Public Sub HQ(g As Graphics)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = PixelOffsetMode.HighQuality
    End Sub

    Public Sub Txt(g As Graphics, text As String, font As Font, color As Color, r As RectangleF,
                   horizontal As StringAlignment, vertical As StringAlignment, wrap As Boolean)
        Using sf As New StringFormat()
            sf.Alignment = horizontal
            sf.LineAlignment = vertical
            sf.Trimming = If(wrap, StringTrimming.Word, StringTrimming.EllipsisCharacter)
            If Not wrap Then sf.FormatFlags = StringFormatFlags.NoWrap
            Using b As New SolidBrush(color)
                g.DrawString(text, font, b, r, sf)
            End Using
        End Using
    End Sub

    Public Function MeasureW(g As Graphics, text As String, font As Font) As Single
        Return g.MeasureString(text, font).Width
    End Function

    Public Function RoundedPath(r As RectangleF, radius As Single) As GraphicsPath
        Dim p As New GraphicsPath()
        Dim d = Math.Min(radius * 2, Math.Min(r.Width, r.Height))
        If d <= 0 Then
            p.AddRectangle(r)
            Return p
        End If
        p.AddArc(r.X, r.Y, d, d, 180, 90)
        p.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        p.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        p.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        p.CloseFigure()
        Return p
    End Function

    Public Sub FillRounded(g As Graphics, color As Color, r As RectangleF, radius As Single)
        Using p = RoundedPath(r, radius), b As New SolidBrush(color)
            g.FillPath(b, p)
        End Using
    End Sub

    Public Sub StrokeRounded(g As Graphics, color As Color, r As RectangleF, radius As Single, width As Single)
        Using p = RoundedPath(r, radius), pen As New Pen(color, width)
            g.DrawPath(pen, p)
        End Using
    End Sub

    ''' <summary>
    ''' A flat button; the primary one is gold with dark text.
    ''' </summary>
    Public Function MakeButton(text As String, primary As Boolean, width As Integer) As Button
        Dim b As New Button With {.Text = text, .Width = width, .Height = 32, .FlatStyle = FlatStyle.Flat,
                                  .UseVisualStyleBackColor = False, .Cursor = Cursors.Hand,
                                  .Font = If(primary, FontBold, FontUI)}
        b.BackColor = If(primary, Gold, BgRaised)
        b.ForeColor = If(primary, BgDark, TextMain)
        b.FlatAppearance.BorderColor = If(primary, GoldBright, BorderCol)
        b.FlatAppearance.MouseOverBackColor = If(primary, GoldBright, BgHover)
        Return b
    End Function

    Public Function MakeLabel(text As String, dimmed As Boolean, Optional font As Font = Nothing) As Label
        Return New Label With {.Text = text, .AutoSize = True, .UseMnemonic = False, .BackColor = Color.Transparent,
                               .ForeColor = If(dimmed, TextDim, TextMain), .Font = If(font, FontUI)}
    End Function

    Public Function MakeCheck(text As String, checked As Boolean) As CheckBox
        Return New CheckBox With {.Text = text, .Checked = checked, .AutoSize = True, .UseMnemonic = False,
                                  .ForeColor = TextMain, .BackColor = Color.Transparent, .Font = FontUI}
    End Function

    ''' <summary>
    ''' A drop-down list with its first item selected, which callers read as "any".
    ''' </summary>
    Public Function MakeCombo(items As IEnumerable(Of String), width As Integer) As ComboBox
        Dim c As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = width}
        StyleInput(c)
        For Each s In items
            c.Items.Add(s)
        Next
        If c.Items.Count > 0 Then c.SelectedIndex = 0
        Return c
    End Function

    Public Function MakeTab(text As String, width As Integer) As Button
        Dim b As New Button With {.Text = text, .Width = width, .Height = 34, .FlatStyle = FlatStyle.Flat,
                                  .UseVisualStyleBackColor = False, .Cursor = Cursors.Hand, .Font = FontBold}
        b.FlatAppearance.BorderSize = 0
        b.FlatAppearance.MouseOverBackColor = BgHover
        SetTabActive(b, False)
        Return b
    End Function

    Public Sub SetTabActive(b As Button, active As Boolean)
        b.BackColor = If(active, BgRaised, BgPanel)
        b.ForeColor = If(active, GoldBright, TextDim)
    End Sub

    Public Sub StyleInput(c As Control)
        c.BackColor = BgRaised
        c.ForeColor = TextMain
        c.Font = FontUI
        If TypeOf c Is TextBox Then DirectCast(c, TextBox).BorderStyle = BorderStyle.FixedSingle
        If TypeOf c Is ComboBox Then DirectCast(c, ComboBox).FlatStyle = FlatStyle.Flat
        If TypeOf c Is NumericUpDown Then DirectCast(c, NumericUpDown).BorderStyle = BorderStyle.FixedSingle
    End Sub

    ''' <summary>
    ''' Shows hint in a dimmed label laid over the box while the box is empty; the box's Text stays
    ''' what the user typed.
    ''' </summary>
    Public Sub SetCue(box As TextBox, hint As String)
        Dim cue As New Label With {.Text = hint, .AutoSize = True, .UseMnemonic = False, .ForeColor = TextDim,
                                   .BackColor = box.BackColor, .Font = box.Font, .Location = New Point(1, 1),
                                   .Cursor = Cursors.IBeam}
        AddHandler cue.Click, Sub() box.Focus()
        AddHandler box.TextChanged, Sub() cue.Visible = (box.Text = "")
        box.Controls.Add(cue)
        cue.Visible = (box.Text = "")
    End Sub

    Public Function ManaColor(letter As String) As Color
        Select Case letter
            Case "W" : Return Color.FromArgb(240, 230, 196)
            Case "U" : Return Color.FromArgb(78, 146, 214)
            Case "B" : Return Color.FromArgb(120, 104, 120)
            Case "R" : Return Color.FromArgb(218, 92, 70)
            Case "G" : Return Color.FromArgb(74, 160, 98)
            Case Else : Return Color.FromArgb(160, 160, 168)
        End Select
    End Function

    Public Function RarityColor(rarity As String) As Color
        Select Case If(rarity, "").ToLowerInvariant()
            Case "uncommon" : Return Color.FromArgb(168, 196, 212)
            Case "rare" : Return Gold
            Case "mythic" : Return Color.FromArgb(236, 110, 50)
            Case Else : Return TextDim
        End Select
    End Function

    ''' <summary>
    ''' One filled circle per colour letter, size wide and size + 3 apart.
    ''' </summary>
    Public Sub DrawPips(g As Graphics, colors As String, x As Single, y As Single, size As Single)
        For Each ch In colors
            Using b As New SolidBrush(ManaColor(ch.ToString()))
                g.FillEllipse(b, x, y, size, size)
            End Using
            Using p As New Pen(Color.FromArgb(90, 0, 0, 0))
                g.DrawEllipse(p, x, y, size, size)
            End Using
            x += size + 3
        Next
    End Sub

    ''' <summary>
    ''' The symbols of a cost such as "{2}{W}{U/B}", without their braces.
    ''' </summary>
    Private Function ManaSymbols(cost As String) As List(Of String)
        Dim res As New List(Of String)
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(If(cost, ""), "\{([^}]*)\}")
            res.Add(m.Groups(1).Value.ToUpperInvariant())
        Next
        Return res
    End Function

    Public Function ManaWidth(cost As String, size As Single) As Single
        Dim n = ManaSymbols(cost).Count
        Return If(n = 0, 0, n * size + (n - 1) * 2)
    End Function

    ''' <summary>
    ''' Coloured symbols are filled in their colour, two-colour hybrids split down the middle, and
    ''' generic, colourless and variable costs are grey discs carrying their text.
    ''' </summary>
    Public Sub DrawMana(g As Graphics, cost As String, x As Single, y As Single, size As Single)
        Using f As New Font(FontBold.FontFamily, Math.Max(5.0F, size * 0.55F), FontStyle.Bold, GraphicsUnit.Pixel)
            For Each s In ManaSymbols(cost)
                Dim r As New RectangleF(x, y, size, size)
                Dim parts = s.Split("/"c)
                Dim colored = parts.Where(Function(p) "WUBRG".Contains(p) AndAlso p.Length = 1).ToList()
                If colored.Count = 2 Then
                    Using b1 As New SolidBrush(ManaColor(colored(0))), b2 As New SolidBrush(ManaColor(colored(1)))
                        g.FillPie(b1, r.X, r.Y, r.Width, r.Height, 90, 180)
                        g.FillPie(b2, r.X, r.Y, r.Width, r.Height, 270, 180)
                    End Using
                Else
                    Using b As New SolidBrush(ManaColor(If(colored.Count = 1, colored(0), "C")))
                        g.FillEllipse(b, r)
                    End Using
                    If colored.Count = 0 Then Txt(g, s, f, Color.FromArgb(20, 20, 24), r, StringAlignment.Center, StringAlignment.Center, False)
                End If
                Using p As New Pen(Color.FromArgb(110, 0, 0, 0))
                    g.DrawEllipse(p, r)
                End Using
                x += size + 2
            Next
        End Using
    End Sub

End Module
