Imports System.Net

Imports LipingShare.LCLib.Asn1Processor
Imports PrinoRen.TimeStamp.Common

''' <summary>
''' Builds an RFC 3161 style time-stamp query and posts it to a time-stamp server over HTTP.
''' CreateRequest encodes a version, message imprint, nonce and certificate-required flag as one
''' ASN.1 sequence, and SendRequest posts those bytes to the given URL and returns the raw reply, or
''' Nothing if receiving fails.
''' </summary>
Public Class TSARequestBuilderClient

    ''' <summary>
    ''' Create a request to send.
    ''' </summary>
    Public Shared Function CreateRequest(ByVal p_oOriginalHashMessage As Byte(), ByVal p_oNonce As System.Guid) As Byte()

        Dim asn1Sequence = TSACommon.GetSequenceNode()
        Dim asn1Version = TSACommon.GetVersionNode()
        Dim asn1MessageImprint = TSACommon.GetMessageImprintNode(p_oOriginalHashMessage)
        Dim asn1Nonce = TSACommon.GetNonceNode(p_oNonce)
        Dim asn1CertificateRequired = TSACommon.GetCertificateRequiredNode()

        ' Child order becomes field order in the encoded sequence, so reordering these calls
        ' changes the request layout.
        asn1Sequence.AddChild(asn1Version)
        asn1Sequence.AddChild(asn1MessageImprint)
        asn1Sequence.AddChild(asn1Nonce)
        asn1Sequence.AddChild(asn1CertificateRequired)

        Return TSACommon.GetBytes(asn1Sequence)

    End Function

    ''' <summary>
    ''' Actually sends the request to the HTTP server
    ''' </summary>
    Public Shared Function SendRequest(ByVal p_oRequest As Byte(), ByVal p_sTimeStampURL As String) As Byte()


        Dim request As HttpWebRequest = CType(WebRequest.Create(p_sTimeStampURL), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/timestamp-query"
        request.SendChunked = True
        request.TransferEncoding = "binary/octet-stream"
        request.ContentLength = p_oRequest.Length

        ' This write is outside the Try, so a failure while connecting or sending propagates to
        ' the caller instead of yielding Nothing.
        request.GetRequestStream.Write(p_oRequest, 0, p_oRequest.Length)

        ' Any exception from here on is swallowed and the method falls through to return Nothing,
        ' so callers must test the result for Nothing.
        Try
            Dim response As WebResponse = request.GetResponse
            Dim readLength = response.ContentLength
            ' A chunked answer gives no length: read it to its end.
            If readLength < 0 Then
                Dim chunkedResponse As New IO.MemoryStream()
                response.GetResponseStream.CopyTo(chunkedResponse)
                response.Close()
                Return chunkedResponse.ToArray()
            End If
            Dim bytesReturn = New Byte(CInt(readLength) - 1) {}
            Dim responseStream = response.GetResponseStream
            Dim offset As Integer = 0
            ' Read may return fewer bytes than asked, so the offset advances until readLength
            ' bytes are in; 1200 bytes arriving as 1000 then 200 fill 0–999 then 1000–1199, and an
            ' early end of stream leaves the remaining bytes zero.
            Do While offset < readLength
                Dim readCount = responseStream.Read(bytesReturn, offset, CInt(readLength) - offset)
                If readCount = 0 Then Exit Do
                offset += readCount
            Loop
            response.Close()

            Return bytesReturn
        Catch ex As Exception

        End Try

        Return Nothing

    End Function


End Class
