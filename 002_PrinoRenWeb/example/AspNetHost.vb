Imports System.Web.Hosting

''' <summary>
''' ASP.NET in the site's application domain: one request in, its answer out.
''' </summary>
Public Class AspNetHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' CreateApplicationHost creates a new application domain with "/" mapped to the site folder
    ''' and returns a proxy to an AspNetHost created there, which is why the class derives from
    ''' MarshalByRefObject.
    ''' </summary>
    Public Shared Function Create(ByVal site As String) As AspNetHost
        Return CType(ApplicationHost.CreateApplicationHost(GetType(AspNetHost), "/", site), AspNetHost)
    End Function

    ''' <summary>
    ''' This runs in the site's domain; the arguments come in across the boundary, and the
    ''' AspNetAnswer goes back by serialization.
    ''' </summary>
    Public Function Process(ByVal method As String, ByVal page As String, ByVal query As String, ByVal headers As Dictionary(Of String, String), ByVal body As Byte()) As AspNetAnswer
        Dim worker As New WorkerRequest(method, page, query, headers, body)
        HttpRuntime.ProcessRequest(worker)
        ' ProcessRequest can return before the page finishes, so the call blocks until
        ' EndOfRequest sets Ended and Answer is complete.
        worker.Ended.WaitOne()
        Return worker.Answer
    End Function

    ''' <summary>
    ''' Returning Nothing gives the remoting lease no expiry, so the proxy held in the caller's
    ''' domain stays usable between requests.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' Serializable so that the answer is copied by value back to the calling domain.
''' </summary>
<Serializable>
Public Class AspNetAnswer
    ''' <summary>
    ''' A status of 200 and an empty body remain the answer when ASP.NET never sets them.
    ''' </summary>
    Public Status As Integer = 200
    Public Headers As New List(Of KeyValuePair(Of String, String))
    Public Body As Byte() = {}
End Class

''' <summary>
''' Hands the method, headers and body to ASP.NET and gathers its status, headers and body.
''' </summary>
Friend Class WorkerRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly _page As String
    Private ReadOnly _method As String
    Private ReadOnly _headers As Dictionary(Of String, String)
    Private ReadOnly _body As Byte()
    Private ReadOnly _output As New MemoryStream()
    Public ReadOnly Answer As New AspNetAnswer()
    Public ReadOnly Ended As New Threading.ManualResetEvent(False)

    Public Sub New(ByVal method As String, ByVal page As String, ByVal query As String, ByVal headers As Dictionary(Of String, String), ByVal body As Byte())
        ' Output goes to TextWriter.Null because the Send overrides below capture the response.
        MyBase.New(page, query, TextWriter.Null)
        _page = page
        _method = method
        ' The copy looks up header names without regard to case, so ASP.NET finds "Content-Type"
        ' however the caller's keys are cased.
        _headers = New Dictionary(Of String, String)(headers, StringComparer.OrdinalIgnoreCase)
        _body = body
    End Sub

    ' The page may stand in a subfolder; SimpleWorkerRequest would take all after its first "/" as path info.
    Public Overrides Function GetUriPath() As String
        Return "/" & _page
    End Function

    Public Overrides Function GetFilePath() As String
        Return "/" & _page
    End Function

    Public Overrides Function GetPathInfo() As String
        ' No path info, since the whole page path is the file path.
        Return ""
    End Function

    Public Overrides Function GetFilePathTranslated() As String
        ' The physical file, for example the site folder plus "Default.aspx", or plus
        ' "sub/Page.aspx" for a page in a subfolder.
        Return Path.Combine(GetAppPathTranslated(), _page)
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return _method
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        ' Known headers are looked up by name in the same dictionary as the others, for example
        ' the Content-Type index resolves to "Content-Type".
        Return GetUnknownRequestHeader(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        Dim value As String = Nothing
        _headers.TryGetValue(name, value)
        ' Nothing when the header is absent, which ASP.NET treats as a missing header.
        Return value
    End Function

    ''' <summary>
    ''' The whole body is handed over at once, so both lengths below equal the body's length and
    ''' nothing more is read.
    ''' </summary>
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return _body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return _body.Length
    End Function

    Public Overrides Function GetPreloadedEntityBodyLength() As Integer
        Return _body.Length
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        ' Only the code is kept; the status description is dropped.
        Answer.Status = statusCode
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        ' Known headers are stored by name, like the others, so Program can copy them all in one
        ' loop.
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Answer.Headers.Add(New KeyValuePair(Of String, String)(name, value))
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        ' Output arrives in pieces, and each is appended to the buffer.
        _output.Write(data, 0, length)
    End Sub

    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        ' This is a snapshot of the output so far; EndOfRequest replaces it with the final body.
        Answer.Body = _output.ToArray()
    End Sub

    Public Overrides Sub EndOfRequest()
        Answer.Body = _output.ToArray()
        ' Ended is set only after the final body is stored, which releases Process.
        Ended.Set()
    End Sub
End Class
