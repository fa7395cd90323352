/*
 * Tests TSAManager.GetResponse end to end on raw DER bytes. A well-formed request must be granted
 * with a verifiable SignedCms token whose TSTInfo echoes the request's hash and nonce. Each
 * malformed request must get a lone rejection status info. Concurrent calls must not see each
 * other's failure info.
 */
using System;
using System.Linq;
using System.Security.Cryptography.Pkcs;
using System.Threading.Tasks;
using LipingShare.LCLib.Asn1Processor;
using PrinoRen.TimeStamp.Common;
using PrinoRen.TimeStamp.Server;
using Xunit;

// Needs the signing certificate of stubs/signing-certificate.sh in Mono's user store.
public class TSAManagerTests
{
    /// <summary>
    /// Every reply, granted or rejected, must decode as exactly one DER element.
    /// </summary>
    static Asn1Node Response(byte[] request)
    {
        var response = new Asn1Node();
        Assert.True(response.LoadData(TSAManager.GetResponse(request)));
        return response;
    }

    /// <summary>
    /// Two hex digits make one byte, so "3003" becomes 0x30, 0x03; a trailing odd digit is dropped.
    /// </summary>
    static byte[] Bytes(string hex) =>
        Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();

    [Fact]
    public void GrantedResponseSignsATSTInfoWithTheRequestsImprintAndNonce()
    {
        byte[] hash = Enumerable.Range(0, 20).Select(i => (byte)i).ToArray();
        Guid nonce = Guid.NewGuid();
        Asn1Node request = TSACommon.GetSequenceNode();
        request.AddChild(TSACommon.GetVersionNode());
        request.AddChild(TSACommon.GetMessageImprintNode(hash));
        request.AddChild(TSACommon.GetNonceNode(nonce));

        Asn1Node response = Response(TSACommon.GetBytes(request));

        // Child 0 is the status info and its first child the status, encoded here as a single
        // content byte.
        Assert.Equal(new byte[] { (byte)PKIStatus_Enum.Granted }, response.GetChildNode(0).GetChildNode(0).Data);
        var token = new SignedCms();
        token.Decode(TSACommon.GetBytes(response.GetChildNode(1)));
        // With true, only the signature is checked and the signer's certificate chain is not
        // validated.
        token.CheckSignature(true);
        var tstInfo = new Asn1Node();
        Assert.True(tstInfo.LoadData(token.ContentInfo.Content));
        // The test expects the hashed message inside child 2 (message imprint) and the nonce, as
        // the Guid's raw bytes, at child 5.
        Assert.Equal(hash, tstInfo.GetChildNode(2).GetChildNode(1).Data);
        Assert.Equal(nonce.ToByteArray(), tstInfo.GetChildNode(5).Data);
    }

    // Each request breaks one rule of ParseRequest; the rejection carries status, free text and failure info.
    [Theory]
    [InlineData("3036020101" + "3031300D06096086480165030402010500" + "04200000000000000000000000000000000000000000000000000000000000000000", PKIFailureInfo_Enum.badAlg)]
    [InlineData("3013020101" + "300E300906052B0E03021A0500" + "020101", PKIFailureInfo_Enum.badAlg)]
    [InlineData("300C020101" + "3007" + "0403010203" + "0400", PKIFailureInfo_Enum.badDataFormat)]
    [InlineData("3006020101" + "040100", PKIFailureInfo_Enum.badMessageCheck)]
    [InlineData("3003010101", PKIFailureInfo_Enum.badDataFormat)]
    public void RejectedRequestGetsItsPKIStatusInfo(string request, PKIFailureInfo_Enum failureInfo)
    {
        Asn1Node response = Response(Bytes(request));

        // A single child means no token follows the status info.
        Assert.Equal(1, response.ChildNodeCount);
        Asn1Node statusInfo = response.GetChildNode(0);
        Assert.Equal(new byte[] { (byte)PKIStatus_Enum.Rejection }, statusInfo.GetChildNode(0).Data);
        // Free text must be present as a SEQUENCE, tag 0x30.
        Assert.Equal(0x30, statusInfo.GetChildNode(1).Tag);
        Assert.Equal(new byte[] { (byte)failureInfo }, statusInfo.GetChildNode(2).Data);
    }

    // Requests handled at the same time on two threads each get their own failure info.
    [Fact]
    public void ConcurrentRequestsGetTheirOwnFailureInfo()
    {
        byte[] badAlg = Bytes("3013020101" + "300E300906052B0E03021A0500" + "020101"), badDataFormat = Bytes("3003010101");
        Action<byte[], PKIFailureInfo_Enum> answers = (request, failureInfo) =>
        {
            // The many iterations make overlapping calls likely, so failure info carried across
            // calls would surface as the other thread's value.
            for (int i = 0; i < 50000; i++)
                Assert.Equal(new byte[] { (byte)failureInfo }, Response(request).GetChildNode(0).GetChildNode(2).Data);
        };
        // An assertion failure on either thread is rethrown here inside an AggregateException.
        Parallel.Invoke(() => answers(badAlg, PKIFailureInfo_Enum.badAlg), () => answers(badDataFormat, PKIFailureInfo_Enum.badDataFormat));
    }
}
