Imports System.IO
Imports System.Security.Principal

Module mLogging

  ''' <summary>
  ''' Logs go to a "Log" folder beside the executable.
  ''' </summary>
  Private strLogDir As String = Path.Combine(My.Application.Info.DirectoryPath, "Log")

  ''' <summary>
  ''' The placeholder takes the log type name, giving for example Product.Error.log.
  ''' </summary>
  Private strLogFile As String = My.Application.Info.ProductName & ".{0}.log"
  ''' <summary>
  ''' Module-wide flag that lets rotation happen only once per process, on the first write.
  ''' </summary>
  Public bolReName As Boolean = True

  ''' <summary>
  ''' Signature fits an AppDomain UnhandledException handler; ExceptionObject is cast to Exception.
  ''' </summary>
  Public Sub Fehlerbehandlung(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
    Fehlerbehandlung_Msg(CType(e.ExceptionObject, Exception))
  End Sub

  Public Sub Fehlerbehandlung_ex(ByVal ex As Exception)
    Fehlerbehandlung_Msg(ex)
  End Sub

  Private Sub Fehlerbehandlung_Msg(ByVal ex As Exception)
    ' Frame 0 is captured with file information, and GetFileLineNumber gives 0 when no symbol file
    ' is available.
    Dim st As New StackTrace(ex, True)
    Dim sf As StackFrame = st.GetFrame(0)
    Dim wpWindowsPrincipal As WindowsPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent())
    ' Keeps the part after the domain backslash; with no backslash IndexOf is -1 and the whole
    ' name remains.
    Dim strUserName As String = wpWindowsPrincipal.Identity.Name.Substring(wpWindowsPrincipal.Identity.Name.IndexOf("\"c) + 1)
    Dim strExceptionText As String = Now.ToLongDateString() & ", " & Now.ToLongTimeString() & vbCrLf &
                                     "Source:     " & ex.Source & vbCrLf &
                                     "TargetSite: " & ex.TargetSite.ToString() & vbCrLf &
                                     "Message:    " & ex.Message & vbCrLf &
                                     "StackTrace: " & vbCrLf & ex.StackTrace.Replace("C:\Users\developer\Dropbox\Dokumente\Programmierung\VB 2015\Episodes2TVGuide\", "") & vbCrLf &
                                     "ErrorLine:  " & sf.GetFileLineNumber().ToString() & vbCrLf &
                                     StrDup(80, "-") & vbCrLf & vbCrLf
    ' CreateDirectory does nothing if the folder exists.
    Directory.CreateDirectory(strLogDir)
    ' Rotation runs before the append, so the first error of a run starts a fresh file.
    ReNameLog(eLogType.Error)
    My.Computer.FileSystem.WriteAllText(GetLogFile(eLogType.Error), strExceptionText, True)
  End Sub

  Public Sub Protokoll(ByVal strText As String)

  End Sub

  Private Sub ReNameLog(ByVal Type As eLogType)
    If bolReName Then
      Dim strLog As String = GetLogFile(Type)
      Dim strLogBase As String = Path.Combine(strLogDir, My.Application.Info.ProductName & "." & Type.ToString & ".{0}.log")
      ' Keeps up to four older logs: .4 is deleted, then 3 moves to 4, 2 to 3 and 1 to 2, counting
      ' down so each target name is free before its move.
      If File.Exists(String.Format(strLogBase, 4)) Then File.Delete(String.Format(strLogBase, 4))
      For i As Integer = 3 To 1 Step -1
        If File.Exists(String.Format(strLogBase, i)) Then File.Move(String.Format(strLogBase, i), String.Format(strLogBase, i + 1))
      Next
      If File.Exists(strLog) Then File.Move(strLog, String.Format(strLogBase, 1))
      bolReName = False
    End If
  End Sub

  Private Function GetLogFile(ByVal Type As eLogType) As String
    Return Path.Combine(strLogDir, String.Format(strLogFile, Type.ToString))
  End Function

  Public Enum eLogType
    [Error] = 0
    Info = 1
  End Enum

End Module
