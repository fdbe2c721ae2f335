' Provides XPath helpers that read, write and remove nodes under a given XmlNode, and a loader
' that turns an XML string into a DataSet. Each helper resolves the xpath relative to nd and
' treats a missing node as an empty result or a no-op. Xml2Ds first patches the text, then writes
' it to a temp file with an encoding chosen from the text. It then reads that file into the
' DataSet and deletes the file.
Imports System.IO
Imports System.Text
Imports System.Xml

Module mXML

    ''' <summary>
    ''' The xpath must select a direct child of nd, because RemoveChild throws for any other node.
    ''' </summary>
    Public Sub RemoveNode(nd As XmlNode, xpath As String)
        If IsNothing(nd.SelectSingleNode(xpath)) = False Then
            nd.SelectSingleNode(xpath).RemoveAll()
            nd.RemoveChild(nd.SelectSingleNode(xpath))
        End If
    End Sub

    ''' <summary>
    ''' Returns the combined text of the first match, or an empty string when nothing matches.
    ''' </summary>
    Public Function GetInnerText(nd As XmlNode, xpath As String) As String
        If IsNothing(nd.SelectSingleNode(xpath)) = False Then
            Return nd.SelectSingleNode(xpath).InnerText
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Attribute names are compared case-insensitively and the first match wins; "" is returned
    ''' both for a missing node and for a missing attribute.
    ''' </summary>
    Public Function GetAttribute(nd As XmlNode, xpath As String, strAttributeName As String) As String
        Dim strValue As String = ""
        If IsNothing(nd.SelectSingleNode(xpath)) = False Then
            For Each attr As XmlAttribute In nd.SelectSingleNode(xpath).Attributes
                If attr.Name.ToLower = strAttributeName.ToLower Then
                    strValue = attr.Value
                    Exit For
                End If
            Next
        End If
        Return strValue
    End Function

    ''' <summary>
    ''' A missing node is created with xpath as its element name, so only a plain child name works
    ''' here. A given attribute replaces all existing attributes of the node.
    ''' </summary>
    Public Sub SetInnerText(nd As XmlNode, xpath As String, strInnerText As String, Optional attribute As CAttribute = Nothing)
        If IsNothing(nd.SelectSingleNode(xpath)) = True Then
            nd.AppendChild(nd.OwnerDocument.CreateElement(xpath))
        End If

        If IsNothing(nd.SelectSingleNode(xpath)) = False Then
            nd.SelectSingleNode(xpath).InnerText = strInnerText
            If Not IsNothing(attribute) Then
                nd.SelectSingleNode(xpath).Attributes.RemoveAll()
                Dim attr As XmlAttribute = nd.OwnerDocument.CreateAttribute(attribute.AttributeName)
                attr.Value = attribute.AttributeValue
                nd.SelectSingleNode(xpath).Attributes.Append(attr)
            End If
        End If
    End Sub

    Public Function Xml2Ds(strXml As String) As DataSet
        Dim dsReturn As DataSet


        If strXml = "" Then Return Nothing

        Dim strTempFile As String = Path.GetTempFileName

        ' Several episodedetails elements would form multiple roots. Inserting multiepisode before
        ' the first one and closing it at the end puts them all under one element.
        If CountWords(strXml, "<episodedetails>") > 1 Then
            strXml = strXml.Substring(0, strXml.IndexOf("<episodedetails>", StringComparison.Ordinal)) & "<multiepisode>" & vbCrLf & strXml.Substring(strXml.IndexOf("<episodedetails>", StringComparison.Ordinal)) & "</multiepisode>"
        End If

        ' Only ampersands with a space on each side are escaped.
        strXml = strXml.Replace(" & ", " &amp; ")
        strXml = RemoveInvalidXmlChars(strXml)

        ' The encoding is chosen by searching the whole text for the label, so the written bytes
        ' can match a declared encoding.
        If strXml.Contains("UTF-16") = True Then
            My.Computer.FileSystem.WriteAllText(strTempFile, strXml, False, Encoding.Unicode)
        ElseIf strXml.Contains("UTF-8") = True Then
            My.Computer.FileSystem.WriteAllText(strTempFile, strXml, False, Encoding.UTF8)
        Else
            My.Computer.FileSystem.WriteAllText(strTempFile, strXml, False)
        End If

        dsReturn = New DataSet("DataSet")
        Try
            Dim settings As New XmlReaderSettings()
            ' DTDs are ignored and no resolver is set, so external entities are not fetched.
            settings.DtdProcessing = DtdProcessing.Ignore
            settings.XmlResolver = Nothing
            Using reader As XmlReader = XmlReader.Create(strTempFile, settings)
                dsReturn.ReadXml(reader, XmlReadMode.Auto)
            End Using
        Catch ex As Exception
            ' On failure the error is passed to Fehlerbehandlung_ex and Nothing is returned.
            dsReturn = Nothing
            Fehlerbehandlung_ex(ex)
        End Try

        File.Delete(strTempFile)

        Return dsReturn
    End Function

    Private Function CountWords(strText As String, strWord As String) As Integer
        ' strWord is used as a regex pattern, not literal text.
        Dim rgx As New System.Text.RegularExpressions.Regex(strWord)
        Return rgx.Matches(strText).Count
    End Function

    Private Function RemoveInvalidXmlChars(text As String) As String
        ' Characters are tested one at a time, so surrogate halves fail IsXmlChar and characters
        ' outside the Basic Multilingual Plane are dropped as well.
        Dim validXmlChars = text.Where(Function(ch) XmlConvert.IsXmlChar(ch)).ToArray()
        Return New String(validXmlChars)
    End Function

End Module
