''' <summary>
''' Tests the INI helpers on a fresh temp file: names are matched without regard to case, a missing
''' key gives back the default, key and section names come back as null-separated lists, and the two
''' delete helpers remove one key and then one whole section.
''' </summary>
Public Class ConfigTests
    <Fact>
    Public Sub IniSettingsAreWrittenReadListedAndDeleted()
        Dim ini = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".ini")
        GalraRia.WriteINI(ini, "Settings", "SiteUrl", "https://localhost:1")
        GalraRia.WriteINI(ini, "Settings", "Hosts", "a;b")
        GalraRia.WriteINI(ini, "Other", "Key", "v")
        Assert.Equal("https://localhost:1", GalraRia.ReadINI(ini, "settings", "SITEURL", "x"))
        Assert.Equal("x", GalraRia.ReadINI(ini, "Settings", "Missing", "x"))
        Assert.Equal("SiteUrl" & vbNullChar & "Hosts" & vbNullChar, GalraRia.ReadKeys(ini, "Settings").TrimEnd(" "c))
        Assert.Equal("Settings" & vbNullChar & "Other" & vbNullChar, GalraRia.ReadSection(ini).TrimEnd(" "c))
        ' DeleteSection removes only the Hosts key, and DeleteSetting then removes the whole Other
        ' section, as the two asserts that follow check.
        GalraRia.DeleteSection(ini, "Settings", "Hosts")
        Assert.Equal("", GalraRia.ReadINI(ini, "Settings", "Hosts", ""))
        GalraRia.DeleteSetting(ini, "Other")
        Assert.Equal("Settings" & vbNullChar, GalraRia.ReadSection(ini).TrimEnd(" "c))
    End Sub
End Class
