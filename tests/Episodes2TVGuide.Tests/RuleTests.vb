''' <summary>
''' The rules that episode matching rests on, through mTVDB.GetTVDB_Series on the stand-in's record of
''' "The Copper Kettle" made into the program's cache format.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' Built once when the class is first used: record 70101 is copied to a temp folder and
    ''' converted by Create_minimal_TVDB into the .e2t file that every Match call reads.
    ''' </summary>
    Private Shared ReadOnly CacheFile As String = MakeCacheFile()

    Private Shared Function MakeCacheFile() As String
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "e2t-" & Guid.NewGuid().ToString("N"))).FullName
        File.Copy(Path.Combine(ProgramCopy.Bin, "data", "70101", "en.xml"), Path.Combine(folder, "70101-en.xml"))
        mTVDB.Create_minimal_TVDB(Path.Combine(folder, "70101-en.xml"))
        Return Path.Combine(folder, "70101-en.e2t")
    End Function

    ''' <summary>
    ''' The zero-based "season.episode." found for a sub-title, or for the guide's own numbering.
    ''' </summary>
    Private Shared Function Match(episode As String, Optional factor As Integer = 80, Optional number As String = "", Optional system As String = "") As String
        ' Match replaces the shared MMain.Einst settings, so the lock keeps tests running in
        ' parallel from mixing their settings while a lookup runs.
        SyncLock CacheFile
            MMain.Einst = New Settings With {.TVDB_Language = "en", .Match_Factor_Percent = factor, .TVDB_Alternate_Search = system <> ""}
            Dim serie As New cSerie With {.Episode = episode, .EpisodeTvGuide = number, .EpisodeTvGuide_Type = system}
            ' The result comes back in NameTvGuideNew, which is "" when nothing matched.
            mTVDB.GetTVDB_Series(CacheFile, "en", New CCacheSerie, serie)
            Return serie.NameTvGuideNew
        End SyncLock
    End Function

    <Fact>
    Public Sub ScoresEpisodeTitlesByWordsPrefixAndTrailingNumber()
        Assert.Equal("0.1.", Match("face to face!"))
        Assert.Equal("", Match("Face Off"))
        Assert.Equal("0.2.", Match("The Long"))
        ' "The Long" scores enough at the default factor of 80 but fails at 81; "Homecoming (2)"
        ' uses its trailing number to pick "1.1." over "1.0.".
        Assert.Equal("", Match("The Long", 81))
        Assert.Equal("1.0.", Match("Homecoming"))
        Assert.Equal("1.1.", Match("Homecoming (2)"))
    End Sub

    <Fact>
    Public Sub NumbersZeroBasedAndFallsBackToTheGuidesNumbering()
        Assert.Equal("1.2.", Match("Winter Market"))
        Assert.Equal("", Match("Christmas Special"))
        ' Alternate search keeps a well-formed xmltv_ns "1.2.", turns onscreen "5" into "1.1.",
        ' and yields "" for onscreen "1.2." and for xmltv_ns "x.2.".
        Assert.Equal("1.2.", Match("Nothing alike", 80, "1.2.", "xmltv_ns"))
        Assert.Equal("", Match("Nothing alike", 80, "1.2.", "onscreen"))
        Assert.Equal("1.1.", Match("Nothing alike", 80, "5", "onscreen"))
        Assert.Equal("", Match("Nothing alike", 80, "x.2.", "xmltv_ns"))
    End Sub
End Class
