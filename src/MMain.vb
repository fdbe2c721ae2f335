' Enriches an XMLTV guide with episode data from TVDB series files. Main fills the shared state in
' a fixed order: SetSettings loads Einst, GetSeriesID loads and prunes _cacheSeries, and GetCli
' fills _sCli before the first Status call. The input, after an optional download and unzip, is
' loaded into SQLite. Distinct titles not yet processed get series IDs and fresh per-language
' cache files. Each programme node is then matched, rewritten and stored in e2t_node, and the
' database is exported to the output file and vacuumed.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Mono.Data.Sqlite
Imports Episodes2TVGuide.mDatabase
Imports Episodes2TVGuide.mLogging
Imports Episodes2TVGuide.MMain
Imports Episodes2TVGuide.mSQlite
Imports Episodes2TVGuide.mTVDB
Imports Episodes2TVGuide.mXML

Module MMain
#Region " Struktur CLI"
    ''' <summary>
    ''' Every option is kept as a string; Main later stores the Booleans True/False into Verbose and
    ''' Refresh, and Status turns Verbose back with CBool.
    ''' </summary>
    Public Structure StructCli
        Dim InputFile As String
        Dim OutputFile As String
        Dim Verbose As String
        Dim Refresh As String
    End Structure
    Public _sCli As StructCli
#End Region

#Region " Var"
    ''' <summary>
    ''' Arguments as given to the program, searched by GetCli for "--name:" prefixes.
    ''' </summary>
    Private ReadOnly Cli As ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs

    ''' <summary>
    ''' The settings XML and the SQLite database both sit next to the executable and are named after
    ''' the product name.
    ''' </summary>
    Private ReadOnly strSettings As String = Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.ProductName & ".xml")
    Private ReadOnly strDatabase As String = Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.ProductName & ".s3db")
    Public Einst As New Settings

    Private ReadOnly Stat As New CStatus
    Private ReadOnly strCacheFolder As String = Path.Combine(My.Application.Info.DirectoryPath, "Cache")
    ''' <summary>
    ''' Holds the serialized _cacheSeries list, which maps TV guide titles to series IDs across
    ''' runs.
    ''' </summary>
    Public ReadOnly strSerienID As String = Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.ProductName & ".ID.xml")
    ''' <summary>
    ''' Entries with Id "0" survive in the file only for ClearCache_Days days, as pruned by
    ''' GetSeriesID.
    ''' </summary>
    Public _cacheSeries As New List(Of CCacheSerie)
#End Region

#Region " Sub Settings"
    ''' <summary>
    ''' Creates the settings file from the current object if it is missing, reads it back, fills
    ''' unset values with defaults and writes the whole object out again, so the file always lists
    ''' every setting. It must run before GetSeriesID and Download, which read ClearCache_Days and
    ''' TVDB_Timeout.
    ''' </summary>
    Public Sub SetSettings()
        Dim xmlSerializer As New Xml.Serialization.XmlSerializer(Einst.GetType)
        Dim writer As FileStream
        If Not File.Exists(strSettings) Then
            writer = File.Create(strSettings)
            xmlSerializer.Serialize(writer, Einst)
            writer.Close()
        End If

        Dim reader As FileStream = File.OpenRead(strSettings)
        Einst = DirectCast(xmlSerializer.Deserialize(reader), Settings)
        reader.Close()
        If Einst.TVDB_Language = "" Then Einst.TVDB_Language = "en"

        ' Comparing a number with Nothing compares with 0, so a stored 0 counts as unset and
        ' becomes the default; the same holds for the next numeric defaults.
        If Einst.TVDB_Timeout = Nothing Then Einst.TVDB_Timeout = 10
        If Einst.MP2_TVDB_Cache = "" Then Einst.MP2_TVDB_Cache = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Team MediaPortal\MP2-Server\TvDB")

        If Not Einst.TVDB_OverwritePlot Then Einst.TVDB_OverwritePlot = False
        If Not Einst.TVDB_Overwrite_Serie_and_Episode Then Einst.TVDB_Overwrite_Serie_and_Episode = False
        If Einst.ClearCache_Days = Nothing Then Einst.ClearCache_Days = 14
        If Einst.Match_Factor_Percent = Nothing Then Einst.Match_Factor_Percent = 80

        ' Nothing compares equal to an empty string, so an empty template is replaced by the
        ' placeholder, which SetNewValues later turns back into the node's own text.
        If Einst.New_Desc = Nothing Then Einst.New_Desc = "$desc$"
        If Einst.New_Sub_Title = Nothing Then Einst.New_Sub_Title = "$sub-title$"
        If Einst.New_Title = Nothing Then Einst.New_Title = "$title$"


        ' Defaults apply only when a list is empty; these lists drive FindEpisodeInContent, the
        ' tag removal in Main and ReplaceString.
        If Einst.CharToFindEpisode.Count = 0 Then Einst.CharToFindEpisode = {";", ":", "/", "\", ","}.ToList
        If Einst.RemoveTags.Count = 0 Then Einst.RemoveTags = {"credits", "video", "audio", "rating", "star-rating"}.ToList
        If Einst.Replace_Strings.Count = 0 Then Einst.Replace_Strings = {" ()", " (n)"}.ToList

        If Not Einst.TVDB_Alternate_Search Then Einst.TVDB_Alternate_Search = False

        writer = File.Create(strSettings)
        xmlSerializer.Serialize(writer, Einst)
        writer.Close()
    End Sub

    ''' <summary>
    ''' Uses the same create-then-load pattern as SetSettings and depends on it for ClearCache_Days,
    ''' then writes the pruned list back.
    ''' </summary>
    Private Sub GetSeriesID()
        Dim xmlSerializer As New Xml.Serialization.XmlSerializer(_cacheSeries.GetType)
        Dim writer As FileStream
        If Not File.Exists(strSerienID) Then
            writer = File.Create(strSerienID)
            xmlSerializer.Serialize(writer, _cacheSeries)
            writer.Close()
        End If

        Dim reader As FileStream = File.OpenRead(strSerienID)
        _cacheSeries = DirectCast(xmlSerializer.Deserialize(reader), List(Of CCacheSerie))
        reader.Close()

        ' The two conditions exclude each other, so each entry is added at most once. With
        ' ClearCache_Days 14, an Id "0" entry added 15 days ago is dropped, one added 14 days ago
        ' is kept, and all other IDs are always kept.
        Dim _cs As New List(Of CCacheSerie)
        For Each c In _cacheSeries
            If c.Id <> "0" Then _cs.Add(c)
            If c.Id = "0" AndAlso DateDiff(DateInterval.Day, c.Added, Now) <= Einst.ClearCache_Days Then _cs.Add(c)
        Next
        _cacheSeries = _cs

        writer = File.Create(strSerienID)
        xmlSerializer.Serialize(writer, _cacheSeries)
        writer.Close()
    End Sub
#End Region

#Region " Sub Main"
    Sub Main()
        Dim dtStart As Date = Now

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Fehlerbehandlung
        ' Settings and the series cache are loaded before the options are read.
        dbExtractDLL()
        SetSettings()
        GetSeriesID()

        GetCli("--input:", _sCli.InputFile)
        GetCli("--output:", _sCli.OutputFile)
        GetCli("--verbose:", _sCli.Verbose)
        GetCli("--refresh:", _sCli.Refresh)

        ' Verbose must be set before the first Status call, because CBool of an empty string
        ' fails; an explicit value must be text CBool accepts, such as "True" or "False".
        If _sCli.Verbose = "" Then _sCli.Verbose = True
        If _sCli.Refresh = "" Then _sCli.Refresh = False

        ' Without --output the input file is overwritten; a timestamped backup of it is made
        ' before export.
        If _sCli.OutputFile = "" Then _sCli.OutputFile = _sCli.InputFile

        Status(My.Application.Info.ProductName & " v" & GetVersion() & vbCrLf & My.Application.Info.Copyright)

        Dim strFiles As String()

        Directory.CreateDirectory(strCacheFolder)
        ' Each .xml left in the cache folder goes through Create_minimal_TVDB, the same step
        ' applied after a series file is fetched.
        strFiles = Directory.GetFiles(strCacheFolder, "*.xml")
        If strFiles.Count > 0 Then
            Status(String.Format("Converting {0} xml-file(s)...", strFiles.Count))
            For Each s In strFiles
                Create_minimal_TVDB(s)
            Next
        End If

        Status("Cleanup cache...")
        For Each s In Directory.GetFiles(strCacheFolder, "*.e2t")
            ' Cached .e2t files are removed after a fixed 14 day-boundaries, independent of
            ' ClearCache_Days.
            If DateDiff("d", My.Computer.FileSystem.GetFileInfo(s).LastWriteTime, Now) >= 14 Then File.Delete(s)
        Next

        ' isURL is not anchored, so any argument containing an http(s) address counts; the file is
        ' saved in the program folder under the URL's file name and InputFile then points to it.
        If isURL(_sCli.InputFile) Then
            Status("Download inputfile...")
            Dim strUrl As String = _sCli.InputFile
            _sCli.InputFile = Path.Combine(My.Application.Info.DirectoryPath, Path.GetFileName(strUrl))
            Download(strUrl, _sCli.InputFile)

            If Path.GetExtension(_sCli.InputFile).ToLower = ".zip" Then
                Status("Extracting file")
                ' A fresh GUID-named temporary folder keeps the archive's contents apart from
                ' anything already in the temp path.
                Dim strOutPutPath = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)
                If Not Directory.Exists(strOutPutPath) Then Directory.CreateDirectory(strOutPutPath)
                System.IO.Compression.ZipFile.ExtractToDirectory(_sCli.InputFile, strOutPutPath)
                Dim strFilesInDir As String() = Directory.GetFiles(strOutPutPath)
                ' The archive must hold exactly one file. More than one, or none, ends the program.
                If strFilesInDir.Length > 1 Then
                    Status("There are more than one file in ZIP file")
                    End
                ElseIf strFilesInDir.Length = 0 Then
                    Status("There is no file in ZIP file")
                    End
                Else
                    ' The single extracted file replaces the input path and overwrites any copy
                    ' already in the program folder.
                    _sCli.InputFile = Path.Combine(My.Application.Info.DirectoryPath, Path.GetFileName(strFilesInDir(0)))
                    File.Copy(strFilesInDir(0), _sCli.InputFile, True)
                End If
                Directory.Delete(strOutPutPath, True)
            End If

        End If

        ' Processing needs both the input file and an xmltv.dtd in the same folder.
        If File.Exists(_sCli.InputFile) AndAlso File.Exists(Path.Combine(Path.GetDirectoryName(_sCli.InputFile), "xmltv.dtd")) Then
            XML2SQlite(_sCli.InputFile, strDatabase)
            Dim dbConnect = mSQlite.dbConnect(strDatabase)
            Dim dsData As DataSet = mSQlite.dbDataset(dbConnect, "SELECT * FROM programme")
            ' Only titles whose rows still have an empty e2t_node are listed; the update at the
            ' end of each programme fills that column, so updated rows drop out of both
            ' selections.
            Dim dsTitle As DataSet = mSQlite.dbDataset(dbConnect, "SELECT xml_title FROM programme WHERE e2t_node='' GROUP BY xml_title")

            If mDatabase.dsCheck(dsData, True) AndAlso dsCheck(dsTitle, True) Then
                ' CountAll is the number of undone rows and is the denominator of the progress
                ' figure.
                Dim CountAll As Integer = dsData.Tables("table").Select("e2t_node =''").Count
                Dim CountDone As Integer = 0

                Dim lngMax As Integer = dsData.Tables("table").Rows.Count
                Status(lngMax.ToString & " entries found in database.")
                Status(CountAll.ToString & " undone entries found in database.")
                Status(dsTitle.Tables("table").Rows.Count & " different titles found.")

                For Each drTitle As DataRow In dsTitle.Tables("table").Rows
                    ' Single quotes are doubled for the DataTable filter, so a title like O'Brien
                    ' is searched as 'O''Brien'.
                    Dim _DRs As DataRow() = dsData.Tables("table").Select(String.Format("xml_title = '{0}' AND e2t_node =''", drTitle("xml_title").ToString.Replace("'", "''")))
                    Dim _XMLTitle As String = _DRs(0)("xml_title").ToString
                    ' 100 / CountAll * CountDone / 100 reduces to CountDone / CountAll, and P2
                    ' multiplies by 100: with 200 undone rows and 50 done it shows 25.00 %.
                    Status(String.Format("[{0:P2}] Search: {1}", (100 / CountAll * CountDone / 100), _XMLTitle))

                    Dim cacheSerie As New CCacheSerie

                    Dim liId As New List(Of String)

                    ' Cached IDs are matched case-insensitively on the guide name or the TVDB
                    ' name. Only when none match is TVDB_GetID asked, so a cached Id "0" blocks
                    ' new lookups until it is pruned, and the loops below skip it.
                    For Each lS In _cacheSeries
                        If lS.NameTvGuide.ToLower = _XMLTitle.ToLower Or lS.NameTvdb.ToLower = _XMLTitle.ToLower Then
                            liId.Add(lS.Id)
                        End If
                    Next
                    Dim strXmlFile As String = Path.Combine(strCacheFolder, cacheSerie.Id & "-" & Einst.TVDB_Language & ".xml")
                    If liId.Count = 0 Then liId = TVDB_GetID(_XMLTitle, Einst.TVDB_Language)

                    For Each Id As String In liId
                        If Id = "" Or Id = "0" Then Continue For
                        ' The configured language comes first, then English if not already listed:
                        ' "de" gives de and en, "EN" gives only en.
                        Dim liTvdbLang As New List(Of String)
                        liTvdbLang.Add(Einst.TVDB_Language.ToLower)
                        If Not liTvdbLang.Contains("en") Then liTvdbLang.Add("en")

                        For Each lang As String In liTvdbLang
                            strXmlFile = Path.Combine(strCacheFolder, String.Format("{0}-{1}", Id, lang))

                            ' A missing .e2t file is built from the MP2 server's cached
                            ' <lang>_full.xml when present, otherwise from the zip downloaded from
                            ' the ClsTvdb.GetSerie address with $id$ replaced.
                            If Not File.Exists(strXmlFile & ".e2t") Then
                                If File.Exists(Path.Combine(Einst.MP2_TVDB_Cache, Id, lang & "_full.xml")) Then
                                    File.Copy(Path.Combine(Einst.MP2_TVDB_Cache, Id, lang & "_full.xml"), strXmlFile & ".xml")
                                    Create_minimal_TVDB(strXmlFile & ".xml")
                                Else
                                    DownloadSeries(ClsTvdb.GetSerie.Replace("$id$", Id) & lang & ".zip", strXmlFile & ".xml")
                                    Create_minimal_TVDB(strXmlFile & ".xml")
                                End If
                            End If

                            ' A cache file written one or more day-boundaries ago is downloaded
                            ' and converted again, so series data is at most a day old.
                            If DateDiff("d", My.Computer.FileSystem.GetFileInfo(strXmlFile & ".e2t").LastWriteTime, Now) >= 1 Then
                                DownloadSeries(ClsTvdb.GetSerie.Replace("$id$", Id) & lang & ".zip", strXmlFile & ".xml")
                                Create_minimal_TVDB(strXmlFile & ".xml")
                            End If
                        Next
                    Next

                    For Each drData In _DRs
                        CountDone += 1
                        Dim _XML = New XmlDocument
                        ' With no resolver, parsing the stored node fetches no external DTDs or
                        ' entities.
                        _XML.XmlResolver = Nothing
                        _XML.LoadXml(drData("xml_node").ToString)
                        Dim _XMLNode As XmlNode = _XML.DocumentElement
                        Dim _cSerie As New cSerie

                        For Each _Nodes As XmlNode In _XMLNode.SelectNodes("category")
                            _cSerie.Category.Add(_Nodes.InnerText.ToLower)
                        Next

                        _cSerie.Titel = GetInnerText(_XMLNode, "title")
                        _cSerie.Episode = GetInnerText(_XMLNode, "sub-title")
                        _cSerie.Plot = GetInnerText(_XMLNode, "desc")

                        ' Both the episode-num text and its system attribute are handed to the
                        ' matching step.
                        _cSerie.EpisodeTvGuide = GetInnerText(_XMLNode, "episode-num")
                        _cSerie.EpisodeTvGuide_Type = GetAttribute(_XMLNode, "episode-num", "system")

                        ' The typographic apostrophe becomes a plain one.
                        _cSerie.Titel = _cSerie.Titel.Replace("’", "'")
                        ' Without a sub-title, the episode name is taken from the title after a
                        ' separator, then from the start of the plot.
                        If _cSerie.Episode = "" Then _cSerie.Episode = FindEpisodeInContent(_cSerie.Titel, True)
                        If _cSerie.Episode = "" Then _cSerie.Episode = FindEpisodeInContent(_cSerie.Plot, False)

                        If _cSerie.Titel <> "" AndAlso _cSerie.Episode <> "" Then
                            Status(String.Format("[{0:P2}] Search: {1} / {2}", (100 / CountAll * CountDone / 100), _cSerie.Titel, _cSerie.Episode))
                            ' The TVDB_Alternate_Search setting only decides how many passes run.
                            ' Inside the loop it is reused as the per-pass flag: False on pass 1
                            ' and True on pass 2, and it is set back to the setting afterwards.
                            Dim _Maxcount As Integer = 1
                            If Einst.TVDB_Alternate_Search Then _Maxcount = 2

                            For iCount As Integer = 1 To _Maxcount
                                Einst.TVDB_Alternate_Search = False
                                If iCount = 2 Then Einst.TVDB_Alternate_Search = True

                                ' IDs are tried in order until one produces an episode-num value;
                                ' cacheSerie carries the current ID and guide name.
                                For Each Id As String In liId
                                    cacheSerie.Id = Id
                                    ' The configured-language .e2t file is searched first.
                                    strXmlFile = Path.Combine(strCacheFolder, Id & "-" & Einst.TVDB_Language & ".e2t")
                                    cacheSerie.NameTvGuide = _cSerie.Titel
                                    If Id = "" Or Id = "0" Then
                                        _cSerie.Episode = ""
                                    Else
                                        ' An empty result from the configured language triggers a
                                        ' retry in English. When the match came from English, the
                                        ' configured-language file is searched for the same season
                                        ' and episode numbers to take its overview and episode
                                        ' name; NameTvdb ends as the name of the matched entry, or
                                        ' of the last one when none match.
                                        Dim strLang = mTVDB.GetTVDB_Series(strXmlFile, Einst.TVDB_Language, cacheSerie, _cSerie)
                                        If strLang = "" AndAlso Einst.TVDB_Language.ToLower <> "en" Then strLang = mTVDB.GetTVDB_Series(strXmlFile, "en", cacheSerie, _cSerie)
                                        If strLang = "en" Then
                                            strXmlFile = Path.Combine(strCacheFolder, Id & "-" & Einst.TVDB_Language & ".e2t")
                                            If File.Exists(strXmlFile) Then
                                                Dim _Min As New List(Of minimal_TVDB)
                                                _Min = DeSerialize(strXmlFile, _Min)
                                                For Each Serie As minimal_TVDB In _Min
                                                    cacheSerie.NameTvdb = Serie.SeriesName
                                                    If Serie.SeasonNumber = _cSerie.SeasonNr AndAlso Serie.EpisodeNumber = _cSerie.EpisodeNr Then
                                                        _cSerie.Plot = Serie.Overview
                                                        _cSerie.Episode = Serie.EpisodeName
                                                        Exit For
                                                    End If
                                                Next
                                                _Min.Clear()
                                                _Min = Nothing
                                            End If
                                        End If
                                    End If
                                    ' The first ID that yields a value stops the search, and the
                                    ' check after the loop also skips the second pass.
                                    If _cSerie.NameTvGuideNew <> "" Then Exit For
                                Next

                                If _cSerie.NameTvGuideNew <> "" Then Exit For
                            Next
                            Einst.TVDB_Alternate_Search = (_Maxcount = 2)
                        End If
                        ' The new value is written with system="xmltv_ns", the XMLTV numbering
                        ' scheme.
                        If _cSerie.NameTvGuideNew <> "" Then
                            Dim _CAttr As New CAttribute
                            _CAttr.AttributeName = "system"
                            _CAttr.AttributeValue = "xmltv_ns"
                            SetInnerText(_XMLNode, "episode-num", _cSerie.NameTvGuideNew, _CAttr)
                        End If
                        ' desc is filled only when empty, unless TVDB_OverwritePlot replaces it
                        ' with a plot that is not empty after ReplaceString.
                        If GetInnerText(_XMLNode, "desc") = "" Then SetInnerText(_XMLNode, "desc", _cSerie.Plot)
                        If Einst.TVDB_OverwritePlot AndAlso ReplaceString(_cSerie.Plot) <> "" Then SetInnerText(_XMLNode, "desc", _cSerie.Plot)

                        If GetInnerText(_XMLNode, "sub-title") = "" AndAlso _cSerie.Episode <> "" Then
                            SetInnerText(_XMLNode, "sub-title", _cSerie.Episode)
                        End If
                        ' When enabled, found episode and title values replace the existing
                        ' sub-title and title.
                        If Einst.TVDB_Overwrite_Serie_and_Episode Then
                            If _cSerie.Episode <> "" Then SetInnerText(_XMLNode, "sub-title", _cSerie.Episode)
                            If _cSerie.Titel <> "" Then SetInnerText(_XMLNode, "title", _cSerie.Titel)
                        End If

                        ' Templates such as "$title$ ($category$)" are filled from this node's
                        ' elements by SetNewValues.
                        If Einst.New_Title <> "" Then SetInnerText(_XMLNode, "title", SetNewValues(_XMLNode, Einst.New_Title))
                        If Einst.New_Sub_Title <> "" Then SetInnerText(_XMLNode, "sub-title", SetNewValues(_XMLNode, Einst.New_Sub_Title))
                        If Einst.New_Desc <> "" Then SetInnerText(_XMLNode, "desc", SetNewValues(_XMLNode, Einst.New_Desc))

                        ' Every text field goes through ReplaceString, so configured fragments
                        ' like " ()" are removed even from untouched values.
                        SetInnerText(_XMLNode, "title", ReplaceString(GetInnerText(_XMLNode, "title")))
                        SetInnerText(_XMLNode, "sub-title", ReplaceString(GetInnerText(_XMLNode, "sub-title")))
                        SetInnerText(_XMLNode, "desc", ReplaceString(GetInnerText(_XMLNode, "desc")))

                        For Each Val As String In Einst.RemoveTags
                            RemoveNode(_XMLNode, Val)
                        Next

                        ' Empty sub-title and desc elements are removed instead of being written
                        ' out empty.
                        If GetInnerText(_XMLNode, "sub-title") = "" Then RemoveNode(_XMLNode, "sub-title")
                        If GetInnerText(_XMLNode, "desc") = "" Then RemoveNode(_XMLNode, "desc")

                        ' Storing the rewritten node in e2t_node by row id marks the programme as
                        ' done.
                        dbCreateData(dbConnect, eSQLite_Type.UPDATE, "programme", {"e2t_node"}.ToList, {_XML.OuterXml}.ToList, "id=" & drData("id").ToString)
                    Next
                Next
            End If
            dbClose(dbConnect)
            ' When input and output are the same, the input is first copied beside itself as
            ' name.<yyyy-MM-dd.HH-mm-ss>.ext.
            If _sCli.InputFile = _sCli.OutputFile Then File.Copy(_sCli.InputFile, Path.Combine(Path.GetDirectoryName(_sCli.InputFile), String.Format("{0}.{1}{2}", Path.GetFileNameWithoutExtension(_sCli.InputFile), Now.ToString("yyyy-MM-dd.HH-mm-ss"), Path.GetExtension(_sCli.InputFile))))
            Status("Generating output file...")
            SQLite2XML(strDatabase, _sCli.OutputFile)
            Status("Compress database...")
            dbVacuum(strDatabase)
            Status("job finished at " & Now.ToString & " done in " & DateDiff(DateInterval.Second, dtStart, Now) & " seconds")
        Else
            Status("The specified file or the file 'xmltv.dtd' was not found.")
        End If
    End Sub
#End Region

#Region " Funktions "
    ''' <summary>
    ''' Takes each $name$ token, collects the text of the node's child elements with that name,
    ''' joins the values with ", " and substitutes them. Tokens are found with \$\S+\$, so they must
    ''' be separated by whitespace: "$title$-$desc$" is read as one token named title-desc, which
    ''' matches nothing and becomes empty.
    ''' </summary>
    Private Function SetNewValues(node As XmlNode, strNewString As String) As String
        Dim strValue As String = strNewString
        Dim liNewValues As New List(Of cNewValues)

        Dim liSearchNodes As String() = {"title", "desc", "sub-title"}

        Do
            Dim m As Match = Regex.Match(strValue, "\$\S+\$", RegexOptions.IgnoreCase)

            If Not m.Success Then Exit Do
            ' Removing every copy of the token makes the loop progress and handles a repeated
            ' token once; "$title$ - $sub-title$" yields $title$, then $sub-title$.
            strValue = strValue.Replace(m.Groups(0).Value, "").Trim

            Dim NewValues As New cNewValues
            NewValues.VarName = m.Groups(0).Value

            ' Elements with several children also contribute matching grandchildren. For title,
            ' desc and sub-title only the first match is used, while others collect all, so two
            ' category elements give "Drama, Crime".
            For Each ele As XmlElement In node
                If ele.ChildNodes.Count > 1 Then
                    For Each child As XmlElement In ele.ChildNodes
                        If child.Name.ToLower = NewValues.VarName.ToLower.Replace("$", "") Then
                            NewValues.NewValue &= child.InnerText & ", "
                        End If
                    Next
                End If
                If ele.Name.ToLower = NewValues.VarName.ToLower.Replace("$", "") Then
                    NewValues.NewValue &= ele.InnerText & ", "
                    If liSearchNodes.Contains(ele.Name.ToLower) Then Exit For
                End If
            Next

            ' The trailing ", " is cut off; a token with no matching element becomes empty.
            If Not IsNothing(NewValues.NewValue) Then
                NewValues.NewValue = NewValues.NewValue.Substring(0, NewValues.NewValue.Length - 2)
            Else
                NewValues.NewValue = ""
            End If

            liNewValues.Add(NewValues)
        Loop

        ' Substitution runs on the original template after all tokens are collected.
        For Each NewValues As cNewValues In liNewValues
            strNewString = strNewString.Replace(NewValues.VarName, NewValues.NewValue)
        Next

        Return strNewString
    End Function

    ''' <summary>
    ''' Separators are tried in CharToFindEpisode order, and the first that qualifies wins. For a
    ''' title the text after it is returned, so "Show: Pilot" gives "Pilot". For a plot the text
    ''' before it is returned only when the separator sits at index 30 or less, so "Pilot; The
    ''' crew..." gives "Pilot"; a later separator is tried otherwise. Empty input returns "".
    ''' </summary>
    Private Function FindEpisodeInContent(strContent As String, isTitle As Boolean) As String
        Dim strVal As String = ""
        If strContent <> "" Then
            For Each CharToSearch As String In Einst.CharToFindEpisode
                Select Case strContent.IndexOf(CharToSearch)
                    Case Is > -1
                        If isTitle Then
                            strVal = strContent.Substring(strContent.IndexOf(CharToSearch) + 1).Trim
                            Exit For
                        Else
                            If strContent.IndexOf(CharToSearch) <= 30 Then
                                strVal = strContent.Substring(0, strContent.IndexOf(CharToSearch)).Trim
                                Exit For
                            End If
                        End If
                End Select
            Next
        End If
        Return strVal
    End Function

    ''' <summary>
    ''' A space is prefixed before each removal so entries starting with a space also match at the
    ''' very start: "Show ()" becomes " Show ()", then "Show"; "()" alone becomes "".
    ''' </summary>
    Private Function ReplaceString(strContent As String) As String
        Dim strVal As String = strContent.Trim
        For Each val As String In Einst.Replace_Strings
            strVal = (" " & strVal).Replace(val, "").Trim
        Next
        Return strVal
    End Function

    ''' <summary>
    ''' The build number is read as days since 1 January 2000, and the third version part is the day
    ''' index within that year; build 40 gives 40, with the date appended when withDate is True.
    ''' </summary>
    Public Function GetVersion(Optional withDate As Boolean = True) As String
        Dim dateVersion = DateAdd(DateInterval.Day, My.Application.Info.Version.Build, CDate("01-01-2000")).ToShortDateString
        Dim dayVersion = DateDiff(DateInterval.Day, CDate("01-01-" & CStr(Year(dateVersion))), CDate(dateVersion)).ToString
        If withDate Then
            GetVersion = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & dayVersion & " (" & dateVersion & ")"
        Else
            GetVersion = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & dayVersion

        End If
    End Function

    ''' <summary>
    ''' Always resets strValue to "", then takes the first argument starting with strFind, ignoring
    ''' case, and returns it trimmed: "--input:C:\tv.xml" gives "C:\tv.xml". The result tells
    ''' whether the option was present.
    ''' </summary>
    Private Function GetCli(strFind As String, ByRef strValue As String) As Boolean
        strValue = ""
        For Each strCli1 As String In From strCli As String In Cli Where strCli.ToLower.StartsWith(strFind.ToLower)
            strValue = strCli1.Substring(strFind.Length).Trim

            Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Download deletes the empty temp file GetTempFileName creates, so the file exists afterwards
    ''' only when a download succeeded; otherwise "" is returned.
    ''' </summary>
    Public Function WebRequest2(strUrl As String) As String
        Dim strString As String = ""
        Dim strFileTmp As String = IO.Path.GetTempFileName
        Download(strUrl, strFileTmp)
        If IO.File.Exists(strFileTmp) Then strString = My.Computer.FileSystem.ReadAllText(strFileTmp)
        IO.File.Delete(strFileTmp)
        Return strString
    End Function

    ''' <summary>
    ''' Makes up to 10 attempts and stops as soon as the target exists. Each attempt uses a timeout
    ''' of TVDB_Timeout seconds converted to milliseconds, overwrites the target and passes any
    ''' exception to Fehlerbehandlung_ex before retrying.
    ''' </summary>
    Public Sub Download(strUrl As String, strFile As String)
        Dim lngDown As Integer = 0
        If File.Exists(strFile) Then File.Delete(strFile)
        Do Until lngDown = 10 OrElse File.Exists(strFile)
            Try
                My.Computer.Network.DownloadFile(strUrl, strFile, "", "", False, Einst.TVDB_Timeout * 1000, True)
            Catch ex As Exception
                Fehlerbehandlung_ex(ex)
            End Try
            lngDown += 1
        Loop
    End Sub

    ''' <summary>
    ''' Prints only when Verbose converts to True.
    ''' </summary>
    Public Sub Status(strText As String)
        If CBool(_sCli.Verbose) Then Console.WriteLine(strText)
    End Sub

    Private Function isURL(strURL As String) As Boolean
        Dim strPattern As String = "http(s)?://([\w+?\.\w+])+([a-zA-Z0-9\~\!\@\#\$\%\^\&\*\(\)_\-\=\+\\\/\?\.\:\;\'\,]*)?"
        Return Regex.IsMatch(strURL, strPattern)
    End Function

    ''' <summary>
    ''' False for a missing DataSet, a missing table, a missing named column or a table with no
    ''' rows; True otherwise.
    ''' </summary>
    Public Function DsxmlCheck(ds As DataSet, strTable As String, Optional strColumn As String = "") As Boolean
        If IsNothing(ds) Then
            Return False
        ElseIf Not ds.Tables.Contains(strTable) Then
            Return False
        ElseIf strColumn <> "" AndAlso Not ds.Tables(strTable).Columns.Contains(strColumn) Then
            Return False
        ElseIf ds.Tables(strTable).Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns "" when the row's table has no such column.
    ''' </summary>
    Public Function DrGetValue(dr As DataRow, strColumn As String) As String
        Dim strVal As String = ""
        If dr.Table.Columns.Contains(strColumn) Then
            strVal = dr.Item(strColumn)
        End If
        Return strVal
    End Function

    ''' <summary>
    ''' objXML only supplies the type to deserialize; the caller casts the result, as Main does with
    ''' an empty List(Of minimal_TVDB).
    ''' </summary>
    Public Function DeSerialize(Filename As String, objXML As Object)
        Dim _objXml As Object = Nothing

        Dim xmlSerializer As New Xml.Serialization.XmlSerializer(objXML.GetType)
        Dim reader As FileStream = File.OpenRead(Filename)
        _objXml = xmlSerializer.Deserialize(reader)
        reader.Close()

        Return _objXml
    End Function

    ''' <summary>
    ''' Delete errors are ignored, and File.Create then creates or truncates the target before the
    ''' object is written.
    ''' </summary>
    Public Sub Serialize(Filename As String, obj As Object)
        Dim writer As FileStream
        Try
            If File.Exists(Filename) Then File.Delete(Filename)
        Catch ex As Exception
        End Try

        Dim xmlSerializer As New Xml.Serialization.XmlSerializer(obj.GetType)
        writer = File.Create(Filename)
        xmlSerializer.Serialize(writer, obj)
        writer.Close()
    End Sub
#End Region

End Module
