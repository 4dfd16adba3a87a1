Imports System.IO

''' <summary>
''' Fixes every storage location under the user's roaming application-data folder, creates the
''' needed folders at startup, and measures and formats folder sizes. Settings, library, card and
''' image caches, backups and the map file all derive from DataDir.
''' </summary>
Public Module Paths

    Public ReadOnly DataDir As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MTGA Deck Vault")

    ''' <summary>
    ''' Three-part Combine gives DataDir\cache\cards; creating it also creates cache, where MapFile
    ''' lives.
    ''' </summary>
    Public ReadOnly CardsDir As String = Path.Combine(DataDir, "cache", "cards")
    Public ReadOnly ImagesDir As String = Path.Combine(DataDir, "cache", "images")
    Public ReadOnly BackupsDir As String = Path.Combine(DataDir, "Backups")
    Public ReadOnly LibraryFile As String = Path.Combine(DataDir, "library.json")
    Public ReadOnly SettingsFile As String = Path.Combine(DataDir, "settings.json")
    Public ReadOnly MapFile As String = Path.Combine(DataDir, "cache", "arena_map.json")

    Public Sub EnsureDirs()
        For Each d In {DataDir, CardsDir, ImagesDir, BackupsDir}
            Directory.CreateDirectory(d)
        Next
    End Sub

    Public Function FolderSize(dir As String) As Long
        Dim total As Long = 0
        Try
            ' Any unreadable file or subfolder stops the scan, returning only what was summed so
            ' far; a missing folder gives 0.
            For Each f In Directory.GetFiles(dir, "*", SearchOption.AllDirectories)
                total += New FileInfo(f).Length
            Next
        Catch
        End Try
        Return total
    End Function

    Public Function FormatBytes(n As Long) As String
        ' Binary thresholds: 1536 gives "1.5 KB". Decimals follow the current culture's separator.
        If n < 1024 Then Return n & " B"
        If n < 1024 * 1024 Then Return (n / 1024.0).ToString("0.0") & " KB"
        If n < 1024 * 1024 * 1024 Then Return (n / (1024.0 * 1024)).ToString("0.0") & " MB"
        Return (n / (1024.0 * 1024 * 1024)).ToString("0.00") & " GB"
    End Function

End Module
