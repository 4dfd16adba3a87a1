''' <summary>
''' Checks how settings reach disk and come back. The Settings page writes its controls out through
''' Persist, AppSettings.Load reads the file back with defaults and limits, and the Jx getters read
''' JSON values leniently. Each test starts from Reset, so AppSettings.Current begins with defaults.
''' </summary>
<Collection("Vault")>
Public Class SettingsTests
    Public Sub New()
        TestHome.Reset()
    End Sub

    <Fact>
    Public Sub J29_SettingsPageSavesItsValuesAndClearsTheCaches()
        UseScryfall()
        ' Fetches one card's data so the card data folder holds a file before the page's cache
        ' line is read.
        CardService.Instance.EnsureDeckCards(NewDeck("x", "Standard", 87012, 1), Nothing, Nothing)
        Using m As New OpenMain()
            m.Form.ShowPage("Settings")
            Dim page = m.Page(Of SettingsPage)("settings")
            Field(Of CheckBox)(page, "chkExit").Checked = True
            Field(Of CheckBox)(page, "chkSync").Checked = False
            Field(Of NumericUpDown)(page, "numKeep").Value = 7
            ' The spaces around the path must be trimmed before it is saved.
            Field(Of TextBox)(page, "txtLog").Text = " /games/Player.log "
            CallPrivate(page, "Persist")
            Assert.StartsWith("Card images: 0 B     Card data: ", Field(Of Label)(page, "lblCache").Text)
        End Using
        Dim saved = Jx.AsDict(Jx.Parse(File.ReadAllText(Paths.SettingsFile)))
        ' Booleans and numbers come back as text through GetS, in the order the four controls were
        ' set.
        Assert.Equal({"True", "False", "7", "/games/Player.log"},
                     {Jx.GetS(saved, "AutoBackupOnExit"), Jx.GetS(saved, "AutoBackupOnSync"), Jx.GetS(saved, "KeepBackups"), Jx.GetS(saved, "LogPath")})
        Assert.NotEmpty(Directory.GetFiles(Paths.CardsDir))
    End Sub

    <Fact>
    Public Sub AppSettings_LoadKeepsDefaultsAndClampsValues()
        AppSettings.Load()
        Assert.True(AppSettings.Current.AutoBackupOnSync)
        Assert.Equal(30, AppSettings.Current.KeepBackups)
        File.WriteAllText(Paths.SettingsFile, "{""KeepBackups"":0,""TileWidth"":300,""AutoBackupOnExit"":""TRUE"",""ApiBase"":""http://127.0.0.1:1""}")
        AppSettings.Load()
        ' KeepBackups 0 rises to 1 and TileWidth 300 falls to 260; later, 50 rises to 90. A key
        ' absent from the file keeps its default, as AutoBackupOnSync does, and the text TRUE
        ' reads as True.
        Assert.Equal({1, 260}, {AppSettings.Current.KeepBackups, AppSettings.Current.TileWidth})
        Assert.True(AppSettings.Current.AutoBackupOnSync)
        Assert.True(AppSettings.Current.AutoBackupOnExit)
        Assert.Equal("http://127.0.0.1:1", AppSettings.Current.ApiBase)
        File.WriteAllText(Paths.SettingsFile, "{""TileWidth"":50,""AutoBackupOnSync"":false}")
        AppSettings.Load()
        Assert.Equal(90, AppSettings.Current.TileWidth)
        Assert.False(AppSettings.Current.AutoBackupOnSync)
    End Sub

    <Fact>
    Public Sub AppSettings_AnUnreadableFileLeavesTheSettingsAndIsLogged()
        AppSettings.Current.KeepBackups = 12
        File.WriteAllText(Paths.SettingsFile, "{not json")
        AppSettings.Load()
        ' A file that fails to parse leaves the current values in place and is recorded in
        ' error.log in the data folder.
        Assert.Equal(12, AppSettings.Current.KeepBackups)
        Assert.True(File.Exists(Path.Combine(Paths.DataDir, "error.log")))
    End Sub

    <Fact>
    Public Sub Jx_LenientGettersFallBackInsteadOfThrowing()
        Dim d = Jx.AsDict(Jx.Parse("{""Count"":""12.7"",""half"":""2.5"",""flag"":""1"",""yes"":""True"",""ratio"":1.5,""list"":""abc"",""bad"":""x""}"))
        ' Numeric text is rounded, so 12.7 gives 13 and 2.5 gives 2 (half to even). Non-numeric
        ' text gives 0, a missing key gives the default, and key lookup ignores case.
        Assert.Equal({13, 2, 0, 9}, {Jx.GetI(d, "count"), Jx.GetI(d, "half"), Jx.GetI(d, "bad"), Jx.GetI(d, "missing", 9)})
        ' The text 1 reads as False while True reads as True, and the key YES finds yes.
        Assert.False(Jx.GetB(d, "flag"))
        Assert.True(Jx.GetB(d, "YES"))
        Assert.Equal("1.5", Jx.GetS(d, "ratio"))
        Assert.Equal(1.5, Jx.GetD(d, "ratio"))
        ' A getter asked for the wrong kind of JSON value returns an empty list or Nothing instead
        ' of throwing.
        Assert.Empty(Jx.GetList(d, "list"))
        Assert.Null(Jx.GetDict(d, "ratio"))
        Assert.True(Jx.HasKey(d, "COUNT"))
    End Sub
End Class
