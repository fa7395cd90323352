Imports System.Security.Cryptography
Imports LipingShare.LCLib.Asn1Processor
Imports PrinoRen.TimeStamp.Common


''' <summary>
''' Checks a time-stamp server's DER reply against the hash, nonce and TSA certificate the caller
''' used for the request. ValdiateTSAResponse loads the bytes into an Asn1Node tree and reads the
''' status; a granted status then runs a fixed chain (CMS signature, hash, embedded certificate and
''' its validity period, CRL revocation, nonce) that returns at the first failure. The private
''' helpers read values at fixed child positions in that tree. The failure reason sits in one shared
''' field exposed by PKIFailureInfo, so it belongs to whichever call last set it and is not reset on
''' success.
''' </summary>
Public Class TSAResponseClient

    ''' <summary>
    ''' Additional information of error.
    ''' </summary>
    Private Shared m_ePKIFailureInfo As PKIFailureInfo_Enum

#Region "Properties"
    ''' <summary>
    ''' Only meaningful right after a failed validation; a successful run or a LoadData failure
    ''' leaves the previous value in place.
    ''' </summary>
    Public Shared ReadOnly Property PKIFailureInfo As PKIFailureInfo_Enum
        Get
            Return m_ePKIFailureInfo
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Validate the time stamp response
    ''' </summary>
    ''' <param name="p_oOriginalHashMessage">Hashed Message</param>
    ''' <param name="p_oOriginalTSACertificate">Certificate from tsa</param>
    ''' <param name="p_oNonce">Nonce for replay attack</param>
    Public Shared Function ValdiateTSAResponse( _
                            ByVal p_oResponseAsByte As Byte(), _
                            ByVal p_oOriginalHashMessage As Byte(), _
                            ByVal p_oOriginalTSACertificate As X509Certificates.X509Certificate2, _
                            ByVal p_oNonce As Guid, _
                            ByVal p_IsSign As Boolean _
                        ) As PKIStatus_Enum

        Dim eStatus As PKIStatus_Enum = PKIStatus_Enum.Rejection
        Dim oResponse = New Asn1Node()

        Try


            ' Load and decode the data
            If oResponse.LoadData(p_oResponseAsByte) Then


                If Not oResponse Is Nothing Then

                    ' Get the Status
                    eStatus = GetPKIStatus(oResponse)

                    ' Any other status skips every check below and is returned as-is, with the
                    ' failure info read from the reply.
                    If eStatus = PKIStatus_Enum.Granted OrElse eStatus = PKIStatus_Enum.grantedWithMods Then

                        ' Verify the Signature
                        If VerifyCMSData(oResponse) Then

                            Dim timeStampAsString = TSACommon.GetTimeStampAsString(p_oResponseAsByte)
                            Debug.Print("Timestamp: " & timeStampAsString)

                            Dim strOldHash = Asn1Util.ToHexString(p_oOriginalHashMessage)
                            Dim strNewHash = TSACommon.GetResponseHashedMessage(oResponse)

                            ' The response hash hex string is cut at an offset of 4 characters
                            ' when p_IsSign is true and 8 otherwise, and then compared over the
                            ' original's hex length; a 32-byte hash gives 64 hex characters, so
                            ' with p_IsSign false characters 8–71 are compared. A shorter string
                            ' makes Substring throw, ending in the Catch below.
                            Dim iLen As Integer = 4
                            If Not p_IsSign Then
                                iLen = iLen * 2
                            End If

                            strNewHash = strNewHash.Substring(iLen, strOldHash.Length)

                            Dim bResult As Boolean = (strOldHash = strNewHash)

                            ' Get and check the hash
                            If Not bResult Then
                                m_ePKIFailureInfo = PKIFailureInfo_Enum.badDataFormat
                                Return PKIStatus_Enum.Rejection
                            End If

                            ' get integrity of the TSA Cert


                            'Get the embedded tsa certificate
                            Dim tsaCertificate = TSACommon.GetTSACertficate(p_oResponseAsByte)

                            ' A missing embedded certificate, a thumbprint differing from the
                            ' caller's certificate (hex compared ignoring case) or a generation
                            ' time outside that certificate's validity all report
                            ' timeNotAvailable.
                            If tsaCertificate Is Nothing OrElse Not String.Equals(tsaCertificate.GetCertHashString(), p_oOriginalTSACertificate.GetCertHashString(), StringComparison.OrdinalIgnoreCase) OrElse Not IsCertificateValidityPeriodValid(oResponse, p_oOriginalTSACertificate) Then
                                m_ePKIFailureInfo = PKIFailureInfo_Enum.timeNotAvailable
                                Return PKIStatus_Enum.Rejection
                            End If

                            '-- then do crl check... use CRL distribution point!
                            Dim parameters As New PrinoRen.Common.VerifyParameters
                            parameters.checkCRL = True
                            ' Revocation is checked here, with CRL enabled, unlike in
                            ' VerifyCMSData; only a Revoked state rejects, and every other state
                            ' passes.
                            Dim certStatus = PrinoRen.Common.Certificate.getCertificateCRLState(tsaCertificate, parameters)
                            If certStatus = PrinoRen.Common.CRLSignatureStateType.Revoked Then
                                m_ePKIFailureInfo = PKIFailureInfo_Enum.badDataFormat
                                Return PKIStatus_Enum.revocationFailure
                            End If


                            ' Get and compare the nonce
                            If Not IsNonceValid(oResponse, p_oNonce) Then
                                m_ePKIFailureInfo = PKIFailureInfo_Enum.badDataFormat
                                Return PKIStatus_Enum.Rejection
                            End If

                        Else
                            m_ePKIFailureInfo = PKIFailureInfo_Enum.badDataFormat
                            Return PKIStatus_Enum.Rejection
                        End If

                    Else
                        m_ePKIFailureInfo = GetPKIFailureInfo(oResponse)
                    End If

                    ' Reached either after all granted checks pass or with a non-granted status
                    ' from the server.
                    Return eStatus

                Else
                    m_ePKIFailureInfo = PKIFailureInfo_Enum.badDataFormat
                    Return PKIStatus_Enum.Rejection
                End If

            Else
                ' Returns without setting the failure info, so PKIFailureInfo still shows an
                ' earlier call's value.
                Return PKIStatus_Enum.Rejection
            End If

        Catch ex As Exception
            Logger.Instance.Error(ex)
            ' The failure info read from the reply becomes the new exception's message; the shared
            ' field is not updated on this path.
            Throw New Exception(GetPKIFailureInfo(oResponse).ToString, ex)
        End Try

    End Function

#Region "State"

    ''' <summary>
    ''' Reads the status from the first data byte of the first child of the reply's first child, and
    ''' falls back to Rejection when that node is absent.
    ''' </summary>
    Private Shared Function GetPKIStatus(ByVal p_oResponse As Asn1Node) As PKIStatus_Enum

        ' Navigate to the status node in the response
        Dim oNode = p_oResponse.GetChildNode(0).GetChildNode(0)

        If Not oNode Is Nothing Then
            Return CType(oNode.Data(0), PKIStatus_Enum)
        End If

        Return PKIStatus_Enum.Rejection

    End Function  ' GetPKIStatus

    ''' <summary>
    ''' Reads the third child of the status part, using its first data byte, and falls back to
    ''' badAlg when that child is absent.
    ''' </summary>
    Private Shared Function GetPKIFailureInfo(ByVal p_oResponse As Asn1Node) As PKIFailureInfo_Enum

        ' Navigate to the failure info
        Dim oNode = p_oResponse.GetChildNode(0).GetChildNode(2)

        If Not oNode Is Nothing Then
            Return CType(oNode.Data(0), PKIFailureInfo_Enum)
        End If

        Return PKIFailureInfo_Enum.badAlg

    End Function  ' GetPKIFailureInfo

#End Region

#Region "NonceValidation"
    Private Shared Function IsNonceValid(ByVal p_oResponse As Asn1Node, ByVal p_oNonce As Guid) As Boolean

        ' Walks a fixed path into the signed content down to its sixth element, then compares its
        ' raw bytes with p_oNonce.ToByteArray(), so a match needs the request to have encoded the
        ' nonce in that same byte order; a missing node gives False.
        Dim oNode = p_oResponse.GetChildNode(1). _
            GetChildNode(1). _
            GetChildNode(0). _
            GetChildNode(2). _
            GetChildNode(1). _
            GetChildNode(0). _
            GetChildNode(0). _
            GetChildNode(5)

        ' Can't find the node... return false
        If oNode Is Nothing Then
            Return False
        End If

        Dim compare = TSACommon.ConvertByteArraytoString(oNode.Data)
        Dim orig = TSACommon.ConvertByteArraytoString(p_oNonce.ToByteArray())

        Return compare = orig

    End Function  ' IsNonceValid
#End Region

#Region "Response"

    ''' <summary>
    ''' Returns the first data byte of the reply's first child as the version, or -1 when that child
    ''' is absent.
    ''' </summary>
    Private Shared Function GetVersionNum(ByVal p_oResponse As Asn1Node) As Integer
        Dim iTsaVersion As Integer = -1


        ' Navigate to the version node
        Dim oNode = p_oResponse.GetChildNode(0)

        If Not oNode Is Nothing Then
            iTsaVersion = CInt(oNode.Data(0))
        End If


        Return iTsaVersion

    End Function    ' GetVersionNum
#End Region

#Region "Verification"

    ''' <summary>
    ''' Verify the CMS signature of the message
    ''' </summary>
    Private Shared Function VerifyCMSData(ByVal p_oResponse As Asn1Node) As Boolean


        ' The second child of the reply, the signed token after the status, is re-encoded and
        ' handed to the PKCS7 verifier.
        Dim bytes = TSACommon.GetBytes(p_oResponse.GetChildNode(1))

        Dim pkcs7 = New PKCS7Provider.PKCS7()
        Try

            If Not bytes Is Nothing Then


                Dim verifyParameters As New PrinoRen.Common.VerifyParameters
                verifyParameters.checkCRL = False
                ' With the trust chain off, the tie to a known TSA comes from the later thumbprint
                ' comparison against the caller's certificate.
                verifyParameters.CheckTrustChain = False

                '-- do not do crl check here... done in verify signature later on-- 
                Dim contentInfo As PrinoRen.Common.CryptoSignedObject(Of Byte()) = pkcs7.VerifySignature(bytes, verifyParameters)

                ' Success means the verifier returned an object carrying ContentInfo; an exception
                ' is logged and yields False, which the caller reports as badDataFormat.
                If Not contentInfo Is Nothing AndAlso Not contentInfo.ContentInfo Is Nothing Then
                    Return True
                End If

            End If

        Catch ex As Exception
            Logger.Instance.Error("Failed to verify", ex)
        End Try

        Return False

    End Function


    Private Shared Function IsCertificateValidityPeriodValid(ByVal p_oResponse As Asn1Node, ByVal p_oTSACert As X509Certificates.X509Certificate2) As Boolean

        Dim genTime = TSACommon.GetTimeStamp(p_oResponse)
        ' Both bounds are inclusive, so a generation time equal to NotBefore or NotAfter still
        ' counts as valid.
        If genTime <= p_oTSACert.NotAfter AndAlso genTime >= p_oTSACert.NotBefore Then
            Return True
        End If
        Return False
    End Function

#End Region

End Class
