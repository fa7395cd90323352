/*
 * Builds the encoded timestamp response from the raw request and the status the parser produced.
 * GetResponse re-parses the request and puts a status SEQUENCE under the response root. For a
 * Granted request it also builds a TSTInfo SEQUENCE from the request's hash and optional nonce,
 * signs its DER bytes as PKCS#7 with the signing certificate, and appends the signed content. The
 * token's GeneralizedTime and the signing time come from two separate reads of the UTC clock, so
 * they can differ slightly.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using LipingShare.LCLib.Asn1Processor;
using PrinoRen.TimeStamp.Common;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace PrinoRen.TimeStamp.Server
{
    public class TSResponseBuilder
    {
        /// <summary>
        /// Status and failure info arrive as arguments, so the caller must pass the values
        /// ParseRequest returned for these same bytes.
        /// </summary>
        public static byte[] GetResponse(
                byte[] p_oRequestAsByte,
                PKIStatus_Enum p_eRequestPKIStatus,
                PKIFailureInfo_Enum p_eRequestPKIFailureInfo
            )
        {

            Asn1Node oRequestRootNode;
            Asn1Node oResponseRootNode = new Asn1Node();
            oRequestRootNode = new Asn1Node();
            // If the bytes do not load, nothing is added, and the result is whatever GetBytes
            // produces for the empty root node.
            if (oRequestRootNode.LoadData(p_oRequestAsByte))
            {
                // This local copy is what the catch can switch to Rejection; the finally reads it
                // to decide whether free text and failure info are written.
                PKIStatus_Enum eRequestPKIStatus = p_eRequestPKIStatus;

                Asn1Node oSequenceNode = null;
                Asn1Node oPKIFailureInfoNode = null;
                Asn1Node oPKIFreeTextNode = null;
                Asn1Node oPKIStatusInfoNode = null;

                try
                {
                    // On Granted, eRequestPKIStatus is set to Granted just above the check that
                    // follows, so the failure-info and free-text branch here never runs.
                    if (p_eRequestPKIStatus == PKIStatus_Enum.Granted)
                    {
                        //All Is Well - Let Us Send Sequence
                        oSequenceNode = TSACommon.GetSequenceNode();
                        eRequestPKIStatus = PKIStatus_Enum.Granted;
                        oPKIStatusInfoNode = TSACommon.GetPKIStateNode(PKIStatus_Enum.Granted);
                        if (eRequestPKIStatus != PKIStatus_Enum.Granted)
                        {
                            oPKIFailureInfoNode = TSACommon.GetPKIFailureInfoNode(PKIFailureInfo_Enum.badMessageCheck);
                            oPKIFreeTextNode = TSACommon.GetPKIFreeTextNode(string.Empty);
                        }
                    }
                    else
                    {
                        oSequenceNode = TSACommon.GetSequenceNode();
                        oPKIStatusInfoNode = TSACommon.GetPKIStateNode(p_eRequestPKIStatus);
                        // A rejection carries the parser's failure code (for example badAlg for a
                        // non-SHA-1 imprint) and an empty free text.
                        oPKIFailureInfoNode = TSACommon.GetPKIFailureInfoNode(p_eRequestPKIFailureInfo);
                        oPKIFreeTextNode = TSACommon.GetPKIFreeTextNode(string.Empty);
                    }
                }
                catch (Exception exc)
                {
                    //Bad Request
                    Logger.Instance().Error(exc);
                    eRequestPKIStatus = PKIStatus_Enum.Rejection;
                    // Any exception while building the status parts falls back to a generic
                    // rejection with the failure code other.
                    oPKIStatusInfoNode = TSACommon.GetPKIStateNode(PKIStatus_Enum.Rejection);
                    oPKIFailureInfoNode = TSACommon.GetPKIFailureInfoNode(PKIFailureInfo_Enum.other);
                    oPKIFreeTextNode = TSACommon.GetPKIFreeTextNode(string.Empty);
                }
                finally
                {
                    // PKIStatusInfo (status, free text, failure info) goes out for every status;
                    // the token only for Granted requests.
                    oResponseRootNode.AddChild(oSequenceNode);
                    oSequenceNode.AddChild(oPKIStatusInfoNode);
                    if (eRequestPKIStatus != PKIStatus_Enum.Granted)
                    {
                        oSequenceNode.AddChild(oPKIFreeTextNode);
                        // Free text is appended before failure info, so the status SEQUENCE holds
                        // status, free text and failure info in that order.
                        oSequenceNode.AddChild(oPKIFailureInfoNode);
                    }
                    if (p_eRequestPKIStatus == PKIStatus_Enum.Granted)
                    {
                        Asn1Node oSignedNode;

                        // The TSTInfo is built from the reloaded request tree. An exception from
                        // signing is not caught in this method and reaches the caller.
                        PrinoRen.Common.CryptoSignedObject<byte[]> oCryptoSignedObject = GetSignedData(GetTSTInfoNode(oRequestRootNode));

                        oSignedNode = new Asn1Node();
                        // The signed content bytes are parsed back into a node so they can be
                        // added as another child of the response root.
                        oSignedNode.LoadData(oCryptoSignedObject.ContentInfo.signedContent);
                        oResponseRootNode.AddChild(oSignedNode);
                    }
                }
            }
            return TSACommon.GetBytes(oResponseRootNode);
        }
        internal static X509Certificate2 GetCertificate()
        {
            return PrinoRen.Common.Certificate.GetSignCertificate(true, false);
        }
        private static PrinoRen.Common.CryptoSignedObject<byte[]> GetSignedData(Asn1Node p_oSignedNode)
        {
            PKCS7Provider.PKCS7 oPKCS7Prov = new PKCS7Provider.PKCS7();
            
            // The signing time is passed as a string and converted back with Conversions.ToDate.
            PrinoRen.Common.CryptoSignatureInfo oSigInfo = new PrinoRen.Common.CryptoSignatureInfo(GetCertificate(), Conversions.ToDate(GetDateTimeFromAuthorityAsDateTime()));
            PrinoRen.Common.SignParameters oSignParam = new PrinoRen.Common.SignParameters(oSigInfo);
            // What gets signed is the DER encoding of the TSTInfo node.
            return oPKCS7Prov.Sign(TSACommon.GetBytes(p_oSignedNode), oSignParam);
        }

        static Asn1Node GetTSTInfoNode(Asn1Node p_oRequestNode)
        {
            Asn1Node oTSTInfoNode;
            oTSTInfoNode = TSACommon.GetSequenceNode();
            // With a null request the result is an empty SEQUENCE.
            if (p_oRequestNode != null)      //Get the Attributes from p_oRequestNode
            {

                Asn1Node oVersionNode = TSACommon.GetVersionNode();
                Asn1Node oPolicyIdNode;
                oPolicyIdNode = TSACommon.GetTSAPolicyIdNode();

                Asn1Node oMessageImprintNode;
                // Child 1 of the request is the messageImprint and its child 1 is the hashed
                // message, so only the hash bytes are copied; the parser already checked that
                // element's tag.
                byte[] aMessageImprint = p_oRequestNode.GetChildNode(1).GetChildNode(1).Data;
                oMessageImprintNode = TSACommon.GetMessageImprintNode(aMessageImprint);
                Asn1Node oSerialNumberNode = TSACommon.GetSerialNumberNode();
                Asn1Node oGenTimeNode = new Asn1Node();

                oGenTimeNode.Tag = 0x18;        //Generalized Time
                oGenTimeNode.Data = Asn1Util.StringToBytes(GetDateTimeFromAuthority());
                // Children go in the fixed order version, policy, imprint, serial number, time,
                // then nonce, because a reader of a SEQUENCE finds each field by its position.
                oTSTInfoNode.AddChild(oVersionNode);
                oTSTInfoNode.AddChild(oPolicyIdNode);
                oTSTInfoNode.AddChild(oMessageImprintNode);
                oTSTInfoNode.AddChild(oSerialNumberNode);
                oTSTInfoNode.AddChild(oGenTimeNode);
                //Nonce following the DateTime
                Asn1Node oNonceNode = GetRequestNonce(p_oRequestNode);
                if (oNonceNode != null)
                {
                    oTSTInfoNode.AddChild(oNonceNode);
                }
            }
            return oTSTInfoNode;
        }

        static Asn1Node GetRequestNonce(Asn1Node p_oRequestNode)
        {
            // Starts at index 2, past version and messageImprint, and returns the first INTEGER.
            // Example: children version, imprint, policy OID, INTEGER and BOOLEAN give index 3;
            // with no INTEGER the token has no nonce.
            for (int i = 2; i < p_oRequestNode.ChildNodeCount; i++)
            {
                Asn1Node oNode = p_oRequestNode.GetChildNode(i);
                if ((oNode != null) && oNode.Tag == 0x02)     //INTEGER
                {
                    // Returns the request's own node, not a newly built one.
                    return oNode;
                }
            }
            return null;
        }
        static string GetDateTimeFromAuthority()
        {
            var UTCTime = DateTime.UtcNow;

            // Produces fourteen digits, a dot, three millisecond digits and a literal Z:
            // GeneralizedTime text in UTC.
            return UTCTime.ToString("yyyyMMddHHmmss.fffZ");
        }

        static string GetDateTimeFromAuthorityAsDateTime()
        {
            var UTCTime = DateTime.UtcNow;
            string UTCTimeString = UTCTime.ToString("yyyy-MM-dd HH:mm:ss.fffZ");
            // Parse reads the trailing Z as UTC and returns the value converted to the machine's
            // local time.
            DateTime dtUTCTime = DateTime.Parse(UTCTimeString);
            
            // The result is a culture-dependent text form, which GetSignedData converts back with
            // Conversions.ToDate.
            return Conversions.ToString(dtUTCTime);
        }
    }
}
