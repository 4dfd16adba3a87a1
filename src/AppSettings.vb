Imports System.Collections.Generic
Imports System.IO

''' <summary>
''' Keeps user preferences in one shared instance, Current, which Load fills from the settings file
''' at startup and Save writes back in full. Fields keep their initial defaults when the file is
''' missing or unreadable. Errors in either direction are logged, not thrown.
''' </summary>
Public Class AppSettings
    ''' <summary>
    ''' Shared and mutable: every reader sees changes at once, but nothing persists until Save.
    ''' </summary>
    Public Shared Current As New AppSettings()

    Public LogPath As String = ""
    Public AutoBackupOnSync As Boolean = True
    Public AutoBackupOnExit As Boolean = False
    Public KeepBackups As Integer = 30
    Public TileWidth As Integer = 150
    Public LastSync As String = ""
    Public LastBackup As String = ""
    Public ApiBase As String = "https://api.scryfall.com"

    Public Function EffectiveLogPath() As String
        ' A blank or whitespace-only LogPath falls back to the importer's default location.
        If Not String.IsNullOrWhiteSpace(LogPath) Then Return LogPath
        Return MtgaLogImporter.DefaultLogPath()
    End Function

    Public Shared Sub Load()
        Try
            If File.Exists(Paths.SettingsFile) Then
                ' Malformed JSON throws here, before any field changes; a root that is not an
                ' object gives Nothing and leaves defaults.
                Dim d = Jx.AsDict(Jx.Parse(File.ReadAllText(Paths.SettingsFile)))
                If d IsNot Nothing Then
                    Current.LogPath = Jx.GetS(d, "LogPath", "")
                    ' HasKey is needed because GetB returns False for an absent key, which would
                    ' switch this default-True option off for files lacking it.
                    Current.AutoBackupOnSync = If(Jx.HasKey(d, "AutoBackupOnSync"), Jx.GetB(d, "AutoBackupOnSync"), True)
                    Current.AutoBackupOnExit = Jx.GetB(d, "AutoBackupOnExit")
                    ' Values below 1 become 1, so at least one backup is kept; a missing key gives
                    ' 30.
                    Current.KeepBackups = Math.Max(1, Jx.GetI(d, "KeepBackups", 30))
                    ' Clamped to 90..260: 300 becomes 260, 50 becomes 90.
                    Current.TileWidth = Math.Max(90, Math.Min(260, Jx.GetI(d, "TileWidth", 150)))
                    Current.LastSync = Jx.GetS(d, "LastSync", "")
                    Current.LastBackup = Jx.GetS(d, "LastBackup", "")
                    Current.ApiBase = Jx.GetS(d, "ApiBase", "https://api.scryfall.com")
                End If
            End If
        Catch ex As Exception
            Program.LogError(ex)
        End Try
    End Sub

    Public Shared Sub Save()
        Try
            Dim d As New Dictionary(Of String, Object)
            d("LogPath") = Current.LogPath
            d("AutoBackupOnSync") = Current.AutoBackupOnSync
            d("AutoBackupOnExit") = Current.AutoBackupOnExit
            d("KeepBackups") = Current.KeepBackups
            d("TileWidth") = Current.TileWidth
            d("LastSync") = Current.LastSync
            d("LastBackup") = Current.LastBackup
            d("ApiBase") = Current.ApiBase
            ' Rewrites the whole file in one call.
            File.WriteAllText(Paths.SettingsFile, Jx.Serialize(d))
        Catch ex As Exception
            Program.LogError(ex)
        End Try
    End Sub

End Class
