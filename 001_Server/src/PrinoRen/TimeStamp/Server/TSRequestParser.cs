/*
 * Checks that a DER-encoded timestamp request has the expected shape, then returns Granted or
 * Rejection with the reason kept in a per-thread failure code. ParseRequest walks the tree from
 * the top: an outer SEQUENCE, an INTEGER version, a message-imprint SEQUENCE, an algorithm
 * SEQUENCE whose first element must be the SHA-1 OID, and an OCTET STRING hash. The first check
 * that fails sets the failure code. The helpers look only at tags, except the algorithm check,
 * which compares OID content bytes. Elements after the message imprint are not examined here.
 */
using System;
using Microsoft.VisualBasic;
using LipingShare.LCLib.Asn1Processor;
using PrinoRen.TimeStamp.Common;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace PrinoRen.TimeStamp.Server
{
    //Sequence|Version|MessageImprint|CertReq|Extensible      ===> TimeStampReq

    public class TSRequestParser
    {
        /// <summary>
        /// Kept per thread and only meaningful when read right after ParseRequest on the same
        /// thread. It is not reset on success, so after a Granted result it still holds the
        /// thread's last rejection's value.
        /// </summary>
        [ThreadStatic]
        static PKIFailureInfo_Enum m_ePKIFailureInfo;
        public static PKIFailureInfo_Enum PKIFailureInfo
        {
            get { return m_ePKIFailureInfo; }
        }
        /// <summary>
        /// Any exception thrown during the walk, whether from loading the bytes or from reaching a
        /// child, ends in the catch with the failure code other.
        /// </summary>
        public static PKIStatus_Enum ParseRequest(byte[] p_oRequest)
        {
            try
            {
                Asn1Node oRootNode = new Asn1Node();
                oRootNode.LoadData(p_oRequest);
                if (IsSequence(oRootNode))
                {
                    Asn1Node oVersionNode;
                    oVersionNode = oRootNode.GetChildNode(0);
                    if (ValidateVersion(oVersionNode))
                    {
                        Asn1Node oMessageImprintNode = oRootNode.GetChildNode(1);
                        if (IsSequence(oMessageImprintNode))
                        {
                            Asn1Node oAlgorithmNode = oMessageImprintNode.GetChildNode(0);
                            if (IsSequence(oAlgorithmNode))
                            {
                                Asn1Node oAlgorithmIdentifierNode = oAlgorithmNode.GetChildNode(0);
                                // Only the algorithm's first child, the OID, is checked; any
                                // parameters after it are not looked at.
                                if (IsAlgorithmIdentifierValid(oAlgorithmIdentifierNode) == false)
                                {
                                    m_ePKIFailureInfo = PKIFailureInfo_Enum.badAlg;
                                    return PKIStatus_Enum.Rejection;
                                }
                            }
                            else
                            {
                                m_ePKIFailureInfo = PKIFailureInfo_Enum.badDataFormat;
                                return PKIStatus_Enum.Rejection;
                            }
                            Asn1Node oHashedMessageNode = oMessageImprintNode.GetChildNode(1);
                            // A hash that is not an OCTET STRING is reported as badAlg, the same
                            // code as a wrong algorithm; only its tag is checked, not its length.
                            if (IsHashedMessageValid(oHashedMessageNode) == false)
                            {
                                m_ePKIFailureInfo = PKIFailureInfo_Enum.badAlg;
                                return PKIStatus_Enum.Rejection;
                            }
                        }
                        else
                        {
                            // A messageImprint that is not a SEQUENCE gives badMessageCheck, while
                            // a malformed algorithm element inside it gives badDataFormat.
                            m_ePKIFailureInfo = PKIFailureInfo_Enum.badMessageCheck;
                            return PKIStatus_Enum.Rejection;
                        }
                        
                    }
                    else
                    {
                        m_ePKIFailureInfo = PKIFailureInfo_Enum.badDataFormat;
                        return PKIStatus_Enum.Rejection;
                    }
                }
                else
                {
                    m_ePKIFailureInfo = PKIFailureInfo_Enum.badDataFormat;
                    return PKIStatus_Enum.Rejection;
                }
                return PKIStatus_Enum.Granted;
            }
            catch (Exception ex)
            {
                Logger.Instance().Error("Failed to parse the message", ex);
                m_ePKIFailureInfo = PKIFailureInfo_Enum.other;
                return PKIStatus_Enum.Rejection ;
            }
        }

        /// <summary>
        /// 0x30 is the DER tag of a constructed SEQUENCE; a null node counts as not a sequence and
        /// so leads to the rejection branch.
        /// </summary>
        static bool IsSequence(Asn1Node p_oNode)
        {
            if ((p_oNode != null) && p_oNode.Tag == 0x30)
            {
                return true;
            }
            return false;
        }
        static bool ValidateVersion(Asn1Node p_oNode)
        {
            try
            {
                // 0x02 is the DER INTEGER tag.
                if ((p_oNode != null) && p_oNode.Tag == 0x02)
                {
                    int iVersion;
                    // An INTEGER with empty content makes this index throw; the catch turns that
                    // into false, which ParseRequest reports as badDataFormat.
                    iVersion = p_oNode.Data[0];
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                Logger.Instance().Error("ValidateVersion", ex);
                return false;
            }
        }        
        
        static bool IsAlgorithmIdentifierValid(Asn1Node p_oNode)
        {
            if ((p_oNode != null) && p_oNode.Tag == 0x06)
            {
                byte[] oIDAsBytes;

                System.Security.Cryptography.Oid oHashAlgo = new System.Security.Cryptography.Oid();
                // Setting FriendlyName makes .NET look up the matching dotted OID value, which the
                // library encoder then turns into OBJECT IDENTIFIER content bytes.
                oHashAlgo.FriendlyName = "sha1";
                LipingShare.LCLib.Asn1Processor.Oid oOIDEncoder = new LipingShare.LCLib.Asn1Processor.Oid();
                oIDAsBytes = oOIDEncoder.Encode(oHashAlgo.Value);

                // Data holds content bytes only, without tag or length, so both sides are in the
                // same form; an ordinal compare of the hex strings means an exact byte match.
                if (string.CompareOrdinal(Asn1Util.ToHexString(p_oNode.Data), Asn1Util.ToHexString(oIDAsBytes)) == 0)  // SHA 1 
                {
                    return true;
                }

            }
            return false;
        }
        static bool IsHashedMessageValid(Asn1Node p_oNode)
        {
            // 0x04 is the DER OCTET STRING tag.
            if ((p_oNode != null) && p_oNode.Tag == 0x04)
            {
                return true;
            }
            return false;
        }
    }
}
