Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports LipingShare.LCLib.Asn1Processor
Imports PrinoRen.Common
Imports PrinoRen.TimeStamp.Common
Imports PrinoRen.TimeStamp.Server
Imports Xunit

''' <summary>
''' Needs the signing certificate of stubs/signing-certificate.sh in Mono's user store.
''' </summary>
Public Class TimeStampClientTests
    ''' <summary>
    ''' Every test signs the same SHA-1 imprint of the three bytes 1, 2, 3.
    ''' </summary>
    Private Shared ReadOnly Hash As Byte() = SHA1.Create().ComputeHash(New Byte() {1, 2, 3})
    ''' <summary>
    ''' The store's signing certificate is the certificate the TSA server signs with, so the client
    ''' checks responses against it.
    ''' </summary>
    Private Shared ReadOnly TsaCertificate As X509Certificate2 = Certificate.GetSignCertificate(True, False)

    <Fact>
    Public Sub CreateRequestHoldsVersionImprintNonceAndCertReq()
        Dim nonce = Guid.NewGuid()
        Dim request As New Asn1Node()
        ' The request decodes as a sequence: version 1, the message imprint (algorithm identifier,
        ' then hash), the 16 bytes of the GUID as nonce, and certReq set to true (&HFF).
        Assert.True(request.LoadData(TSARequestBuilderClient.CreateRequest(Hash, nonce)))
        Assert.Equal(New Byte() {1}, request.GetChildNode(0).Data)
        ' The algorithm's OID bytes are compared as hex, as Asn1Util.ToHexString writes them.
        Assert.Equal("2B0E03021A", Asn1Util.ToHexString(request.GetChildNode(1).GetChildNode(0).GetChildNode(0).Data))
        Assert.Equal(Hash, request.GetChildNode(1).GetChildNode(1).Data)
        Assert.Equal(nonce.ToByteArray(), request.GetChildNode(2).Data)
        Assert.Equal(New Byte() {&HFF}, request.GetChildNode(3).Data)
    End Sub

    Private Shared Sub AssertSendRequestGetsAGrantedToken(ByVal url As String)
        Dim nonce = Guid.NewGuid()
        Dim response = TSARequestBuilderClient.SendRequest(TSARequestBuilderClient.CreateRequest(Hash, nonce), url)
        ' The same nonce must go into the request and into the check, or the response is rejected.
        Assert.Equal(PKIStatus_Enum.Granted, TSAResponseClient.ValdiateTSAResponse(response, Hash, TsaCertificate, nonce, True))
    End Sub

    <Fact>
    Public Sub SendRequestGetsAGrantedTokenFromTheServerExample()
        Dim listener = Example.TsaHost.Start("http://127.0.0.1:18318/tsa/")
        Try
            AssertSendRequestGetsAGrantedToken("http://127.0.0.1:18318/tsa/")
        Finally
            ' The host is stopped in Finally so that port 18318 is free again even when the
            ' assertion fails.
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SendRequestReadsAChunkedAnswer()
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:18319/tsa/")
        listener.Start()
        Try
            ' A background task answers the one request with TSAManager's response and sends it
            ' chunked, with no Content-Length, so SendRequest has to read the body to the end.
            Dim answering = Threading.Tasks.Task.Run(Sub()
                                                         Dim context = listener.GetContext()
                                                         Dim request As New MemoryStream()
                                                         context.Request.InputStream.CopyTo(request)
                                                         Dim reply = TSAManager.GetResponse(request.ToArray())
                                                         context.Response.SendChunked = True
                                                         context.Response.OutputStream.Write(reply, 0, reply.Length)
                                                         context.Response.Close()
                                                     End Sub)
            AssertSendRequestGetsAGrantedToken("http://127.0.0.1:18319/tsa/")
            ' Waiting on the task makes any exception from the answering side fail the test.
            answering.Wait()
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ValdiateTSAResponseGrantsTheServersResponse()
        Dim nonce = Guid.NewGuid()
        Dim response = TSAManager.GetResponse(TSARequestBuilderClient.CreateRequest(Hash, nonce))
        Assert.Equal(PKIStatus_Enum.Granted, TSAResponseClient.ValdiateTSAResponse(response, Hash, TsaCertificate, nonce, True))
        ' The time is read in the format yyyyMMddHHmmss.fffZ and has to fall within the last
        ' minute of UTC.
        Assert.InRange(Date.ParseExact(TSACommon.GetTimeStampAsString(response), "yyyyMMddHHmmss.fffZ", Nothing).ToUniversalTime(), Date.UtcNow.AddMinutes(-1), Date.UtcNow)
    End Sub

    <Fact>
    Public Sub ValdiateTSAResponseRejectsWhatDoesNotMatch()
        Dim nonce = Guid.NewGuid()
        Dim response = TSAManager.GetResponse(TSARequestBuilderClient.CreateRequest(Hash, nonce))
        Dim otherHash = SHA1.Create().ComputeHash(New Byte() {4})
        ' A wrong hash, a fresh nonce and a certificate other than the TSA's are each rejected on
        ' their own.
        Assert.Equal(PKIStatus_Enum.Rejection, TSAResponseClient.ValdiateTSAResponse(response, otherHash, TsaCertificate, nonce, True))
        Assert.Equal(PKIStatus_Enum.Rejection, TSAResponseClient.ValdiateTSAResponse(response, Hash, TsaCertificate, Guid.NewGuid(), True))
        Assert.Equal(PKIStatus_Enum.Rejection, TSAResponseClient.ValdiateTSAResponse(response, Hash, New X509Certificate2(Path.Combine(RevokedSigner.Data, "ca.cer")), nonce, True))
        ' PKIFailureInfo is read from TSAResponseClient after the call, so it reflects the last
        ' validation, the one against ca.cer.
        Assert.Equal(PKIFailureInfo_Enum.timeNotAvailable, TSAResponseClient.PKIFailureInfo)

        ' A token granted with modifications is checked as well.
        Dim grantedWithMods As New Asn1Node()
        grantedWithMods.LoadData(response)
        ' The first child of the status node is its status value, which is overwritten here; the
        ' hash passed in does not match, so Rejection shows that this status still gets the
        ' imprint check.
        grantedWithMods.GetChildNode(0).GetChildNode(0).Data = New Byte() {PKIStatus_Enum.grantedWithMods}
        Assert.Equal(PKIStatus_Enum.Rejection, TSAResponseClient.ValdiateTSAResponse(TSACommon.GetBytes(grantedWithMods), otherHash, TsaCertificate, nonce, True))

        ' The server rejects a SHA-256 imprint: SEQUENCE { version, SEQUENCE { SEQUENCE { sha256, NULL }, OCTET STRING } }.
        Dim sha256Request = "3036020101" & "3031300D06096086480165030402010500" & "0420" & New String("0"c, 64)
        ' The hex string has 5 + 17 + 2 + 32 = 56 bytes, and each pair of hex characters is parsed
        ' into one of them.
        Dim rejection = TSAManager.GetResponse(Enumerable.Range(0, 56).Select(Function(i) Convert.ToByte(sha256Request.Substring(i * 2, 2), 16)).ToArray())
        Assert.Equal(PKIStatus_Enum.Rejection, TSAResponseClient.ValdiateTSAResponse(rejection, Hash, TsaCertificate, nonce, True))
        ' The request has no nonce, but the rejection is reported as badAlg, so the nonce check is
        ' not what rejects it.
        Assert.Equal(PKIFailureInfo_Enum.badAlg, TSAResponseClient.PKIFailureInfo)
    End Sub

    <Fact>
    Public Sub ValdiateTSAResponseReportsARevokedTsaCertificate()
        ' Load puts the CA and its CRL into Mono's store, so the revocation can be found during
        ' validation.
        Dim revoked = RevokedSigner.Load()

        ' The server's response, its TSTInfo signed again by the revoked certificate.
        Dim nonce = Guid.NewGuid()
        Dim granted As New Asn1Node()
        granted.LoadData(TSAManager.GetResponse(TSARequestBuilderClient.CreateRequest(Hash, nonce)))
        ' This chain of child indices leads from the response to the node that is signed again as
        ' TSTInfo.
        Dim tstInfo = granted.GetChildNode(1).GetChildNode(1).GetChildNode(0).GetChildNode(2).GetChildNode(1).GetChildNode(0).GetChildNode(0)
        Dim token As New Asn1Node()
        token.LoadData(New PKCS7Provider.PKCS7().Sign(TSACommon.GetBytes(tstInfo), New SignParameters(New CryptoSignatureInfo(revoked))).ContentInfo.signedContent)
        Dim response = TSACommon.GetSequenceNode()
        response.AddChild(granted.GetChildNode(0))
        ' The new response keeps the server's own status node and puts the token signed by the
        ' revoked certificate in place of the original one.
        response.AddChild(token)

        ' The revoked certificate is passed as the TSA certificate, so the signature matches and
        ' the revocation is the failure that gets reported.
        Assert.Equal(PKIStatus_Enum.revocationFailure, TSAResponseClient.ValdiateTSAResponse(TSACommon.GetBytes(response), Hash, revoked, nonce, True))
    End Sub
End Class
