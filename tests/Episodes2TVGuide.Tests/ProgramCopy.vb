''' <summary>
''' A copy of the built program in a folder of its own, since it writes its files beside itself.
''' </summary>
Public Class ProgramCopy
    Public Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ' A day past 12, so that a guide date read month-first does not pass unseen.
    Public Shared ReadOnly Future As New Date(2030, 1, 15, 20, 0, 0)
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "e2t-" & Guid.NewGuid().ToString("N"))

    Private ReadOnly Proxy As String

    Public Sub New(proxy As String)
        Me.Proxy = proxy
        Directory.CreateDirectory(Dir)
        For Each name As String In {"Episodes2TVGuide.exe", "Episodes2TVGuide.exe.config", "Mono.Data.Sqlite.dll", "xmltv.dtd"}
            File.Copy(Path.Combine(Bin, name), Path.Combine(Dir, name))
        Next
    End Sub

    ''' <summary>
    ''' Runs the program with http_proxy pointing at the stand-in and returns what it printed.
    ''' </summary>
    Public Function Run(ParamArray args As String()) As String
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(Dir, "Episodes2TVGuide.exe") & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Dir}
        start.EnvironmentVariables("http_proxy") = Proxy
        Using p As Process = Process.Start(start)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Writes a guide of one channel with the programmes' inner XML, a day apart from firstStart on.
    ''' </summary>
    Public Shared Function WriteGuide(file As String, firstStart As Date, ParamArray programmes As String()) As String
        Dim xml As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<!DOCTYPE tv SYSTEM ""xmltv.dtd"">" & vbLf &
                            "<tv><channel id=""c""><display-name>C</display-name></channel>"
        For i As Integer = 0 To programmes.Length - 1
            Dim start As Date = firstStart.AddDays(i)
            xml &= $"<programme start=""{start:yyyyMMddHHmmss} +0000"" stop=""{start.AddHours(1):yyyyMMddHHmmss} +0000"" channel=""c"">{programmes(i)}</programme>"
        Next
        IO.File.WriteAllText(file, xml & "</tv>")
        Return file
    End Function

    Public Function WriteGuide(ParamArray programmes As String()) As String
        Return WriteGuide(Path.Combine(Dir, "guide.xml"), Future, programmes)
    End Function

    Public Shared Function Programmes(file As String) As List(Of XElement)
        Using reader As XmlReader = XmlReader.Create(file, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
            Return XDocument.Load(reader).Root.Elements("programme").ToList()
        End Using
    End Function
End Class

''' <summary>
''' The stand-in TV database, started once for the tests of a class; it prints each request line.
''' </summary>
Public Class StandIn
    Implements IDisposable
    Public ReadOnly Proxy As String
    Private ReadOnly Server As Process
    Private ReadOnly Lines As New List(Of String)

    Public Sub New()
        Dim port As Integer = FreePort()
        Proxy = "http://127.0.0.1:" & port
        Server = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(ProgramCopy.Bin, "TvdbServer.exe") & """ " & port) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler Server.OutputDataReceived, Sub(sender, e)
                                                   SyncLock Lines
                                                       Lines.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        Server.BeginOutputReadLine()
        Do Until Requests(0).Count > 0
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' The lines printed since the first skipped ones.
    ''' </summary>
    Public Function Requests(skip As Integer) As List(Of String)
        SyncLock Lines
            Return Lines.Skip(skip).ToList()
        End SyncLock
    End Function

    Public Shared Function FreePort() As Integer
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
    End Sub
End Class

''' <summary>
''' Serves the files of a folder on loopback; a missing file answers 404.
''' </summary>
Public Class FileServer
    Implements IDisposable
    Public ReadOnly Url As String = "http://127.0.0.1:" & StandIn.FreePort() & "/"
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "e2t-" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly Listener As New HttpListener

    Public Sub New()
        Listener.Prefixes.Add(Url)
        Listener.Start()
        Task.Run(Sub()
                     Do While Listener.IsListening
                         Dim context As HttpListenerContext = Listener.GetContext()
                         Dim file As String = Path.Combine(Folder, context.Request.Url.AbsolutePath.TrimStart("/"c))
                         If IO.File.Exists(file) Then
                             Dim bytes As Byte() = IO.File.ReadAllBytes(file)
                             context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                         Else
                             context.Response.StatusCode = 404
                         End If
                         context.Response.Close()
                     Loop
                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class
