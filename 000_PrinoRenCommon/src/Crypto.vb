Namespace PrinoRen.Common

    ''' <summary>
    ''' The signing certificate and what a signature says beside it.
    ''' </summary>
    Public Class CryptoSignatureInfo
        Public certificate As X509Certificate2
        Public signingTime As Date
        ''' <summary>Name of the signed document, where the format has a place for it.</summary>
        Public fileName As String

        Public Sub New(ByVal cert As X509Certificate2)
            Me.New(cert, Date.Now)
        End Sub

        Public Sub New(ByVal cert As X509Certificate2, ByVal signingTime As Date)
            certificate = cert
            Me.signingTime = signingTime
        End Sub
    End Class

    Public Class SignParameters
        Public signatureInfo As CryptoSignatureInfo

        Public Sub New(ByVal signatureInfo As CryptoSignatureInfo)
            Me.signatureInfo = signatureInfo
        End Sub
    End Class

    ''' <summary>
    ''' What a verification checks beside the signature itself.
    ''' </summary>
    Public Class VerifyParameters
        ''' <summary>Fail when a revocation check finds the signer revoked.</summary>
        Public checkCRL As Boolean
        ''' <summary>Fail unless the signer's chain builds to a trusted root.</summary>
        Public CheckTrustChain As Boolean
    End Class

    Public Class CryptoSignedObject(Of T)
        Public ContentInfo As New SignedContentInfo()

        Public Class SignedContentInfo
            ''' <summary>The signature as the format encodes it.</summary>
            Public signedContent As T
            ''' <summary>The content that was signed.</summary>
            Public originalContent As T
        End Class

        Public Sub New(ByVal signedContent As T, ByVal originalContent As T)
            ContentInfo.signedContent = signedContent
            ContentInfo.originalContent = originalContent
        End Sub
    End Class

    ''' <summary>
    ''' A crypto provider, found in a providers folder by its name.
    ''' </summary>
    Public Interface IBaseCryptoProvider
        ReadOnly Property Name As String
    End Interface

    Public Interface ICryptoProviderBinary
        Inherits IBaseCryptoProvider
        Function Sign(ByVal content As Byte(), ByVal parameters As SignParameters) As CryptoSignedObject(Of Byte())
        ''' <summary>Throws SignatureValidationException unless the signature holds as the parameters ask.</summary>
        Function VerifySignature(ByVal signedContent As Byte(), ByVal parameters As VerifyParameters) As CryptoSignedObject(Of Byte())
    End Interface

    Public Class ProvidersNotFoundException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class SignatureValidationException
        Inherits Exception
        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

End Namespace
