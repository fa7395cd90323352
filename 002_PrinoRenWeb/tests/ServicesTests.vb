Imports System.IO
Imports System.Text
Imports PrinoRen.Common
Imports PrinoRen.Common.Utils
Imports Xunit

''' <summary>
''' Needs the signing certificate of stubs/signing-certificate.sh in Mono's user store.
''' </summary>
Public Class ServicesTests
    ''' <summary>
    ''' The test binaries' own folder is given as the providers folder both when signing and when
    ''' verifying, so both sides use the same providers.
    ''' </summary>
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' The CRLF in the text makes the round trip in the provider test check that line breaks come
    ''' back byte for byte.
    ''' </summary>
    Private Const Text As String = "Signed" & vbCrLf & "content"

    Private Shared Function Verify(ByVal signed As String, ByVal checkCRL As Boolean, ByVal checkTrustChain As Boolean) As CryptoSignedObject(Of Byte())
        ' The signed text is handed over as its UTF-8 bytes; the returned object's
        ' ContentInfo.originalContent holds the content that was signed.
        Return ProvidersHelper.verify(Encoding.UTF8.GetBytes(signed), New VerifyParameters() With {.checkCRL = checkCRL, .CheckTrustChain = checkTrustChain}, Folder)
    End Function

    <Theory>
    <InlineData(Providers.PKCS7)>
    <InlineData(Providers.XMLDSIG)>
    Public Sub GetCertAndSignGivesASignatureThatVerifies(ByVal provider As Providers)
        ' Services is reached through CreateObject by its name here, so the call and the result's
        ' members are late-bound.
        Dim result = CreateObject("PrinoRen.Web.Services").GetCertAndSign(Text, "content.mht", provider, Folder, True)
        Assert.Equal(Certificate.GetSignCertificate(True, False).SerialNumber, result.CertificateSerialNumber)
        ' The signed text must pass with both the CRL and the trust-chain checks and give back the
        ' exact original text.
        Assert.Equal(Text, Encoding.UTF8.GetString(Verify(result.Text, True, True).ContentInfo.originalContent))
    End Sub

    <Fact>
    Public Sub GetCertAndSignAnswers2WithoutProviders()
        ' The folder has a fresh GUID name, so it is empty; the second call goes further and names
        ' a subfolder that does not exist.
        Dim empty = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Assert.Equal("2", New Services().GetCertAndSign(Text, "content.mht", Providers.PKCS7, empty, False).Text)
        Assert.Equal("2", New Services().GetCertAndSign(Text, "content.mht", Providers.XMLDSIG, Path.Combine(empty, "missing"), False).Text)
    End Sub

    <Fact>
    Public Sub ClearPinCodeAnswersForTheStoresCertificateOnly()
        Assert.True(New Services().ClearPinCode(Certificate.GetSignCertificate(True, False).SerialNumber))
        ' A serial that matches no certificate and an empty serial both answer False.
        Assert.False(New Services().ClearPinCode("00"))
        Assert.False(New Services().ClearPinCode(""))
    End Sub

    <Fact>
    Public Sub ConvertWebControlToMHTStringGivesAnMhtmlMessage()
        Dim message = Mht.convertWebControlToMHTString("<p>Hello signer</p>", Path.GetTempPath(), "utf-8")
        Assert.Contains("Content-Type: multipart/related", message)
        Assert.Contains("Content-Type: text/html", message)
        Assert.Contains("Content-Transfer-Encoding: quoted-printable", message)
        ' "<p>Hello signer</p>" has no "=" and no long line, so quoted-printable leaves it
        ' unchanged and a plain Contains can find it.
        Assert.Contains("<p>Hello signer</p>", message)
    End Sub

    <Fact>
    Public Sub VerifyRefusesTamperedContentAndSignersThatFailTheChecksAsked()
        Dim xml = New Services().GetCertAndSign(Text, "content.mht", Providers.XMLDSIG, Folder, False).Text
        ' The XMLDSIG output carries the content as base64, so swapping that base64 for the base64
        ' of "Other" changes the content and leaves the signature as it was.
        Dim tamperedXml = xml.Replace(Convert.ToBase64String(Encoding.UTF8.GetBytes(Text)), Convert.ToBase64String(Encoding.UTF8.GetBytes("Other")))
        Dim pkcs7 = Convert.FromBase64String(New Services().GetCertAndSign(Text, "content.mht", Providers.PKCS7, Folder, False).Text)
        ' ASCII decoding gives one character per byte, so the index of "Signed" is also its byte
        ' offset in the PKCS7 data, where the content is stored unencoded.
        Dim contentAt = Encoding.ASCII.GetString(pkcs7).IndexOf("Signed")
        pkcs7(contentAt) = AscW("X"c)
        ' No checks are asked for in any of these three calls, so each exception comes from the
        ' signature or the input itself.
        Assert.Throws(Of SignatureValidationException)(Function() Verify(tamperedXml, False, False))
        Assert.Throws(Of SignatureValidationException)(Function() Verify(Convert.ToBase64String(pkcs7), False, False))
        Assert.Throws(Of SignatureValidationException)(Function() Verify("no signature", False, False))

        ' A revoked signer fails checkCRL; its CA is no trusted root, so it fails CheckTrustChain too.
        Dim revoked = RevokedSigner.Load()
        ' The revoked certificate signs through PKCS7Provider directly, not through the store, and
        ' the base64 of signedContent is what Verify decodes.
        Dim signed = Convert.ToBase64String(New PKCS7Provider.PKCS7().Sign(Encoding.UTF8.GetBytes(Text), New SignParameters(New CryptoSignatureInfo(revoked))).ContentInfo.signedContent)
        Assert.Throws(Of SignatureValidationException)(Function() Verify(signed, True, False))
        Assert.Throws(Of SignatureValidationException)(Function() Verify(signed, False, True))
        ' With no checks asked for, the revoked signer's signature still verifies.
        Assert.NotNull(Verify(signed, False, False))
    End Sub
End Class
