' Tests the deck backups: building a zip of the library, pruning old zips, restoring by merge or
' replace, refusing a zip with no library.json, and the Backups page's list and folder button. The
' constructor resets the test home and seeds two decks whose names differ only in case, so each
' backup must give them distinct text files. Every test reads and changes the shared DeckStore and
' AppSettings, which is why the class sits in the "Vault" collection and runs without parallel
' tests.
Imports System.IO.Compression

<Collection("Vault")>
Public Class BackupTests
    Public Sub New()
        TestHome.Reset()
        DeckStore.Decks.Add(NewDeck("Burn", "Standard", 87003, 20))
        ' Same name as the first deck apart from case; the expected entries below show this one
        ' stored as "burn (2).txt".
        DeckStore.Decks.Add(NewDeck("burn", "Historic", 87003, 24))
    End Sub

    Private Shared Function Entries(zip As String) As String()
        Using za = ZipFile.OpenRead(zip)
            ' Names come in archive order, so the equality check also fixes the order of entries.
            Return za.Entries.Select(Function(e) e.FullName).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub J23_BackupZipHoldsLibraryManifestAndOneTextPerDeck()
        Dim zip = DeckStore.CreateBackup("manual")
        Assert.Matches("MTGA-Backup_\d{8}_\d{6}_manual\.zip$", zip)
        Assert.Equal({"library.json", "manifest.json", "decks/Burn.txt", "decks/burn (2).txt"}, Entries(zip))
        Assert.NotEqual("", AppSettings.Current.LastBackup)
        Dim info = DeckStore.ListBackups().Single()
        Assert.Equal({"Manual", "2"}, {info.Kind, info.DeckCount.ToString()})
    End Sub

    <Fact>
    Public Sub J23_OldBackupsArePrunedToKeepThisMany()
        For i = 1 To 3
            ' Three older backups, stamped 1 to 3 January 2020 in both name and write time; with
            ' KeepBackups at 2, only the new zip and the 3 January one should remain.
            Dim f = Path.Combine(Paths.BackupsDir, "MTGA-Backup_2020010" & i & "_000000_manual.zip")
            File.WriteAllText(f, "")
            File.SetLastWriteTime(f, New Date(2020, 1, i))
        Next
        AppSettings.Current.KeepBackups = 2
        Dim zip = DeckStore.CreateBackup("auto")
        Assert.Equal({Path.GetFileName(zip), "MTGA-Backup_20200103_000000_manual.zip"},
                     Directory.GetFiles(Paths.BackupsDir).Select(Function(f) Path.GetFileName(f)).OrderByDescending(Function(f) f).ToArray())
    End Sub

    <Fact>
    Public Sub J25_RestoreMergesOrReplacesAfterAPreRestoreBackup()
        Dim zip = DeckStore.CreateBackup("manual")
        ' Changing the first deck after the backup lets the merge count Burn as updated (its count
        ' returns to 20), burn as unchanged, and keep "New since", giving 3 decks; the replace
        ' then leaves only the two backed-up decks.
        DeckStore.Decks(0).Main(0).Qty = 30
        DeckStore.Decks.Add(NewDeck("New since", "Standard", 87003, 1))
        Dim merged = DeckStore.Restore(zip, False)
        Assert.Equal({0, 1, 1}, {merged.Added, merged.Updated, merged.Unchanged})
        Assert.Equal(20, DeckStore.Decks(0).MainCount)
        Assert.Equal(3, DeckStore.Decks.Count)
        Dim replaced = DeckStore.Restore(zip, True)
        Assert.Equal(2, replaced.Added)
        Assert.Equal({"Burn", "burn"}, DeckStore.Decks.Select(Function(d) d.Name).ToArray())
        Assert.Single(Directory.GetFiles(Paths.BackupsDir, "*_pre-restore.zip"))
    End Sub

    <Fact>
    Public Sub J25_AZipWithoutLibraryJsonFailsWithAMessage()
        Dim zip = Path.Combine(Paths.BackupsDir, "other.zip")
        Using za = ZipFile.Open(zip, ZipArchiveMode.Create)
            za.CreateEntry("readme.txt")
        End Using
        Dim ex = Assert.Throws(Of InvalidDataException)(Sub() DeckStore.Restore(zip, True))
        Assert.Contains("no library.json", ex.Message)
        ' A refused zip leaves the two seeded decks untouched.
        Assert.Equal(2, DeckStore.Decks.Count)
    End Sub

    <Fact>
    Public Sub J26_DeletingTheSelectedBackupDropsItFromTheList()
        DeckStore.CreateBackup("manual")
        Using m As New OpenMain()
            m.Form.ShowPage("Backups")
            Dim page = m.Page(Of BackupsPage)("backups")
            Dim lv = Field(Of ListView)(page, "lv")
            lv.Items(0).Selected = True
            ' Selected is private, so it is called through reflection to reach the backup behind
            ' the chosen row.
            Dim b = CType(CallPrivate(page, "Selected"), BackupInfo)
            File.Delete(b.FilePath)
            page.RefreshData()
            Assert.Empty(lv.Items)
        End Using
    End Sub

    <Fact>
    Public Sub J28_FolderButtonsHandTheFolderToExplorer()
        Dim bin = Path.Combine(DataHome, "bin")
        Directory.CreateDirectory(bin)
        Dim said = Path.Combine(DataHome, "explorer-args.txt")
        ' A shell script named explorer.exe, put first on PATH, appends its arguments to a file,
        ' so the button's call can be checked without a real file manager.
        File.WriteAllText(Path.Combine(bin, "explorer.exe"), "#!/bin/sh" & vbLf & "echo ""$*"" >> """ & said & """" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(bin, "explorer.exe") & """").WaitForExit()
        Dim oldPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & Path.PathSeparator & oldPath)
        Try
            Using m As New OpenMain()
                m.Form.ShowPage("Backups")
                Find(Of Button)(m.Page(Of BackupsPage)("backups"), "Open backups folder").PerformClick()
                ' The script runs as a separate process, so the test polls for its output file for
                ' up to 10 seconds.
                WaitFor(Function() File.Exists(said), 10)
            End Using
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
        Assert.Equal(Paths.BackupsDir, File.ReadAllText(said).Trim())
    End Sub
End Class
