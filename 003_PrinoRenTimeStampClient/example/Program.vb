Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports PrinoRen.TimeStamp.Common

''' <summary>
''' The client's example: time-stamps a file at a TSA and validates the answer against the TSA's certificate.
''' Arguments: the file, the TSA's URL, the TSA certificate's file.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim hash = SHA1.Create().ComputeHash(File.ReadAllBytes(args(0)))
        Dim nonce = Guid.NewGuid()
        Dim response = TSARequestBuilderClient.SendRequest(TSARequestBuilderClient.CreateRequest(hash, nonce), args(1))
        Dim status = TSAResponseClient.ValdiateTSAResponse(response, hash, New X509Certificate2(args(2)), nonce, True)
        Console.WriteLine("Status: " & status.ToString())
        If status = PKIStatus_Enum.Granted Then
            Console.WriteLine("Time: " & TSACommon.GetTimeStampAsString(response))
        Else
            Console.WriteLine("Failure info: " & TSAResponseClient.PKIFailureInfo.ToString())
        End If
    End Sub
End Module
