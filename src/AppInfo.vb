Option Explicit On
''' <summary>
''' Fixed identity strings. MainForm reads Website for the help menu, while its status bar credit
''' repeats the name and version as separate literals.
''' </summary>
Public Module AppInfo
    Public Const Name As String = "MTGA Deck Vault"
    Public Const Author As String = "Sam Rivers"
    Public Const Version As String = "1.0.0"
    Public Const Website As String = "https://sam-rivers.example/"
    Public Const UserAgent As String = "MTGADeckVault/1.0 (+https://sam-rivers.example/)"
End Module
