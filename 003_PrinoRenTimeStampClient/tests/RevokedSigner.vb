Imports System.IO
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' A certificate that the test CA has revoked; its CA and the CA's CRL go into Mono's store first.
''' </summary>
Public Module RevokedSigner
    Public ReadOnly Data As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")

    Public Function Load() As X509Certificate2
        For Each arguments In {"-add -c CA ca.cer", "-add -crl CA ca.crl"}
            Dim certmgr = Process.Start(New ProcessStartInfo("certmgr", arguments.Replace("ca.", Path.Combine(Data, "ca."))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            certmgr.StandardOutput.ReadToEnd()
            certmgr.WaitForExit()
        Next
        Return New X509Certificate2(Path.Combine(Data, "revoked.pfx"), "test")
    End Function
End Module
