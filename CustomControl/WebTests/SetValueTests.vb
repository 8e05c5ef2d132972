Imports System.IO
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports Xunit

Namespace Tests
    ''' <summary>Lives in the ASP.NET AppDomain of the site; runs one request through HttpRuntime without a server.</summary>
    Public Class PageHost
        Inherits MarshalByRefObject

        ''' <summary>
        ''' A worker request that records the response status and signals when the request has
        ''' ended.
        ''' </summary>
        Private Class Request
            Inherits SimpleWorkerRequest
            ''' <summary>
            ''' Get blocks on this event, since ProcessRequest can return before the request
            ''' finishes.
            ''' </summary>
            Public ReadOnly Done As New ManualResetEvent(False)
            Public Status As Integer
            Public Sub New(sPage As String, sQuery As String, output As TextWriter)
                MyBase.New(sPage, sQuery, output)
            End Sub
            Public Overrides Sub SendStatus(iStatusCode As Integer, sStatusDescription As String)
                ' The last status sent is kept so Get can put it at the front of the result.
                Status = iStatusCode
                MyBase.SendStatus(iStatusCode, sStatusDescription)
            End Sub
            Public Overrides Sub EndOfRequest()
                MyBase.EndOfRequest()
                ' Set after the base call, so the page output is complete once Get stops waiting.
                Done.Set()
            End Sub
        End Class

        ''' <summary>Returns the status code, a line feed and the page's HTML.</summary>
        Public Function [Get](sPage As String, sQuery As String) As String
            Dim sw As New StringWriter()
            Dim r As New Request(sPage, sQuery, sw)
            ' The page writes into sw, an in-memory StringWriter, rather than to a network
            ' connection.
            HttpRuntime.ProcessRequest(r)
            ' the request may end on another thread
            If Not r.Done.WaitOne(TimeSpan.FromSeconds(60)) Then Throw New TimeoutException(sPage)
            ' For example "200", a line feed, then the HTML, which is why the tests use StartsWith
            ' on the code.
            Return r.Status & vbLf & sw.ToString()
        End Function

        Public Overrides Function InitializeLifetimeService() As Object
            ' Returning Nothing gives the remoting lease no expiry, so the proxy held across tests
            ' stays usable.
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' One shared host serves every test in this class, so the site domain is created only once.
    ''' </summary>
    Public Class SetValueTests
        ' the test runner shadow-copies this dll, so the site is found from the domain's base folder
        Private Shared ReadOnly m_Host As PageHost = CType(ApplicationHost.CreateApplicationHost(GetType(PageHost), "/",
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site")), PageHost)

        <Fact>
        Public Sub ExamplePageCopiesSessionValueIntoLabel()
            Dim sHtml = m_Host.Get("Default.aspx", "name=Ada")
            Assert.StartsWith("200", sHtml)
            Assert.Contains("<span id=""lblGreeting"">Ada</span>", sHtml)
        End Sub

        <Fact>
        Public Sub ViewStateValueIsCopiedIntoLabel()
            Dim sHtml = m_Host.Get("ViewState.aspx", "name=Grace")
            Assert.StartsWith("200", sHtml)
            Assert.Contains("<span id=""lblGreeting"">Grace</span>", sHtml)
        End Sub

        <Fact>
        Public Sub MissingTargetControlFailsTheRequest()
            Dim sHtml = m_Host.Get("MissingTarget.aspx", "")
            ' The failing page is expected to come back as a 500 error page naming both the
            ' exception type and the method it came from.
            Assert.StartsWith("500", sHtml)
            Assert.Contains("System.ArgumentException", sHtml)
            Assert.Contains("CustomControl.SetValue.OnInit", sHtml)
        End Sub
    End Class
End Namespace
