Imports System
Imports System.Collections.Generic
Imports System.Text
Imports PrinoRen.Common
Imports System.Runtime.InteropServices


'''<summary>
'''This is the services for use in asp classic.
'''</summary>
<ProgId("PrinoRen.Web.Services")> _
Public Class Services

    ''' <summary>
    ''' Exact key looked up in the dictionary from ProvidersHelper.getProvidersFromDirectory when
    ''' PKCS7 is requested.
    ''' </summary>
    Private PKCS7providerName As String = "PKCS7 crypto provider."
    ''' <summary>
    ''' Exact lookup key for the XMLDSIG provider.
    ''' </summary>
    Private XmlDigSigproviderName As String = "XmlDigSig crypto provider."

    ''' <summary>
    ''' Text holds either the signature or a status code: "1" when no certificate is found, "2" when
    ''' providers fail to load or the requested one is absent, and "0" when Sign returns Nothing or
    ''' the provider matches neither case. PKCS7 output comes back as Base64, and XMLDSIG output as
    ''' text.
    ''' </summary>
    Public Function GetCertAndSign(ByVal textToSign As String, ByVal filenameWithExtension As String, ByVal provider As Providers, ByVal providerFolderPath As String, ByVal ClearPinCode As Boolean) As SignResult
        Dim result As New SignResult()
        Dim cert As Security.Cryptography.X509Certificates.X509Certificate2 = Common.Certificate.GetSignCertificate(True, False)
        If cert Is Nothing Then
            result.Text = "1"
            Return result
        End If

        ' This is set before any later failure, so the caller gets the serial number even when
        ' Text is "2" or "0", and can pass it to ClearPinCode.
        result.CertificateSerialNumber = cert.SerialNumber
        If ClearPinCode Then
            CardServices.ClearPIN(cert)
        End If

        ' content to sign
        Dim content As Byte() = System.Text.Encoding.UTF8.GetBytes(textToSign)

        ' info about the signing certificate and the current file to sign.
        Dim signedObjCryptoInfo As New Common.CryptoSignatureInfo(cert)
        signedObjCryptoInfo.fileName = filenameWithExtension
        Dim parameters As New Common.SignParameters(signedObjCryptoInfo)
        parameters.signatureInfo.fileName = filenameWithExtension

        Dim signedObject As Common.CryptoSignedObject(Of Byte())

        Dim providerList As Dictionary(Of String, Common.IBaseCryptoProvider)
        Try
            ' Only ProvidersNotFoundException is caught, so other exceptions from loading reach
            ' the caller.
            providerList = Utils.ProvidersHelper.getProvidersFromDirectory(providerFolderPath)

        Catch ex As Common.ProvidersNotFoundException
            result.Text = "2"
            Return result
        End Try

        ' This stays Nothing if the dictionary lacks the key or the provider matches no case, and
        ' both cases end in "2" below.
        Dim cryptoProvider As ICryptoProviderBinary = Nothing
        Select Case provider
            Case Providers.PKCS7
                If providerList.ContainsKey(PKCS7providerName) Then
                    cryptoProvider = CType(providerList.Item(PKCS7providerName), ICryptoProviderBinary)

                End If

            Case Providers.XMLDSIG
                If providerList.ContainsKey(XmlDigSigproviderName) Then
                    cryptoProvider = CType(providerList.Item(XmlDigSigproviderName), ICryptoProviderBinary)

                End If
        End Select

        If cryptoProvider Is Nothing Then
            result.Text = "2"
            Return result
        End If

        ' sign content
        signedObject = cryptoProvider.Sign(content, parameters)

        ' A Nothing result skips both branches and falls through to "0".
        If (Not signedObject Is Nothing) Then

            ' return signed content.
            Select Case provider
                Case Providers.PKCS7
                    ' PKCS7 output is binary, so it is Base64 encoded to fit in a string.
                    result.Text = System.Convert.ToBase64String(signedObject.ContentInfo.signedContent)
                    Return result
                Case Providers.XMLDSIG
                    ' XMLDSIG output is decoded as UTF-8, the same encoding used for the input.
                    result.Text = System.Text.Encoding.UTF8.GetString(signedObject.ContentInfo.signedContent)
                    Return result
            End Select


        End If

        result.Text = "0"
        Return result

    End Function


    ''' <summary>
    ''' Clear the pin code of the certificate.
    ''' </summary>
    ''' <param name="SerialNumber">Serial number of the signing certificate.</param>
    Public Function ClearPinCode(ByVal SerialNumber As String) As Boolean

        ' A serial number that is Nothing or empty returns False without searching for a
        ' certificate.
        If String.IsNullOrEmpty(SerialNumber) Then
            Return False
        End If

        Dim cert As Security.Cryptography.X509Certificates.X509Certificate2 = Common.Certificate.GetSignCertificateBySerialNumber(SerialNumber)

        If cert Is Nothing Then
            Return False
        End If

        ' A serial number with no matching certificate also returns False, above.
        Return CardServices.ClearPIN(cert)
    End Function
End Class

''' <summary>
''' Result of a signing request.
''' </summary>
<ProgId("PrinoRen.Web.SignResult")> _
Public Class SignResult

    Public Text As String
    ''' <summary>
    ''' Nothing when Text is "1", since no certificate was found.
    ''' </summary>
    Public CertificateSerialNumber As String
End Class
