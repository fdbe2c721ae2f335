' Plain settings container holding three string lists plus numeric, text and flag options. Every
' property is public read/write and the class has a default constructor, which is the shape
' XmlSerializer (imported here) can read and write.
Imports System.Xml.Serialization


Public Class Settings
    ''' <summary>
    ''' The lists are created on construction, so they are not Nothing before they are filled.
    ''' </summary>
    Public Property CharToFindEpisode As New List(Of String)
    Public Property RemoveTags As New List(Of String)
    Public Property Replace_Strings As New List(Of String)

    Public Property ClearCache_Days As Integer
    Public Property Match_Factor_Percent As Integer
    Public Property New_Title As String
    Public Property New_Sub_Title As String
    Public Property New_Desc As String
    Public Property TVDB_Alternate_Search As Boolean
    Public Property TVDB_Language As String
    Public Property TVDB_Timeout As Integer
    Public Property TVDB_OverwritePlot As Boolean
    Public Property TVDB_Overwrite_Serie_and_Episode As Boolean
    Public Property MP2_TVDB_Cache As String
End Class
