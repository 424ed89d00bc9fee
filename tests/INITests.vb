''' <summary>
''' Checks INI.GetStrFromINI against a temporary file that each test instance writes and Dispose
''' deletes. The cases covered are a missing file, section or key returning the default, and a key
''' found only within its own section, with section and key names matched without regard to case and
''' surrounding spaces trimmed.
''' </summary>
Public Class INITests
    Implements IDisposable
    Private ReadOnly path As String = IO.Path.GetTempFileName()

    <Fact>
    Public Sub MissingFileSectionOrKeyGivesTheDefault()
        File.WriteAllText(path, "[General]" & vbCrLf & "DetectClock=250" & vbCrLf)
        Assert.Equal("400", INI.GetStrFromINI("General", "DetectClock", "400", path & ".missing"))
        Assert.Equal("400", INI.GetStrFromINI("GameList", "DetectClock", "400", path))
        Assert.Equal("60", INI.GetStrFromINI("General", "NormalRefreshRate", "60", path))
    End Sub

    <Fact>
    Public Sub KeyIsReadFromItsOwnSectionOnlyWithoutRegardToCase()
        File.WriteAllLines(path, {"[Other]", "prohdr1=1", "[HDRon]", " PROHDR1 = 0 ", "[RefList]", "proref1=144"})
        Assert.Equal("0", INI.GetStrFromINI("hdron", "prohdr1", "d", path))
        Assert.Equal("144", INI.GetStrFromINI("RefList", "proref1", "d", path))
        Assert.Equal("d", INI.GetStrFromINI("RefList", "prohdr1", "d", path))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(path)
    End Sub
End Class
