Namespace PrinoRen.TimeStamp.Common

    ''' <summary>
    ''' PKIStatus of a time-stamp response (RFC 3161); revocationFailure is the client's own answer.
    ''' </summary>
    Public Enum PKIStatus_Enum
        Granted = 0
        grantedWithMods = 1
        Rejection = 2
        revocationFailure = 6
    End Enum

    ''' <summary>
    ''' PKIFailureInfo of a rejected request, by the RFC 3161 bit numbers; other is none of them.
    ''' </summary>
    Public Enum PKIFailureInfo_Enum
        badAlg = 0
        badMessageCheck = 1
        badDataFormat = 5
        timeNotAvailable = 14
        other = 31
    End Enum

    ''' <summary>
    ''' Writes errors to the standard error stream.
    ''' </summary>
    Public Class Logger
        Private Shared ReadOnly m_oInstance As New Logger()

        Public Shared Function Instance() As Logger
            Return m_oInstance
        End Function

        Public Sub [Error](ByVal p_sMessage As String, ByVal p_oException As Exception)
            Console.Error.WriteLine(p_sMessage & ": " & p_oException.Message)
        End Sub

        Public Sub [Error](ByVal p_oException As Exception)
            Console.Error.WriteLine(p_oException.ToString())
        End Sub
    End Class

    ''' <summary>
    ''' Builds the nodes of time-stamp requests and responses, and reads granted responses.
    ''' </summary>
    Public Class TSACommon

        Private Const SHA1_OID As String = "1.3.14.3.2.26"
        Private Const TSA_POLICY_OID As String = "1.2.3.4.1"

        Private Shared Function GetNode(ByVal p_bTag As Byte, ByVal p_aData As Byte()) As Asn1Node
            Dim oNode As New Asn1Node()
            oNode.Tag = p_bTag
            oNode.Data = p_aData
            Return oNode
        End Function

        Public Shared Function GetSequenceNode() As Asn1Node
            Return GetNode(&H30, New Byte() {})
        End Function

        Public Shared Function GetVersionNode() As Asn1Node
            Return GetNode(&H2, New Byte() {1})
        End Function

        ''' <summary>
        ''' MessageImprint: SEQUENCE { AlgorithmIdentifier { SHA-1, NULL }, hashedMessage }.
        ''' </summary>
        Public Shared Function GetMessageImprintNode(ByVal p_aHashedMessage As Byte()) As Asn1Node
            Dim oAlgorithm = GetSequenceNode()
            oAlgorithm.AddChild(GetNode(&H6, New LipingShare.LCLib.Asn1Processor.Oid().Encode(SHA1_OID)))
            oAlgorithm.AddChild(GetNode(&H5, New Byte() {}))
            Dim oImprint = GetSequenceNode()
            oImprint.AddChild(oAlgorithm)
            oImprint.AddChild(GetNode(&H4, p_aHashedMessage))
            Return oImprint
        End Function

        Public Shared Function GetNonceNode(ByVal p_oNonce As Guid) As Asn1Node
            Return GetNode(&H2, p_oNonce.ToByteArray())
        End Function

        Public Shared Function GetCertificateRequiredNode() As Asn1Node
            Return GetNode(&H1, New Byte() {&HFF})
        End Function

        Public Shared Function GetTSAPolicyIdNode() As Asn1Node
            Return GetNode(&H6, New LipingShare.LCLib.Asn1Processor.Oid().Encode(TSA_POLICY_OID))
        End Function

        ''' <summary>
        ''' A positive INTEGER made from a new Guid, so each token gets its own.
        ''' </summary>
        Public Shared Function GetSerialNumberNode() As Asn1Node
            Return GetNode(&H2, New Byte() {0}.Concat(Guid.NewGuid().ToByteArray()).ToArray())
        End Function

        Public Shared Function GetPKIStateNode(ByVal p_eStatus As PKIStatus_Enum) As Asn1Node
            Return GetNode(&H2, New Byte() {CByte(p_eStatus)})
        End Function

        Public Shared Function GetPKIFailureInfoNode(ByVal p_eFailureInfo As PKIFailureInfo_Enum) As Asn1Node
            Return GetNode(&H2, New Byte() {CByte(p_eFailureInfo)})
        End Function

        ''' <summary>
        ''' PKIFreeText: SEQUENCE OF UTF8String.
        ''' </summary>
        Public Shared Function GetPKIFreeTextNode(ByVal p_sText As String) As Asn1Node
            Dim oFreeText = GetSequenceNode()
            oFreeText.AddChild(GetNode(&HC, System.Text.Encoding.UTF8.GetBytes(p_sText)))
            Return oFreeText
        End Function

        Public Shared Function GetBytes(ByVal p_oNode As Asn1Node) As Byte()
            Return p_oNode.Encode()
        End Function

        Public Shared Function GetStringHex(ByVal p_oNode As Asn1Node) As String
            Return Asn1Util.ToHexString(GetBytes(p_oNode))
        End Function

        ''' <summary>
        ''' TSTInfo inside the token: ContentInfo, [0], SignedData, encapContentInfo, [0], OCTET STRING.
        ''' </summary>
        Private Shared Function GetTSTInfoNode(ByVal p_oResponse As Asn1Node) As Asn1Node
            Return p_oResponse.GetChildNode(1).GetChildNode(1).GetChildNode(0).GetChildNode(2).GetChildNode(1).GetChildNode(0).GetChildNode(0)
        End Function

        Private Shared Function LoadResponse(ByVal p_aResponse As Byte()) As Asn1Node
            Dim oResponse As New Asn1Node()
            oResponse.LoadData(p_aResponse)
            Return oResponse
        End Function

        Private Shared Function GetGenTime(ByVal p_oResponse As Asn1Node) As String
            Return System.Text.Encoding.ASCII.GetString(GetTSTInfoNode(p_oResponse).GetChildNode(4).Data)
        End Function

        Public Shared Function GetTimeStampAsString(ByVal p_aResponse As Byte()) As String
            Return GetGenTime(LoadResponse(p_aResponse))
        End Function

        ''' <summary>
        ''' genTime in local time, as certificates give their validity period.
        ''' </summary>
        Public Shared Function GetTimeStamp(ByVal p_oResponse As Asn1Node) As Date
            Return Date.ParseExact(GetGenTime(p_oResponse), New String() {"yyyyMMddHHmmss.FFFZ", "yyyyMMddHHmmssZ"}, Globalization.CultureInfo.InvariantCulture, _
                                   Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal).ToLocalTime()
        End Function

        ''' <summary>
        ''' The hex of the token's whole hashedMessage element, tag and length first.
        ''' </summary>
        Public Shared Function GetResponseHashedMessage(ByVal p_oResponse As Asn1Node) As String
            Return GetStringHex(GetTSTInfoNode(p_oResponse).GetChildNode(2).GetChildNode(1))
        End Function

        ''' <summary>
        ''' The certificate of the token's signer, as the token carries it.
        ''' </summary>
        Public Shared Function GetTSACertficate(ByVal p_aResponse As Byte()) As X509Certificate2
            Dim oToken As New SignedCms()
            oToken.Decode(GetBytes(LoadResponse(p_aResponse).GetChildNode(1)))
            Return oToken.SignerInfos(0).Certificate
        End Function

        Public Shared Function ConvertByteArraytoString(ByVal p_aBytes As Byte()) As String
            Return Asn1Util.ToHexString(p_aBytes)
        End Function
    End Class

End Namespace
