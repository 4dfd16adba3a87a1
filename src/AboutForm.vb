Option Strict On
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Diagnostics

''' <summary>
''' Animated About dialog: mana-orb work-disc, orbiting mana planets with a pentagram
''' constellation, glow nebula, rainbow particles (click the disc to burst),
''' gold shimmer title and a data card with clickable link.
''' </summary>
Public Class AboutForm
    Inherits Form

    Private Const FormW As Integer = 640
    Private Const FormH As Integer = 580
    ''' <summary>
    ''' Centre of the disc and the orbits, shared by painting, the burst origin and the mouse hit
    ''' tests.
    ''' </summary>
    Private Const CX As Single = 320.0F
    Private Const CY As Single = 124.0F

    ''' <summary>
    ''' A background point that falls down the top band; Speed sets both its fall rate and its
    ''' twinkle frequency.
    ''' </summary>
    Private Class Star
        Public X As Single
        Public Y As Single
        Public Speed As Single
        Public Phase As Single
        Public Size As Single
    End Class

    ''' <summary>
    ''' Life counts down from MaxLife in seconds, and the ratio of the two fades the particle's
    ''' alpha while it is drawn.
    ''' </summary>
    Private Class Particle
        Public X As Single
        Public Y As Single
        Public VX As Single
        Public VY As Single
        Public Life As Single
        Public MaxLife As Single
        Public Size As Single
        Public Col As Color
    End Class

    Private ReadOnly tmr As New Timer()
    Private ReadOnly rnd As New Random()
    Private ReadOnly stars As New List(Of Star)
    Private ReadOnly parts As New List(Of Particle)
    Private ReadOnly orbCols() As Color = {
        Color.FromArgb(250, 244, 214), Color.FromArgb(70, 150, 235), Color.FromArgb(150, 120, 160),
        Color.FromArgb(232, 80, 56), Color.FromArgb(70, 176, 98)}
    ''' <summary>
    ''' The source of t: t holds seconds since construction and drives every animation phase.
    ''' </summary>
    Private ReadOnly sw As Stopwatch = Stopwatch.StartNew()
    Private t As Double
    ''' <summary>
    ''' Carries fractional particle counts between ticks so the emission rate holds at any frame
    ''' rate.
    ''' </summary>
    Private emitAcc As Single
    ''' <summary>
    ''' Set only during painting, so it is empty until the first paint and hover or clicks cannot
    ''' hit the link before then.
    ''' </summary>
    Private linkRect As Rectangle
    Private hoverLink As Boolean
    Private ReadOnly buildDate As String

    Public Sub New()
        DialogHelpers.StyleDialog(Me, "About MTGA Deck Vault", FormW, FormH)
        BackColor = Theme.BgDark
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        DoubleBuffered = True

        Try
            ' Uses the executable's last write time as the build date; if reading it fails, "-" is
            ' shown instead.
            buildDate = IO.File.GetLastWriteTime(Application.ExecutablePath).ToString("d MMM yyyy")
        Catch
            buildDate = "-"
        End Try

        ' Stars are placed in the top 330 px, the same band that OnTick invalidates and wraps them
        ' within.
        For i = 0 To 95
            stars.Add(New Star() With {
                .X = CSng(rnd.NextDouble() * FormW),
                .Y = CSng(rnd.NextDouble() * 330.0),
                .Speed = CSng(0.4 + rnd.NextDouble() * 2.2),
                .Phase = CSng(rnd.NextDouble() * 6.28),
                .Size = CSng(0.8 + rnd.NextDouble() * 1.8)})
        Next

        Dim btnSite = Theme.MakeButton("Visit website", True, 130)
        btnSite.Location = New Point(40, 526)
        Dim btnCopy = Theme.MakeButton("Copy system info", False, 140)
        btnCopy.Location = New Point(180, 526)
        Dim btnClose = Theme.MakeButton("Close", False, 100)
        btnClose.Location = New Point(500, 526)
        ' Setting the button as both AcceptButton and CancelButton lets Enter and Esc close the
        ' dialog with OK as well.
        btnClose.DialogResult = DialogResult.OK
        CancelButton = btnClose
        AcceptButton = btnClose

        AddHandler btnSite.Click, Sub(s, e) OpenSite()
        AddHandler btnCopy.Click, Sub(s, e)
                                      ' Clipboard errors are swallowed, so a failed copy leaves
                                      ' the clipboard unchanged and shows no message.
                                      Try : Clipboard.SetText(SystemInfoText()) : Catch : End Try
                                  End Sub
        Controls.AddRange(New Control() {btnSite, btnCopy, btnClose})

        ' A 16 ms interval gives roughly 60 ticks per second, though the simulation itself runs on
        ' measured elapsed time.
        tmr.Interval = 16
        AddHandler tmr.Tick, AddressOf OnTick
        tmr.Start()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Stopping and disposing the timer here keeps ticks from invalidating a closed form.
        tmr.Stop()
        tmr.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub OpenSite()
        Try
            ' Shell execute hands the address to the system's default handler; any launch error is
            ' ignored.
            Process.Start(New ProcessStartInfo("https://deck-author.example/") With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    Private Function SystemInfoText() As String
        ' Reports the operating system's bitness, while the info card further down shows the
        ' process's bitness.
        Return "MTGA Deck Vault 1.0.0" & vbCrLf &
               "Author: Jordan Ellis" & vbCrLf &
               "Website: https://deck-author.example/" & vbCrLf &
               "Build date: " & buildDate & vbCrLf &
               "Runtime: .NET Framework " & Environment.Version.ToString() & vbCrLf &
               "OS: " & Environment.OSVersion.VersionString & If(Environment.Is64BitOperatingSystem, " (64-bit)", " (32-bit)") & vbCrLf &
               "Data folder: " & Paths.DataDir
    End Function

    ' ===================================================================
    ' Simulation
    ' ===================================================================
    Private Function OrbPos(i As Integer) As PointF
        ' The five orbs sit 72 degrees apart and turn at 0.7 rad/s, and subtracting π/2 puts orb 0
        ' at the top when t = 0. The radius varies between 77 and 87 px, offset per orb. For
        ' example, i = 0 and t = 0 give ang = -π/2 and r = 82, so the orb is at (320, 42).
        Dim ang As Double = t * 0.7 + i * (Math.PI * 2.0 / 5.0) - Math.PI / 2.0
        Dim r As Double = 82.0 + 5.0 * Math.Sin(t * 1.3 + i)
        Return New PointF(CSng(CX + Math.Cos(ang) * r), CSng(CY + Math.Sin(ang) * r))
    End Function

    Private Sub OnTick(sender As Object, e As EventArgs)
        Dim now As Double = sw.Elapsed.TotalSeconds
        ' The step is clamped to 0.05 s, so a stalled UI thread does not make stars or particles
        ' jump. This clamp also covers the first tick, whose step is the whole time since
        ' construction because t starts at 0.
        Dim dt As Single = CSng(Math.Min(0.05, now - t))
        t = now

        For Each st As Star In stars
            ' Stars fall 4 × Speed px per second; past the band they wrap to the top with a fresh
            ' random X.
            st.Y += st.Speed * dt * 4.0F
            If st.Y > 330.0F Then st.Y = 0 : st.X = CSng(rnd.NextDouble() * FormW)
        Next

        ' Emits 70 particles per second. At dt = 0.016 the accumulator gains 1.12, one particle is
        ' spawned and 0.12 carries over to the next tick.
        emitAcc += dt * 70.0F
        ' Emission pauses at 500 live particles. The clamp after the loop then stops the
        ' accumulator from building a large backlog that would flood out once room frees up.
        While emitAcc >= 1.0F AndAlso parts.Count < 500
            emitAcc -= 1.0F
            ' Picking a random orb also chooses the particle's colour, because the same index
            ' selects from orbCols.
            Dim i As Integer = rnd.Next(0, 5)
            Dim p = OrbPos(i)
            Dim a As Double = rnd.NextDouble() * Math.PI * 2
            Dim sp As Double = 10.0 + rnd.NextDouble() * 38.0
            Dim lf As Single = CSng(0.8 + rnd.NextDouble() * 1.2)
            parts.Add(New Particle() With {
                .X = p.X, .Y = p.Y, .VX = CSng(Math.Cos(a) * sp),
                .VY = CSng(Math.Sin(a) * sp - 18.0), .Life = lf, .MaxLife = lf,
                .Size = CSng(1.2 + rnd.NextDouble() * 2.4), .Col = orbCols(i)})
        End While
        If emitAcc > 3.0F Then emitAcc = 3.0F

        ' Walking backwards keeps RemoveAt from shifting items that have not been visited yet. A
        ' particle that reaches the bottom of the band goes, as nothing repaints it below there.
        For j = parts.Count - 1 To 0 Step -1
            Dim pt = parts(j)
            pt.X += pt.VX * dt : pt.Y += pt.VY * dt : pt.Life -= dt
            If pt.Life <= 0 OrElse pt.Y + pt.Size / 2 > 330.0F Then parts.RemoveAt(j)
        Next

        ' Only the animated top band is repainted each tick; the card below repaints only when the
        ' link hover state changes.
        Invalidate(New Rectangle(0, 0, FormW, 330))
    End Sub

    Private Sub Burst()
        ' Spawns 81 fast particles from the disc centre outside the 500 cap. Because OnTick counts
        ' them toward the cap, normal emission can pause until they expire.
        For i = 0 To 80
            Dim a As Double = rnd.NextDouble() * Math.PI * 2
            Dim sp As Double = 40.0 + rnd.NextDouble() * 150.0
            Dim lf As Single = CSng(0.7 + rnd.NextDouble() * 1.1)
            parts.Add(New Particle() With {
                .X = CX, .Y = CY, .VX = CSng(Math.Cos(a) * sp), .VY = CSng(Math.Sin(a) * sp),
                .Life = lf, .MaxLife = lf, .Size = CSng(1.5 + rnd.NextDouble() * 3.0),
                .Col = If(i Mod 3 = 0, Color.White, Theme.GoldBright)})
        Next
    End Sub

    ' ===================================================================
    ' Painting
    ' ===================================================================
    Private Sub DrawGlow(g As Graphics, x As Single, y As Single, radius As Single, c As Color, alpha As Integer)
        Using path As New GraphicsPath()
            path.AddEllipse(x - radius, y - radius, radius * 2, radius * 2)
            ' The radial gradient runs from the clamped alpha at the centre to fully transparent
            ' at the rim, giving a soft halo of the given radius.
            Using br As New PathGradientBrush(path)
                br.CenterColor = Color.FromArgb(Math.Max(0, Math.Min(255, alpha)), c)
                br.SurroundColors = New Color() {Color.FromArgb(0, c)}
                g.FillPath(br, path)
            End Using
        End Using
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        Theme.HQ(g)

        ' background gradient + stars
        Using bg = New LinearGradientBrush(New Rectangle(0, 0, FormW, FormH), Color.FromArgb(9, 11, 22), Color.FromArgb(20, 15, 34), 90.0F)
            g.FillRectangle(bg, 0, 0, FormW, FormH)
        End Using
        DrawGlow(g, CX, CY, 230, Color.FromArgb(70, 50, 130), 70)
        For Each st As Star In stars
            ' The twinkle alpha swings between 10 and 230 at the star's own speed and phase; the
            ' lower clamp keeps stars faintly visible.
            Dim tw As Integer = CInt(120 + 110 * Math.Sin(t * st.Speed + st.Phase))
            Using sb = New SolidBrush(Color.FromArgb(Math.Max(10, Math.Min(255, tw)), 220, 225, 255))
                g.FillEllipse(sb, st.X, st.Y, st.Size, st.Size)
            End Using
        Next

        ' orbiting mana planets + constellation
        Dim orbs(4) As PointF
        For i = 0 To 4 : orbs(i) = OrbPos(i) : Next
        Using ring = New Pen(Color.FromArgb(50, Theme.Gold), 1.0F)
            ' This ring is centred on (320, 124) with radius 82, the orbits' base radius, so the
            ' orbs ride along it.
            g.DrawEllipse(ring, 238, 42, 164, 164)
        End Using
        Dim la As Integer = CInt(55 + 40 * Math.Sin(t * 2.0))
        Using ln = New Pen(Color.FromArgb(la, Theme.GoldBright), 1.2F)
            For i = 0 To 4
                ' Joining each orb to the one two steps ahead (0→2, 1→3, 2→4, 3→0, 4→1) draws a
                ' five-pointed star that pulses with the alpha la.
                g.DrawLine(ln, orbs(i), orbs(((i + 2) Mod 5)))
            Next
        End Using
        ' Particles are drawn after the lines and before the orbs, so orbs cover their own
        ' emission points. Alpha falls linearly from 220 as Life runs out.
        For Each pt In parts
            Dim f As Single = Math.Max(0.0F, pt.Life / pt.MaxLife)
            Using sb = New SolidBrush(Color.FromArgb(CInt(220 * f), pt.Col))
                g.FillEllipse(sb, pt.X - pt.Size / 2, pt.Y - pt.Size / 2, pt.Size, pt.Size)
            End Using
        Next
        For i = 0 To 4
            DrawGlow(g, orbs(i).X, orbs(i).Y, 34, orbCols(i), 150)
            Using sb = New SolidBrush(orbCols(i))
                g.FillEllipse(sb, orbs(i).X - 12, orbs(i).Y - 12, 24, 24)
            End Using
            Using sb = New SolidBrush(Color.FromArgb(120, 255, 255, 255))
                ' A small translucent white ellipse offset up and left gives each orb a highlight.
                g.FillEllipse(sb, orbs(i).X - 7, orbs(i).Y - 8, 9, 7)
            End Using
            Using ln = New Pen(Color.FromArgb(150, 0, 0, 0), 1.2F)
                g.DrawEllipse(ln, orbs(i).X - 12, orbs(i).Y - 12, 24, 24)
            End Using
        Next

        ' mana orb work-disc (sixteen-point star + sun pip)
        DrawGlow(g, CX, CY, CSng(58 + 7 * Math.Sin(t * 2.2)), Theme.GoldBright, 110)
        ' The sixteen vertices alternate radii: odd indices at 8 px, multiples of 4 at 38 px and
        ' the rest at 23 px. This gives four long rays, four medium ones and deep valleys between
        ' them, all turning at 0.5 rad/s.
        Dim sunPts(15) As PointF
        Dim rot As Double = t * 0.5
        For i = 0 To 15
            Dim amp As Double = If(i Mod 2 = 1, 8.0, If(i Mod 4 = 0, 38.0, 23.0))
            Dim a As Double = rot + i * Math.PI / 8.0
            sunPts(i) = New PointF(CSng(CX + Math.Cos(a) * amp), CSng(CY + Math.Sin(a) * amp))
        Next
        Using sb = New LinearGradientBrush(New RectangleF(CX - 40, CY - 40, 80, 80), Color.White, Theme.Gold, 45.0F)
            g.FillPolygon(sb, sunPts)
        End Using
        Using ln = New Pen(Color.FromArgb(200, Theme.GoldBright), 1.0F)
            g.DrawPolygon(ln, sunPts)
        End Using
        Using sb = New SolidBrush(Color.White)
            g.FillEllipse(sb, CX - 4, CY - 4, 8, 8)
        End Using

        ' title with gold shimmer
        Dim title As String = "MTGA DECK VAULT"
        ' The title font is created and disposed on every paint.
        Using tf = New Font("Segoe UI Semibold", 30.0F, FontStyle.Bold, GraphicsUnit.Point)
            Dim sz As SizeF = g.MeasureString(title, tf)
            ' The title is centred on the form width.
            Dim tx As Single = (FormW - sz.Width) / 2
            Dim ty As Single = 238.0F
            Using sb = New SolidBrush(Color.FromArgb(130, 0, 0, 0))
                g.DrawString(title, tf, sb, tx + 2, ty + 2)
            End Using
            Using tb = New LinearGradientBrush(New RectangleF(tx, ty, sz.Width, sz.Height),
                                               Theme.GoldBright, Color.FromArgb(176, 128, 40), 90.0F)
                g.DrawString(title, tf, tb, tx, ty)
            End Using
            ' The shimmer sweeps every 3.4 s from 70 px left of the title to 70 px past its right
            ' end. For example, t = 1.7 gives sp = 0.5, so sx = tx + width / 2.
            Dim sp As Double = (t Mod 3.4) / 3.4
            Dim sx As Single = CSng(tx - 70 + sp * (sz.Width + 140))
            Using clip As New GraphicsPath()
                ' Clips to a slanted parallelogram and redraws the title in near-white inside it
                ' only, which produces a diagonal glint.
                clip.AddPolygon(New PointF() {New PointF(sx, ty), New PointF(sx + 46, ty),
                                              New PointF(sx + 16, ty + sz.Height), New PointF(sx - 30, ty + sz.Height)})
                g.SetClip(clip, CombineMode.Replace)
                Using sb = New SolidBrush(Color.FromArgb(235, 255, 255, 255))
                    g.DrawString(title, tf, sb, tx, ty)
                End Using
                ' Resetting the clip is needed, or the tagline and card would be drawn only inside
                ' the glint shape.
                g.ResetClip()
            End Using
        End Using

        ' tagline
        Theme.Txt(g, "Deck manager, backup & builder for MTG Arena", Theme.FontUI, Theme.TextDim,
                  New RectangleF(0, 292, FormW, 22), StringAlignment.Center, StringAlignment.Center, False)

        ' info card
        Dim card = New RectangleF(40, 330, 560, 156)
        ' The card rectangle must match the region OnMouseMove invalidates, or hover changes would
        ' leave stale link styling.
        Theme.FillRounded(g, Color.FromArgb(190, 18, 21, 32), card, 10.0F)
        Theme.StrokeRounded(g, Color.FromArgb(120, Theme.Gold), card, 10.0F, 1.2F)
        Dim rows As New List(Of String())
        rows.Add(New String() {"Author", "Jordan Ellis"})
        rows.Add(New String() {"Version", "1.0.0   (build " & buildDate & ")"})
        rows.Add(New String() {"Website", "https://deck-author.example/"})
        rows.Add(New String() {"Runtime", ".NET Framework " & Environment.Version.ToString() & If(Environment.Is64BitProcess, "  -  64-bit", "  -  32-bit")})
        rows.Add(New String() {"Platform", "Windows Forms  -  VB.NET"})
        For ri = 0 To rows.Count - 1
            ' Rows are spaced 26 px apart from 14 px below the card top. The fifth row ends at 14
            ' + 104 + 22 = 140, inside the card's 156 px height.
            Dim ty As Single = card.Y + 14 + ri * 26
            Theme.Txt(g, rows(ri)(0).ToUpperInvariant(), Theme.FontSmallBold, Theme.TextDim,
                      New RectangleF(card.X + 24, ty, 90, 22), StringAlignment.Near, StringAlignment.Center, False)
            If rows(ri)(0) = "Website" Then
                ' The underlined font is created only while hovering and disposed after drawing.
                ' The shared Theme font must never be disposed, which is why the disposal is
                ' conditional.
                Dim f As Font = If(hoverLink, New Font(Theme.FontBold, FontStyle.Bold Or FontStyle.Underline), Theme.FontBold)
                Dim w As Single = Theme.MeasureW(g, rows(ri)(1), f)
                ' The hit area is rebuilt on each paint from the measured text width plus 6 px, so
                ' it follows the text as drawn.
                linkRect = New Rectangle(CInt(card.X + 120), CInt(ty), CInt(w) + 6, 22)
                Theme.Txt(g, rows(ri)(1), f, If(hoverLink, Theme.GoldBright, Theme.Gold),
                          New RectangleF(card.X + 120, ty, card.Width - 140, 22), StringAlignment.Near, StringAlignment.Center, False)
                If hoverLink Then f.Dispose()
            Else
                ' Only the first row's value is drawn in bold.
                Theme.Txt(g, rows(ri)(1), If(ri = 0, Theme.FontBold, Theme.FontUI), Theme.TextMain,
                          New RectangleF(card.X + 120, ty, card.Width - 140, 22), StringAlignment.Near, StringAlignment.Center, False)
            End If
        Next

        Theme.Txt(g, "Card data and images courtesy of Scryfall. Magic: The Gathering and MTG Arena are trademarks of Wizards of the Coast.",
                  Theme.FontSmall, Theme.TextDim, New RectangleF(50, 488, 540, 30), StringAlignment.Center, StringAlignment.Center, True)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim over = linkRect.Contains(e.Location)
        ' The disc hit area is a 90 px square around the centre, not a circle; it matches the test
        ' in OnMouseClick.
        Dim orb = Math.Abs(e.X - CX) < 45 AndAlso Math.Abs(e.Y - CY) < 45
        ' The card is invalidated only when the hover state flips, so ordinary mouse movement
        ' causes no extra repaints.
        If over <> hoverLink Then
            hoverLink = over
            Invalidate(New Rectangle(40, 330, 560, 156))
        End If
        Cursor = If(over OrElse orb, Cursors.Hand, Cursors.Default)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        ' The link is tested first, so it takes priority over the disc if the two areas ever
        ' overlap.
        If linkRect.Contains(e.Location) Then
            OpenSite()
        ElseIf Math.Abs(e.X - CX) < 45 AndAlso Math.Abs(e.Y - CY) < 45 Then
            Burst()
        End If
    End Sub
End Class
