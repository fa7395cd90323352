/*
 * Answers a timestamp request given as raw bytes. The parser checks the DER structure and records
 * a status and a failure code per thread. The builder then turns the same bytes and those results
 * into the encoded response. The class can also read accepted CA issuer names from XML files in a
 * LegalCA folder next to the application.
 */
using Microsoft.VisualBasic;
using LipingShare.LCLib.Asn1Processor;
using PrinoRen.TimeStamp.Common;
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Xml;

namespace PrinoRen.TimeStamp.Server
{
    public class TSAManager
    {

        /// <summary>
        /// Each thread has its own copy, which starts at the enum's default; GetResponse writes it
        /// before reading it.
        /// </summary>
        [ThreadStatic]
        static PKIStatus_Enum m_ePKIStatus;
        static string LegalCADirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LegalCA");
        /// <summary>
        /// The status and failure info pass through per-thread static fields, so concurrent callers
        /// on other threads do not overwrite them between the parse and the build.
        /// </summary>
        public static byte[] GetResponse(byte[] p_oRequestAsByte)
        {
            // ParseRequest must run first because it sets the per-thread failure code that the
            // next line passes on; the builder re-parses the bytes itself.
            m_ePKIStatus = TSRequestParser.ParseRequest(p_oRequestAsByte);
            return TSResponseBuilder.GetResponse(p_oRequestAsByte, m_ePKIStatus, TSRequestParser.PKIFailureInfo);
        }
        /// <summary>
        /// Matches on the issuer name string only. The directory is reread on every call.
        /// </summary>
        static bool IsCACertificateValid(X509Certificate2 p_oCACertificate)
        {
            List<string> oIssuerNames = LoadCA();
            // List.Contains uses ordinary string equality, so the Issuer must match an IssuerName
            // text exactly, case and spacing included.
            if (oIssuerNames.Contains(p_oCACertificate.Issuer))
            {
                return true;
            }
            return false;
        }
        static List<string> LoadCA()
        {
            List<string> oIssuerNames = new List<string>();
            DirectoryInfo oLegalCADirInfo = new DirectoryInfo(LegalCADirectory);
            if (Directory.Exists(LegalCADirectory) == false)
                return oIssuerNames;
            FileInfo[] aFileInfo = oLegalCADirInfo.GetFiles("*.xml",SearchOption.AllDirectories);
            for (var i = 0; i < aFileInfo.Length; i++)
            {
                FileInfo oFileInfo = aFileInfo[i];
                XmlDocument xmlDoc = new XmlDocument();
                // Load throws on a file that is not well-formed XML, and nothing here catches it,
                // so one bad file fails the whole lookup.
                xmlDoc.Load(oFileInfo.FullName);
                XmlNodeList issuerList = xmlDoc.GetElementsByTagName("IssuerName");
                foreach (XmlNode issuerNode in issuerList)
                {
                    // Every IssuerName element in the file counts; empty ones are skipped, and a
                    // name already found in an earlier file is not added again.
                    if (issuerNode.InnerText != string.Empty && oIssuerNames.Contains(issuerNode.InnerText) == false)
                        oIssuerNames.Add(issuerNode.InnerText);
                }
            }
            return oIssuerNames;
        }
    }
}
