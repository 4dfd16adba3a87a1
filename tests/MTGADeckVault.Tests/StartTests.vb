Public Class StartTests
    Public Sub New()
        TestHome.Reset()
    End Sub

    <Fact>
    Public Sub J1_StartShowsDashboardAndCloseMakesAutoBackup()
        AppSettings.Current.AutoBackupOnExit = True
        AppSettings.Save()
        DeckStore.Decks.Add(NewDeck("Mono Red", "Standard", 87003, 20))
        DeckStore.Save()
        Paths.EnsureDirs()
        AppSettings.Load()
        DeckStore.Load()
        Using f As New MainForm()
            f.Show()
            Application.DoEvents()
            Assert.True(Field(Of DashboardPage)(f, "dash").Visible)
            f.Close()
        End Using
        Assert.Single(Directory.GetFiles(Paths.BackupsDir, "*_auto.zip"))
    End Sub
End Class
