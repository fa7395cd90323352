Imports System.IO
Imports System.Net
Imports PrinoRen.Web.Example
Imports Xunit

''' <summary>
''' The example page under Mono's ASP.NET, run with MONO_IOMAP=all, and the signing certificate of
''' stubs/signing-certificate.sh in Mono's user store.
''' </summary>
Public Class SignPanelTests
    ''' <summary>
    ''' The same port is used as the listener prefix of Site, so Url points at the page that Site
    ''' serves.
    ''' </summary>
    Private Const Url As String = "http://127.0.0.1:18320/Default.aspx"
    ''' <summary>
    ''' Four folders up from the test binaries' folder, then example/site: the site folder of the
    ''' example project.
    ''' </summary>
    Private Shared ReadOnly SiteFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "example", "site"))
    ''' <summary>
    ''' As a shared field, the site starts once, before the first test uses the class, and every
    ''' test here uses that one listener.
    ''' </summary>
    Private Shared ReadOnly Site As HttpListener = Program.Serve(SiteFolder, "http://127.0.0.1:18320/")

    ''' <summary>The MHT field of the page after a click on Sign, its quoted-printable soft line breaks removed.</summary>
    Private Shared Function MhtAfterSignClick(ByVal url As String) As String
        Dim cookies As New CookieContainer()
        ' The first GET gets the form and its cookies, and the postback then types "decaffeinated"
        ' into Note and clicks SignButton; the same cookies carry the session across both
        ' requests.
        Dim page = Browser.Send(url, Browser.PostBack(Browser.Send(url, Nothing, cookies), "Note", "decaffeinated", "SignButton", "Sign"), cookies)
        Assert.Contains("sign();", page)
        ' Quoted-printable soft line breaks ("=" then CRLF) can split a word, so they are removed
        ' before any Contains check.
        Return Browser.Field(page, "__PrinoRen.Web.MhtContent").Replace("=" & vbCrLf, "")
    End Function

    <Fact>
    Public Sub RendersTheContentItsMhtAndTheScripts()
        Dim page = Browser.Send(Url, Nothing, New CookieContainer())
        Assert.Contains("<p>I order three boxes of green tea.</p>", page)
        Assert.Contains("Content-Type: multipart/related", Browser.Field(page, "__PrinoRen.Web.MhtContent"))
        Assert.Contains("<p>I order three boxes of green tea.</p>", Browser.Field(page, "__PrinoRen.Web.MhtContent"))
        Assert.Contains("var prinoRenProvider = 1;", page)
        Assert.Contains("function sign()", page)
        ' The first render only defines sign(); the call to it appears only in the answer to a
        ' Sign click.
        Assert.DoesNotContain("sign();", page)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("?provider=PKCS7")>
    <InlineData("?mode=dynamic")>
    Public Sub VerifiesWhatTheBrowserSigned(ByVal query As String)
        ' The three queries cover the default page, the PKCS7 provider and the dynamic comparison
        ' of SignPage.
        Assert.Equal("Signature verified: True", Browser.SignAndPost(Url & query))
    End Sub

    <Fact>
    Public Sub VerifiesOnAPageInASubfolderWithTheSitesProviders()
        Dim subfolder = Path.Combine(SiteFolder, "orders")
        Directory.CreateDirectory(subfolder)
        ' A copy of the page in the subfolder has to find the providers of the site folder, not of
        ' its own folder.
        File.Copy(Path.Combine(SiteFolder, "Default.aspx"), Path.Combine(subfolder, "Default.aspx"), True)
        Try
            Assert.Equal("Signature verified: True", Browser.SignAndPost("http://127.0.0.1:18320/orders/Default.aspx"))
        Finally
            ' The subfolder is deleted in the Finally block, so a failed assertion still leaves
            ' the site folder as it was.
            Directory.Delete(subfolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub RefusesContentSignedOverOtherText()
        Assert.Equal("Signature verified: False", Browser.SignAndPost(Url, "other text"))
    End Sub

    <Fact>
    Public Sub SignCallsTheScriptWithTheMhtOfTheFirstRenderOrOfTheSignRenderWhenDynamic()
        ' Without ?mode=dynamic the MHT comes from the first render, made before the note was
        ' typed; with it the MHT comes from the Sign render, where the input's
        ' value="decaffeinated" shows as value=3D"decaffeinated" because quoted-printable encodes
        ' "=" as "=3D".
        Assert.DoesNotContain("decaffeinated", MhtAfterSignClick(Url))
        Assert.Contains("value=3D""decaffeinated""", MhtAfterSignClick(Url & "?mode=dynamic"))
    End Sub
End Class
