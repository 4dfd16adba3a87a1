Imports System.IO
Imports System.Text
Imports System.IO.Compression
Imports System.Globalization

''' <summary>
''' One backup zip as shown in the backup list; ListBackups fills it from the file's own timestamps
''' and size, then overrides them from the zip's manifest when one can be read.
''' </summary>
Public Class BackupInfo
    Public FilePath As String
    Public Created As DateTime
    Public SizeBytes As Long
    Public DeckCount As Integer
    Public Kind As String
End Class

''' <summary>
''' Counts returned by MergeImported and Restore; each incoming deck is counted in exactly one of
''' the three fields.
''' </summary>
Public Class MergeResult
    Public Added As Integer
    Public Updated As Integer
    Public Unchanged As Integer
End Class

''' <summary>The deck library: one JSON file + automatic backups.</summary>
Public Class DeckStore

    ''' <summary>
    ''' The in-memory library shared by the whole app; Load and a replacing Restore assign a new
    ''' list object, so any code holding the old reference keeps seeing the old decks.
    ''' </summary>
    Public Shared Decks As New List(Of Deck)

    ' --- library file ----------------------------------------------------
    Public Shared Sub Load()
        ' Starting empty means a missing or unreadable file leaves an empty library rather than
        ' whatever was loaded before.
        Decks = New List(Of Deck)
        Try
            If File.Exists(Paths.LibraryFile) Then Decks = ParseLibrary(File.ReadAllText(Paths.LibraryFile))
        Catch ex As Exception
            Program.LogError(ex)
            ' Keeps a second-stamped copy of the unreadable file, so the next Save does not
            ' overwrite the only copy; a failure of the copy itself is swallowed.
            Try : File.Copy(Paths.LibraryFile, Paths.LibraryFile & ".corrupt-" & DateTime.Now.ToString("yyyyMMddHHmmss"), True) : Catch : End Try
        End Try
    End Sub

    Public Shared Function ParseLibrary(json As String) As List(Of Deck)
        Dim r As New List(Of Deck)
        ' Entries of "decks" that are not objects are skipped instead of failing the whole parse.
        Dim root = Jx.AsDict(Jx.Parse(json))
        For Each o In Jx.GetList(root, "decks")
            Dim d = Jx.AsDict(o)
            If Not d Is Nothing Then r.Add(Deck.FromDict(d))
        Next
        Return r
    End Function

    ''' <summary>Give every entry's name from the card cache if the name is missing.</summary>
    Public Shared Sub HydrateNames()
        For Each d In Decks
            For Each e In d.AllEntries()
                ' Only blank names are filled; stored names are never overwritten, and entries
                ' whose card is not in the cache stay blank.
                If e.Name = "" Then
                    Dim ci = CardService.Instance.TryGetCached(e.ArenaId)
                    If Not ci Is Nothing Then e.Name = ci.Name
                End If
            Next
        Next
    End Sub

    Public Shared Function LibraryJson() As String
        ' Filling names first means every save and every backup also stores the cached card names.
        HydrateNames()
        Dim root As New Dictionary(Of String, Object)()
        root("version") = 1
        root("app") = "MTGA Deck Vault 1.0.0"
        ' Round-trip "o" format with the invariant culture, so the timestamp parses back
        ' identically on any locale.
        root("saved") = DateTime.Now.ToString("o", CultureInfo.InvariantCulture)
        root("decks") = Decks.Select(Function(d) CObj(d.ToDict())).ToList()
        Return Jx.Serialize(root)
    End Function

    Public Shared Sub Save()
        Try
            ' Writing a side file first means a failure while serializing or writing leaves the
            ' existing library untouched; only the delete-then-move step replaces it.
            Dim tmp As String = Paths.LibraryFile & ".tmp"
            File.WriteAllText(tmp, LibraryJson(), Encoding.UTF8)
            If File.Exists(Paths.LibraryFile) Then File.Delete(Paths.LibraryFile)
            File.Move(tmp, Paths.LibraryFile)
        Catch ex As Exception
            Program.LogError(ex)
            MessageBox.Show("Could not save your deck library:" & vbCrLf & ex.Message, "MTGA Deck Vault",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' Runs even when saving failed, so listeners still refresh from the in-memory list.
        RaiseChanged()
    End Sub

    Public Shared Event Changed As EventHandler
    Public Shared Sub RaiseChanged()
        RaiseEvent Changed(Nothing, EventArgs.Empty)
    End Sub

    ' --- CRUD ------------------------------------------------------------
    Public Shared Function Find(id As String) As Deck
        ' Returns Nothing when no deck has the id; if ids repeat, the first match wins.
        Return Decks.FirstOrDefault(Function(d) d.Id = id)
    End Function

    Public Shared Sub Add(d As Deck)
        Decks.Add(d)
        Save()
    End Sub

    Public Shared Sub Remove(d As Deck)
        Decks.Remove(d)
        Save()
    End Sub

    ''' <summary>Make a copy of a deck. Copies get a fresh Id and are not linked to the
    ''' original, so duplicating a deck that is live in MTGA makes two separate decks.</summary>
    Public Shared Function Duplicate(d As Deck) As Deck
        Dim c = d.Clone(False)
        ' A new Id and an empty MtgaId mean Find, Status and MergeImported never match the copy to
        ' its source or to an imported deck.
        c.Id = Guid.NewGuid().ToString("N")
        c.MtgaId = ""
        c.Name = d.Name & " (Copy)"
        c.Created = DateTime.Now
        c.Modified = DateTime.Now
        c.Source = "Duplicated from " & d.Name
        Decks.Add(c)
        Save()
        Return c
    End Function

    ' --- merging imported decks ------------------------------------------
    ''' <summary>New / Unchanged / Changed without touching the library.</summary>
    Public Shared Function Status(incoming As Deck) As String
        Dim cur = Find(incoming.Id)
        If cur Is Nothing Then Return "New"
        ' Same test MergeImported uses: a matching id with a different Signature reports "Changed"
        ' and would be updated on merge.
        Return If(cur.Signature() = incoming.Signature(), "Unchanged", "Changed")
    End Function

    ''' <summary>Merge decks pulled from MTGA into the library. Identity is the deck id,
    ''' so an updated copy of a deck replaces the old one instead of duplicating it.
    ''' Your own Notes, Tags, Favorite flag and creation date are carried over.</summary>
    Public Shared Function MergeImported(list As IEnumerable(Of Deck)) As MergeResult
        Dim r As New MergeResult
        For Each d In list
            ' Identity is the Id alone; a renamed deck with the same id updates the existing
            ' entry.
            Dim cur = Find(d.Id)
            If cur Is Nothing Then
                ' The incoming object itself is stored, not a copy.
                Decks.Add(d)
                r.Added += 1
            ElseIf cur.Signature() <> d.Signature() Then
                ' These user fields are saved before CopyFrom overwrites everything, then put
                ' back, so only the deck's imported content changes.
                Dim fav As Boolean = cur.Favorite,
                    notes As String = cur.Notes,
                    tags As String = cur.Tags,
                    created As DateTime = cur.Created
                cur.CopyFrom(d)
                cur.Favorite = fav : cur.Notes = notes : cur.Tags = tags : cur.Created = created
                ' Modified is bumped only on a real change; unchanged decks keep their timestamps.
                cur.Modified = DateTime.Now
                r.Updated += 1
            Else
                r.Unchanged += 1
            End If
        Next
        ' One save for the whole batch, made even when nothing was added or updated.
        Save()
        Return r
    End Function

    ' --- backups (zip: library.json + manifest + one .txt per deck) -------
    Private Shared Sub AddText(za As ZipArchive, entryName As String, content As String)
        Dim e = za.CreateEntry(entryName, CompressionLevel.Optimal)
        ' UTF-8 without a byte-order mark; disposing the writer flushes it and closes the entry
        ' before the next entry is created.
        Using o = e.Open(), w As New StreamWriter(o, New UTF8Encoding(False))
            w.Write(content)
        End Using
    End Sub

    Public Shared Function SafeName(s As String) As String
        ' Example: "Red/Black: Aggro?" becomes "Red_Black_ Aggro_"; a name that trims to empty
        ' becomes "deck", and longer results are cut to 60 characters.
        Dim bad = Path.GetInvalidFileNameChars()
        Dim sb As New StringBuilder()
        For Each c In s
            sb.Append(If(Array.IndexOf(bad, c) >= 0, "_"c, c))
        Next
        Dim t = sb.ToString().Trim()
        If t = "" Then t = "deck"
        If t.Length > 60 Then t = t.Substring(0, 60)
        Return t
    End Function

    Public Shared Function CreateBackup(kind As String) As String
        Paths.EnsureDirs()
        ' Second-precision timestamp plus kind; FileMode.Create below overwrites a same-named
        ' backup made within the same second.
        Dim backupPath As String = Path.Combine(Paths.BackupsDir,
                    "MTGA-Backup_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & "_" & kind & ".zip")
        ' Serialized before the zip is opened, so HydrateNames has run before the deck texts are
        ' written.
        Dim libJson As String = LibraryJson()
        Using fs As New FileStream(backupPath, FileMode.Create), za As New ZipArchive(fs, ZipArchiveMode.Create)
            AddText(za, "library.json", libJson)
            Dim man As New Dictionary(Of String, Object)()
            man("created") = DateTime.Now.ToString("o", CultureInfo.InvariantCulture)
            man("decks") = Decks.Count
            man("kind") = kind
            man("app") = "MTGA Deck Vault 1.0.0"
            man("author") = "Sam Placeholder"
            AddText(za, "manifest.json", Jx.Serialize(man))
            Dim used As New HashSet(Of String)()
            For Each d In Decks
                ' Names are deduplicated case-insensitively, e.g. "Elves", "Elves", "elves" become
                ' "Elves", "Elves (2)", "elves (3)"; the suffix can take a name past 60
                ' characters.
                Dim base As String = SafeName(d.Name), nm As String = base, i As Integer = 2
                While used.Contains(nm.ToLowerInvariant())
                    nm = base & " (" & i & ")" : i += 1
                End While
                used.Add(nm.ToLowerInvariant())
                AddText(za, "decks/" & nm & ".txt", DeckIO.ToMtgaText(d))
            Next
        End Using
        ' Recorded only after the zip was closed without an exception.
        AppSettings.Current.LastBackup = DateTime.Now.ToString("g")
        AppSettings.Save()
        ' Runs after the new zip exists, so it counts among the backups kept.
        Prune()
        Return backupPath
    End Function

    Private Shared Sub Prune()
        Try
            ' Only files named like this method's backups, newest first by last write time; with
            ' KeepBackups 5 and 7 files, the 2 oldest are deleted, and any error is ignored so an
            ' already-written backup still succeeds.
            Dim files = Directory.GetFiles(Paths.BackupsDir, "MTGA-Backup_*.zip").OrderByDescending(Function(f) File.GetLastWriteTime(f)).ToList()
            Dim keep As Integer = AppSettings.Current.KeepBackups
            For i As Integer = keep To files.Count - 1
                File.Delete(files(i))
            Next
        Catch
        End Try
    End Sub

    Public Shared Function ListBackups() As List(Of BackupInfo)
        Dim r As New List(Of BackupInfo)
        Try
            ' Lists every zip in the folder, not only the backup naming pattern; file time and
            ' "Manual" are the defaults.
            For Each f In Directory.GetFiles(Paths.BackupsDir, "*.zip")
                Dim fi As New FileInfo(f)
                Dim info As New BackupInfo With {.FilePath = f, .Created = fi.LastWriteTime,
                                                 .SizeBytes = fi.Length, .Kind = "Manual"}
                ' A zip or manifest that cannot be read keeps the file-based defaults and is still
                ' listed.
                Try
                    Using za = ZipFile.OpenRead(f)
                        Dim e = za.GetEntry("manifest.json")
                        If Not e Is Nothing Then
                            Using sr As New StreamReader(e.Open())
                                Dim man = Jx.AsDict(Jx.Parse(sr.ReadToEnd()))
                                info.DeckCount = Jx.GetI(man, "decks", 0)
                                Dim k As String = Jx.GetS(man, "kind", "manual")
                                ' Capitalizes only the first letter, e.g. "pre-restore" shows as
                                ' "Pre-restore".
                                info.Kind = Char.ToUpper(k(0)) & k.Substring(1)
                                Dim c As DateTime
                                ' The manifest's time is preferred because a copied file's write
                                ' time can differ from when the backup was made.
                                If DateTime.TryParse(Jx.GetS(man, "created", ""), CultureInfo.InvariantCulture,
                                                     System.Globalization.DateTimeStyles.RoundtripKind, c) Then info.Created = c
                            End Using
                        End If
                    End Using
                Catch : End Try
                r.Add(info)
            Next
        Catch : End Try
        Return r.OrderByDescending(Function(b) b.Created).ToList()
    End Function

    ''' <summary>Restore from a backup zip. Replace swaps the library; Merge adds/updates.</summary>
    Public Shared Function Restore(zipPath As String, replace As Boolean) As MergeResult
        Dim libJson As String
        Using za = ZipFile.OpenRead(zipPath)
            Dim e = za.GetEntry("library.json")
            ' Thrown before the library is touched, so a foreign zip changes nothing.
            If e Is Nothing Then Throw New InvalidDataException("This backup has no library.json - is it a Deck Vault backup?")
            Using sr As New StreamReader(e.Open(), Encoding.UTF8)
                libJson = sr.ReadToEnd()
            End Using
        End Using
        Dim incoming = ParseLibrary(libJson)
        If replace Then
            ' A safety backup of the current library is made first, unless it is empty; that
            ' backup also triggers Prune.
            If Decks.Count > 0 Then CreateBackup("pre-restore")
            ' Replacing counts every restored deck as Added; Updated and Unchanged stay zero.
            Dim r As New MergeResult() With {.Added = incoming.Count}
            Decks = incoming
            Save()
            Return r
        Else
            ' Merging follows import rules, so backed-up versions overwrite changed decks while
            ' local notes, tags, favorites and creation dates stay.
            Return MergeImported(incoming)
        End If
    End Function

    ''' <summary>Export every deck as .txt.</summary>
    Public Shared Sub ExportAllToFolder(folder As String)
        ' Creates the folder if missing; existing files with the same names are overwritten.
        Directory.CreateDirectory(folder)
        Dim used As New HashSet(Of String)()
        For Each d In Decks
            ' Same naming as CreateBackup, so for the same library the exported files match the
            ' zip's decks entries.
            Dim base As String = SafeName(d.Name), nm As String = base, i As Integer = 2
            While used.Contains(nm.ToLowerInvariant())
                nm = base & " (" & i & ")" : i += 1
            End While
            used.Add(nm.ToLowerInvariant())
            File.WriteAllText(Path.Combine(folder, nm & ".txt"), DeckIO.ToMtgaText(d), Encoding.UTF8)
        Next
    End Sub
End Class
