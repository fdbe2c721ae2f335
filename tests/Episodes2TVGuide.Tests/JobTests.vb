''' <summary>
''' Each job of the program, run as a process from a copy of its build, with the stand-in TV database.
''' </summary>
Public Class JobTests
    Implements IClassFixture(Of StandIn)
    ''' <summary>
    ''' The class fixture that xUnit shares across every test here; its request lines pile up from
    ''' test to test, so a test that checks requests first takes Requests(0).Count and then reads
    ''' only the lines that came after it.
    ''' </summary>
    Private ReadOnly TVDB As StandIn
    ''' <summary>
    ''' A new copy of the program in its own temp folder for each test, because xUnit makes a fresh
    ''' JobTests instance per test; settings, cache and log files therefore never carry over between
    ''' tests.
    ''' </summary>
    Private ReadOnly Prog As ProgramCopy
    ''' <summary>
    ''' The inner XML of a programme whose sub-title the tests expect to be numbered "0.1." in
    ''' xmltv_ns, which is zero-based: season index 0 and episode index 1, so the first season's
    ''' second episode.
    ''' </summary>
    Private Const FaceToFace As String = "<title>The Copper Kettle</title><sub-title>Face to Face</sub-title>"

    Public Sub New(tvdb As StandIn)
        Me.TVDB = tvdb
        ' The proxy URL is handed to the copy so that each Run sets http_proxy to the StandIn
        ' server.
        Prog = New ProgramCopy(tvdb.Proxy)
    End Sub

    ''' <summary>
    ''' The program writes its settings, ID cache, Cache folder and Log folder beside itself, so the
    ''' tests look for them in Prog.Dir.
    ''' </summary>
    Private Function InDir(name As String) As String
        Return Path.Combine(Prog.Dir, name)
    End Function

    <Fact>
    Public Sub EnrichesTheGuideInPlaceAndKeepsADatedBackup()
        Dim guide As String = Prog.WriteGuide(FaceToFace)
        ' Strips the zone offsets, so a start of "20300115200000 +0000" becomes "20300115200000";
        ' the run must still number the programme.
        File.WriteAllText(guide, File.ReadAllText(guide).Replace(" +0000", ""))
        Prog.Run("--input:" & guide)
        Dim programme As XElement = ProgramCopy.Programmes(guide).Single()
        Assert.Equal("xmltv_ns", programme.Element("episode-num").Attribute("system").Value)
        Assert.Equal("0.1.", programme.Element("episode-num").Value)
        Assert.Equal("Face to Face", programme.Element("sub-title").Value)
        Assert.Equal("A rival cafe opens across the street.", programme.Element("desc").Value)
        Dim backup As String = Directory.GetFiles(Prog.Dir, "guide.????-??-??.??-??-??.xml").Single()
        Assert.Null(ProgramCopy.Programmes(backup).Single().Element("episode-num"))
    End Sub

    <Fact>
    Public Sub TakesTheGuideFromAUrlPlainOrZipped()
        ' FileServer serves its temp folder on a free loopback port and answers 404 for any file
        ' that is not there.
        Using server As New FileServer
            ProgramCopy.WriteGuide(Path.Combine(server.Folder, "plain.xml"), ProgramCopy.Future, FaceToFace)
            Dim zipped As String = ProgramCopy.WriteGuide(Path.Combine(server.Folder, "zipped.xml"), ProgramCopy.Future, "<title>The Copper Kettle</title><sub-title>The Long Night</sub-title>")
            ' one.zip holds a single guide and two.zip holds the same guide twice; the program
            ' must refuse the two-entry archive and write no output.
            Using zip As ZipArchive = ZipFile.Open(Path.Combine(server.Folder, "one.zip"), ZipArchiveMode.Create)
                zip.CreateEntryFromFile(zipped, "zipped.xml")
            End Using
            Using zip As ZipArchive = ZipFile.Open(Path.Combine(server.Folder, "two.zip"), ZipArchiveMode.Create)
                zip.CreateEntryFromFile(zipped, "a.xml")
                zip.CreateEntryFromFile(zipped, "b.xml")
            End Using
            ' Each pair gives the source and the expected number: the plain guide's Face to Face
            ' gives "0.1.", and the zipped guide's The Long Night gives "0.2.".
            For Each run As String() In {({"plain.xml", "0.1."}), ({"one.zip", "0.2."})}
                Prog.Run("--input:" & server.Url & run(0), "--output:" & InDir(run(0) & ".out"))
                Assert.Equal(run(1), ProgramCopy.Programmes(InDir(run(0) & ".out")).Single().Element("episode-num").Value)
            Next
            Assert.Contains("There are more than one file in ZIP file", Prog.Run("--input:" & server.Url & "two.zip", "--output:" & InDir("two.out")))
            Assert.False(File.Exists(InDir("two.out")))
        End Using
    End Sub

    <Fact>
    Public Sub WritesTheSettingsFileWithDefaultsOnFirstStart()
        ' The input does not exist; the run only serves to make the program write its default
        ' settings file.
        Prog.Run("--input:" & InDir("missing.xml"))
        Dim settings As XElement = XElement.Load(InDir("Episodes2TVGuide.xml"))
        Assert.Equal("en", settings.Element("TVDB_Language").Value)
        Assert.Equal("10", settings.Element("TVDB_Timeout").Value)
        Assert.Equal("14", settings.Element("ClearCache_Days").Value)
        Assert.Equal("80", settings.Element("Match_Factor_Percent").Value)
        ' By default each template is just its own field's placeholder, so title, sub-title and
        ' desc pass through unchanged.
        Assert.Equal({"$title$", "$sub-title$", "$desc$"}, {"New_Title", "New_Sub_Title", "New_Desc"}.Select(Function(n) settings.Element(n).Value))
        Assert.Equal({";", ":", "/", "\", ","}, settings.Element("CharToFindEpisode").Elements().Select(Function(e) e.Value))
        Assert.Equal({"credits", "video", "audio", "rating", "star-rating"}, settings.Element("RemoveTags").Elements().Select(Function(e) e.Value))
        Assert.Equal({" ()", " (n)"}, settings.Element("Replace_Strings").Elements().Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub AppliesLanguageTemplatesOverwritesRemoveTagsAndReplaceStrings()
        ' A hand-written settings file that asks for German records, overwriting of plot, series
        ' and episode, templates that add the sub-title and actors, and removal of credits only,
        ' so video must survive even though the default list removes it.
        File.WriteAllText(InDir("Episodes2TVGuide.xml"), "<Settings><TVDB_Language>de</TVDB_Language><TVDB_OverwritePlot>true</TVDB_OverwritePlot>" &
                          "<TVDB_Overwrite_Serie_and_Episode>true</TVDB_Overwrite_Serie_and_Episode><New_Title>$title$ ($sub-title$)</New_Title>" &
                          "<New_Desc>$desc$ With $actor$.</New_Desc><RemoveTags><string>credits</string></RemoveTags></Settings>")
        Dim guide As String = Prog.WriteGuide("<title>Nordlichter</title><sub-title>Lost at Sea</sub-title><desc>Old plot.</desc>" &
                                              "<credits><director>Ann</director><actor>Ben</actor><actor>Cid</actor></credits><video><colour>yes</colour></video>",
                                              "<title>Evening News</title>")
        Prog.Run("--input:" & guide)
        Dim programmes As List(Of XElement) = ProgramCopy.Programmes(guide)
        Assert.Equal("Nordlichter (Verschollen auf See)", programmes(0).Element("title").Value)
        Assert.Equal("Verschollen auf See", programmes(0).Element("sub-title").Value)
        ' The German plot replaces "Old plot." and the two actors are joined with ", "; the
        ' director is left out.
        Assert.Equal("Die Crew sucht einen vermissten Taucher. With Ben, Cid.", programmes(0).Element("desc").Value)
        Assert.Equal("0.1.", programmes(0).Element("episode-num").Value)
        Assert.Null(programmes(0).Element("credits"))
        Assert.NotNull(programmes(0).Element("video"))
        Assert.Equal("Evening News", programmes(1).Element("title").Value)
        Assert.Equal("With .", programmes(1).Element("desc").Value)
    End Sub

    <Fact>
    Public Sub AlternateSearchFindsEpisodesByTheGuidesNumberingAfterATitleMatch()
        Prog.Run("--input:" & InDir("missing.xml"))
        File.WriteAllText(InDir("Episodes2TVGuide.xml"), File.ReadAllText(InDir("Episodes2TVGuide.xml")).Replace("<TVDB_Alternate_Search>false", "<TVDB_Alternate_Search>true"))
        ' The second and third programmes have sub-titles that match nothing, so only the guide's
        ' own numbering, xmltv_ns "1.2." and onscreen "5", can identify them.
        Dim guide As String = Prog.WriteGuide(FaceToFace,
            "<title>The Copper Kettle</title><sub-title>Nothing alike</sub-title><episode-num system=""xmltv_ns"">1.2.</episode-num>",
            "<title>The Copper Kettle</title><sub-title>Nothing alike</sub-title><episode-num system=""onscreen"">5</episode-num>")
        Prog.Run("--input:" & guide)
        Dim programmes As List(Of XElement) = ProgramCopy.Programmes(guide)
        Assert.Equal("The harbour holds its first winter market.", programmes(1).Element("desc").Value)
        ' The onscreen "5" is expected to be rewritten as the xmltv_ns number "1.1.".
        Assert.Equal("1.1.", programmes(2).Element("episode-num").Value)
        Assert.Equal("xmltv_ns", programmes(2).Element("episode-num").Attribute("system").Value)
    End Sub

    <Fact>
    Public Sub RemembersLookedUpTitlesAndForgetsOldMisses()
        File.WriteAllText(InDir("Episodes2TVGuide.ID.xml"), "<ArrayOfCCacheSerie>" &
                          $"<CCacheSerie><Id>0</Id><NameTvGuide>Old Miss</NameTvGuide><Added>{Now.AddDays(-15):s}</Added></CCacheSerie>" &
                          $"<CCacheSerie><Id>0</Id><NameTvGuide>Recent Miss</NameTvGuide><Added>{Now.AddDays(-13):s}</Added></CCacheSerie></ArrayOfCCacheSerie>")
        Dim guide As String = Prog.WriteGuide(FaceToFace, "<title>Evening News</title>", "<title>News &amp; Weather</title>")
        Prog.Run("--input:" & guide)
        Assert.Contains(TVDB.Requests(0), Function(r) r.Contains("?seriesname=News%20%26%20Weather&language=en "))
        Dim ids As Dictionary(Of String, String) = XElement.Load(InDir("Episodes2TVGuide.ID.xml")).Elements().ToDictionary(Function(e) e.Element("NameTvGuide").Value, Function(e) e.Element("Id").Value)
        ' Series that were found are stored with their id, and titles with no match are stored
        ' with 0.
        Assert.Equal(New Dictionary(Of String, String) From {{"Recent Miss", "0"}, {"The Copper Kettle", "70101"}, {"Evening News", "0"}, {"News & Weather", "0"}}, ids)
        Dim seen As Integer = TVDB.Requests(0).Count
        ' Even with --refresh:True, every title is expected to come from the ID cache, so no
        ' search request may follow.
        Prog.Run("--input:" & guide, "--refresh:True")
        Assert.DoesNotContain(TVDB.Requests(seen), Function(r) r.Contains("GetSeries"))
    End Sub

    <Fact>
    Public Sub KeepsSeriesDataInTheCacheAndUsesLocalCopies()
        Dim cache As String = Directory.CreateDirectory(InDir("Cache")).FullName
        File.Copy(Path.Combine(ProgramCopy.Bin, "data", "70303", "en.xml"), Path.Combine(cache, "70303-en.xml"))
        File.WriteAllText(Path.Combine(cache, "1-en.e2t"), "")
        ' Fourteen days old, the default ClearCache_Days, and expected to be deleted.
        File.SetLastWriteTime(Path.Combine(cache, "1-en.e2t"), Now.AddDays(-14))
        Dim mp2 As String = Directory.CreateDirectory(InDir(Path.Combine("mp2", "70101"))).Parent.FullName
        File.WriteAllText(Path.Combine(mp2, "70101", "en_full.xml"), File.ReadAllText(Path.Combine(ProgramCopy.Bin, "data", "70101", "en.xml")).Replace("A rival cafe", "The local copy's rival cafe & bar"))
        File.WriteAllText(InDir("Episodes2TVGuide.xml"), $"<Settings><MP2_TVDB_Cache>{mp2}</MP2_TVDB_Cache></Settings>")
        Dim guide As String = Prog.WriteGuide(FaceToFace, "<title>Midnight Garage</title><sub-title>Spare Parts</sub-title>")
        Dim seen As Integer = TVDB.Requests(0).Count
        Prog.Run("--input:" & guide)
        Assert.DoesNotContain(TVDB.Requests(seen), Function(r) r.Contains("/series/"))
        Assert.Equal({"1-en.e2t", "70101-en.e2t", "70303-en.e2t"}.Select(Function(f) File.Exists(Path.Combine(cache, f))), {False, True, True})
        Assert.Empty(Directory.GetFiles(cache, "*.xml"))
        Dim programmes As List(Of XElement) = ProgramCopy.Programmes(guide)
        Assert.Equal("The local copy's rival cafe & bar opens across the street.", programmes(0).Element("desc").Value)
        Assert.Equal("0.1.", programmes(1).Element("episode-num").Value)
    End Sub

    <Fact>
    Public Sub KeepsDoneProgrammesRedoesChangedOnesAndDropsPastOnes()
        Dim programmes As String() = {"<title>The Copper Kettle</title><sub-title>Pilot</sub-title>", FaceToFace, "<title>The Copper Kettle</title><sub-title>The Long Night</sub-title>"}
        ' Starts are yesterday, today and tomorrow, each at 12:00; the run is expected to drop the
        ' first, past programme and number only the other two.
        Dim guide As String = ProgramCopy.WriteGuide(InDir("guide.xml"), Today.AddDays(-1).AddHours(12), programmes)
        Assert.Contains("2 undone entries", Prog.Run("--input:" & guide, "--output:" & InDir("out.xml")))
        Assert.Equal({"0.1.", "0.2."}, ProgramCopy.Programmes(InDir("out.xml")).Select(Function(p) p.Element("episode-num").Value))
        programmes(2) = "<title>The Copper Kettle</title><sub-title>Homecoming</sub-title>"
        ProgramCopy.WriteGuide(guide, Today.AddDays(-1).AddHours(12), programmes)
        Dim output As String = Prog.Run("--input:" & guide, "--output:" & InDir("out.xml"))
        Assert.Contains("1 program(s) updated", output)
        Assert.Contains("1 undone entries", output)
        Assert.Equal({"0.1.", "1.0."}, ProgramCopy.Programmes(InDir("out.xml")).Select(Function(p) p.Element("episode-num").Value))
        Assert.Contains("2 undone entries", Prog.Run("--input:" & guide, "--output:" & InDir("out.xml"), "--refresh:True"))
    End Sub

    <Fact>
    Public Sub PrintsNothingWhenNotVerbose()
        Dim guide As String = Prog.WriteGuide(FaceToFace)
        ' With --verbose:False the run must print nothing, yet it still writes the numbered
        ' output.
        Assert.Equal("", Prog.Run("--input:" & guide, "--output:" & InDir("out.xml"), "--verbose:False"))
        Assert.Equal("0.1.", ProgramCopy.Programmes(InDir("out.xml")).Single().Element("episode-num").Value)
    End Sub

    <Fact>
    Public Sub ReportsAMissingInputOrDtd()
        Dim elsewhere As String = Directory.CreateDirectory(InDir("elsewhere")).FullName
        ' Covers both a missing input and a guide in a folder without xmltv.dtd, which ProgramCopy
        ' copies only into Prog.Dir; each gives the same message and no output.
        For Each input As String In {InDir("missing.xml"), ProgramCopy.WriteGuide(Path.Combine(elsewhere, "guide.xml"), ProgramCopy.Future, FaceToFace)}
            Assert.Contains("The specified file or the file 'xmltv.dtd' was not found.", Prog.Run("--input:" & input, "--output:" & InDir("out.xml")))
            Assert.False(File.Exists(InDir("out.xml")))
        Next
    End Sub

    <Fact>
    Public Sub LogsAFailedDownloadAndKeepsTheOlderLog()
        Using server As New FileServer
            ' FileServer answers 404 for the missing file, and that status is expected in the
            ' error log.
            Prog.Run("--input:" & server.Url & "missing.xml")
            Assert.Contains("404", File.ReadAllText(InDir(Path.Combine("Log", "Episodes2TVGuide.Error.log"))))
            ' A second failure is expected to keep the first log as Episodes2TVGuide.Error.1.log.
            Prog.Run("--input:" & server.Url & "missing.xml")
            Assert.True(File.Exists(InDir(Path.Combine("Log", "Episodes2TVGuide.Error.1.log"))))
        End Using
    End Sub

    <Fact>
    Public Sub TakesTheEpisodeFromTheTitleOrFromThePlotsStart()
        ' The first title carries the episode after ":", one of the default CharToFindEpisode
        ' characters; the second plot starts with the episode before ";"; the third names it only
        ' at the end, which must not match.
        Dim guide As String = Prog.WriteGuide("<title>The Copper Kettle: Homecoming</title>",
                                              "<title>The Copper Kettle</title><desc>Face to Face; Martha meets her rival.</desc>",
                                              "<title>The Copper Kettle</title><desc>Martha meets her rival in this episode: Face to Face</desc>")
        Prog.Run("--input:" & guide)
        Dim programmes As List(Of XElement) = ProgramCopy.Programmes(guide)
        Assert.Equal("1.0.", programmes(0).Element("episode-num").Value)
        Assert.Equal("Homecoming (1)", programmes(0).Element("sub-title").Value)
        Assert.Equal("0.1.", programmes(1).Element("episode-num").Value)
        Assert.Null(programmes(2).Element("episode-num"))
    End Sub
End Class
