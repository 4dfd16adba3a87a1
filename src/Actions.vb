''' <summary>High level deck library commands.</summary>
Public Module Actions

    ''' <summary>
    ''' Every dialog and message box in the module is parented to the current main form, so each
    ''' opens modally over it.
    ''' </summary>
    Private Function Owner() As Form
        Return MainForm.Current
    End Function

    ''' <summary>
    ''' The new Deck is added to the store only if the properties dialog is confirmed; cancelling
    ''' returns before DeckStore.Add, so nothing is kept. On success the builder view opens on the
    ''' new deck.
    ''' </summary>
    Public Sub NewDeck()
        Dim d As New Deck()
        d.Name = "New Deck"
        Using dlg As New DeckPropsDialog(d, "New deck")
            If dlg.ShowDialog(Owner()) <> DialogResult.OK Then Return
            dlg.ApplyTo(d)
        End Using
        ' Set after ApplyTo, so this fixed origin text wins over anything the dialog may have
        ' applied to Source.
        d.Source = "Created in Deck Vault"
        DeckStore.Add(d)
        MainForm.Current.ShowBuilder(d)
    End Sub

    ''' <summary>
    ''' Returns False when the dialog is cancelled, and then neither Modified nor the store is
    ''' touched. True means the dialog values were applied, timestamped and saved.
    ''' </summary>
    Public Function EditProps(d As Deck) As Boolean
        Using dlg As New DeckPropsDialog(d, "Deck properties")
            If dlg.ShowDialog(Owner()) <> DialogResult.OK Then Return False
            dlg.ApplyTo(d)
        End Using
        d.Modified = DateTime.Now
        DeckStore.Save()
        Return True
    End Function

    ''' <summary>
    ''' DeckStore does the copying; this method only reports the status and hands the copy back to
    ''' the caller.
    ''' </summary>
    Public Function DuplicateDeck(d As Deck) As Deck
        Dim c = DeckStore.Duplicate(d)
        MainForm.Current.SetStatus("Duplicated """ & d.Name & """.")
        Return c
    End Function

    ''' <summary>
    ''' The deck is removed only on an explicit Yes; No or closing the box returns False with the
    ''' library unchanged.
    ''' </summary>
    Public Function DeleteDeck(d As Deck) As Boolean
        If MessageBox.Show(Owner(), "Delete """ & d.Name & """ from your Deck Vault library?" & vbCrLf & vbCrLf &
                           "This does not touch the deck inside MTG Arena. You can restore it from a backup.",
                           "MTGA Deck Vault", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return False
        DeckStore.Remove(d)
        ' d.Name is still read from the same object after Remove, so the status shows the name of
        ' the deck that was removed.
        MainForm.Current.SetStatus("Deleted """ & d.Name & """.")
        Return True
    End Function

    ''' <summary>Makes sure every card in the deck is cached, downloading if needed.</summary>
    Public Function EnsureCards(d As Deck) As Boolean
        ' The cache is checked first, so a deck whose cards are all cached returns True at once
        ' without a progress window.
        Dim entries = d.AllEntries()
        Dim missing = entries.Any(Function(e) CardService.Instance.TryGetCached(e.ArenaId) Is Nothing)
        If Not missing Then Return True
        ' Otherwise the result is whatever ProgressForm.Run returns. ExportDeck treats False as a
        ' reason to stop. The download reports progress as "Card i of n" and polls pf.Cancelled,
        ' so the user can abort.
        Return ProgressForm.Run(Owner(), "Loading card data...",
            Sub(pf)
                CardService.Instance.EnsureDeckCards(d, Sub(i, n) pf.Report(i, n, "Card " & i & " of " & n),
                                                     Function() pf.Cancelled)
            End Sub)
    End Function

    Public Sub ExportDeck(d As Deck, kind As String)
        ' Card data must be cached before any format is produced; if loading fails or is
        ' cancelled, nothing is exported.
        If Not EnsureCards(d) Then Return
        ' "clipboard" and "names" go straight to the clipboard, and every other kind is written to
        ' a file.
        Select Case kind
            Case "clipboard"
                Clipboard.SetText(DeckIO.ToMtgaText(d))
                MainForm.Current.SetStatus("Copied to clipboard - in MTG Arena open Decks > Import and paste.")
            Case "names"
                Clipboard.SetText(DeckIO.ToNamesText(d))
                MainForm.Current.SetStatus("Card names copied to clipboard.")
            Case Else
                Using dlg As New SaveFileDialog()
                    ' Any kind other than "csv" or "json" falls back to text. For example, kind
                    ' "file" gives the filter "TXT file (*.txt)|*.txt" and writes the MTGA text
                    ' format.
                    Dim ext = If(kind = "csv", "csv", If(kind = "json", "json", "txt"))
                    dlg.Filter = ext.ToUpperInvariant() & " file (*." & ext & ")|*." & ext
                    ' The default file name is the deck name passed through SafeName, plus the
                    ' extension chosen above.
                    dlg.FileName = DeckStore.SafeName(d.Name) & "." & ext
                    If dlg.ShowDialog(Owner()) <> DialogResult.OK Then Return
                    Dim content As String = If(kind = "csv", DeckIO.ToCsv(d), If(kind = "json", DeckIO.ToJson(d), DeckIO.ToMtgaText(d)))
                    ' UTF8Encoding(False) writes UTF-8 without a byte order mark.
                    IO.File.WriteAllText(dlg.FileName, content, New Text.UTF8Encoding(False))
                    MainForm.Current.SetStatus("Saved " & IO.Path.GetFileName(dlg.FileName))
                End Using
        End Select
    End Sub

    ''' <summary>
    ''' prefill seeds the dialog text and nameHint seeds its deck name. Clipboard and file imports
    ''' both go through this method.
    ''' </summary>
    Public Sub ImportFromText(Optional prefill As String = "", Optional nameHint As String = "")
        Using dlg As New TextImportDialog(prefill, nameHint)
            If dlg.ShowDialog(Owner()) <> DialogResult.OK Then Return
            Dim text As String = dlg.DeckText
            ' Text that is empty or only whitespace ends silently, with no deck created.
            If text.Trim() = "" Then Return
            ' notFound collects the lines BuildDeckFromText could not match. holder receives the
            ' deck from inside the progress callback, because Run returns only a success flag.
            Dim notFound As New List(Of String)
            Dim holder As Deck = Nothing
            Dim deckName = dlg.DeckName
            Dim built = ProgressForm.Run(Owner(), "Importing deck...",
                Sub(pf)
                    ' An empty name from the dialog falls back to "Imported Deck".
                    holder = DeckIO.BuildDeckFromText(text, If(deckName = "", "Imported Deck", deckName), notFound,
                                                      Sub(i, n) pf.Report(i, n, "Looking up card " & i & " of " & n),
                                                      Function() pf.Cancelled)
                End Sub)
            ' A cancelled or failed run, or one that built no deck, stops here before anything is
            ' stored.
            If Not built OrElse holder Is Nothing Then Return
            ' A deck with no main or command cards is rejected instead of being added empty.
            If holder.Main.Count + holder.Command.Count = 0 Then
                MessageBox.Show(Owner(), "No cards could be recognised in that text.", "MTGA Deck Vault", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            DeckStore.Add(holder)
            If notFound.Count > 0 Then
                ' At most 15 unmatched lines are listed. For example, 20 misses show 15 lines,
                ' then "...and 5 more". The deck has already been stored when this warning
                ' appears.
                MessageBox.Show(Owner(), "Imported """ & holder.Name & """, but these lines were not found on Arena:" & vbCrLf & vbCrLf &
                                String.Join(vbCrLf, notFound.Take(15)) & If(notFound.Count > 15, vbCrLf & "...and " & (notFound.Count - 15) & " more", ""),
                                "MTGA Deck Vault", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            MainForm.Current.ShowLibrary(holder)
            MainForm.Current.SetStatus("Imported """ & holder.Name & """.")
        End Using
    End Sub

    Public Sub ImportFromClipboard()
        Dim text As String = ""
        ' With no text on the clipboard, the import dialog still opens, just empty.
        If Clipboard.ContainsText() Then text = Clipboard.GetText()
        ImportFromText(text)
    End Sub

    Public Sub ImportFromFile()
        Using dlg As New OpenFileDialog()
            dlg.Filter = "Deck files (*.txt;*.dek;*.dec;*.mtga)|*.txt;*.dek;*.dec;*.mtga|All files (*.*)|*.*"
            If dlg.ShowDialog(Owner()) <> DialogResult.OK Then Return
            ' The file name without its extension becomes the default deck name.
            ImportFromText(IO.File.ReadAllText(dlg.FileName), IO.Path.GetFileNameWithoutExtension(dlg.FileName))
        End Using
    End Sub

    Public Sub SyncFromMtga()
        ' If the log file is missing, the user may browse for it. The chosen path is saved to
        ' settings, so later syncs use it directly.
        Dim path = AppSettings.Current.EffectiveLogPath()
        If Not IO.File.Exists(path) Then
            If MessageBox.Show(Owner(), "I could not find the MTG Arena log at:" & vbCrLf & path & vbCrLf & vbCrLf &
                               "Do you want to browse for Player.log yourself?", "MTGA Deck Vault",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            Using dlg As New OpenFileDialog()
                dlg.Filter = "MTGA log (Player.log)|Player.log;*.log|All files (*.*)|*.*"
                If dlg.ShowDialog(Owner()) <> DialogResult.OK Then Return
                AppSettings.Current.LogPath = dlg.FileName
                AppSettings.Save()
                path = dlg.FileName
            End Using
        End If
        Dim log As New List(Of String)()
        Dim decks As List(Of Deck) = Nothing
        ' Scan fills log with diagnostic lines and returns the decks; decks is assigned from
        ' inside the callback.
        Dim ok = ProgressForm.Run(Owner(), "Reading your MTG Arena log...",
            Sub(pf) decks = MtgaLogImporter.Scan(path, log))
        If Not ok Then Return
        ' When nothing is found, the message shows setup steps followed by the scan's log lines.
        If decks Is Nothing OrElse decks.Count = 0 Then
            MessageBox.Show(Owner(), "No decks were found in the log." & vbCrLf & vbCrLf &
                            "To make MTG Arena write your decks to its log:" & vbCrLf &
                            "  1. In Arena open Options > Account and tick 'Detailed Logs (Plugin Support)'." & vbCrLf &
                            "  2. Restart Arena (or log out and in) and open the Decks screen once." & vbCrLf &
                            "  3. Come back here and sync again." & vbCrLf & vbCrLf &
                            String.Join(vbCrLf, log), "MTGA Deck Vault", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using dlg As New ImportDialog(decks)
            If dlg.ShowDialog(Owner()) <> DialogResult.OK Then Return
            Dim chosen = dlg.SelectedDecks()
            If chosen.Count = 0 Then Return
            ' An automatic backup is made only if the user asked for one and the library already
            ' has decks.
            If dlg.MakeBackup AndAlso DeckStore.Decks.Count > 0 Then DeckStore.CreateBackup("auto")
            ' MergeImported returns counts of added, updated and unchanged decks, which the final
            ' status line reports.
            Dim r = DeckStore.MergeImported(chosen)
            AppSettings.Current.LastSync = DateTime.Now.ToString("g")
            AppSettings.Save()
            ProgressForm.Run(Owner(), "Downloading card data...",
                Sub(pf)
                    Dim all = chosen.SelectMany(Function(d) d.AllEntries()).Select(Function(e) e.ArenaId).Distinct().Count()
                    Dim done = 0
                    For Each d In chosen
                        ' Card data is fetched for the stored deck found by Id, not for the
                        ' imported object, so the library's own copy is used. Decks not found in
                        ' the store are skipped.
                        Dim live = DeckStore.Find(d.Id)
                        If live Is Nothing Then Continue For
                        ' Cancellation is checked before each deck and is also passed into
                        ' EnsureDeckCards, so a deck being downloaded can stop partway.
                        If pf.Cancelled Then Exit For
                        ' No per-card callback is given here; progress is reported per deck
                        ' instead, as "Deck done of total".
                        CardService.Instance.EnsureDeckCards(live, Nothing, Function() pf.Cancelled)
                        done += 1
                        pf.Report(done, chosen.Count, "Deck " & done & " of " & chosen.Count & ": " & live.Name)
                    Next
                End Sub)
            ' The store is saved once, after the merge and the card downloads.
            DeckStore.Save()
            MainForm.Current.SetStatus("Sync complete: " & r.Added & " new, " & r.Updated & " updated, " & r.Unchanged & " unchanged.")
            MainForm.Current.ShowLibrary(Nothing)
        End Using
    End Sub

    Public Sub BackupNow()
        Try
            ' "manual" labels the backup; CreateBackup returns the zip path whose file name
            ' appears in the status.
            Dim zip = DeckStore.CreateBackup("manual")
            MainForm.Current.SetStatus("Backup saved: " & IO.Path.GetFileName(zip))
            ' Store listeners are notified so views that depend on the store can refresh.
            DeckStore.RaiseChanged()
        Catch ex As Exception
            ' Any failure is logged and shown as a warning instead of propagating to the caller.
            Program.LogError(ex)
            MessageBox.Show(Owner(), "Backup failed: " & ex.Message, "MTGA Deck Vault", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Public Sub RestoreBackup(zipPath As String)
        ' Yes means merge and No means replace, so the second argument to Restore is True only for
        ' No.
        Dim ans = MessageBox.Show(Owner(), "How should this backup be restored?" & vbCrLf & vbCrLf &
                                  "YES  - Merge: add missing decks and keep the newer version of decks you already have." & vbCrLf &
                                  "NO   - Replace: swap your whole library for the backup (a safety backup is made first)." & vbCrLf &
                                  "CANCEL - do nothing.", "Restore backup", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If ans = DialogResult.Cancel Then Return
        Try
            Dim r = DeckStore.Restore(zipPath, ans = DialogResult.No)
            MainForm.Current.SetStatus("Backup restored (" & r.Added & " added, " & r.Updated & " updated).")
        Catch ex As Exception
            Program.LogError(ex)
            MessageBox.Show(Owner(), "Restore failed: " & ex.Message, "MTGA Deck Vault", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Card data is ensured for every deck first, then ExportAllToFolder writes one file per deck
    ''' into the chosen folder.
    ''' </summary>
    Public Sub ExportAllText()
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Choose a folder - one MTG Arena import-ready .txt file will be written per deck."
            If dlg.ShowDialog(Owner()) <> DialogResult.OK Then Return
            If Not ProgressForm.Run(Owner(), "Preparing deck lists...",
                Sub(pf)
                    Dim i = 0
                    ' ToList takes a snapshot, so the loop walks a fixed copy of the deck list.
                    For Each d In DeckStore.Decks.ToList()
                        If pf.Cancelled Then Exit For
                        CardService.Instance.EnsureDeckCards(d, Nothing, Function() pf.Cancelled)
                        i += 1
                        ' The progress total is read from the live deck count on each step.
                        pf.Report(i, DeckStore.Decks.Count, d.Name)
                    Next
                End Sub) Then Return
            DeckStore.ExportAllToFolder(dlg.SelectedPath)
            MainForm.Current.SetStatus("Exported " & DeckStore.Decks.Count & " decks to " & dlg.SelectedPath)
        End Using
    End Sub

End Module
