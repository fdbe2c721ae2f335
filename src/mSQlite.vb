Imports Mono.Data.Sqlite
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Threading

Public Module mSQlite

  ''' <summary>
  ''' Writes the resource matching the process bitness as a gzip file, then unpacks it to
  ''' sqlite3.dll, since DeCompressFile drops the ".zip" extension, and deletes the archive.
  ''' </summary>
  Public Sub dbExtractDLL()
    Dim strDLL As String = Path.Combine(My.Application.Info.DirectoryPath, "sqlite3.dll.zip")
    If Environment.Is64BitProcess Then
      My.Computer.FileSystem.WriteAllBytes(strDLL, My.Resources.sqlite3_dll_x64, False)
    Else
      My.Computer.FileSystem.WriteAllBytes(strDLL, My.Resources.sqlite3_dll_x86, False)
    End If
    DeCompressFile(strDLL, True)
  End Sub

  ' create a SQLite database
  Public Sub dbCreateDatabase(ByVal strFile As String)
    ' Opening a connection to a missing file creates an empty database file, and closing it leaves
    ' the file in place.
    If Not IO.File.Exists(strFile) Then
      Dim Cnn As New SqliteConnection
      Cnn.ConnectionString = String.Format("Data Source={0};", strFile)
      Cnn.Open()
      Cnn.Close()
    End If
  End Sub

  ' connect to SQLite database
  Public Function dbConnect(ByVal strFile As String) As SqliteConnection
    ' Does not create files; callers get Nothing and must call dbCreateDatabase first.
    If Not File.Exists(strFile) Then Return Nothing
    Dim cnn As New SqliteConnection
    cnn.ConnectionString = String.Format("Data Source={0};", strFile)
    cnn.Open()
    Return cnn
  End Function

  ' close a active connection
  Public Sub dbClose(ByVal cnn As SqliteConnection)
    cnn.Close()
    cnn.Dispose()
  End Sub

  ' create SQLite table
  Public Sub dbCreateTable(ByVal cnn As SqliteConnection, ByVal strTable As String, ByVal loFields As List(Of cSQlite_Fields))
    ' Does nothing when the connection is not open.
    If cnn.State = ConnectionState.Open Then
      Dim Command As SqliteCommand = cnn.CreateCommand
      Dim strFields As String = ""
      For Each oFields As cSQlite_Fields In loFields
        ' Each column becomes "name type infos", trimmed so an empty Infos leaves no trailing
        ' space, e.g. "id Integer PRIMARY KEY AUTOINCREMENT, xml_channelid TEXT". The last ", " is
        ' cut off afterwards.
        strFields &= String.Format("{0} {1} {2}", oFields.Fieldname, oFields.Fieldtype, oFields.Infos).Trim & ", "
      Next
      strFields = strFields.Substring(0, strFields.Length - 2)
      Command.CommandText = String.Format("CREATE TABLE {0}({1});", strTable, strFields)
      Command.ExecuteNonQuery()
      Command.Dispose()
    End If
  End Sub

  Public Enum eSQLite_Type
    INSERT = 0
    UPDATE = 1
    DELETE = 2
  End Enum

  ' manipulate table data
  Public Sub dbCreateData(ByVal cnn As SqliteConnection, ByVal Typ As eSQLite_Type, ByVal strTable As String, ByVal loFields As List(Of String), ByVal loValues As List(Of String), Optional ByVal strWHERE As String = "")
    Dim strSQL As String = ""
    If strWHERE <> "" Then
      ' "WHERE " is added unless the clause already starts with it, in any letter case.
      If Not strWHERE.ToLower.StartsWith("where ") Then strWHERE = "WHERE " & strWHERE
    End If
    ' replace all incriminating characters
    If Not IsNothing(loValues) Then
      For i As Integer = 0 To loValues.Count - 1
        loValues(i) = dbReplaceChars(loValues(i))
      Next
    End If
    Select Case Typ
      Case eSQLite_Type.INSERT
        ' Every value is quoted as text. For example, fields {a, b} and values {x, y} give INSERT
        ' INTO t (a, b) VALUES ('x', 'y');
        strSQL = String.Format("INSERT INTO {0} ({1}) VALUES ({2});", strTable, String.Join(", ", loFields.ToArray), "'" & String.Join("', '", loValues.ToArray()) & "'")
      Case eSQLite_Type.UPDATE
        Dim strUpdates As String = ""
        For i As Integer = 0 To loFields.Count - 1
          strUpdates &= String.Format("{0} = '{1}', ", loFields(i), loValues(i))
        Next
        strUpdates = strUpdates.Substring(0, strUpdates.Length - 2)
        strSQL = String.Format("UPDATE {0} SET {1} {2};", strTable, strUpdates, strWHERE)
        ' Pipes in values were already turned into line breaks, so only pipes from field names or
        ' the WHERE clause become single quotes here.
        strSQL = strSQL.Replace("|", "'")
      Case eSQLite_Type.DELETE
        strSQL = String.Format("DELETE FROM {0} {1};", strTable, strWHERE)
    End Select
    ' The statement is built in every case but runs only on an open connection.
    If cnn.State = ConnectionState.Open Then
      Dim Command As SqliteCommand = cnn.CreateCommand
      Command.CommandText = strSQL
      Command.ExecuteNonQuery()
      Command.Dispose()
    End If
  End Sub

  ' replace incriminating characters
  Public Function dbReplaceChars(ByVal strString As String, Optional ByVal ReplaceNewLine As Boolean = False) As String
    ' Quotes are doubled for SQL literals. Pipes become CRLF before the optional flattening, so
    ' with the flag set both end up as spaces.
    strString = strString.Replace("'", "''")
    strString = strString.Replace("|", vbCrLf)
    If ReplaceNewLine Then strString = strString.Replace(vbCrLf, " ")
    Return strString
  End Function

  ' create a DataSet
  Public Function dbDataset(ByVal cnn As SqliteConnection, ByVal strSQL As String) As DataSet
    ' A closed connection yields an empty DataSet with no tables.
    Dim dsData As New DataSet()
    If cnn.State = ConnectionState.Open Then
      Dim da As SqliteDataAdapter = New SqliteDataAdapter(strSQL, cnn)
      da.Fill(dsData)
      da.Dispose()
    End If
    Return dsData
  End Function

  Public Sub dbVacuum(ByVal strFile As String)
    Using cnn As New SqliteConnection
      cnn.ConnectionString = String.Format("Data Source={0};", strFile)
      cnn.Open()
      Dim Command As SqliteCommand = cnn.CreateCommand
      Command.CommandText = "VACUUM"
      Command.ExecuteNonQuery()
      Command.Dispose()
      ' Polls until the connection leaves the Executing state before closing.
      While cnn.State = ConnectionState.Executing
        Thread.Sleep(1)
      End While
      cnn.Close()
    End Using
  End Sub

  Public Function SQLite_AddFields(ByVal Fieldname As String, ByVal Fieldtype As String, Optional ByVal Infos As String = "") As cSQlite_Fields
    Dim oFields As New cSQlite_Fields
    oFields.Fieldname = Fieldname
    oFields.Fieldtype = Fieldtype
    oFields.Infos = Infos
    Return oFields
  End Function

  Public Function CompressFile(ByVal strSource As String) As String
    Dim strTarget As String = strSource & ".zip"
    Dim sourceFile As FileStream = File.OpenRead(strSource)
    Dim destinationFile As FileStream = File.Create(strTarget)
    ' The whole source is read into one buffer and written as a GZip stream, not a zip archive.
    ' Disposing the GZipStream also closes destinationFile.
    Dim buffer As Byte() = New Byte(CInt(sourceFile.Length) - 1) {}
    sourceFile.Read(buffer, 0, buffer.Length)
    Using output As GZipStream = New GZipStream(destinationFile, CompressionMode.Compress)
      output.Write(buffer, 0, buffer.Length)
    End Using
    sourceFile.Close()
    destinationFile.Close()
    Return strTarget
  End Function

  Public Function DeCompressFile(ByVal strSource As String, ByVal bolDeleteZIP As Boolean) As String
    ' The target is the source path with its last extension removed, e.g. sqlite3.dll.zip becomes
    ' sqlite3.dll.
    Dim strTarget As String = Path.Combine(Path.GetDirectoryName(strSource), Path.GetFileNameWithoutExtension(strSource))
    Dim sourceFile As FileStream = File.OpenRead(strSource)
    Dim destinationFile As FileStream = File.Create(strTarget)
    Using input As GZipStream = New GZipStream(sourceFile, CompressionMode.Decompress)
      input.CopyTo(destinationFile)
    End Using
    sourceFile.Close()
    destinationFile.Close()
    If bolDeleteZIP Then File.Delete(strSource)
    Return strTarget
  End Function

End Module

Public Class cSQlite_Fields

  ''' <summary>
  ''' Defaults to empty strings, so a column without Infos adds nothing after the Trim in
  ''' dbCreateTable.
  ''' </summary>
  Public Sub New()
    Fieldname = ""
    Fieldtype = ""
    Infos = ""
  End Sub

  Public Property Fieldname As String
  Public Property Fieldtype As String
  Public Property Infos As String

End Class
