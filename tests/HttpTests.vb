Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports Xunit

''' <summary>
''' Runs against the web-service stand-in (stubs/WebService), started in this process.
''' </summary>
Public Class HttpTests
    Implements IDisposable

    Private ReadOnly miPort As Integer = FreePort()
    Private ReadOnly msUrl As String = "http://127.0.0.1:" & miPort & "/"
    Private moService As WebService.WebService
    Private ReadOnly moHttp As New Ifc8HttpClien
    ''' <summary>
    ''' Events arrive on other threads, so they are gathered in concurrent queues and awaited with
    ''' WaitFor.
    ''' </summary>
    Private ReadOnly moReceived As New Concurrent.ConcurrentQueue(Of Object())
    Private ReadOnly moStates As New Concurrent.ConcurrentQueue(Of Integer)
    Private ReadOnly moMessages As New Concurrent.ConcurrentQueue(Of String)

    Public Sub New()
        ' The second value is Nothing on success; on failure it is a string array of code, message
        ' and method name, as checked below.
        AddHandler moHttp.OnReceived, Sub(ByRef b As String, e As Object) moReceived.Enqueue({b, e})
        AddHandler moHttp.OnChangeState, Sub(s As Integer) moStates.Enqueue(s)
        AddHandler moHttp.OnMonDisplayMess, Sub(l As Integer, m As String) moMessages.Enqueue(m)
        moHttp.HttpUrl = msUrl
        moHttp.HttpOpenMethode = "POST"
    End Sub

    Private Sub StartService(Optional psKey As String = Nothing, Optional psHost As String = "127.0.0.1")
        moService = New WebService.WebService("http://" & psHost & ":" & miPort & "/", psKey)
        moService.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moHttp.PollTimerEnable = False
        moService?.Stop()
    End Sub

    Private Function Init() As Boolean
        Dim lsDescr As String = Nothing
        Return moHttp.HttpInit(lsDescr)
    End Function

    <Fact>
    Public Sub HttpInitDescribesTheConnection()
        Dim lsDescr As String = Nothing
        Assert.True(moHttp.HttpInit(lsDescr))
        ' The description names the URL and the quoted security protocol and ends with " -->
        ' done".
        Assert.Matches("^HttpClienInit \(" & msUrl.Replace(".", "\.") & ", SecurityProtocol="".+""\) --> done$", lsDescr)
        Assert.Equal(-2, moHttp.CommState)
        moHttp.HttpUrl = "no url"
        ' An unparsable URL makes HttpInit throw UriFormatException instead of returning False.
        Assert.Throws(Of UriFormatException)(Function() Init())
    End Sub

    <Fact>
    Public Sub CommAllowStartsAndStopsPolling()
        StartService()
        Assert.True(Init())
        moHttp.RequestHeaderPoll = "ContentType,text/plain"
        ' CommAllow 0 switches the poll timer on and -3 switches it off; only the -3 change is
        ' reported through OnChangeState.
        moHttp.CommAllow = 0
        Assert.True(moHttp.PollTimerEnable)
        moHttp.CommAllow = -3
        Assert.False(moHttp.PollTimerEnable)
        Assert.Equal({-3}, moStates.ToArray())
    End Sub

    <Fact>
    Public Sub SendDataGetsTheAnswerOrTheError()
        StartService("k")
        Assert.True(Init())
        moHttp.RequestHeader = "ContentType,text/plain|IfcAuthKey,x"
        moHttp.IfcAuthKey = "k"
        Assert.True(moHttp.SendData("hello"))
        Assert.True(WaitFor(Function() moReceived.Count = 1))
        Assert.Equal({"hello", Nothing}, moReceived.First())

        ' Two threads may send at the same time.
        Dim laSends = {1, 2}.Select(Function(t) Task.Run(Function() Enumerable.Range(1, 20).All(Function(i) moHttp.SendData(t & "-" & i)))).ToArray()
        ' Two threads with 20 sends each add 40 answers, for 41 in all.
        Assert.True(laSends.All(Function(t) t.Result))
        Assert.True(WaitFor(Function() moReceived.Count = 41))

        moHttp.IfcAuthKey = "other"
        ' SendData still returns True with a wrong key; the 401 arrives only through OnReceived,
        ' with empty data.
        Assert.True(moHttp.SendData("hello"))
        Assert.True(WaitFor(Function() moReceived.Count = 42))
        Dim laErr As String() = moReceived.Last()(1)
        Assert.Equal("", moReceived.Last()(0))
        Assert.Equal(CStr(-2147221343), laErr(0))
        Assert.Contains("401", laErr(1))
        Assert.Equal("HttpGetResponseData", laErr(2))
    End Sub

    <Fact>
    Public Sub PollingDeliversQueuedData()
        StartService()
        Assert.True(Init())
        moHttp.RequestHeader = "Action-Type,SendDataRequest"
        Assert.True(moHttp.SendData("queued"))
        moHttp.PollTimerInterval = 200
        moHttp.PollTimerEnable = True
        Assert.True(WaitFor(Function() moReceived.Count = 1))
        Assert.Equal({"queued", Nothing}, moReceived.First())
        ' Polling stays on after data has been delivered.
        Assert.True(moHttp.PollTimerEnable)
    End Sub

    <Fact>
    Public Sub ConnectionRequestOpensTheWebService()
        StartService()
        Assert.True(Init())
        ' A COM client keeps CommState at what OnChangeState reports.
        AddHandler moHttp.OnChangeState, Sub(s As Integer) moHttp.CommState = s
        moHttp.CommState = -3
        moHttp.RequestHeaderConn = "ContentType,text/plain"
        moHttp.HttpLogin = msUrl
        ' With HttpLogin and a connection header set, CommAllow 0 sends the connection request;
        ' the reported state, WebServState and CommState all end at 0.
        moHttp.CommAllow = 0
        Assert.Equal({0}, moStates.ToArray())
        Assert.Equal(0, moHttp.WebServState)
        Assert.Equal(0, moHttp.CommState)

        ' SendData throws a COMException about CommState while CommState is 0.
        Dim loErr = Assert.Throws(Of COMException)(Function() moHttp.SendData("x"))
        Assert.StartsWith("Insufficient CommState", loErr.Message)
        moHttp.CommAllow = -3
        Assert.Equal({0, -3}, moStates.ToArray())

        ' Without a connection header the request is a GET, which may be repeated.
        moHttp.RequestHeaderConn = ""
        moHttp.HttpReplyTimeOut = 3000
        ' Three open and close cycles, each with a GET connection request, must each bring
        ' CommState back to 0.
        For liTry As Integer = 1 To 3
            moHttp.CommAllow = 0
            Assert.Equal(0, moHttp.CommState)
            moHttp.CommAllow = -3
        Next
    End Sub

    <Fact>
    Public Sub SecurityProtocolsAreParsed()
        Assert.True(moHttp.SetSecProt("Tls12"))
        ' One unknown name fails the whole string and is reported in a message quoting it;
        ' ServicePointManager still holds Tls12 afterwards.
        Assert.False(moHttp.SetSecProt("Tls12|Bogus"))
        Assert.Contains(moMessages, Function(m) m.Contains("""Bogus"""))
        Assert.Equal(Net.SecurityProtocolType.Tls12, Net.ServicePointManager.SecurityProtocol)
    End Sub

    <Fact>
    Public Sub CertificateSettingsTakeEffect()
        moHttp.HttpsCertErrIgnore = True
        Assert.True(moHttp.HttpsCertErrIgnore)
        ' Ignoring errors installs a process-wide validation callback that accepts a chain error.
        Assert.True(Net.ServicePointManager.ServerCertificateValidationCallback(Nothing, Nothing, Nothing, Net.Security.SslPolicyErrors.RemoteCertificateChainErrors))
        moHttp.HttpsCertErrIgnore = False
        Assert.False(moHttp.HttpsCertErrIgnore)

        ' client.cer: a self-signed certificate for CN=ifc8-test-client.
        Dim loCert As New X509Certificate2(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "client.cer"))
        Using loStore As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            loStore.Open(OpenFlags.ReadWrite)
            loStore.Add(loCert)
            Try
                ' Store location, store name and subject are joined by backslashes; leaving out
                ' the location is rejected as an invalid format.
                moHttp.HttpsClientCertInfo = "CURRENT_USER\My\ifc8-test-client"
                Assert.True(Init())
                moHttp.HttpsClientCertInfo = "CURRENT_USER\My\no-such-subject"
                Assert.Contains("not found", Assert.Throws(Of COMException)(Function() Init()).Message)
                moHttp.HttpsClientCertInfo = "My\ifc8-test-client"
                Assert.Contains("Invalid format", Assert.Throws(Of COMException)(Function() Init()).Message)
            Finally
                ' The certificate is removed in Finally, so the user's store is left as before
                ' even when an assertion fails.
                loStore.Remove(loCert)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ProxyCarriesRequestsForUnknownHosts()
        ' "+" makes the listener accept any host name, so requests carrying the proxied host name
        ' still reach it.
        StartService(psHost:="+")
        moHttp.HttpUrl = "http://ifc8-proxy-test.invalid/"
        ' The .invalid name never resolves, so the echo can only arrive through the proxy.
        moHttp.SetHttpProxy("127.0.0.1", miPort)
        Assert.True(Init())
        Assert.True(moHttp.SendData("via proxy"))
        Assert.True(WaitFor(Function() moReceived.Count = 1))
        Assert.Equal({"via proxy", Nothing}, moReceived.First())
    End Sub
End Class
