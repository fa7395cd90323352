Imports System
Imports System.Text
Imports System.IO

''' <summary>
''' Tools to convert web page to/from MHT string.
''' </summary>
Class Mht

    ''' <summary>
    ''' Convert a web control (by it’s html content) to MHT string.
    ''' </summary>
    Public Shared Function convertWebControlToMHTString(ByVal html As String) As String

        Dim msg As New CDO.MessageClass()
        Dim stream As ADODB.Stream = Nothing
        Dim bodyPart As CDO.IBodyPart = msg

        bodyPart.ContentMediaType = "multipart/related"

        Dim htmlPart As CDO.IBodyPart = bodyPart.AddBodyPart(-1)

        htmlPart.ContentMediaType = "text/html"
        htmlPart.ContentTransferEncoding = "quoted-printable"
        stream = htmlPart.GetDecodedContentStream()

        stream.WriteText(html, ADODB.StreamWriteEnum.adWriteChar)
        stream.Flush()
        stream.Close()

        stream = bodyPart.GetStream()

        convertWebControlToMHTString = stream.ReadText(stream.Size())
        stream.Close()

    End Function

    ''' <summary>
    ''' Convert a web control (by it’s html content) to MHT string.
    ''' </summary>
    ''' <remarks>Resources on disk are required using this method.</remarks>
    Public Shared Function convertWebControlToMHTString(ByVal html As String, ByVal path As String, ByVal encodingName As String) As String
        'Create a temporary file on disk.
        Dim filePath As String = System.IO.Path.Combine(path, Guid.NewGuid().ToString() + ".html")
        File.WriteAllText(filePath, html, Text.Encoding.GetEncoding(encodingName))
        Dim resultMht As String
        Try
            resultMht = convertWebPageToMHTString("file://" + filePath, encodingName)
        Finally
            File.Delete(filePath)
        End Try

        Return resultMht

    End Function

    ''' <summary>
    ''' Convert a web page (by it’s url) to MHT string.
    ''' </summary>
    Public Shared Function convertWebPageToMHTString(ByVal url As String, ByVal encodingName As String) As String

        Dim msg As New CDO.MessageClass()
        Dim stream As ADODB.Stream = Nothing

        Try
            msg.MimeFormatted = True
            msg.CreateMHTMLBody(url, CDO.CdoMHTMLFlags.cdoSuggestDefault, "", "")
            stream = msg.GetStream()
            stream.Charset = encodingName
            convertWebPageToMHTString = stream.ReadText(stream.Size())

        Finally
            If Not stream Is Nothing Then stream.Close()
        End Try

    End Function
End Class
