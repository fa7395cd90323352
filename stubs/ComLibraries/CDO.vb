' Stand-in for the COM library CDO (there is no COM here): the members that PrinoRen.Web's Mht calls.
' MimeKit does the MIME work.
Imports MimeKit

Namespace CDO

    Public Enum CdoMHTMLFlags
        cdoSuggestDefault = 0
    End Enum

    Public Interface IBodyPart
        Property ContentMediaType As String
        Property ContentTransferEncoding As String
        Function AddBodyPart(Optional ByVal Index As Integer = -1) As IBodyPart
        Function GetDecodedContentStream() As ADODB.Stream
        Function GetStream() As ADODB.Stream
    End Interface

    ''' <summary>
    ''' A body part: its content, or the parts of a multipart.
    ''' </summary>
    Public Class BodyPart
        Implements IBodyPart

        Friend ReadOnly Parts As New List(Of BodyPart)
        Friend Content As Byte() = {}

        Public Property ContentMediaType As String = "text/plain" Implements IBodyPart.ContentMediaType
        Public Property ContentTransferEncoding As String = "7bit" Implements IBodyPart.ContentTransferEncoding

        ''' <summary>Adds a part at the end (Index -1).</summary>
        Public Function AddBodyPart(Optional ByVal Index As Integer = -1) As IBodyPart Implements IBodyPart.AddBodyPart
            Dim part As New BodyPart()
            Parts.Add(part)
            Return part
        End Function

        ''' <summary>What is written to it in UTF-8 becomes the part's content when flushed.</summary>
        Public Function GetDecodedContentStream() As ADODB.Stream Implements IBodyPart.GetDecodedContentStream
            Return New ADODB.Stream(New Byte() {}, "utf-8", Sub(bytes) Content = bytes)
        End Function

        ''' <summary>The part as MIME, encoded, headers first.</summary>
        Public Overridable Function GetStream() As ADODB.Stream Implements IBodyPart.GetStream
            Return Serialize(AddressOf ToEntity().WriteTo)
        End Function

        Protected Shared Function Serialize(ByVal writeTo As Action(Of FormatOptions, System.IO.Stream)) As ADODB.Stream
            Dim options = FormatOptions.Default.Clone()
            options.NewLineFormat = NewLineFormat.Dos
            Dim output As New System.IO.MemoryStream()
            writeTo(options, output)
            Return New ADODB.Stream(output.ToArray(), "us-ascii")
        End Function

        Protected Function ToEntity() As MimeEntity
            Dim type = ContentType.Parse(ContentMediaType)
            If Parts.Count > 0 Then
                Dim multipart As New Multipart(type.MediaSubtype)
                For Each part In Parts
                    multipart.Add(part.ToEntity())
                Next
                Return multipart
            End If
            Dim entity As New MimePart(type)
            entity.Headers(HeaderId.ContentTransferEncoding) = ContentTransferEncoding
            entity.Content = New MimeContent(New System.IO.MemoryStream(Content))
            Return entity
        End Function
    End Class

    ''' <summary>
    ''' A message, whose body is its own body part.
    ''' </summary>
    Public Class MessageClass
        Inherits BodyPart

        Public Property MimeFormatted As Boolean = True

        ''' <summary>
        ''' Makes the body multipart/related, with the page at the URL as a quoted-printable text/html part.
        ''' </summary>
        Public Sub CreateMHTMLBody(ByVal URL As String, Optional ByVal Flags As CdoMHTMLFlags = CdoMHTMLFlags.cdoSuggestDefault, Optional ByVal UserName As String = "", Optional ByVal Password As String = "")
            Parts.Clear()
            ContentMediaType = "multipart/related"
            Dim page = CType(AddBodyPart(-1), BodyPart)
            page.ContentMediaType = "text/html"
            page.ContentTransferEncoding = "quoted-printable"
            Using client As New Net.WebClient()
                page.Content = client.DownloadData(URL)
            End Using
        End Sub

        Public Overrides Function GetStream() As ADODB.Stream
            Dim message As New MimeMessage()
            message.Body = ToEntity()
            Return Serialize(AddressOf message.WriteTo)
        End Function
    End Class

End Namespace
