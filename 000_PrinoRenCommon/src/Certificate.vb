Namespace PrinoRen.Common

    Public Enum CRLSignatureStateType
        Unknown = 0
        Valid = 1
        Revoked = 2
    End Enum

    ''' <summary>
    ''' Certificates of the current user's personal store, which stands in for the smart card.
    ''' </summary>
    Public Class Certificate

        Private Shared Function GetStoreCertificates() As X509Certificate2Collection
            Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadOnly)
            Try
                Return New X509Certificate2Collection(store.Certificates)
            Finally
                store.Close()
            End Try
        End Function

        ''' <summary>
        ''' The first certificate of the store fit for signing.
        ''' </summary>
        ''' <param name="privateKeyRequired">Only a certificate whose private key is at hand.</param>
        ''' <param name="expiredAllowed">Also a certificate outside its validity period.</param>
        Public Shared Function GetSignCertificate(ByVal privateKeyRequired As Boolean, ByVal expiredAllowed As Boolean) As X509Certificate2
            For Each cert As X509Certificate2 In GetStoreCertificates()
                Dim usage = TryCast(cert.Extensions("2.5.29.15"), X509KeyUsageExtension)
                If (usage Is Nothing OrElse (usage.KeyUsages And X509KeyUsageFlags.DigitalSignature) <> 0) _
                   AndAlso (cert.HasPrivateKey OrElse Not privateKeyRequired) _
                   AndAlso (expiredAllowed OrElse (cert.NotBefore <= Date.Now AndAlso Date.Now <= cert.NotAfter)) Then
                    Return cert
                End If
            Next
            Return Nothing
        End Function

        Public Shared Function GetSignCertificateBySerialNumber(ByVal serialNumber As String) As X509Certificate2
            For Each cert As X509Certificate2 In GetStoreCertificates()
                If String.Equals(cert.SerialNumber, serialNumber, StringComparison.OrdinalIgnoreCase) Then
                    Return cert
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Revoked when the chain's revocation check (the CRLs of the store) finds the certificate revoked.
        ''' </summary>
        Public Shared Function getCertificateCRLState(ByVal cert As X509Certificate2, ByVal parameters As VerifyParameters) As CRLSignatureStateType
            Dim chain As New X509Chain()
            chain.ChainPolicy.RevocationMode = If(parameters.checkCRL, X509RevocationMode.Online, X509RevocationMode.NoCheck)
            chain.Build(cert)
            Dim flags As X509ChainStatusFlags = 0
            For Each status In chain.ChainStatus
                flags = flags Or status.Status
            Next
            If (flags And X509ChainStatusFlags.Revoked) <> 0 Then Return CRLSignatureStateType.Revoked
            If (flags And (X509ChainStatusFlags.RevocationStatusUnknown Or X509ChainStatusFlags.OfflineRevocation)) <> 0 Or Not parameters.checkCRL Then
                Return CRLSignatureStateType.Unknown
            End If
            Return CRLSignatureStateType.Valid
        End Function

        ''' <summary>
        ''' Throws SignatureValidationException when the signer fails a check that the parameters ask for.
        ''' </summary>
        Friend Shared Sub CheckSigner(ByVal cert As X509Certificate2, ByVal parameters As VerifyParameters)
            If parameters.checkCRL AndAlso getCertificateCRLState(cert, parameters) = CRLSignatureStateType.Revoked Then
                Throw New SignatureValidationException("The signing certificate is revoked.")
            End If
            If parameters.CheckTrustChain Then
                Dim chain As New X509Chain()
                chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                If Not chain.Build(cert) Then
                    Throw New SignatureValidationException("The signing certificate's chain does not build to a trusted root.")
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The smart card's services. No card here: Mono's key store holds the private keys, and keeps no PIN.
    ''' </summary>
    Public Class CardServices

        ''' <summary>
        ''' Clears the PIN cached for the certificate's private key; False when there is no such key.
        ''' </summary>
        Public Shared Function ClearPIN(ByVal cert As X509Certificate2) As Boolean
            Return cert.HasPrivateKey AndAlso cert.PrivateKey IsNot Nothing
        End Function
    End Class

End Namespace
