Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports PrinoRen.Common

Namespace XmlDigSigProvider

    ''' <summary>
    ''' Enveloping XML signature: its object holds the content in Base64, its KeyInfo the signer's certificate.
    ''' </summary>
    Public Class XmlDigSig
        Implements ICryptoProviderBinary

        ''' <summary>
        ''' This string is the dictionary key in ProvidersHelper.getProvidersFromDirectory.
        ''' </summary>
        Public ReadOnly Property Name As String Implements IBaseCryptoProvider.Name
            Get
                Return "XmlDigSig crypto provider."
            End Get
        End Property

        Public Function Sign(ByVal content As Byte(), ByVal parameters As SignParameters) As CryptoSignedObject(Of Byte()) Implements ICryptoProviderBinary.Sign
            Dim cert = parameters.signatureInfo.certificate
            ' The element only carries the Base64 text; its single text child becomes the data of
            ' the signed Object.
            Dim holder = New XmlDocument().CreateElement("content")
            holder.InnerText = Convert.ToBase64String(content)
            Dim contentObject As New DataObject()
            ' This Id matches the "#content" reference below, so the digest covers the Object and
            ' therefore the content.
            contentObject.Id = "content"
            contentObject.Data = holder.ChildNodes

            Dim signature As New SignedXml()
            ' The certificate must carry a private key, for example one picked by
            ' GetSignCertificate with privateKeyRequired set.
            signature.SigningKey = cert.PrivateKey
            signature.AddObject(contentObject)
            signature.AddReference(New Reference("#content"))
            signature.KeyInfo = New KeyInfo()
            ' The signer's certificate goes into KeyInfo, and VerifySignature takes the key to
            ' check against from it.
            signature.KeyInfo.AddClause(New KeyInfoX509Data(cert))
            signature.ComputeSignature()
            ' The Signature element contains the Object, which makes the signature enveloping; it
            ' is returned as UTF-8 bytes.
            Return New CryptoSignedObject(Of Byte())(System.Text.Encoding.UTF8.GetBytes(signature.GetXml().OuterXml), content)
        End Function

        Public Function VerifySignature(ByVal signedContent As Byte(), ByVal parameters As VerifyParameters) As CryptoSignedObject(Of Byte()) Implements ICryptoProviderBinary.VerifySignature
            Dim doc As New XmlDocument()
            ' Whitespace is kept so that canonicalization sees the text exactly as it was signed;
            ' otherwise digests could differ.
            doc.PreserveWhitespace = True
            Dim cert As X509Certificate2 = Nothing
            Dim contentObject As XmlElement = Nothing
            Try
                doc.LoadXml(System.Text.Encoding.UTF8.GetString(signedContent))
                Dim signature As New SignedXml(doc)
                signature.LoadXml(doc.DocumentElement)
                For Each clause In signature.KeyInfo
                    ' When several X509Data clauses appear, the last one wins, taking its first
                    ' certificate.
                    If TypeOf clause Is KeyInfoX509Data Then cert = CType(CType(clause, KeyInfoX509Data).Certificates(0), X509Certificate2)
                Next
                ' True checks the signature value and the digests against the certificate's key
                ' but not the certificate itself; CheckSigner does that afterwards.
                If signature.CheckSignature(cert, True) Then
                    ' The first reference's Uri, for example "#content", is stripped to "content"
                    ' and resolved to the Object element that carries that Id.
                    contentObject = signature.GetIdElement(doc, CType(signature.SignedInfo.References(0), Reference).Uri.TrimStart("#"c))
                End If
            Catch ex As Exception
                Throw New SignatureValidationException("The XML signature does not verify.", ex)
            End Try
            ' A signature that fails its check leaves contentObject as Nothing and ends here,
            ' without an inner exception.
            If contentObject Is Nothing Then Throw New SignatureValidationException("The XML signature does not verify.")
            Certificate.CheckSigner(cert, parameters)
            ' The Object's text is the Base64 that Sign wrote, so decoding it gives back the
            ' original bytes.
            Return New CryptoSignedObject(Of Byte())(signedContent, Convert.FromBase64String(contentObject.InnerText))
        End Function
    End Class

End Namespace
