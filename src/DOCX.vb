Imports System
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.IO.Packaging

''' <summary>
''' Pulls plain text out of a .docx package so content filters can search Word documents.
''' </summary>
Module DOCX


    Private Const ContentTypeNamespace As String = "http://schemas.openxmlformats.org/package/2006/content-types"
    Private Const WordprocessingMlNamespace As String = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
    Private Const BodyXPath As String = "/w:document/w:body"

    Sub Test()
        Dim file = "C:\Documents and Settings\jalvetia1\Desktop\Test.docx"

        Dim text = ""
        text = ReturnTextFromDocX(file)

        text = RemoveBlankLines(text)
    End Sub

    ''' <summary>
    ''' Removes empty lines of text; an empty line consists
    ''' of anything that equals "\r\n" or only consists of whitespace.
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function RemoveBlankLines(str) As String


        Dim lineArray() As String = str.split(vbCrLf)
        Dim sLine As String = ""


        str = ""
        ' If the loop throws, the lines gathered so far are returned.
        Try
            For i As Integer = 0 To lineArray.Length - 1
                sLine = lineArray(i).Trim
                If sLine.Length > 0 Then
                    ' Kept lines are trimmed and each is prefixed with CRLF, so "a\r\n\r\n  b"
                    ' becomes "\r\na\r\nb". Empty or all-blank input returns "".
                    str += vbCrLf + sLine
                End If
            Next
        Catch
        End Try
        RemoveBlankLines = str
    End Function


    ''' <summary>
    ''' Takes a path and returns all text in a .docx file.
    ''' </summary>
    ''' <param name="filePath">Path to file</param>
    ''' <returns>Text in file (no formatting)</returns>
    ''' <remarks></remarks>
    Friend Function ReturnTextFromDocX(ByVal filePath As String) As String
        Dim str As New StringBuilder

        Dim docXmlDoc As New XmlDocument
        ' With no resolver, external DTDs and entities are not fetched while the part loads.
        docXmlDoc.XmlResolver = Nothing

        Dim partStream As IO.Stream = Nothing


        ' The package is opened read-only and closed at End Using. If the package has no
        ' /word/document.xml part, GetPart throws to the caller.
        Using container As Package = Package.Open(filePath, IO.FileMode.Open, IO.FileAccess.Read)

            ' Get the main document part (document.xml).
            Dim docPart As PackagePart = container.GetPart(New Uri("/word/document.xml", UriKind.Relative))

            Try
                ' Store the part as a stream.
                partStream = docPart.GetStream()
                ' The XML load must start at the beginning of the part.
                partStream.Seek(0, SeekOrigin.Begin)

                ' Read the stream into the XmlDocument.
                docXmlDoc.Load(partStream)
            Catch
                ' A part that cannot be read or parsed gives an empty string, not an
                ' exception.
                Return str.ToString
            End Try

            ' Create an XmlNamespaceManager for resolving namespaces.
            Dim nsmgr As New XmlNamespaceManager(docXmlDoc.NameTable)
            ' The "w" prefix must match the one used in BodyXPath.
            nsmgr.AddNamespace("w", WordprocessingMlNamespace)

            ' Select the body node.
            Dim bodyNode As XmlNode = docXmlDoc.DocumentElement.SelectSingleNode(BodyXPath, nsmgr)

            ' Without a body, this fixed message becomes the text that content filters see.
            If bodyNode Is Nothing Then
                ' The body element does not exist.
                str.Append("No Text In Document found")
            Else
                ' Retrieve the text of the body.
                str.Append(ReadNode(bodyNode))
            End If

            ' Close the active stream.
            Try
                ' The part stream is closed before the package is disposed.
                partStream.Close()
            Catch
            End Try
        End Using
        Return str.ToString
    End Function


    ''' <summary>
    ''' Loops through a node and all of its children to search for text.
    ''' </summary>
    ''' <param name="node">Node to search</param>
    ''' <returns>All text read from node</returns>
    ''' <remarks></remarks>
    Private Function ReadNode(ByVal node As XmlNode) As String
        ' Only elements carry text here. Text, comment and other nodes add nothing.
        If node.NodeType <> XmlNodeType.Element Then
            Return String.Empty
        End If

        Dim str As New StringBuilder

        Dim child As XmlNode

        For Each child In node.ChildNodes
            If child.NodeType <> XmlNodeType.Element Then
                ' Move to the next node.
                Continue For
            End If

            Select Case child.LocalName
                Case "t"
                    ' Preserve spaces on wt tags.
                    str.Append(child.InnerText.TrimEnd())

                    ' Trailing whitespace is always trimmed. One space is added back only for
                    ' xml:space="preserve", so "Hello   " becomes "Hello ".
                    Dim space As String = CType(child, XmlElement).GetAttribute("xml:space")
                    If Not String.IsNullOrEmpty(space) AndAlso space = "preserve" Then
                        str.Append(" "c)
                    End If

                ' Both carriage returns and breaks become a newline.
                Case "cr", "br"
                    ' Page break.
                    str.Append(Environment.NewLine)
                Case "tab"
                    ' Tab.
                    str.Append(vbTab)

                ' Each paragraph ends with two newlines. RemoveBlankLines later drops the
                ' empty line between them.
                Case "p"
                    str.Append(ReadNode(child))
                    str.Append(Environment.NewLine)
                    str.Append(Environment.NewLine)

                ' Runs, tables and other containers are searched recursively, so nested text
                ' is kept.
                Case Else
                    ' Recurse into child node.
                    str.Append(ReadNode(child))
            End Select
        Next

        Return str.ToString()
    End Function

End Module
