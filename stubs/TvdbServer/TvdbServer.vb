''' <summary>
''' Stands in for the TV database web service for this project's runs and tests. It listens on
''' 127.0.0.1 at the port given on its command line and answers the series search and the zipped
''' full series record from the records in its data folder (data\&lt;id&gt;\&lt;lang&gt;.xml beside it).
''' Requests may come in proxy form ("GET http://host/api/... HTTP/1.1") or with a plain path.
''' </summary>
Module TvdbServer
    Private ReadOnly DataFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")

    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & args(0))
        Do
            Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim requestLine As String = reader.ReadLine()
                Do While reader.ReadLine() <> ""
                Loop
                Console.WriteLine(requestLine)
                Dim body As Byte() = Nothing
                If requestLine <> "" Then body = Answer(New Uri(New Uri("http://localhost"), requestLine.Split(" "c)(1)))
                Dim status As String = If(body Is Nothing, "404 Not Found", "200 OK")
                If body Is Nothing Then body = Encoding.ASCII.GetBytes("Not Found")
                Dim header As Byte() = Encoding.ASCII.GetBytes($"HTTP/1.1 {status}{vbCrLf}Content-Length: {body.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}")
                stream.Write(header, 0, header.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' The answer's body, or Nothing for 404.
    ''' </summary>
    Private Function Answer(url As Uri) As Byte()
        If url.AbsolutePath.EndsWith("/api/GetSeries.php") Then
            Dim query As New Dictionary(Of String, String)
            For Each pair As String In url.Query.TrimStart("?"c).Split("&"c)
                Dim parts As String() = pair.Split("="c)
                If parts.Length = 2 Then query(parts(0)) = Uri.UnescapeDataString(parts(1).Replace("+", " "))
            Next
            Return Encoding.UTF8.GetBytes(Search(query("seriesname"), query("language")).ToString())
        End If
        Dim m As Match = Regex.Match(url.AbsolutePath, "/series/(\d+)/all/(\w+)\.zip$")
        If Not m.Success Then Return Nothing
        Dim record As String = Path.Combine(DataFolder, m.Groups(1).Value, m.Groups(2).Value & ".xml")
        If Not File.Exists(record) Then Return Nothing
        Using zipped As New MemoryStream()
            Using archive As New ZipArchive(zipped, ZipArchiveMode.Create, True)
                Using entry As Stream = archive.CreateEntry(Path.GetFileName(record)).Open()
                    Dim bytes As Byte() = File.ReadAllBytes(record)
                    entry.Write(bytes, 0, bytes.Length)
                End Using
            End Using
            Return zipped.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' One Series for each series whose name or an alias shares a word with the name searched,
    ''' ignoring case, read from its record in the language asked for, else from its English one.
    ''' </summary>
    Private Function Search(name As String, language As String) As XElement
        Dim words As String() = Regex.Split(name.ToLower(), "\W+")
        Dim data As New XElement("Data")
        For Each folder As String In Directory.GetDirectories(DataFolder).OrderBy(Function(f) f)
            Dim record As String = Path.Combine(folder, language & ".xml")
            If Not File.Exists(record) Then record = Path.Combine(folder, "en.xml")
            If Not File.Exists(record) Then Continue For
            Dim series As XElement = XElement.Load(record).Element("Series")
            Dim names As String = series.Element("SeriesName").Value & "|" & series.Element("AliasNames")?.Value
            If Not Regex.Split(names.ToLower(), "\W+").Any(Function(w) w <> "" AndAlso words.Contains(w)) Then Continue For
            Dim found As New XElement("Series", New XElement("seriesid", series.Element("id").Value), series.Element("SeriesName"))
            If series.Element("AliasNames")?.Value <> "" Then found.Add(series.Element("AliasNames"))
            data.Add(found)
        Next
        Return data
    End Function
End Module
