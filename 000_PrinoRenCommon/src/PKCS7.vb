Imports PrinoRen.Common

Namespace PKCS7Provider

    ''' <summary>
    ''' Attached PKCS#7 SignedData that carries the signer's certificate and the signing time.
    ''' </summary>
    Public Class PKCS7
        Implements ICryptoProviderBinary

        ''' <summary>
        ''' This string is the key under which ProvidersHelper.getProvidersFromDirectory stores the
        ''' provider, so a second provider returning the same name would replace this one.
        ''' </summary>
        Public ReadOnly Property Name As String Implements IBaseCryptoProvider.Name
            Get
                Return "PKCS7 crypto provider."
            End Get
        End Property

        Public Function Sign(ByVal content As Byte(), ByVal parameters As SignParameters) As CryptoSignedObject(Of Byte()) Implements ICryptoProviderBinary.Sign
            ' Passing False for detached encapsulates the content in the SignedData, so the
            ' encoded message carries the document itself and VerifySignature can return it from
            ' cms.ContentInfo.
            Dim cms As New SignedCms(New ContentInfo(content), False)
            Dim signer As New CmsSigner(parameters.signatureInfo.certificate)
            ' Only the signer's own certificate goes into the message; VerifySignature reads it
            ' back from SignerInfos(0), and CheckSigner then builds its chain from the local
            ' stores.
            signer.IncludeOption = X509IncludeOption.EndCertOnly
            ' As a signed attribute, the signing time is covered by the signature.
            signer.SignedAttributes.Add(New Pkcs9SigningTime(parameters.signatureInfo.signingTime))
            ' A Nothing or empty file name leaves out the document-name attribute.
            If Not String.IsNullOrEmpty(parameters.signatureInfo.fileName) Then
                signer.SignedAttributes.Add(New Pkcs9DocumentName(parameters.signatureInfo.fileName))
            End If
            cms.ComputeSignature(signer, True)
            Return New CryptoSignedObject(Of Byte())(cms.Encode(), content)
        End Function

        ''' <summary>
        ''' Takes the PKCS#7 as DER or as the text of its Base64.
        ''' </summary>
        Public Function VerifySignature(ByVal signedContent As Byte(), ByVal parameters As VerifyParameters) As CryptoSignedObject(Of Byte()) Implements ICryptoProviderBinary.VerifySignature
            Dim cms As New SignedCms()
            Try
                ' DER SignedData opens with the SEQUENCE tag 0x30, so any other first byte is
                ' taken as ASCII Base64 text and decoded first. An empty array goes straight to
                ' Decode, whose failure is wrapped below.
                If signedContent.Length > 0 AndAlso signedContent(0) <> &H30 Then
                    signedContent = Convert.FromBase64String(System.Text.Encoding.ASCII.GetString(signedContent))
                End If
                cms.Decode(signedContent)
                ' True checks the signature only; the certificate checks that the parameters ask
                ' for are left to CheckSigner.
                cms.CheckSignature(True)
            Catch ex As Exception
                ' Failures are turned into SignatureValidationException, which
                ' ProvidersHelper.verify catches so that it can try the next provider.
                Throw New SignatureValidationException("The PKCS#7 signature does not verify.", ex)
            End Try
            ' Only the first signer is checked.
            Certificate.CheckSigner(cms.SignerInfos(0).Certificate, parameters)
            Return New CryptoSignedObject(Of Byte())(signedContent, cms.ContentInfo.Content)
        End Function
    End Class

End Namespace
