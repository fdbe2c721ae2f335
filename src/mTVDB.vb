' Finds a TV series on TheTVDB by its guide title and fills a cSerie with season, episode number
' and plot. TVDB_GetID queries the series search by name and scores each hit with Vergleichen. It
' records accepted ids, or an Id of "0" when none qualifies, in the shared _cacheSeries list, then
' serializes that list. DownloadSeries fetches a zipped series record and copies its language and
' English XML files to the cache path, and Create_minimal_TVDB reduces such an XML file to a list
' of minimal_TVDB entries saved beside it. GetTVDB_Series loads such a list and matches the
' episode by title, then optionally by numbering.
Imports System.IO.Compression
Module mTVDB
    ''' <summary>
    ''' Shared instance whose URL templates the lookups below fill in.
    ''' </summary>
    Public ReadOnly ClsTvdb As New cClsTvdb

    ''' <summary>
    ''' Returns the ids whose name or alias scores at least 75 against strFilm, without duplicates,
    ''' in result order. Each accepted id is appended to _cacheSeries, or a single Id "0" entry is
    ''' appended when none qualifies.
    ''' </summary>
    Function TVDB_GetID(strFilm As String, strLang As String) As List(Of String)

        'Example: http://www.thetvdb.com/api/GetSeries.php?seriesname=quantum%20leap
        'seriesname
        'language = fr or de or en

        Dim _Dsxml As DataSet = Xml2Ds(WebRequest2(ClsTvdb.GetSeries.Replace("$query$", Uri.EscapeDataString(strFilm)) + strLang))
        Dim BestValue As Double = 0
        TVDB_GetID = New List(Of String)
        If DsxmlCheck(_Dsxml, "Series") Then
            For Each row As DataRow In _Dsxml.Tables("Series").Rows
                ' Value is reset for each row and ends as the higher of the SeriesName and
                ' AliasNames scores.
                Dim Value As Double = 0
                If DsxmlCheck(_Dsxml, "Series", "SeriesName") Then
                    Value = Vergleichen(row("SeriesName").ToString, strFilm)
                    If Value >= BestValue Then BestValue = Value
                End If
                If DsxmlCheck(_Dsxml, "Series", "AliasNames") Then
                    Value = Math.Max(Value, Vergleichen(row("AliasNames").ToString, strFilm))
                    If Value >= BestValue Then BestValue = Value
                End If
                ' This fixed threshold of 75 is independent of Match_Factor_Percent; "Quantum
                ' Leap" against "Quantum Leap The Series" scores 80 and is accepted.
                If Value >= 75 Then
                    If Not TVDB_GetID.Contains(row("seriesid").ToString) Then
                        TVDB_GetID.Add(row("seriesid").ToString)
                        Dim C As New CCacheSerie
                        C.Added = Now
                        C.Id = row("seriesid").ToString
                        C.NameTvdb = row("SeriesName").ToString
                        C.NameTvGuide = strFilm
                        _cacheSeries.Add(C)
                    End If
                End If
            Next
        End If
        ' A title with no acceptable hit is still cached, under Id "0", so the miss is recorded
        ' next to real matches.
        If TVDB_GetID.Count = 0 Then
            Dim C As New CCacheSerie
            C.Added = Now
            C.Id = "0"
            C.NameTvdb = ""
            C.NameTvGuide = strFilm
            _cacheSeries.Add(C)
        End If
        ' Persists the whole shared cache, including entries from earlier calls, after each
        ' lookup.
        Call Serialize(strSerienID, _cacheSeries)
    End Function

    ''' <summary>
    ''' Returns strLanguage when an episode was matched and "" otherwise, and writes the match into
    ''' serie. cSnew.NameTvdb is overwritten with each cached entry's series name, so it ends with
    ''' the last one's. strSerieCacheFile is ByRef and keeps the language-swapped path.
    ''' </summary>
    Function GetTVDB_Series(ByRef strSerieCacheFile As String, strLanguage As String, ByRef cSnew As CCacheSerie, ByRef serie As cSerie) As String
        GetTVDB_Series = ""
        ' Swaps the configured language in a "-xx." part of the name for strLanguage, so
        ' "123-de.e2t" becomes "123-en.e2t" for "en".
        strSerieCacheFile = strSerieCacheFile.Replace("-" + Einst.TVDB_Language + ".", "-" + strLanguage + ".")
        ' No cache file for that language means no match and an empty result.
        If Not IO.File.Exists(strSerieCacheFile) Then Exit Function

        Dim objCache_TVDB As New List(Of minimal_TVDB)
        objCache_TVDB = DeSerialize(strSerieCacheFile, objCache_TVDB)
        Dim Value As Double = 0
        Dim BestValue As Double = 0
        ' The title pass keeps the entry whose episode name scores highest, provided it reaches
        ' Match_Factor_Percent; the strict > keeps the first of equal scores.
        For Each C In objCache_TVDB
            cSnew.NameTvdb = C.SeriesName
            Value = Vergleichen(serie.Episode, C.EpisodeName)
            If Value >= Einst.Match_Factor_Percent AndAlso Value > BestValue Then
                BestValue = Value
                serie.SeasonNr = C.SeasonNumber
                serie.Plot = C.Overview
                serie.EpisodeNr = C.EpisodeNumber
                ' Stores the zero-based xmltv_ns form, so season 1, episode 2 becomes "0.1.".
                serie.NameTvGuideNew = xmltv_ns(serie.SeasonNr, serie.EpisodeNr)
                GetTVDB_Series = strLanguage
            End If

        Next
        ' The numbering fallback runs only when it is enabled, when NameTvGuideNew is still empty,
        ' and when the guide supplied both an episode code and its type.
        If Einst.TVDB_Alternate_Search AndAlso
            serie.NameTvGuideNew = "" AndAlso serie.EpisodeTvGuide <> "" AndAlso serie.EpisodeTvGuide_Type <> "" Then
            For Each C In objCache_TVDB
                Dim bfound As Boolean = False
                Select Case serie.EpisodeTvGuide_Type
                    Case "xmltv_ns"
                        ' A code such as "0.1." splits into "0", "1" and "", which converts back
                        ' to one-based season 1, episode 2; the compare is textual, so a stored
                        ' "01" would not match.
                        Dim splitted() As String = serie.EpisodeTvGuide.Split("."c)
                        If splitted.Length >= 2 AndAlso _
                            IsNumeric(splitted(0).Trim) AndAlso IsNumeric(splitted(1).Trim) Then
                            If C.SeasonNumber = (CInt(splitted(0).Trim) + 1).ToString AndAlso
                                C.EpisodeNumber = (CInt(splitted(1).Trim) + 1).ToString Then
                                bfound = True
                            End If
                        End If
                    Case "onscreen"
                        ' An onscreen code is compared as text with the absolute episode number.
                        If C.absolute_number = serie.EpisodeTvGuide Then bfound = True

                End Select
                If bfound Then
                    serie.SeasonNr = C.SeasonNumber
                    serie.Plot = C.Overview
                    serie.EpisodeNr = C.EpisodeNumber
                    serie.NameTvGuideNew = xmltv_ns(serie.SeasonNr, serie.EpisodeNr)
                    GetTVDB_Series = strLanguage
                    ' Stops at the first numbering match, unlike the title pass, which scans every
                    ' entry.
                    Exit For
                End If
            Next
        End If

        objCache_TVDB.Clear()
        objCache_TVDB = Nothing
    End Function

    ''' <summary>
    ''' Scores two titles from 0 to 100 as the number of string1 words found among the words of
    ''' string2, divided by the longer word count less empty tokens. If either cleaned string starts
    ''' with the other, case-insensitively, the score is raised to 80.
    ''' </summary>
    Private Function Vergleichen(string1 As String, string2 As String) As Double
        Dim Factor As Double = 0
        Dim IncludedAmount As Integer = 0
        Dim TotalAmount As Integer = 0
        Dim WithoutTrailingNrs As Boolean = True

        ' A trailing "(n)", with n from 1 to 99, on string1 keeps both strings as they are;
        ' otherwise such a suffix is stripped from string2, so "Face to Face (2)" becomes "Face to
        ' Face".
        For i = 1 To 99
            If string1.EndsWith($"({i})") Then
                WithoutTrailingNrs = False
                Exit For
            End If
        Next
        If WithoutTrailingNrs Then
            For i = 1 To 99
                If string2.EndsWith($"({i})") Then
                    string2 = string2.Substring(0, string2.Length - $"({i})".Length).Trim
                End If
            Next
        End If

        ' Removing punctuation also removes every Like wildcard character, so the Like test below
        ' acts as an exact word compare; text made only of punctuation scores 0.
        string1 = System.Text.RegularExpressions.Regex.Replace(string1, "[^\s\w]", "")
        string2 = System.Text.RegularExpressions.Regex.Replace(string2, "[^\s\w]", "")
        If string2 = "" Then Return 0
        If string1 = "" Then Return 0
        ' Upper-casing makes the word compare case-insensitive, and repeated spaces yield empty
        ' tokens.
        Dim String1_splitted As String() = Split(string1.Trim.ToUpper, " ")
        Dim String2_splitted As String() = Split(string2.Trim.ToUpper, " ")
        For i = 0 To String1_splitted.Length - 1
            If String1_splitted(i) <> "" Then
                For c = 0 To String2_splitted.Length - 1
                    If String2_splitted(c) <> "" Then
                        ' Each string1 word counts once, at its first equal word, so repeated
                        ' words can all match the same string2 word.
                        If String1_splitted(i) Like String2_splitted(c) Then
                            IncludedAmount += 1
                            Exit For
                        End If
                    End If
                Next
            Else
                ' Nothing to match
                TotalAmount += 1
            End If
        Next
        For i = 0 To String2_splitted.Length - 1
            If String2_splitted(i) = "" Then
                ' Nothing to match
                TotalAmount += 1
            End If
        Next
        ' Empty tokens of both lists are pooled and subtracted from the longer list's length.
        ' "Quantum Leap" against "Quantum Leap The Series" matches 2 of 4 words, giving 50, which
        ' the prefix rule then lifts to 80; "Face to Face" against itself gives 3 of 3, 100.
        If String1_splitted.Length >= String2_splitted.Length Then
            If String1_splitted.Length - TotalAmount > 0 Then
                'Calculate Factor only if there is something to match
                Factor = (IncludedAmount * 100) / (String1_splitted.Length - TotalAmount)
            End If

        Else
            If (String2_splitted.Length - TotalAmount) > 0 Then
                'Calculate Factor only if there is something to match
                Factor = (IncludedAmount * 100) / (String2_splitted.Length - TotalAmount)
            End If

        End If
        If Factor < 80 Then
            If string2.ToLower.StartsWith(string1.ToLower) Then Factor = 80
        End If
        If Factor < 80 Then
            If string1.ToLower.StartsWith(string2.ToLower) Then Factor = 80
        End If
        Return Factor
    End Function
    ''' <summary>
    ''' Returns the zero-based "season.episode." code, or "" unless both inputs are numbers above
    ''' zero; "3" and "10" give "2.9.".
    ''' </summary>
    Private Function xmltv_ns(serie As String, episode As String) As String
        xmltv_ns = ""
        If IsNumeric(serie) AndAlso IsNumeric(episode) AndAlso Val(serie) > 0 AndAlso Val(episode) > 0 Then
            xmltv_ns = CInt(serie) - 1 & "." & CInt(episode) - 1 & "."
        End If
    End Function
    ''' <summary>
    ''' Downloads strFile as a zip into a temp file, extracts it to a sibling ".dir" folder, and
    ''' copies the configured-language XML to strSerieCacheFile. When en.xml exists it is copied to
    ''' the path with the language replaced by "en.", and the ByRef strSerieCacheFile then holds
    ''' that English path.
    ''' </summary>
    Public Sub DownloadSeries(strFile As String, ByRef strSerieCacheFile As String)
        Dim Tmp As String = IO.Path.GetTempFileName
        Dim TmpDir = Tmp & ".dir"
        Download(strFile, Tmp)
        If IO.File.Exists(Tmp) Then
            ZipFile.ExtractToDirectory(Tmp, TmpDir)
            IO.File.Delete(Tmp)
            If IO.File.Exists(IO.Path.Combine(TmpDir, Einst.TVDB_Language & ".xml")) Then IO.File.Copy(IO.Path.Combine(TmpDir, Einst.TVDB_Language & ".xml"), strSerieCacheFile, True)

            If IO.File.Exists(IO.Path.Combine(TmpDir, "en.xml")) Then
                strSerieCacheFile = strSerieCacheFile.Replace(Einst.TVDB_Language & ".", "en.")
                IO.File.Copy(IO.Path.Combine(TmpDir, "en.xml"), strSerieCacheFile, True)
            End If
            ' Stamps the last copied file with the current time.
            My.Computer.FileSystem.GetFileInfo(strSerieCacheFile).LastWriteTime = Now
            ' Removing the extracted folder recursively leaves only the copied XML files.
            IO.Directory.Delete(TmpDir, True)
        Else
            Debugger.Break()
        End If
    End Sub
    ''' <summary>
    ''' Converts a series XML file into a serialized minimal_TVDB list at the same path with ".xml"
    ''' replaced by ".e2t", then deletes the XML; an absent file is ignored.
    ''' </summary>
    Sub Create_minimal_TVDB(strFile As String)
        If IO.File.Exists(strFile) Then
            Dim minimaltvdb As New List(Of minimal_TVDB)
            'Create Minimal TVDB File with needed data
            Dim _Dsxml As DataSet = Xml2Ds(My.Computer.FileSystem.ReadAllText(strFile))
            Dim SeriesName As String = ""
            Dim Id As String = ""

            If DsxmlCheck(_Dsxml, "Series") Then
                ' The series name and id come from the first Series row and are copied into each
                ' episode entry.
                SeriesName = DrGetValue(_Dsxml.Tables("Series").Rows(0), "SeriesName")
                Id = DrGetValue(_Dsxml.Tables("Series").Rows(0), "id")
            End If
            If DsxmlCheck(_Dsxml, "Episode") Then
                For Each row As DataRow In _Dsxml.Tables("Episode").Rows
                    Dim m As New minimal_TVDB
                    m.EpisodeName = DrGetValue(row, "EpisodeName")
                    m.EpisodeNumber = DrGetValue(row, "EpisodeNumber")
                    m.idEpisode = DrGetValue(row, "id")
                    m.idSeries = Id
                    m.Overview = DrGetValue(row, "Overview")
                    m.SeasonNumber = DrGetValue(row, "SeasonNumber")
                    m.absolute_number = DrGetValue(row, "absolute_number")
                    m.SeriesName = SeriesName
                    minimaltvdb.Add(m)
                Next
            End If
            _Dsxml.Dispose()
            Serialize(strFile.Replace(".xml", ".e2t"), minimaltvdb)
            IO.File.Delete(strFile)
        End If
    End Sub

End Module
''' <summary>
''' "$query$" and "$id$" are placeholders that callers replace; GetSeries ends with "language=", so
''' the language code is appended to it.
''' </summary>
Class cClsTvdb
    Private Property ApiKey As String = "YOUR_TVDB_API_KEY"
    Property GetSeries As String = "http://thetvdb.com/api/GetSeries.php?seriesname=$query$&language="
    ''' <summary>
    ''' Property initializers run in declaration order, so ApiKey is already set when this
    ''' interpolated string is built.
    ''' </summary>
    Property GetSerie As String = $"http://thetvdb.com/api/{ApiKey}/series/$id$/all/"
End Class
''' <summary>
''' Serializable per-episode record stored in the .e2t list, with each field held as text.
''' </summary>
<Serializable()> Public Class minimal_TVDB
    Property idSeries As String = ""
    Property idEpisode As String = ""
    Property SeriesName As String = ""
    Property EpisodeName As String = ""
    Property SeasonNumber As String = ""
    Property EpisodeNumber As String = ""
    Property Overview As String = ""
    Property absolute_number As String = ""
End Class
'<SeriesName></SeriesName>
'      <EpisodeName>Face to Face</EpisodeName>
'      <SeasonNumber>1</SeasonNumber>
'      <EpisodeNumber>2</EpisodeNumber>
