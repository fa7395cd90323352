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
        Dim Sc As ADODB.Stream = Nothing
        Dim bp As CDO.IBodyPart = msg
        Dim rc As System.IO.MemoryStream = Nothing

        bp.ContentMediaType = "multipart/related"

        Dim Hp As CDO.IBodyPart = bp.AddBodyPart(-1)

        Hp.ContentMediaType = "text/html"
        Hp.ContentTransferEncoding = "quoted-printable"
        Sc = Hp.GetDecodedContentStream()

        Sc.WriteText(html, ADODB.StreamWriteEnum.adWriteChar)
        Sc.Flush()
        Sc.Close()

        Sc = bp.GetStream()

        convertWebControlToMHTString = Sc.ReadText(Sc.Size())
        Sc.Close()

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
        Dim sc_old As ADODB.Stream = Nothing

        Try
            msg.MimeFormatted = True
            msg.CreateMHTMLBody(url, CDO.CdoMHTMLFlags.cdoSuggestDefault, "", "")
            sc_old = msg.GetStream()
            sc_old.Charset = encodingName
            convertWebPageToMHTString = sc_old.ReadText(sc_old.Size())

        Finally
            If Not sc_old Is Nothing Then sc_old.Close()
        End Try

    End Function
End Class
