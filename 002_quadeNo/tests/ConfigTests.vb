Imports System.IO

Public Class ConfigTests
    <Fact>
    Public Sub SavedParameterReadsBackAndMissingOneReadsEmpty()
        ' Emptying the settings file first keeps values written by earlier tests from leaking in.
        File.WriteAllText(ConfigFile, "")
        Assert.True(SaveConfigParam("LSYN_DELAY", "30"))
        ' The second save of the same key must win, so the read below gives 45, not 30.
        Assert.True(SaveConfigParam("LSYN_DELAY", "45"))
        Assert.Equal("45", GetConfigParam("LSYN_DELAY"))
        Assert.Equal("", GetConfigParam("LSYN_URL"))
    End Sub

    <Fact>
    Public Sub GetDatabasesReadsTheSettingsFile()
        ' A DB line splits on '|' into a leading field, description, delay and connection string.
        ' The LSYN_LG line must yield no entry, hence Assert.Single.
        File.WriteAllText(ConfigFile, "LSYN_LG=1" & vbLf & "DB=1|Clinica|60|Host=127.0.0.1;Database=a" & vbLf)
        Dim dbs = GetDatabases()
        Assert.Single(dbs)
        Assert.Equal("Clinica", dbs(0).description)
        Assert.Equal(60, dbs(0).syncTickDelay)
        Assert.Equal("Host=127.0.0.1;Database=a", dbs(0).connectionString)
    End Sub
End Class
