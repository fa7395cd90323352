''' <summary>
''' Does what a browser and the page's script (My.Resources Scripts) do, for a page with a SignPanel.
''' </summary>
Public Module Browser

    Public Function Send(ByVal url As String, ByVal form As String, ByVal cookies As CookieContainer) As String
        ' A shared CookieContainer keeps the ASP.NET session cookie across the GET and the
        ' postbacks.
        Dim request = CType(WebRequest.Create(url), HttpWebRequest)
        request.CookieContainer = cookies
        ' A form of Nothing sends a GET request.
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim bytes = Text.Encoding.UTF8.GetBytes(form)
            request.GetRequestStream().Write(bytes, 0, bytes.Length)
        End If
        ' StreamReader decodes the answer as UTF-8 unless the stream begins with a byte-order
        ' mark.
        Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Function Field(ByVal page As String, ByVal name As String) As String
        ' The pattern depends on ASP.NET rendering name, id and value in that order; with no match
        ' it returns "", and HtmlDecode turns entities such as &amp; back into text.
        Return HttpUtility.HtmlDecode(Regex.Match(page, "name=""" & Regex.Escape(name) & """ id=""[^""]*"" value=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>
    ''' The page's hidden fields with the values given (name, value, ...), as a posted form.
    ''' </summary>
    Public Function PostBack(ByVal page As String, ByVal ParamArray values As String()) As String
        Dim fields As New Dictionary(Of String, String)
        ' Every hidden input, such as view state, is posted back with the value the page gave it.
        For Each hidden As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)""")
            fields(hidden.Groups(1).Value) = Field(page, hidden.Groups(1).Value)
        Next
        For i = 0 To values.Length - 1 Step 2
            ' The values must come in name/value pairs, and a given name overrides a hidden field
            ' of the same name.
            fields(values(i)) = values(i + 1)
        Next
        ' UrlEncode writes spaces as "+", so the note becomes "Two+of+them+decaffeinated.".
        Return String.Join("&", fields.Select(Function(f) HttpUtility.UrlEncode(f.Key) & "=" & HttpUtility.UrlEncode(f.Value)))
    End Function

    ''' <summary>
    ''' Clicks Sign (with a note typed in), signs the MHT of the answer (or other text) and posts it back.
    ''' Returns the page's answer.
    ''' </summary>
    Public Function SignAndPost(ByVal url As String, Optional ByVal otherText As String = Nothing) As String
        Dim cookies As New CookieContainer()
        ' The first GET provides the view state and the session cookie.
        Dim page = Send(url, Nothing, cookies)
        ' Posting SignButton=Sign makes ASP.NET treat the Sign button as clicked.
        page = Send(url, PostBack(page, "Note", "Two of them decaffeinated.", "SignButton", "Sign"), cookies)
        If Not page.Contains("sign();") Then Return "The page does not call sign()."

        ' The provider number, the providers folder and the clearPin flag are read from the script
        ' variables the page emits; the folder is taken relative to this program's base directory.
        Dim provider = CInt(Regex.Match(page, "prinoRenProvider = (\d+)").Groups(1).Value)
        Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Regex.Match(page, "prinoRenProvidersFolder = '([^']*)'").Groups(1).Value)
        Dim clearPin = Boolean.Parse(Regex.Match(page, "prinoRenClearPin = (\w+)").Groups(1).Value)
        ' The ActiveX class is created from its ProgID and called late-bound, just as the page's
        ' script would call it.
        Dim result = CreateObject("PrinoRen.Web.Services").GetCertAndSign(If(otherText, Field(page, "__PrinoRen.Web.MhtContent")), "content.mht", provider, folder, clearPin)
        ' A one-character Text is taken as a failure code and reported.
        If result.Text.Length = 1 Then Return "Signing failed: " & result.Text

        ' The __doPostBack target and argument are taken from the page's script, so the final post
        ' raises the same server event.
        Dim postBackScript = Regex.Match(page, "function prinoRenPostBack\(\) { __doPostBack\('([^']*)','([^']*)'\)")
        page = Send(url, PostBack(page, "__PrinoRen.Web.SignedContent", result.Text, "__PrinoRen.Web.Cert", result.CertificateSerialNumber,
                                  "__EVENTTARGET", postBackScript.Groups(1).Value, "__EVENTARGUMENT", postBackScript.Groups(2).Value), cookies)
        ' Returns the text of the Result span, or "" if the page has none.
        Return Regex.Match(page, "<span id=""Result"">([^<]*)</span>").Groups(1).Value
    End Function
End Module
