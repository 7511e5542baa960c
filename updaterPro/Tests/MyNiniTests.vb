''' <summary>
''' Checks that MyNini creates a config file with the listed sections, even in a folder that does
''' not exist yet. It checks that missing keys give their defaults and a saved value reaches a later
''' instance on the same file, and that a comma-separated list gives several sections.
''' </summary>
Public Class MyNiniTests

    <Fact>
    Public Sub ConfigGetsItsSectionsAndKeepsWhatIsSaved()
        Dim file As String = Path.Combine(NewDir(), "data", "config.ini")
        Dim ini As New MyNini(file, "General")
        Assert.Equal("", ini.Configs("General").GetString("LastDualMikeUpdateFile", ""))
        ini.Configs("General").Set("LastDualMikeUpdateFile", "/tmp/fw.zip")
        ini.Save()
        Assert.Equal("/tmp/fw.zip", New MyNini(file, "General").Configs("General").GetString("LastDualMikeUpdateFile", ""))
        Assert.Equal("x", New MyNini(file, "General,Other").Configs("Other").GetString("None", "x"))
    End Sub

End Class
