Imports System.IO
Imports System.Reflection
Imports System.Text
Module mDatabase

  Public Sub SQLite2XML(ByVal strSQLite_File As String, ByVal strXML_File As String)
    ' ### read data from db
    Dim cnn As Mono.Data.Sqlite.SqliteConnection = mSQlite.dbConnect(strSQLite_File)
    ' Fill names its result table "Table", and the lookups below reach it as "table" because
    ' DataSet table names match case-insensitively when unique.
    Dim ds As DataSet = dbDataset(cnn, "SELECT e2t_node FROM programme")
    Dim ds_Channel As DataSet = dbDataset(cnn, "SELECT xml_channelid, xml_node FROM channel")
    ' Both queries are read in full before the connection is closed, so the rest of the export
    ' works only on the in-memory DataSets.
    dbClose(cnn)
    ' ### write to xml        
    Dim lstData As New List(Of String)
    lstData.Add("<?xml version=""1.0"" encoding=""UTF-8""?>")                                 ' header
    lstData.Add("<!DOCTYPE tv SYSTEM ""xmltv.dtd"">")
    lstData.Add("<tv generator-info-name=""" & My.Application.Info.ProductName & " v" & GetVersion(True) & ", " & My.Application.Info.Copyright & """>")

    ' ### channel
    For Each dr As DataRow In ds_Channel.Tables("table").Rows
      ' Each "><" becomes a line break plus four spaces, so each directly adjacent child tag
      ' starts its own indented line, and the closing tag is then pulled back to two spaces. For
      ' example, <channel id="a"><display-name>A</display-name></channel> becomes three lines: "
      ' <channel id="a">", "    <display-name>A</display-name>" and "  </channel>". Text between a
      ' tag and the next "<" stays on its line.
      lstData.Add("  " & dr("xml_node").ToString.Replace("><", ">" & vbCrLf & "    <").Replace("    </channel>", "  </channel>"))
    Next
    ' ### programme
    For Each dr As DataRow In ds.Tables("table").Rows
      ' Programmes are written from e2t_node, not xml_node, so a row whose e2t_node is empty adds
      ' only the two-space prefix.
      lstData.Add("  " & dr("e2t_node").ToString.Replace("><", ">" & vbCrLf & "    <").Replace("    </programme>", "  </programme>"))
    Next
    lstData.Add("</tv>")
    ' Encoding.UTF8 writes a byte-order mark before the header line.
    File.WriteAllLines(strXML_File, lstData.ToArray, Encoding.UTF8)
  End Sub

  ''' <summary>
  ''' Builds the schema on first use, then runs everything else on one connection: it deletes
  ''' programmes that started before today, imports channels whose id is not yet stored, and for
  ''' each programme either updates rows with the same start, stop and channel, or inserts a new
  ''' row.
  ''' </summary>
  Public Sub XML2SQlite(ByVal strXML_File As String, ByVal strSQLite_File As String)
    ' The schema is created only when the file is missing; an existing file is used as is.
    If Not File.Exists(strSQLite_File) Then
      ' ### create database
      Status("Creating database...")
      dbCreateDatabase(strSQLite_File)
      ' ### create tables
      Dim cnn As Mono.Data.Sqlite.SqliteConnection = mSQlite.dbConnect(strSQLite_File)
      Dim lofields As New List(Of cSQlite_Fields)
      ' channel
      lofields.Add(SQLite_AddFields("id", "Integer", "PRIMARY KEY AUTOINCREMENT"))
      lofields.Add(SQLite_AddFields("xml_channelid", "TEXT"))
      lofields.Add(SQLite_AddFields("xml_node", "TEXT"))
      dbCreateTable(cnn, "channel", lofields)
      lofields.Clear()
      ' programme
      lofields.Add(SQLite_AddFields("id", "Integer", "PRIMARY KEY AUTOINCREMENT"))
      lofields.Add(SQLite_AddFields("xml_starttime", "TEXT"))
      lofields.Add(SQLite_AddFields("xml_stoptime", "TEXT"))
      lofields.Add(SQLite_AddFields("xml_channel", "TEXT"))
      lofields.Add(SQLite_AddFields("xml_title", "TEXT"))
      lofields.Add(SQLite_AddFields("xml_subtitle", "TEXT"))
      lofields.Add(SQLite_AddFields("xml_node", "TEXT"))
      lofields.Add(SQLite_AddFields("e2t_node", "TEXT"))
      dbCreateTable(cnn, "programme", lofields)
      lofields.Clear()
      dbClose(cnn)
    End If
    ' ### remove old epg
    Status("Removing old epg from database...")
    Dim Cnn2 As Mono.Data.Sqlite.SqliteConnection = mSQlite.dbConnect(strSQLite_File)
    ' Stored start times are Unix seconds held as text, and the bound is local midnight today
    ' converted by the same helper.
    dbCreateData(Cnn2, eSQLite_Type.DELETE, "programme", Nothing, Nothing, "xml_starttime < " & GetUNIX_DateTime(Now.Date))
    ' ### reset existing entries
    If _sCli.Refresh Then dbCreateData(Cnn2, eSQLite_Type.UPDATE, "programme", New List(Of String) From {"e2t_node"}, New List(Of String) From {""})
    ' ### counter 
    Dim intNewChannels As Integer = 0

    ' ### read xml data            
    Dim xmlDoc As New Xml.XmlDocument
    xmlDoc.Load(strXML_File)

    ' ### channels
    Status("Importing channels...")
    ' The channel list is read once before the loop, so a channel id repeated within one XML file
    ' is not seen as existing and is inserted again.
    Using ds_channel As DataSet = dbDataset(Cnn2, "SELECT xml_channelid FROM channel")
      For Each xmlChannel As Xml.XmlNode In xmlDoc.DocumentElement.SelectNodes("channel")
        Dim strChannelId As String = xmlChannel.Attributes("id").InnerText
        Dim bolAddNewChannel As Boolean = True
        ' With an empty table the Select is skipped and every channel counts as new.
        If dsCheck(ds_channel, True) Then
          If ds_channel.Tables("table").Select("xml_channelid='" & strChannelId & "'").Count > 0 Then bolAddNewChannel = False
        End If
        If bolAddNewChannel Then
          intNewChannels += 1
          dbCreateData(Cnn2, eSQLite_Type.INSERT, "channel", New List(Of String) From {"xml_channelid", "xml_node"}, New List(Of String) From {strChannelId, xmlChannel.OuterXml})
        End If
      Next
      If intNewChannels > 0 Then Status(String.Format(" {0} new channel(s) added", intNewChannels))
    End Using

    ' ### programs
    Status("Importing new epg...")
    Using ds As DataSet = dbDataset(Cnn2, "SELECT id, xml_starttime, xml_stoptime, xml_channel, xml_node FROM programme")
      Dim intEntryUpdates As Integer = 0
      Dim intNewEntries As Integer = 0
      For Each xmlProgramme As Xml.XmlNode In xmlDoc.DocumentElement.SelectNodes("programme")
        ' Start and stop are normalised to UTC Unix seconds so they match stored rows whatever
        ' offset the source uses. For example, "20151213100000 +0100" gives 09:00 UTC, which is
        ' 1449997200.
        Dim strStart As String = GetUNIX_DateTime(GetXML_DateTime(xmlProgramme.Attributes("start").InnerText)).ToString
        Dim strStop As String = GetUNIX_DateTime(GetXML_DateTime(xmlProgramme.Attributes("stop").InnerText)).ToString
        Dim strChannel As String = xmlProgramme.Attributes("channel").InnerXml
        Dim bolAddProgramme As Boolean = True

        If dsCheck(ds, True) Then
          ' Start, stop and channel together form the match key, and any match prevents an insert,
          ' even when the content is unchanged.
          Dim drs() As DataRow = ds.Tables("table").Select(String.Format("xml_starttime = '{0}' AND xml_stoptime = '{1}' AND xml_channel = '{2}'", strStart, strStop, strChannel))
          For Each dr As DataRow In drs
            bolAddProgramme = False
            ' The stored node had its pipes turned into line breaks on insert. Both sides pass
            ' through the same escaping with line breaks flattened to spaces, so an unchanged
            ' source still compares equal, and only a real content change triggers the update.
            If dbReplaceChars(dr("xml_node").ToString, True) <> dbReplaceChars(xmlProgramme.OuterXml, True) Then
              Dim lstFields As New List(Of String)
              Dim lstValues As New List(Of String)
              lstFields.Add("xml_title") : lstValues.Add(GetInnerText(xmlProgramme, "title"))
              lstFields.Add("xml_subtitle") : lstValues.Add(GetInnerText(xmlProgramme, "sub-title"))
              ' xml_start, xml_stop and xml_channel left out -> never need to update
              lstFields.Add("xml_node") : lstValues.Add(xmlProgramme.OuterXml)
              ' reset e2t_node -> need to be recreated
              lstFields.Add("e2t_node") : lstValues.Add("")
              ' ### update current id in db
              dbCreateData(Cnn2, eSQLite_Type.UPDATE, "programme", lstFields, lstValues, "id=" & dr("id").ToString)
              ' This counts each updated row, so duplicate rows for one key each count.
              intEntryUpdates += 1
            End If
          Next
        End If

        ' ### drop old program
        If DateDiff(DateInterval.Day, Now, GetXML_DateTime(xmlProgramme.Attributes("start").InnerText).Date) < 0 Then
          bolAddProgramme = False
        End If

        If bolAddProgramme Then
          intNewEntries += 1
          Dim lstFields As New List(Of String)
          Dim lstValues As New List(Of String)
          lstFields.Add("xml_starttime") : lstValues.Add(strStart)
          lstFields.Add("xml_stoptime") : lstValues.Add(strStop)
          lstFields.Add("xml_channel") : lstValues.Add(strChannel)
          lstFields.Add("xml_title") : lstValues.Add(GetInnerText(xmlProgramme, "title"))
          lstFields.Add("xml_subtitle") : lstValues.Add(GetInnerText(xmlProgramme, "sub-title"))
          lstFields.Add("xml_node") : lstValues.Add(xmlProgramme.OuterXml)
          lstFields.Add("e2t_node") : lstValues.Add("")
          dbCreateData(Cnn2, eSQLite_Type.INSERT, "programme", lstFields, lstValues)
        End If

      Next

      If intNewEntries > 0 Then Status(String.Format(" {0} new program(s) added", intNewEntries))
      If intEntryUpdates > 0 Then Status(String.Format(" {0} program(s) updated", intEntryUpdates))
    End Using

    dbClose(Cnn2)
    xmlDoc = Nothing
  End Sub

  ''' <summary>
  ''' Expects yyyyMMddHHmmss, optionally followed by a space and a ±hhmm offset at positions 15 to
  ''' 19, and returns that moment as UTC clock time. For example, "20151213100000 +0100" parses to
  ''' 10:00 and then shifts by -60 minutes to 09:00. A string shorter than 20 characters is treated
  ''' as +0000.
  ''' </summary>
  Private Function GetXML_DateTime(ByVal FromDateTime As String) As DateTime
    ' "20151213100000 +0100"
    Dim strDate As String = FromDateTime.Substring(0, 8)
    Dim strTime As String = FromDateTime.Substring(8, 6)
    Dim strTimeZone As String = If(FromDateTime.Length >= 20, FromDateTime.Substring(15, 5), "+0000") ' no timezone means UTC
    strDate = strDate.Substring(6, 2) & "." & strDate.Substring(4, 2) & "." & strDate.Substring(0, 4)
    strTime = strTime.Substring(0, 2) & ":" & strTime.Substring(2, 2) & ":" & strTime.Substring(4, 2)
    ' The offset is turned into minutes, so "+0530" gives 5*60+30 = 330.
    Dim intOffset As Integer = CInt(strTimeZone.Substring(1, 2)) * 60 + CInt(strTimeZone.Substring(3, 2)) ' convert timezone offset in minutes
    Dim dtmDate As Date = Date.ParseExact(strDate & " " & strTime, "dd.MM.yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    Dim strPrefix As String = strTimeZone.Substring(0, 1)
    ' A sign other than "+" or "-" leaves the time unshifted.
    Select Case strPrefix
      Case "+"
        dtmDate = dtmDate.AddMinutes(intOffset * -1)
      Case "-"
        dtmDate = dtmDate.AddMinutes(intOffset)
    End Select
    Return dtmDate
  End Function

  Private Function GetUNIX_DateTime(ByVal FromDateTime As DateTime) As Integer
    ' Seconds since 1970-01-01, taken by subtracting the date literal. Math.Abs returns the
    ' distance for dates before 1970 as a positive number, and the Double is rounded on conversion
    ' to Integer.
    Dim intUnixDateTime As Integer = Math.Abs(FromDateTime.Subtract(#1/1/1970#).TotalSeconds)
    Return intUnixDateTime
  End Function

  ''' <summary>
  ''' Returns False for a missing DataSet or Tables collection; when withRows is set, the row count
  ''' of the first table also decides the result.
  ''' </summary>
  Public Function dsCheck(ByVal ds As DataSet, Optional ByVal withRows As Boolean = False) As Boolean
    If IsNothing(ds) Then
      Return False
    ElseIf IsNothing(ds.Tables) Then
      Return False
    ElseIf withRows AndAlso ds.Tables(0).Rows.Count = 0 Then
      Return False
    Else
      Return True
    End If
  End Function

End Module
