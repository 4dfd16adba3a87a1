Imports System.IO

''' <summary>
''' Shows the game log file's state, a summary of the deck vault and the list of backup files, and
''' holds the buttons that act on them. The constructor builds every control at fixed positions and
''' wires clicks to Actions methods or local handlers. It then calls Relayout and RefreshData once.
''' RefreshData alone reads the settings, the log file and DeckStore.ListBackups. Each list row
''' keeps its BackupInfo in Tag, which Selected hands to the restore, delete and Explorer actions,
''' and the page reloads after restore, after delete and whenever DeckStore raises Changed.
''' </summary>
Public Class BackupsPage
    Inherits UserControl

    Private lblLog, lblLogState, lblVault As Label
    Private pCard As Panel
    Private flowTop, flowBottom As FlowLayoutPanel
    Private lv As ListView
    Private lblTitle As Label

    Public Sub New()
        BackColor = Theme.BgDark

        lblTitle = Theme.MakeLabel("Backups & MTG Arena sync", False, Theme.FontHuge)
        lblTitle.Location = New Point(24, 14)

        pCard = New Panel()
        pCard.BackColor = Theme.BgDark
        pCard.SetBounds(24, 68, 800, 112)
        ' The card panel paints its own rounded background and border on every paint, using its
        ' current size minus one pixel so the 1-pixel stroke stays inside the bounds.
        AddHandler pCard.Paint, Sub(s, e)
                                    Theme.HQ(e.Graphics)
                                    Dim ch = New RectangleF(0, 0, pCard.Width - 1, pCard.Height - 1)
                                    Theme.FillRounded(e.Graphics, Theme.BgPanel, ch, 8)
                                    Theme.StrokeRounded(e.Graphics, Theme.BorderCol, ch, 8, 1)
                                End Sub

        Dim hdr = Theme.MakeLabel("MTG ARENA LOG FILE", True, Theme.FontSmallBold)
        hdr.Location = New Point(16, 12)
        lblLog = Theme.MakeLabel("", False, Theme.FontMono)
        lblLog.Location = New Point(16, 32)
        lblLogState = Theme.MakeLabel("", False, Theme.FontBold)
        lblLogState.Location = New Point(16, 58)
        lblVault = Theme.MakeLabel("", True, Nothing)
        lblVault.Location = New Point(16, 82)
        pCard.Controls.AddRange(New Control() {hdr, lblLog, lblLogState, lblVault})

        '-- action row --
        flowTop = New FlowLayoutPanel()
        flowTop.SetBounds(24, 192, 900, 40)
        flowTop.BackColor = Color.Transparent
        Dim bSync = Theme.MakeButton("Sync from MTGA", True, 150)
        Dim bBackup = Theme.MakeButton("Back up now", False, 120)
        Dim bExport = Theme.MakeButton("Export all as .txt", False, 150)
        Dim bLogDir = Theme.MakeButton("Open log folder", False, 130)
        Dim bBackupDir = Theme.MakeButton("Open backups folder", False, 160)
        flowTop.Controls.AddRange(New Control() {bSync, bBackup, bExport, bLogDir, bBackupDir})
        AddHandler bSync.Click, Sub(s, e) Actions.SyncFromMtga()
        AddHandler bBackup.Click, Sub(s, e) Actions.BackupNow()
        AddHandler bExport.Click, Sub(s, e) Actions.ExportAllText()
        ' The log folder is worked out from the effective log path on each click, so a path
        ' changed in Settings applies without rebuilding the page.
        AddHandler bLogDir.Click, Sub(s, e) OpenFolder(System.IO.Path.GetDirectoryName(AppSettings.Current.EffectiveLogPath()))
        AddHandler bBackupDir.Click, Sub(s, e) OpenFolder(Paths.BackupsDir)

        '-- backup list --
        lv = New ListView()
        lv.View = View.Details
        lv.FullRowSelect = True
        lv.HideSelection = False
        lv.MultiSelect = False
        lv.BorderStyle = BorderStyle.None
        lv.BackColor = Theme.BgPanel
        lv.ForeColor = Theme.TextMain
        lv.Font = Theme.FontUI
        lv.OwnerDraw = True
        lv.Columns.Add("Created", 180)
        lv.Columns.Add("Type", 90)
        lv.Columns.Add("Decks", 70)
        lv.Columns.Add("Size", 90)
        lv.Columns.Add("File", 420)
        AddHandler lv.DrawColumnHeader, Sub(s, e)
                                            Using b = New SolidBrush(Theme.BgRaised)
                                                e.Graphics.FillRectangle(b, e.Bounds)
                                            End Using
                                            Theme.Txt(e.Graphics, e.Header.Text, Theme.FontSmallBold, Theme.TextDim,
                                                      New RectangleF(e.Bounds.X + 6, e.Bounds.Y, e.Bounds.Width - 6, e.Bounds.Height),
                                                      StringAlignment.Near, StringAlignment.Center, False)
                                        End Sub
        ' Whole-row drawing is turned off; in Details view every cell, including the first column,
        ' is painted by the DrawSubItem handler instead.
        AddHandler lv.DrawItem, Sub(s, e) e.DrawDefault = False
        AddHandler lv.DrawSubItem, Sub(s, e)
                                       ' Selected rows get a fixed highlight colour, and other
                                       ' rows alternate by index: row 0 uses BgPanel, row 1
                                       ' BgPanelAlt, row 2 BgPanel again. Column 0, the creation
                                       ' date, is drawn in the brighter text colour.
                                       Dim baseBg = If(e.Item.Selected, Color.FromArgb(66, 58, 36), If(e.ItemIndex Mod 2 = 0, Theme.BgPanel, Theme.BgPanelAlt))
                                       Using b = New SolidBrush(baseBg)
                                           e.Graphics.FillRectangle(b, e.Bounds)
                                       End Using
                                       Theme.Txt(e.Graphics, e.SubItem.Text, Theme.FontUI,
                                                 If(e.ColumnIndex = 0, Theme.TextMain, Theme.TextDim),
                                                 New RectangleF(e.Bounds.X + 6, e.Bounds.Y, e.Bounds.Width - 8, e.Bounds.Height),
                                                 StringAlignment.Near, StringAlignment.Center, False)
                                   End Sub
        ' A list view in Details view sizes its rows to the small image height, so this image
        ' list, which holds no images, makes every row 28 pixels tall.
        Dim il As New ImageList(): il.ImageSize = New Size(1, 28)
        lv.SmallImageList = il
        AddHandler lv.DoubleClick, Sub(s, e) RestoreSelected()

        '-- bottom row --
        flowBottom = New FlowLayoutPanel()
        flowBottom.BackColor = Color.Transparent
        flowBottom.Size = New Size(700, 40)
        Dim bRestore = Theme.MakeButton("Restore selected...", True, 160)
        Dim bDel = Theme.MakeButton("Delete selected", False, 130)
        Dim bShow = Theme.MakeButton("Show in Explorer", False, 140)
        flowBottom.Controls.AddRange(New Control() {bRestore, bDel, bShow})
        AddHandler bRestore.Click, Sub(s, e) RestoreSelected()
        AddHandler bDel.Click, Sub(s, e) DeleteSelected()
        AddHandler bShow.Click, Sub(s, e)
                                    Dim b = Selected()
                                    If b IsNot Nothing Then
                                        ' Explorer's /select switch opens the containing folder
                                        ' with the backup file highlighted; the path is quoted so
                                        ' spaces survive, and any launch error is ignored.
                                        Try : Process.Start("explorer.exe", "/select,""" & b.FilePath & """") : Catch : End Try
                                    End If
                                End Sub

        Controls.AddRange(New Control() {lblTitle, pCard, flowTop, lv, flowBottom})
        AddHandler Resize, Sub(s, e) Relayout()
        ' Any change announced by DeckStore, such as a cache clear on the settings page, reloads
        ' the labels and the list.
        AddHandler DeckStore.Changed, Sub(s, e) Theme.UI(Me, Sub() RefreshData())
        Relayout()
        RefreshData()
    End Sub

    ''' <summary>
    ''' Stretches the card and the list to the client width with 24-pixel margins and pins the
    ''' bottom buttons 50 pixels above the lower edge; below a usable width of 300 the old layout is
    ''' kept. For a 1000 by 600 client area, w is 952 and the list starts at y 244 with height
    ''' max(80, 600 - 304) = 296. The buttons sit at y 550.
    ''' </summary>
    Private Sub Relayout()
        Dim w As Integer = ClientSize.Width - 48
        If w < 300 Then Return
        pCard.Width = w
        lv.SetBounds(24, 244, w, Math.Max(80, ClientSize.Height - 244 - 60))
        flowBottom.Location = New Point(24, ClientSize.Height - 50)
    End Sub

    Private Sub OpenFolder(ByVal p As String)
        Try
            ' Missing folders are skipped silently and any failure to start Explorer is swallowed,
            ' so these buttons show no error.
            If Directory.Exists(p) Then Process.Start("explorer.exe", """" & p & """")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the BackupInfo stored in the selected row's Tag, or Nothing when no row is selected;
    ''' MultiSelect is off, so only index 0 can hold a selection.
    ''' </summary>
    Private Function Selected() As BackupInfo
        If lv.SelectedItems.Count = 0 Then Return Nothing
        Return TryCast(lv.SelectedItems(0).Tag, BackupInfo)
    End Function

    Private Sub RestoreSelected()
        Dim b = Selected()
        If b Is Nothing Then
            MessageBox.Show(FindForm(), "Select a backup in the list first.", "MTGA Deck Vault", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The page is reloaded afterwards so the vault count and backup list reflect whatever the
        ' restore changed.
        Actions.RestoreBackup(b.FilePath)
        RefreshData()
    End Sub

    Private Sub DeleteSelected()
        Dim b = Selected()
        ' Unlike restore, an empty selection here is ignored without a message.
        If b Is Nothing Then Return
        If MessageBox.Show(FindForm(), "Delete this backup file permanently?" & vbCrLf & Path.GetFileName(b.FilePath), "MTGA Deck Vault", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' A failed delete is reported with the exception message, and the list is reloaded either
        ' way so it matches the folder.
        Try
            File.Delete(b.FilePath)
        Catch ex As Exception
            MessageBox.Show(FindForm(), ex.Message, "MTGA Deck Vault")
        End Try
        RefreshData()
    End Sub

    ''' <summary>
    ''' Reads everything afresh: whether the effective log file exists, with its size and last write
    ''' time; the deck count and the last sync and backup times, where an empty setting shows as
    ''' never; and every backup in the order ListBackups returns. BeginUpdate and EndUpdate stop the
    ''' list repainting while it is cleared and refilled.
    ''' </summary>
    Public Sub RefreshData()
        Dim log = AppSettings.Current.EffectiveLogPath()
        lblLog.Text = log
        If File.Exists(log) Then
            Dim fi = New FileInfo(log)
            lblLogState.ForeColor = Theme.Good
            lblLogState.Text = "Found  -  " & Paths.FormatBytes(fi.Length) & ", last written " & fi.LastWriteTime.ToString("g")
        Else
            lblLogState.ForeColor = Theme.Bad
            lblLogState.Text = "Not found - start MTG Arena once (with Detailed Logs enabled), or set the path in Settings."
        End If
        lblVault.Text = DeckStore.Decks.Count & " deck(s) in your vault   -   last sync: " & If(AppSettings.Current.LastSync = "", "never", AppSettings.Current.LastSync) & "   -   last backup: " & If(AppSettings.Current.LastBackup = "", "never", AppSettings.Current.LastBackup)

        lv.BeginUpdate()
        lv.Items.Clear()
        For Each b In DeckStore.ListBackups()
            Dim it = New ListViewItem(b.Created.ToString("ddd d MMM yyyy  HH:mm"))
            it.SubItems.Add(b.Kind)
            it.SubItems.Add(b.DeckCount.ToString())
            it.SubItems.Add(Paths.FormatBytes(b.SizeBytes))
            it.SubItems.Add(Path.GetFileName(b.FilePath))
            ' The row keeps its BackupInfo so Selected can recover the full file path, because the
            ' File column shows only the name.
            it.Tag = b
            lv.Items.Add(it)
        Next
        lv.EndUpdate()
    End Sub

End Class
