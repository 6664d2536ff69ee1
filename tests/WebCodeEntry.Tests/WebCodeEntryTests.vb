Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Ralnorix.Dls
Imports Ralnorix.MachineLicense35
Imports Ralnorix.WebCodeEntry
Imports Xunit

' The page the in-process site serves (its web.config maps Default.aspx to it): the control
' (ID "wce", enabling "btn", license for password Pw) in a form; it records the control's events.
Public Class HostPage
    Inherits Page
    Public Const Pw = "wcetest1"
    ''' <summary>
    ''' Only the public half of a fresh RSA key is exported, so the license has a key format the
    ''' control accepts; it is made once per application domain.
    ''' </summary>
    Private Shared ReadOnly Key As String = New RSACryptoServiceProvider().ToXmlString(False)
    ''' <summary>
    ''' Shared because each request gets a new page instance; it lives in the ASP.NET domain, so the
    ''' tests read it through Site.TakeEvents.
    ''' </summary>
    Public Shared Events As New List(Of String)
    Public Entry As New WebCodeEntryControl With {.ID = "wce", .EnableControl = "btn", .ClientLicense = New ClientLicense("WebCodeEntryTests", Pw, Key)}
    ''' <summary>
    ''' The control tree is built here, before view state and posted data are processed, so the
    ''' boxes keep the names "wce$tbctl1" to "wce$tbctl6" across postbacks.
    ''' </summary>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        Dim form As New HtmlForm With {.ID = "form1"}
        form.Controls.Add(Entry)
        form.Controls.Add(New Button With {.ID = "btn"})
        Controls.Add(form)
        ' Each event is recorded as ValidationChecked, IsValid and InstallCode, comma-separated; a
        ' Nothing InstallCode gives an empty third field.
        AddHandler Entry.LicenseCodeEntered, Sub(s, e) Events.Add(e.ValidationChecked & "," & e.IsValid & "," & Entry.InstallCode)
    End Sub
End Class

' Runs requests in the ASP.NET domain that CreateApplicationHost makes; a form makes it a POST.
Public Class Site
    Inherits MarshalByRefObject
    Private Class Request
        Inherits SimpleWorkerRequest
        Private ReadOnly body As Byte()
        Public Sub New(page As String, query As String, form As String, output As TextWriter)
            MyBase.New(page, query, output)
            body = Text.Encoding.ASCII.GetBytes(form)
        End Sub
        Public Overrides Function GetHttpVerbName() As String
            ' Any form body turns the request into a POST; an empty one leaves it a GET.
            Return If(body.Length > 0, "POST", "GET")
        End Function
        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            ' These headers make the runtime parse the preloaded body as posted form fields.
            If index = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If index = HeaderContentLength Then Return body.Length.ToString()
            Return MyBase.GetKnownRequestHeader(index)
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return body
        End Function
        ''' <summary>
        ''' Together with GetPreloadedEntityBody, this tells the runtime the whole body is already
        ''' in hand, so it never reads more.
        ''' </summary>
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
    End Class
    Public Function Fetch(page As String, query As String, Optional form As String = "") As String
        Dim sw As New StringWriter()
        ' ProcessRequest writes the response into the StringWriter, which is returned as the page
        ' text.
        HttpRuntime.ProcessRequest(New Request(page, query, form, sw))
        Return sw.ToString()
    End Function
    Public Function TakeEvents() As String()
        ' Returns the events and clears them, so each test sees only its own. Because a shared
        ' field is per application domain, this method has to run inside the ASP.NET domain, which
        ' is where the Site proxy executes it.
        TakeEvents = HostPage.Events.ToArray()
        HostPage.Events.Clear()
    End Function
End Class

Public Class WebCodeEntryTests

    ''' <summary>
    ''' Started once, when the class is first used, and shared by every test.
    ''' </summary>
    Private Shared ReadOnly web As Site = StartSite()

    ' The site folder sits beside the test assembly; ASP.NET loads assemblies from its bin/.
    Private Shared Function StartSite() As Site
        Dim dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site")
        Directory.CreateDirectory(Path.Combine(dir, "bin"))
        For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            ' Copies every DLL beside the test assembly, HostPage's included, into bin/, from
            ' where the ASP.NET domain loads them.
            File.Copy(f, Path.Combine(dir, "bin", Path.GetFileName(f)), True)
        Next
        File.WriteAllText(Path.Combine(dir, "web.config"), "<configuration><system.web><httpHandlers><add verb=""*"" path=""Default.aspx"" type=""" &
                          GetType(HostPage).AssemblyQualifiedName & """ /></httpHandlers></system.web></configuration>")
        ' Creates the ASP.NET domain rooted at the site folder and returns a proxy to a Site
        ' instance living inside it.
        Return CType(ApplicationHost.CreateApplicationHost(GetType(Site), "/", dir), Site)
    End Function

    ' Posts the six boxes of a dashed code (and extra fields) back to the page html came from.
    Private Shared Function Post(html As String, code As String, Optional extra As String = "") As String
        Dim q = extra
        For Each f In {"__VIEWSTATE", "__EVENTVALIDATION"}
            ' Carries the page's view state and event validation back, otherwise the postback
            ' would not be accepted; "%24" is the URL-encoded "$" of the boxes' names.
            q &= "&" & f & "=" & HttpUtility.UrlEncode(Regex.Match(html, "id=""" & f & """ value=""([^""]*)""").Groups(1).Value)
        Next
        ' The code needs exactly five dashes; "-----" gives six empty boxes, as the callback tests
        ' use.
        Dim parts = code.Split("-"c)
        For i = 0 To 5
            q &= "&wce%24tbctl" & (i + 1) & "=" & parts(i)
        Next
        Return web.Fetch("Default.aspx", "", q)
    End Function

    ''' <summary>
    ''' A fresh installation code rendered as text with the page's license password.
    ''' </summary>
    Private Shared ReadOnly Code As String = New InstallationCode2().Item(HostPage.Pw)

    <Fact>
    Public Sub RendersSixBoxesScriptAndEnableControl()
        Dim html = web.Fetch("Default.aspx", "")
        ' Five boxes, each followed by a dash, then a sixth without one, all inside a span
        ' carrying EnableControl.
        Assert.Matches("<span id=""wce"" EnableControl=""btn"">(<input [^>]*name=""wce\$tbctl[1-5]""[^>]*/>-){5}<input [^>]*name=""wce\$tbctl6""[^>]*/></span>", html)
        Dim scripts = Regex.Matches(html, "<script src=""/WebResource\.axd\?([^""]*)""").Cast(Of Match)()
        ' Some script served through WebResource.axd must define CodeValidated.
        Assert.Contains(scripts, Function(m) web.Fetch("WebResource.axd", HttpUtility.HtmlDecode(m.Groups(1).Value)).Contains("function CodeValidated("))
    End Sub

    ' Mono's callback reply is the event-validation length, "|", then GetCallbackResult.
    <Fact>
    Public Sub CallbackReturnsDashedCodeOnlyForValidCode()
        Dim html = web.Fetch("Default.aspx", "")
        ' A callback with the valid code stripped of dashes returns the dashed code after "0|"; a
        ' 26-character code the license rejects returns an empty result.
        Assert.Equal("0|" & Code, Post(html, "-----", "__CALLBACKID=wce&__CALLBACKPARAM=" & Code.Replace("-", "")))
        Assert.Equal("0|", Post(html, "-----", "__CALLBACKID=wce&__CALLBACKPARAM=AAAAABBBBBCCCCCDDDDDEEEEEF"))
    End Sub

    ' A full valid code raises (checked, valid) with InstallCode set; posting it unchanged raises
    ' nothing; leaving 26 characters raises (False, False).
    <Fact>
    Public Sub PostbackRaisesLicenseCodeEntered()
        web.TakeEvents()
        ' The first post raises an event; the second posts the same code, already in the page's
        ' state, and raises nothing; the third leaves 26 characters and raises (False, False) with
        ' no InstallCode.
        Dim html = Post(web.Fetch("Default.aspx", ""), Code)
        html = Post(html, Code)
        Post(html, Code.Remove(Code.Length - 1))
        Assert.Equal({"True,True," & Code, "False,False,"}, web.TakeEvents())
    End Sub

    ' InstallCode is Nothing before the control's Load and for a full code the license refuses.
    <Fact>
    Public Sub InstallCodeIsNothingBeforeLoadAndForInvalidCode()
        Assert.Null(New WebCodeEntryControl().InstallCode)
        web.TakeEvents()
        Post(web.Fetch("Default.aspx", ""), "AAAAA-BBBBB-CCCCC-DDDDD-EEEEE-F")
        Assert.Equal({"True,False,"}, web.TakeEvents())
    End Sub

    ' The example site (built into examples/WebCodeEntrySite/bin) under .ci/webhost.
    <Fact>
    Public Sub ExamplePageUnderWebHostShowsControl()
        ' Four levels up from the test output folder is taken as the repository root, where
        ' .ci/webhost sits.
        Dim root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
        Dim host = Function(args As String)
                       Dim p = Process.Start(New ProcessStartInfo("bash", ".ci/webhost " & args) With {.WorkingDirectory = root, .UseShellExecute = False})
                       ' Waits up to 150 s; success needs the script to exit within that time and
                       ' with code 0.
                       Return p.WaitForExit(150000) AndAlso p.ExitCode = 0
                   End Function
        Assert.True(host("start examples/WebCodeEntrySite 18470"))
        Try
            Dim html = New Net.WebClient().DownloadString("http://127.0.0.1:18470/")
            Assert.Matches("<span id=""CodeEntry"" EnableControl=""InstallButton"">(<input [^>]*/>-){5}<input ", html)
        Finally
            ' Stops the host in Finally, so it is shut down even when the download or the match
            ' fails.
            host("stop 18470")
        End Try
    End Sub
End Class
