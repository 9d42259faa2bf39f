' Wraps HttpWebRequest for a client that sends text to one web service URL, probes or opens the
' connection through a separate login URL, and can poll that service for queued data.
' HttpClienInit resets the state fields and loads an optional client certificate, and CommAllow
' then starts or stops the link. A connect timer calls StateReq, which calls ConnectRequest, until
' the service answers, and a poll timer calls ReceiveDataRequest while polling is active. HttpSend
' writes a request body and reads the reply on its own thread. Replies, errors and state changes
' go back to the owner only through the OnReceived, ChangeState and OnMonDisplayMess events.
' HttpSend, ConnectRequest and ReceiveDataRequest share webRequestLock.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Cache
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Timers

Friend Class CommHttpClien

    ''' <summary>
    ''' Filled by HttpClienInit from ClientCertInfo; only the first certificate found is attached to
    ''' requests, in WebRequestInit.
    ''' </summary>
    Private moClientCerts As X509Certificate2Collection
    Friend Property ClientCertInfo As String
    Friend Property HttpProxy As WebProxy
    Friend Property HttpOpenMethode As String
    Friend Property RequestHeader As String
    Friend Property RequestHeaderPoll As String
    Friend Property HttpUrl As String
    Friend Property HttpUsr As String
    Friend Property HttpPw As String
    Friend Property HttpLogin As String
    ''' <summary>
    ''' True from the moment HttpSend takes webRequestLock until the response thread has started;
    ''' the CommAllow setter polls this flag, not the lock.
    ''' </summary>
    Private mbSendInProgress As Boolean = False
    ''' <summary>
    ''' HttpSend waits for this lock with Monitor.Enter, while ConnectRequest and ReceiveDataRequest
    ''' use TryEnter and take another path if it is busy.
    ''' </summary>
    Private ReadOnly webRequestLock As New Object
    Friend Property ResolveTimeOut As Integer = -1
    Friend Property ConnectTimeOut As Integer = 60000
    ''' <summary>
    ''' Used here only to derive the connect timer interval in the CommAllow setter: 1.2 × 30000
    ''' gives a retry every 36000 ms.
    ''' </summary>
    Friend Property SendTimeout As Integer = 30000
    Friend Property ReceiveTimeOut As Integer = 30000
    ''' <summary>
    ''' Serves both as the timeout of every HttpWebRequest and as the longest time the CommAllow
    ''' setter waits for a running send to finish.
    ''' </summary>
    Friend Property HttpReplyTimeOut As Integer = 99000

    ''' <summary>
    ''' Its Enabled flag is the AutoReConn property; each tick retries the connection through
    ''' StateReq.
    ''' </summary>
    Private WithEvents ConnectTimer As New Timers.Timer
    Private ReadOnly moConnectTimerLock As New Object
    Friend Property State As Comm
    Friend Property WebServState As Comm
    ''' <summary>
    ''' Starts at Disbl, so HttpClienClose before HttpClienInit leaves CommAllow untouched.
    ''' </summary>
    Private miStateAllow As Comm = Comm.Disbl
    Friend Property RequestHeaderConn As String
    ''' <summary>
    ''' Body sent by ConnectRequest, and also the text the service must echo back for its DestResult
    ''' header to be read.
    ''' </summary>
    Private Const CONNECT_REQ_OPEN = "Open"
    Private Const CONNECT_REQ_CLOSE = "Close"
    Friend Property IfcAuthKey As String

    Friend Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Must run before any send or connect, because it sets State, WebServState and the allowed
    ''' state to Off and builds the certificate list; a malformed HttpUrl makes New Uri throw, and
    ''' the exception is rethrown to the caller.
    ''' </summary>
    Friend Function HttpClienInit(ByRef psResultDescr As String) As Boolean
        Dim lsProxyConfig As String = String.Empty
        Try
            WebServState = Comm.Off
            State = Comm.Off
            miStateAllow = Comm.Off
            ' With the allowed state now Off, this also turns polling off, since the AutoReConn
            ' setter enables polling only for Sync.
            AutoReConn = False
            Dim loUri As New Uri(HttpUrl)

            ' Only for reporting: the system proxy is looked up for the URL, but requests use it
            ' only if HttpProxy is not set.
            If (Not WebRequest.DefaultWebProxy.IsBypassed(loUri)) Then
                lsProxyConfig = WebRequest.DefaultWebProxy.GetProxy(loUri).OriginalString
            End If
            ' An empty ClientCertInfo skips the lookup and keeps whatever list an earlier call
            ' left in moClientCerts; an invalid one makes GetClientCerts throw a COMException out
            ' of this method.
            If (Not String.IsNullOrEmpty(ClientCertInfo)) Then
                moClientCerts = GetClientCerts(ClientCertInfo)
            End If
            psResultDescr = "HttpClienInit (" & HttpUrl
            If Not (String.IsNullOrEmpty(lsProxyConfig)) Then
                psResultDescr &= "/Proxy=" & lsProxyConfig
            End If
            ' Flag enums print as "Tls11, Tls12"; replacing ", " with "|" shows them in the same
            ' format that SetSecProt accepts.
            psResultDescr &= ", SecurityProtocol=""" & ServicePointManager.SecurityProtocol.ToString.Replace(", ", "|") & """) --> done"
            Return True

        Catch loEx As Exception
            Throw loEx
        End Try
    End Function

    ''' <summary>
    ''' CommAllow is lowered first, while both timers still exist, because the setter reads and sets
    ''' them; the timers are then stopped and the fields set to Nothing.
    ''' </summary>
    Friend Function HttpClienClose() As Boolean
        If miStateAllow > Comm.Disbl Then
            ' Skipped when nothing was ever enabled, so closing an uninitialised client touches no
            ' timer or event.
            CommAllow = Comm.Off
        End If
        StopAndKillTimer(ConnectTimer)
        StopAndKillTimer(moPollTimer)
        Return True
    End Function

    ''' <summary>
    ''' The setter does work only when the value changes; lowering waits for a running send, and
    ''' raising starts a first connection attempt at once.
    ''' </summary>
    Friend Property CommAllow As Comm
        Get
            Return miStateAllow
        End Get

        Set(ByVal value As Comm)
            If (value <> miStateAllow) Then
                miStateAllow = value
                Try
                    ' Lowering branch: reconnect stops first, so no timer tick tries to reconnect
                    ' while the client waits for a send.
                    If (value <= Comm.Disbl And value < State) Then
                        AutoReConn = False
                        If (mbSendInProgress) Then
                            'wait for a given time (HttpReplyTimeOut) that the thread ends automatically
                            Dim ldTimeOut = DateTime.Now.AddMilliseconds(HttpReplyTimeOut)
                            ' Polled every 50 ms: with the default HttpReplyTimeOut of 99000 ms
                            ' that is at most about 1980 checks before giving up.
                            Do While ldTimeOut > DateTime.Now AndAlso mbSendInProgress
                                System.Threading.Thread.Sleep(50)
                            Loop
                            moPollTimer.Enabled = False
                            'when timeout has reached and the send is still active then reset the flag and raise an error
                            If (mbSendInProgress) Then
                                mbSendInProgress = False
                                Throw New COMException("TimeOut on HttpOpenRequest occurred", -2147221344) With {.Source = Reflection.MethodBase.GetCurrentMethod.Name}
                            End If
                        End If
                        ' Raised only when the wait ended without a timeout, since the timeout
                        ' path throws before reaching here.
                        RaiseEvent ChangeState(value)

                    ElseIf (value > Comm.Disbl And value > State) Then
                        ' Interval is set before StateReq so that, if the first attempt fails and
                        ' AutoReConn starts the timer, retries use it.
                        ConnectTimer.Interval = 1.2 * SendTimeout
                        ' A first attempt runs at once, on the caller's thread; only if it fails
                        ' does the timer take over retries.
                        If (StateReq() < Comm.Off) Then
                            RaiseEvent OnMonDisplayMess(MessType.LineMessLvl3, "HttpClien --> connection with WebService could not be established")
                            AutoReConn = True
                        End If
                    End If
                Catch loEx As Exception
                    Throw loEx
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' Asks for a connection only while State is below Off and the allowed state is Sync; otherwise
    ''' it only re-reads State. Every exception is caught here and turned into Off.
    ''' </summary>
    Friend Function StateReq() As Comm
        StateReq = State
        Try
            ' ConnectRequest may throw a COMException or WebException; both are handled by the
            ' Catch blocks below.
            If State < Comm.Off And miStateAllow = Comm.Sync Then
                StateReq = ConnectRequest()
            End If
            If StateReq = Comm.Off Then
                'stop connection monitor
                AutoReConn = False
            End If
            ' The new state is passed on only through this event; apart from HttpClienInit, this
            ' class never assigns State.
            If StateReq <> State Then
                RaiseEvent ChangeState(StateReq)
            End If
            ' The return value is State read after the event, not the ConnectRequest result, so it
            ' reflects only what a ChangeState handler stored.
            StateReq = State

        Catch loEx As WebException
            StateReq = Comm.Off
            ' ConnectFailure is left silent because it repeats on every timer tick while the
            ' service is down.
            If loEx.Status <> WebExceptionStatus.ConnectFailure Then
                RaiseEvent OnMonDisplayMess(MessType.LineMessLvl1_Err, "HttpClien(" & loEx.Status.ToString & ") --> " & loEx.Message)
            End If
        Catch loEx As Exception
            StateReq = Comm.Off
            RaiseEvent OnMonDisplayMess(MessType.LineMessLvl1_Err, "HttpClien(" & loEx.ToString & ") --> " & loEx.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True once the body is written; the reply comes later as an OnReceived event from a
    ''' separate thread. Failures are thrown as COMException.
    ''' </summary>
    Friend Function HttpSend(ByVal psBuffer As String) As Boolean
        Dim lbResult As Boolean = False
        Dim loErr As COMException = Nothing
        Dim lbLockTaken As Boolean = False
        ' Sending is allowed only in state Off; any other state throws right away and does not
        ' start reconnect.
        If State = Comm.Off Then
            Try
                ' mbSendInProgress is True only while a call holds webRequestLock, which is what
                ' the CommAllow setter waits on.
                Monitor.Enter(webRequestLock, lbLockTaken)
                mbSendInProgress = True
                ' The request is built under webRequestLock, so it cannot overlap a connection
                ' request or a poll that holds the lock.
                Dim loHttpReq As HttpWebRequest = WebRequest.Create(HttpUrl)
                loHttpReq.Timeout = HttpReplyTimeOut
                loHttpReq.Method = HttpOpenMethode
                Try
                    Dim lyRequestBody As Byte() = Encoding.UTF8.GetBytes(psBuffer)
                    If WebRequestSend(RequestHeader, loHttpReq, lyRequestBody) Then
                        lbResult = True
                    End If
                Catch loEx As Exception
                    ' Any failure while sending, including an unreachable server, ends up as this
                    ' one error code; the original exception is not kept.
                    loErr = New COMException("HttpWebRequest failed on send data", -2147221343) With {.Source = Reflection.MethodBase.GetCurrentMethod.Name}
                End Try

                If lbResult Then
                    ' The reply is read on a new thread so HttpSend returns without waiting up to
                    ' HttpReplyTimeOut; webRequestLock is released as soon as this thread starts.
                    With New Thread(
                        Sub(poAnyObject)
                            HttpGetResponseData(poAnyObject)
                        End Sub)
                        .Name = "HTTP_GetResponseData"
                        ' A foreground thread keeps the process alive until the reply has been
                        ' read or has timed out.
                        .IsBackground = False
                        .Start(loHttpReq)
                    End With
                End If
            Finally
                ' Releases the lock only if this call took it, clearing the flag first.
                If lbLockTaken Then
                    mbSendInProgress = False
                    Monitor.Exit(webRequestLock)
                End If
            End Try
        Else
            ' Error code -2147221342 marks a send tried in the wrong state, as opposed to
            ' -2147221343 for a failed transfer.
            loErr = New COMException("Insufficient CommState:""" & State.ToString & """ to send data", -2147221342) With {.Source = Reflection.MethodBase.GetCurrentMethod.Name}
        End If
        ' Reconnect starts only if the failure happened in state Off, then the error is thrown to
        ' the caller.
        If Not loErr Is Nothing Then
            If State = Comm.Off Then
                AutoReConn = True
            End If
            Throw loErr
        End If
        Return lbResult
    End Function

    ''' <summary>
    ''' Runs on the HTTP_GetResponseData thread; nothing is thrown from here, and every outcome goes
    ''' out through OnReceived or ChangeState.
    ''' </summary>
    Private Sub HttpGetResponseData(ByVal HttpReq As HttpWebRequest)
        Dim loErr As COMException = Nothing
        Try
            HttpReq.CachePolicy = New RequestCachePolicy(RequestCacheLevel.BypassCache)
            Using loHttpResp As WebResponse = HttpReq.GetResponse
                Using objStrmReader As New StreamReader(loHttpResp.GetResponseStream, Encoding.UTF8, True)
                    ' The body is read as text, auto-detecting the encoding from a byte-order
                    ' mark, then encoded as UTF-8 again for OnReceivedData.
                    Dim lyResponse As Byte() = Encoding.UTF8.GetBytes(objStrmReader.ReadToEnd)
                    objStrmReader.Close()
                    ' A reply without an Action-Type header is treated as plain data and passed on
                    ' with no error.
                    If (loHttpResp.Headers("Action-Type") Is Nothing) Then
                        '*** raising event via call back function of received data ***
                        OnReceivedData(lyResponse, loErr)

                    ElseIf loHttpResp.Headers("Action-Type") = "SendDataResponse" Then
                        ' DestResult "ERROR" in any case becomes an error carrying the body; a
                        ' missing DestResult header makes ToUpper throw, and the Catch below
                        ' reports it as a failed response.
                        If loHttpResp.Headers("DestResult").ToUpper = "ERROR" Then
                            loErr = New COMException("Received Error via Action-Type=""" & loHttpResp.Headers("Action-Type") & """: " & Encoding.UTF8.GetString(lyResponse), -2147221344) With {.Source = Reflection.MethodBase.GetCurrentMethod.Name}
                        ElseIf loHttpResp.Headers("DestResult") <> Comm.Sync.ToString Then
                            RaiseEvent ChangeState(Comm.Asyn)
                        End If
                    Else
                        loErr = New COMException("Unexpected Action-Type=""" & loHttpResp.Headers("Action-Type") & """ in response on SendDataRequest, received data will be ignored!", -2147221344) With {.Source = Reflection.MethodBase.GetCurrentMethod.Name}
                    End If
                End Using
            End Using

        Catch loEx As Exception
            ' Covers timeouts, HTTP error status codes and header problems alike, all with the
            ' same error code.
            loErr = New COMException("HttpWebResponse failed: " & loEx.Message, -2147221343) With {.Source = Reflection.MethodBase.GetCurrentMethod.Name}
        End Try
        ' An error is delivered as an empty string with the exception attached, so handlers must
        ' check poComErr before using the text.
        If Not loErr Is Nothing Then
            '*** raising event via call back function of received data ***
            OnReceivedData(New Byte() {}, loErr)
            If State = Comm.Off Then
                AutoReConn = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reading this property after HttpClienClose would use a ConnectTimer field that is Nothing.
    ''' </summary>
    Private Property AutoReConn As Boolean
        Get
            Return ConnectTimer.Enabled
        End Get

        Set(ByVal value As Boolean)
            ' The connect timer and polling are exclusive: polling runs only when reconnect is off
            ' and the allowed state is Sync. After HttpClienClose there is no timer left to set.
            If Not ConnectTimer Is Nothing Then ConnectTimer.Enabled = value
            If Not value And miStateAllow = Comm.Sync Then
                PollReceiveData = True
            Else
                PollReceiveData = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when a connection header is configured, which selects the POST "Open" request in
    ''' ConnectRequest instead of a plain GET.
    ''' </summary>
    Private ReadOnly Property ConnReqMode As Boolean
        Get
            Return Not (String.IsNullOrEmpty(RequestHeaderConn))
        End Get
    End Property

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on thread-pool threads, so ticks may overlap when a
    ''' connection attempt is slower than the interval.
    ''' </summary>
    Private Sub ConnectTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles ConnectTimer.Elapsed
        ' A tick that finds the previous one still running is dropped instead of queued.
        If Monitor.TryEnter(moConnectTimerLock) Then 'does not wait, exit immediately
            ' Announces Off again on each tick while the state is still Off, before trying to
            ' connect.
            If State = Comm.Off Then
                RaiseEvent ChangeState(Comm.Off)
            End If
            ' WebServState tells the two failures apart: Sync means the login URL answered, so the
            ' service is up but has not granted the connection.
            If (StateReq() <= Comm.Asyn) Then
                If (WebServState <= Comm.Asyn) Then
                    RaiseEvent OnMonDisplayMess(MessType.LineMessLvl3, "HttpClien --> connection with WebService could not be established")
                Else
                    RaiseEvent OnMonDisplayMess(MessType.LineMessLvl3, "HttpClien --> WebService is reachable but not ready for connection")
                End If
            End If
            Monitor.Exit(moConnectTimerLock)
        End If
    End Sub

    ''' <summary>
    ''' Callers here use the default pbOpen, so the body is always "Open". WebServState moves up to
    ''' Asyn before the request and to Sync once any response arrives. The returned value stays
    ''' State unless the reply grants Sync or Asyn.
    ''' </summary>
    Private Function ConnectRequest(Optional ByVal pbOpen As Boolean = True) As Comm
        ConnectRequest = State
        Try
            ' When the lock is busy because a send or poll is running, this falls through to the
            ' GET probe even if a connection header is configured.
            If (ConnReqMode AndAlso Monitor.TryEnter(webRequestLock)) Then
                Try
                    RaiseEvent OnMonDisplayMess(MessType.LineMessLvl3, "HttpClien --> send connection request(POST) to WebService")
                    Dim loHttpReq As HttpWebRequest = WebRequest.Create(HttpLogin)
                    loHttpReq.Method = "POST"
                    loHttpReq.Timeout = HttpReplyTimeOut
                    Dim lyRequestBody As Byte() = If(pbOpen, Encoding.UTF8.GetBytes(CONNECT_REQ_OPEN), Encoding.UTF8.GetBytes(CONNECT_REQ_CLOSE))
                    ' Asyn marks that a request to the service was started; it is raised to Sync
                    ' only below, once a response arrives.
                    If WebServState < Comm.Asyn Then
                        WebServState = Comm.Asyn
                    End If
                    If WebRequestSend(RequestHeaderConn, loHttpReq, lyRequestBody) Then
                        loHttpReq.CachePolicy = New RequestCachePolicy(RequestCacheLevel.BypassCache)
                        Dim loResponse = String.Empty
                        Try
                            Using loResp As WebResponse = loHttpReq.GetResponse
                                ' Any response, even one with an unexpected body, proves the
                                ' service is reachable.
                                WebServState = Comm.Sync ' --> set only if the connection request returned without error
                                Using objStrmReader As New StreamReader(loResp.GetResponseStream)
                                    loResponse = objStrmReader.ReadToEnd
                                    objStrmReader.Close()
                                End Using
                                ' The reply must carry an Action-Type header and echo "Open" or
                                ' "Close"; for example, body "Open" with DestResult "Sync" returns
                                ' Sync, while DestResult "Off" leaves the result at State.
                                If Not loResp.Headers("Action-Type") Is Nothing Then
                                    If (loResponse = CONNECT_REQ_OPEN) Then
                                        If loResp.Headers("DestResult") = Comm.Sync.ToString Then
                                            ConnectRequest = Comm.Sync
                                        ElseIf loResp.Headers("DestResult") = Comm.Asyn.ToString Then
                                            ConnectRequest = Comm.Asyn
                                        End If
                                    ElseIf (loResponse = CONNECT_REQ_CLOSE) Then
                                        If loResp.Headers("DestResult") = Comm.Asyn.ToString Then
                                            ConnectRequest = Comm.Asyn
                                        End If
                                    End If
                                Else
                                    Throw New COMException("HttpWebRequest rejected: """ & loResponse & """", -2147221343) With {.Source = Reflection.MethodBase.GetCurrentMethod.Name}
                                End If
                            End Using
                        Catch loEx As WebException
                            ' An HTTP error status makes GetResponse throw; the error body is read
                            ' so the thrown message shows the service's reason.
                            If loEx.Status = WebExceptionStatus.ProtocolError Then
                                If Not loEx.Response Is Nothing Then
                                    Using objStrmReader As New StreamReader(loEx.Response.GetResponseStream)
                                        loResponse = objStrmReader.ReadToEnd
                                        objStrmReader.Close()
                                    End Using
                                End If
                                Throw New COMException("HttpWebRequest rejected: """ & loResponse & """ --> " & loEx.Message, -2147221343) With {.Source = Reflection.MethodBase.GetCurrentMethod.Name}
                            ElseIf loEx.Status = WebExceptionStatus.Timeout Then
                                ' A timeout is not thrown; the result stays at State and the next
                                ' timer tick tries again. Other WebException statuses are dropped
                                ' the same way.
                                WebServState = Comm.Asyn
                            End If
                        End Try
                    End If
                Finally
                    Monitor.Exit(webRequestLock)
                End Try
            Else
                RaiseEvent OnMonDisplayMess(MessType.LineMessLvl3, "HttpClien --> send connection request(GET) to WebService")
                ' The GET probe sends no body and no configured headers, and neither the proxy nor
                ' a certificate is applied to it.
                Dim loHttpReq As HttpWebRequest = WebRequest.Create(HttpLogin)
                loHttpReq.Method = "GET"
                loHttpReq.Timeout = HttpReplyTimeOut
                If WebServState < Comm.Asyn Then
                    WebServState = Comm.Asyn
                End If
                Try
                    Using loResp As HttpWebResponse = loHttpReq.GetResponse
                        WebServState = Comm.Sync
                    End Using
                Catch loEx As Exception
                    ' Failures are classified by the request's Connection property instead of by
                    ' the exception type.
                    If loHttpReq.Connection Is Nothing Then
                        WebServState = Comm.Asyn
                    Else
                        WebServState = Comm.Sync
                    End If
                End Try
                ' In this mode the web service state becomes the connection state, so a service
                ' that answers the GET yields Sync.
                ConnectRequest = WebServState
            End If

        Catch loEx As Exception
            Throw loEx
        End Try
    End Function

    Private Property PollReceiveData As Boolean
        Get
            Return PollDataEnabled & moPollTimer.Enabled
        End Get

        Set(value As Boolean)
            ' Does nothing when no poll header is configured or after HttpClienClose has cleared
            ' the timer.
            If PollDataEnabled And Not moPollTimer Is Nothing Then
                moPollTimer.Enabled = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Its interval is not set in this class; it stays at the Timer default unless changed through
    ''' PollTimer.
    ''' </summary>
    Private WithEvents moPollTimer As Timers.Timer = New System.Timers.Timer With {.Enabled = False}
    Private ReadOnly moPollTimerLock As New Object
    Friend ReadOnly Property PollTimer As Timers.Timer
        Get
            Return moPollTimer
        End Get
    End Property
    ''' <summary>
    ''' An empty RequestHeaderPoll switches polling off entirely, whatever AutoReConn does.
    ''' </summary>
    Private ReadOnly Property PollDataEnabled As Boolean
        Get
            Return Not (String.IsNullOrEmpty(RequestHeaderPoll))
        End Get
    End Property

    Private Sub moPollTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles moPollTimer.Elapsed
        ' Thread-pool threads can be reused, and a thread's name can be set only once, so the name
        ' is set only if empty.
        If String.IsNullOrEmpty(Thread.CurrentThread.Name) Then
            Thread.CurrentThread.Name = "HTTP_ReceiveDataRequest"
        End If
        ' Overlapping ticks are dropped, so only one poll request runs at a time.
        If Monitor.TryEnter(moPollTimerLock) Then 'does not wait, exit immediately
            Dim lbStop As Boolean = False
            Try
                lbStop = ReceiveDataRequest()
            Catch loWebEx As WebException
                RaiseEvent OnMonDisplayMess(MessType.LineMessLvl1_Err, "ReceiveDataRequest --> failed: " & loWebEx.Message)
            Finally
                ' A False result or a WebException stops polling and reports Off; other exceptions
                ' also stop polling through this Finally before leaving the handler.
                If Not lbStop Then
                    PollReceiveData = False
                    RaiseEvent ChangeState(Comm.Off)
                End If
                Monitor.Exit(moPollTimerLock)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns True to keep polling and False to stop it. Unlike HttpSend, it keeps webRequestLock
    ''' until the reply has been read, so an HttpSend that arrives meanwhile waits for it.
    ''' </summary>
    Private Function ReceiveDataRequest() As Boolean
        ReceiveDataRequest = False
        ' Polling runs only while WebServState is Off; in any other state it returns False and the
        ' Elapsed handler stops polling.
        If WebServState = Comm.Off AndAlso Monitor.TryEnter(webRequestLock) Then
            Try
                RaiseEvent OnMonDisplayMess(MessType.LineMessLvl4, Thread.CurrentThread.Name)
                Dim loHttpReq As HttpWebRequest = WebRequest.Create(HttpUrl)
                loHttpReq.Timeout = HttpReplyTimeOut
                loHttpReq.Method = "POST"
                Try ' as soon as possible send ReceiveDataRequest to get before SendRequest into the mail-box
                    ' The fixed body "ReceiveDataRequest" tells the service this is a poll and not
                    ' data to deliver.
                    Dim lyRequestBody As Byte() = Encoding.UTF8.GetBytes("ReceiveDataRequest")
                    ReceiveDataRequest = WebRequestSend(RequestHeaderPoll, loHttpReq, lyRequestBody)
                Catch loWebEx As WebException
                    RaiseEvent OnMonDisplayMess(MessType.LineMessLvl1_Err, "HttpWebRequest --> failed: " & loWebEx.Message)
                End Try
                ' A WebException while sending leaves the result False, so the next step is
                ' skipped and polling stops.
                If ReceiveDataRequest Then
                    Try
                        loHttpReq.CachePolicy = New RequestCachePolicy(RequestCacheLevel.BypassCache)
                        Using loHttpResp As WebResponse = loHttpReq.GetResponse
                            Using objStrmReader As New StreamReader(loHttpResp.GetResponseStream, Encoding.UTF8, True)
                                Dim lyResponse As Byte() = Encoding.UTF8.GetBytes(objStrmReader.ReadToEnd)
                                objStrmReader.Close()
                                ' Outcomes for "ReceiveDataResponse": "DATA" delivers the body, a
                                ' DestResult equal to Comm.Sync's name means nothing is queued,
                                ' "ERROR" logs the body; each keeps polling, while any other
                                ' DestResult stops it.
                                If loHttpResp.Headers("Action-Type") = "ReceiveDataResponse" Then
                                    If loHttpResp.Headers("DestResult").ToUpper = "DATA" Then
                                        '*** raising event via call back function of received data ***
                                        OnReceivedData(lyResponse, Nothing)
                                    ElseIf loHttpResp.Headers("DestResult") <> Comm.Sync.ToString Then
                                        If loHttpResp.Headers("DestResult").ToUpper = "ERROR" Then
                                            RaiseEvent OnMonDisplayMess(MessType.LineMessLvl1_Err,
                                                                        "Received Error via Action-Type=""" & loHttpResp.Headers("Action-Type") & """" & _
                                                                        ": " & Encoding.UTF8.GetString(lyResponse))
                                        Else
                                            ' The only place where a received reply ends polling.
                                            ReceiveDataRequest = False
                                        End If
                                    End If
                                Else
                                    RaiseEvent OnMonDisplayMess(MessType.LineMessLvl1_Err,
                                                                "Unexpected Action-Type=""" & loHttpResp.Headers("Action-Type") & _
                                                                """ in response on ReceiveDataRequest, received data will be ignored!")
                                End If
                            End Using
                        End Using
                    Catch loEx As Exception
                        ' Read errors are logged but leave the result True, so polling continues
                        ' on the next tick.
                        RaiseEvent OnMonDisplayMess(MessType.LineMessLvl1_Err, "HttpWebResponse failed: " & loEx.Message)
                    End Try
                End If
            Finally
                Monitor.Exit(webRequestLock)
            End Try
        ElseIf WebServState = Comm.Off Then
            ' The lock is busy with another request, so this tick skips the poll but keeps polling
            ' alive.
            ReceiveDataRequest = True
        End If
    End Function

    ''' <summary>
    ''' Either returns True after writing the whole body or throws; exceptions from GetRequestStream
    ''' or Write are not caught here.
    ''' </summary>
    Private Function WebRequestSend(ByVal psRequestHeader As String, ByVal poHttpReq As HttpWebRequest, ByVal pyRequestBody() As Byte) As Boolean
        If Not HttpProxy Is Nothing Then
            poHttpReq.Proxy = HttpProxy
        End If
        ' Length and headers must be set before GetRequestStream, because HttpWebRequest does not
        ' allow changing them once the request stream is open.
        poHttpReq.ContentLength = pyRequestBody.Length
        WebRequestInit(psRequestHeader, poHttpReq)
        Using loRequestStream As Stream = poHttpReq.GetRequestStream
            loRequestStream.Write(pyRequestBody, 0, pyRequestBody.Length)
            WebRequestSend = True
        End Using
    End Function

    ''' <summary>
    ''' The default content type comes first so that a ContentType entry in the header string can
    ''' replace it.
    ''' </summary>
    Private Sub WebRequestInit(ByVal psRequestHeader As String, ByVal poHttpReq As HttpWebRequest)
        ' Only the first matching certificate is attached, even when the subject search found
        ' several.
        If Not moClientCerts Is Nothing AndAlso moClientCerts.Count > 0 Then
            'System.Net.Security.AuthenticationLevel.MutualAuthRequested = ignore certification exception
            'System.Net.Security.AuthenticationLevel.MutualAuthRequired = return certification exception
            poHttpReq.AuthenticationLevel = System.Net.Security.AuthenticationLevel.MutualAuthRequired
            poHttpReq.ClientCertificates.Add(moClientCerts(0))
        End If
        poHttpReq.ContentType = "text/plain; Charset=UTF-8"
        If Not String.IsNullOrEmpty(psRequestHeader) Then
            ' Format is entries separated by "|", each a name and value separated by ","; for
            ' example "ContentType,application/json|X-Id,7" sets the content type and adds header
            ' X-Id: 7.
            For Each lsRequestHeader In psRequestHeader.Split("|"c)
                Dim lsRequestStr = lsRequestHeader.Split(","c)
                If lsRequestStr.Length >= 2 Then
                    Dim lsRequestProp = lsRequestStr(0).Replace("""", String.Empty)
                    Dim lsRequestVal = lsRequestStr(1).Replace("""", String.Empty)
                    ' Quotes are removed before this test; an entry named IfcAuthKey gets the
                    ' IfcAuthKey property as its value, so the key need not be written into the
                    ' header string.
                    If lsRequestProp = "IfcAuthKey" Then
                        lsRequestVal = IfcAuthKey
                    End If
                    ' Names are matched without case; an entry without a comma is skipped, and any
                    ' text after a second comma is dropped.
                    If lsRequestProp.ToLower = "contenttype" Then
                        poHttpReq.ContentType = lsRequestVal
                    ElseIf (lsRequestProp.ToLower = "connection" AndAlso lsRequestVal.ToLower = "keep-alive") Then
                        poHttpReq.KeepAlive = True
                    ElseIf (lsRequestProp.ToLower = "connection" AndAlso lsRequestVal.ToLower = "close") Then
                        poHttpReq.KeepAlive = False
                    Else
                        ' Connection values keep-alive and close are mapped to KeepAlive above,
                        ' because HttpWebRequest does not accept them through the Headers
                        ' collection.
                        poHttpReq.Headers.Add(lsRequestProp, lsRequestVal)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Combines the "|"-separated names into one flag set and installs it for the whole process;
    ''' for example "Tls12|Tls11" enables both.
    ''' </summary>
    Friend Function SetSecProt(ByVal psSecProtInfo As String) As Boolean
        Dim lbRes As Boolean = Not String.IsNullOrEmpty(psSecProtInfo)
        Dim loSecProt As SecurityProtocolType
        Dim loSecProtFlg As SecurityProtocolType
        ' Names are parsed without case; an unknown name logs an error and makes the result False,
        ' but the valid names are still applied.
        For Each lsSecProt In psSecProtInfo.Split("|"c)
            If [Enum].TryParse(lsSecProt, True, loSecProtFlg) Then
                loSecProt = loSecProt Or loSecProtFlg
            Else
                lbRes = False
                RaiseEvent OnMonDisplayMess(MessType.LineMessLvl1_Err, "HttpClient.SetSecProt: SecurityProtocol=""" & lsSecProt & """ not supported")
            End If
        Next
        ' When no name parsed, including for an empty string, the process-wide setting is left
        ' unchanged.
        If loSecProt <> 0 Then
            ServicePointManager.SecurityProtocol = loSecProt
        End If
        Return lbRes
    End Function

    ''' <summary>
    ''' Shared and stored in ServicePointManager, so it applies to all instances and every HTTPS
    ''' request in the process. True accepts the server's certificate whatever its errors, False
    ''' restores the normal check.
    ''' </summary>
    Friend Shared Property HttpsCertErrIgnore As Boolean
        Get
            ' True for any callback installed in ServicePointManager, not only the one set by this
            ' property.
            Return Not IsNothing(ServicePointManager.ServerCertificateValidationCallback)
        End Get
        Set
            If Value Then
                ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(Function(sender As Object, cert As X509Certificate, chain As X509Chain, sslerror As SslPolicyErrors) True)
            Else
                ServicePointManager.ServerCertificateValidationCallback = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Throws a COMException with code -2147221423 both for a badly formatted string and when no
    ''' certificate matches; it never returns an empty collection.
    ''' </summary>
    Private Function GetClientCerts(ByVal psCertInfo As String) As X509Certificate2Collection
        GetClientCerts = New X509Certificate2Collection
        Dim lsCertDName As String = String.Empty
        Dim liStoreName As StoreName
        Dim liStoreLocation As StoreLocation
        If GetCertInfo(psCertInfo, lsCertDName, liStoreName, liStoreLocation) Then
            With New X509Store(liStoreName, liStoreLocation)
                ' OpenExistingOnly makes Open throw when the named store does not exist, and that
                ' exception is not caught here.
                .Open(OpenFlags.OpenExistingOnly)
                ' validOnly False also returns certificates that fail chain validation or have
                ' expired.
                GetClientCerts = .Certificates.Find(X509FindType.FindBySubjectName, lsCertDName, False)
                .Close()
            End With
            If (GetClientCerts.Count <= 0) Then
                Throw New COMException("Invalid CertInfo:""" & psCertInfo & """, not found in the system certificate storage", -2147221423) With {.Source = Reflection.MethodBase.GetCurrentMethod.Name}
            End If
        Else
            Throw New COMException("Invalid format in CertInfo:""" & psCertInfo & """", -2147221423) With {.Source = Reflection.MethodBase.GetCurrentMethod.Name}
        End If
    End Function

    ''' <summary>
    ''' Expects "LOCATION\StoreName\SubjectName", for example "LOCAL_MACHINE\My\client01" gives
    ''' LocalMachine, StoreName.My and subject "client01". Returns False for any other part count or
    ''' location.
    ''' </summary>
    Private Shared Function GetCertInfo(ByVal psCertInfo As String, ByRef psCertName As String, ByRef piStoreName As StoreName, ByRef piStoreLocation As StoreLocation) As Boolean
        GetCertInfo = False
        piStoreName = StoreName.My
        piStoreLocation = StoreLocation.CurrentUser
        Dim lsCertInfo = psCertInfo.Split("\"c)
        ' Exactly three parts are required, so a subject name that contains a backslash is
        ' rejected.
        If (lsCertInfo.Length = 3) Then
            Select Case lsCertInfo(0).ToUpper
                Case "CURRENT_USER"
                    piStoreLocation = StoreLocation.CurrentUser

                Case "LOCAL_MACHINE"
                    piStoreLocation = StoreLocation.LocalMachine

                Case Else
                    GetCertInfo = False
                    Exit Function
            End Select

            ' The store name is parsed without case, so "my" and "My" both work.
            If (Not [Enum].TryParse(Of StoreName)(lsCertInfo(1), True, piStoreName)) Then
                GetCertInfo = False
            Else
                psCertName = lsCertInfo(2)
                GetCertInfo = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Raised from the caller's thread and also from timer and response threads, so handlers must
    ''' not assume a UI thread.
    ''' </summary>
    Public Event ChangeState(piCommState As Comm)
    ''' <summary>
    ''' Delivers reply text from HttpSend and from polling; when poComErr is set, the text is empty.
    ''' </summary>
    Public Event OnReceived(ByVal psBuffer As String, ByVal poComErr As COMException)
    ''' <summary>
    ''' Turns the UTF-8 bytes back into text; an empty buffer is passed on as String.Empty.
    ''' </summary>
    Private Sub OnReceivedData(ByVal byteBuffer() As Byte, ByVal poComErr As COMException)
        If byteBuffer.Length > 0 Then
            RaiseEvent OnReceived(Encoding.UTF8.GetString(byteBuffer), poComErr)
        Else
            RaiseEvent OnReceived(String.Empty, poComErr)
        End If
    End Sub

    ''' <summary>
    ''' Carries log lines graded by MessType; errors from the timer and response threads are
    ''' reported only through this event and ChangeState.
    ''' </summary>
    Public Event OnMonDisplayMess(ByVal piLineMessLvl As MessType, ByVal psBuffer As String)

    ''' <summary>
    ''' ByRef sets the caller's field itself to Nothing; the timer is stopped but not disposed.
    ''' </summary>
    Private Sub StopAndKillTimer(ByRef poTimer As Timers.Timer)
        If (Not poTimer Is Nothing) Then
            poTimer.Stop()
            ' Assigning Nothing to a WithEvents field also removes its Handles subscription, so no
            ' further Elapsed calls reach this class.
            poTimer = Nothing
        End If
    End Sub

End Class
