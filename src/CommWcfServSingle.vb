' Self-hosts a duplex net.tcp WCF service and relays text between the host application and
' connected clients. WcfHostOpen builds a WcfServiceHost around the per-session WcfConnection
' class. Each client session gets a slot index, and its own threads report connect and disconnect
' to the host and pass received text on. The host raises these as ChangeState and Received events.
' WcfSend pushes text back through the callback contract to every connected session, and
' WcfHostClose closes all sessions before closing the host.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Security

Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Reflection
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Principal

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.ServiceModel.Channels
Imports System.Security.AccessControl

''' <summary>
''' WcfHostState returns Off when no host is open, Asyn when the host is open with no connected
''' session, and Sync when at least one session is connected.
''' </summary>
Friend Enum Comm
    Disbl = -3
    Off = -2
    Asyn = -1
    Sync = 0
End Enum

Friend Class CommWcfServSingle

    Public Const WCF_HOST_URI As String = "/Ifc/WcfCommService"

    Public Const LOCAL_HOST_ADDR As String = "LocalHost"
    Dim msHostAddr As String = LOCAL_HOST_ADDR ' Indirizzo Host

    Dim miHostPort As Integer = 8001 ' Porta Host

    Dim msHostUri As String = WCF_HOST_URI ' Uri Host

    ''' <summary>
    ''' The values are open, send and close timeouts in milliseconds, in that order. WcfBinding
    ''' reads indexes 0 to 2, so the array needs at least three elements; 60000 gives a 60-second
    ''' open timeout.
    ''' </summary>
    Dim miHostOpenSendCloseTimeOut As Integer() = {60000, 11000, 10000}

#If 1 Then
    ' Host WCF Implementation
    ' Service implementation
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession)> _
    Public Class WcfConnection
        Implements IDisposable
        Implements IWcf

        Private ClientChangeStateThread As Thread
        ''' <summary>
        ''' This is auto-reset, and it is set only when ClientConnect changes. ClientChangeState
        ''' wakes once per change.
        ''' </summary>
        Private ClientChangeStateEvt As New EventWaitHandle(False, EventResetMode.AutoReset)
        ''' <summary>
        ''' ClientChangeState, WcfHostState, WcfSend and WcfServiceHost read this flag. A send
        ''' failure in WcfServiceHost.WcfSend also clears it.
        ''' </summary>
        Public ClientConnect As Boolean = False

        Private ReceiveThread As Thread
        Public ReadDone As New EventWaitHandle(False, EventResetMode.AutoReset)

        ''' <summary>
        ''' The first free position in the shared InstanceUsed array. It is also this session's
        ''' position in WcfServiceHost.WcfInstances and the index that WcfSend targets.
        ''' </summary>
        Public InstanceIdx As Integer = 0

        ''' <summary>
        ''' Texts received and not yet handed on, oldest first.
        ''' </summary>
        Private RecStrings As New Collections.Concurrent.ConcurrentQueue(Of String)
        ''' <summary>
        ''' Shared by all sessions and changed only under syncObject. It starts with one slot, grows
        ''' by one when every slot is taken, and is never shrunk.
        ''' </summary>
        Public Shared InstanceUsed() As Boolean = {False}
        ''' <summary>
        ''' Besides guarding InstanceUsed, this shared lock makes callback sends from all sessions
        ''' run one at a time.
        ''' </summary>
        Private Shared syncObject As New Object

        Private moCallback As IWcfCallback = Nothing
        Private moHost As WcfServiceHost

        ''' <summary>
        ''' WCF calls this once per session inside the first operation's context, which is why
        ''' OperationContext.Current is available to capture the callback channel and the host.
        ''' </summary>
        Public Sub New()
            moCallback = OperationContext.Current.GetCallbackChannel(Of IWcfCallback)()
            moHost = OperationContext.Current.Host

            ' Both threads are foreground threads and keep the process alive until the session
            ' is disposed or the host leaves the Opened state. They start before InstanceIdx is
            ' assigned.
            ClientChangeStateThread = New Thread(AddressOf ClientChangeState)
            ClientChangeStateThread.Name = "WCF_Serv_ClientChangeState"
            ClientChangeStateThread.IsBackground = False
            ClientChangeStateThread.Start()

            ReceiveThread = New Thread(AddressOf HostReceiveData)
            ReceiveThread.Name = "WCF_Serv_ReceiveData"
            ReceiveThread.IsBackground = False
            ReceiveThread.Start()

            ' Find InstanceIdx
            SyncLock syncObject
                ' With InstanceUsed = {True, False, True}, the loop stops at 1. With {True}, it
                ' runs to 1, and the ReDim below grows the array to two slots.
                While InstanceIdx < InstanceUsed.Length
                    If InstanceUsed(InstanceIdx) = False Then Exit While
                    InstanceIdx += 1
                End While
                If InstanceIdx >= InstanceUsed.Length Then
                    ReDim Preserve InstanceUsed(InstanceIdx)
                End If
                InstanceUsed(InstanceIdx) = True
                ClientConnect = True
                ' Setting the event under the lock makes ClientChangeState report the connect to
                ' the host through Wcf_Connect.
                ClientChangeStateEvt.Set()
            End SyncLock
        End Sub

#Region " IDisposable Support "
        Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' The slot is released only if it is still marked used. Clearing ClientConnect and
            ' signalling makes ClientChangeState call Wcf_Close and end. disposedValue is set
            ' regardless, which stops HostReceiveData's loop.
            If Not Me.disposedValue Then
                If disposing Then
                    SyncLock syncObject
                        If InstanceUsed(InstanceIdx) Then
                            ClientConnect = False
                            ClientChangeStateEvt.Set()
                            GC.SuppressFinalize(Me)
                            InstanceUsed(InstanceIdx) = False
                        End If
                    End SyncLock
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Non modificare questo codice. Inserire il codice di pulitura all'interno di Dispose(ByVal disposing As Boolean).
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        ''' <summary>
        ''' Implements the ClientConnect operation. It returns the session's slot index to the
        ''' client through the ByRef argument and always reports success.
        ''' </summary>
        Public Function Open(ByRef piWcfIdx As Long) As Boolean Implements IWcf.ClientConnect
            piWcfIdx = InstanceIdx
            Return True
        End Function


        ''' <summary>
        ''' The request/reply form: the client waits for True. The text is only queued here, and
        ''' HostReceiveData delivers it on its own thread.
        ''' </summary>
        Public Function ClientSent(ByVal byteBuffer() As Byte) As Boolean Implements IWcf.ClientSent
            ' Incoming bytes are decoded with the system ANSI code page (Encoding.Default).
            RecStrings.Enqueue(Encoding.Default.GetString(byteBuffer))
            ' ReadDone is auto-reset, so several sets before the receive thread wakes give one
            ' wake-up, and it then hands on every queued text.
            ReadDone.Set()
            Return True
        End Function


        ''' <summary>
        ''' The one-way form of ClientSent. It queues and signals in the same way but returns no
        ''' reply.
        ''' </summary>
        Public Sub ClientSend(ByVal byteBuffer() As Byte) Implements IWcf.ClientSend
            RecStrings.Enqueue(Encoding.Default.GetString(byteBuffer))
            ReadDone.Set()
        End Sub

        Public ReadOnly Property Callback As IWcfCallback
            Get
                Return moCallback
            End Get
        End Property

        ''' <summary>
        ''' Used when FastSend is True. ServSend is one-way, so the call returns once the message is
        ''' sent and does not wait for the client.
        ''' </summary>
        Public Sub Send(ByVal byteBuffer() As Byte)
            SyncLock syncObject
                moCallback.ServSend(byteBuffer)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Waits for the client's reply while holding the shared lock, so other sessions' sends
        ''' wait, up to the binding's send timeout.
        ''' </summary>
        Public Function Sent(ByVal byteBuffer() As Byte) As Boolean
            Sent = False
            SyncLock syncObject
                Sent = moCallback.ServSent(byteBuffer)
            End SyncLock
        End Function

        ''' <summary>
        ''' Sends the one-way ServClose to the client without taking the shared lock.
        ''' </summary>
        Public Sub Close()
            moCallback.ServClose()
        End Sub

        ''' <summary>
        ''' Runs until the host leaves the Opened state or the session reports its disconnect. A
        ''' connect signal calls Wcf_Connect, and a disconnect calls Wcf_Close and ends the thread.
        ''' </summary>
        Private Sub ClientChangeState()
            While moHost.State = CommunicationState.Opened
                ' The one-second timeout lets the loop notice within about a second that the
                ' host has left the Opened state. The disconnect is the session's last signal.
                If ClientChangeStateEvt.WaitOne(1000) Then
                    If ClientConnect Then
                        moHost.Wcf_Connect(Me)
                    Else
                        moHost.Wcf_Close(Me)
                        Exit While
                    End If
                End If
            End While
        End Sub

        ''' <summary>
        ''' Drains every queued text in arrival order. Each one is re-encoded as UTF-8 and passed to
        ''' the host.
        ''' </summary>
        Private Sub HostReceiveData()
            While moHost.State = CommunicationState.Opened AndAlso Not disposedValue
                ' The one-second timeout lets the loop notice within about a second that the
                ' session has ended or the host has left the Opened state.
                If ReadDone.WaitOne(1000) AndAlso moHost.State = CommunicationState.Opened Then
                    Dim lsRec As String = Nothing
                    While RecStrings.TryDequeue(lsRec)
                        ' Text decoded from the ANSI code page is re-encoded as UTF-8 here. The
                        ' Received handler decodes UTF-8, so characters outside ASCII survive the
                        ' round trip.
                        moHost.Wcf_ReceivedData(Me, Encoding.UTF8.GetBytes(lsRec))
                    End While
                End If
            End While
        End Sub
    End Class

#End If
    ''' <summary>
    ''' Declared WithEvents so the two handlers below can forward the host's events.
    ''' </summary>
    Private WithEvents wcfSelfHost As WcfServiceHost
    ''' <summary>
    ''' Shared across the process. When True, sends use the one-way ServSend; otherwise they use the
    ''' two-way ServSent and return its result.
    ''' </summary>
    Friend Shared FastSend As Boolean

    Public Sub New()
        wcfSelfHost = Nothing
    End Sub

    Public Property HostAddr() As String
        Get
            Return msHostAddr
        End Get
        Set(ByVal Value As String)
            msHostAddr = Value
        End Set
    End Property

    Public Property HostPort() As Integer
        Get
            Return miHostPort
        End Get
        Set(ByVal Value As Integer)
            miHostPort = Value
        End Set
    End Property

    Public Property HostUri() As String
        Get
            Return msHostUri
        End Get
        Set(ByVal Value As String)
            msHostUri = Value
        End Set
    End Property

    Public Property HostOpenSendCloseTimeOut() As Integer()
        Get
            Return miHostOpenSendCloseTimeOut
        End Get
        Set(ByVal Value As Integer())
            miHostOpenSendCloseTimeOut = Value
        End Set
    End Property

    Public Event ChangeState(ByVal poStateInfo As Object)
    Private Sub wcfSelfHost_WcfChangeState(ByVal poWcfService As Object, ByVal poStateInfo As Object) Handles wcfSelfHost.WcfChangeState
        RaiseEvent ChangeState(poStateInfo)
    End Sub

    Public Event Received(ByVal psBuffer As String)
    ''' <summary>
    ''' The bytes come from HostReceiveData in UTF-8, so decoding with UTF-8 gives back the text as
    ''' it was queued.
    ''' </summary>
    Private Sub wcfSelfHost_WcfReceived(ByVal poWcfService As Object, ByVal byteBuffer() As Byte) Handles wcfSelfHost.WcfReceived
        RaiseEvent Received(Encoding.UTF8.GetString(byteBuffer))
    End Sub

    ''' <summary>
    ''' Builds a netsh http add urlacl command for the World account and passes it to Utils.Shell,
    ''' returning its result. Any exception, including a Nothing host address reaching ToUpper,
    ''' returns False.
    ''' </summary>
    Public Function WcfHostRegister() As Boolean
        ' Da Eseguire UNA VOLTA, indipendemente dall'utilizzatore, per permettere le tante connessioni WCF Host
        Try
            Dim lcsCmd As String = Nothing
            ' The World SID is translated to the local account name, so the command names the
            ' right account whatever the system language.
            Dim loNoLoginSid As SecurityIdentifier = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)
            Dim loNoLoginAccount As NTAccount = CType(loNoLoginSid.Translate(GetType(NTAccount)), NTAccount)
            If Not loNoLoginAccount Is Nothing Then
                Dim lcUnsafe As Char() = " ""&|<>^%".ToCharArray()
                ' Host addresses or paths containing a space, quote, ampersand, pipe, angle
                ' bracket, caret or percent sign are rejected before they can be placed in the
                ' command line.
                If (msHostAddr IsNot Nothing AndAlso msHostAddr.IndexOfAny(lcUnsafe) >= 0) OrElse (msHostUri IsNot Nothing AndAlso msHostUri.IndexOfAny(lcUnsafe) >= 0) Then
                    Return False
                End If
                If msHostAddr.ToUpper = LOCAL_HOST_ADDR.ToUpper Then
                    lcsCmd = "netsh http add urlacl http://+:" & miHostPort & msHostUri & " user=" & loNoLoginAccount.Value
                Else
                    lcsCmd = "netsh http add urlacl http://" & msHostAddr & ":" & miHostPort & msHostUri & " user=" & loNoLoginAccount.Value
                End If

                Return Utils.Shell(lcsCmd, True, 20, True, ProcessWindowStyle.Hidden, True)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the duplex service at net.tcp://HostAddr:HostPort/HostUri, after registering the
    ''' address first when asked to.
    ''' </summary>
    Public Function WcfHostOpen(ByVal pbAutomaticSelfRegister As Boolean) As Boolean
        ' The registration result is ignored, and the host is opened either way.
        If pbAutomaticSelfRegister Then WcfHostRegister()
        ' Errors from building or opening the host are not caught and reach the caller.
        wcfSelfHost = New WcfServiceHost(GetType(WcfConnection), New Uri(WcfAddress(msHostAddr, miHostPort, msHostUri)))
        wcfSelfHost.AddServiceEndpoint(GetType(IWcf), WcfBinding(miHostOpenSendCloseTimeOut), String.Empty)
        wcfSelfHost.Open()
        Return wcfSelfHost.State = CommunicationState.Opened
    End Function

    Friend Shared Function WcfAddress(ByVal psHostAddr As String, ByVal piHostPort As Integer, ByVal psHostUri As String) As String
        Return "net.tcp://" & psHostAddr & ":" & piHostPort & psHostUri
    End Function

    ''' <summary>
    ''' The binding host and client share; piOpenSendCloseTimeOut holds open, send and close in ms.
    ''' </summary>
    Friend Shared Function WcfBinding(ByVal piOpenSendCloseTimeOut As Integer()) As NetTcpBinding
        Return New NetTcpBinding With {.OpenTimeout = TimeSpan.FromMilliseconds(piOpenSendCloseTimeOut(0)),
                                       .SendTimeout = TimeSpan.FromMilliseconds(piOpenSendCloseTimeOut(1)),
                                       .CloseTimeout = TimeSpan.FromMilliseconds(piOpenSendCloseTimeOut(2))}
    End Function

    ''' <summary>
    ''' Closes every stored session, closes the host, and wakes each receive thread so it sees the
    ''' state change. It then polls every 50 ms for up to five seconds and returns True only if the
    ''' host reaches Closed. It returns False when there is no open host.
    ''' </summary>
    Public Function WcfHostClose() As Boolean
        WcfHostClose = False
        Try
            ' Chiude eventuali connessioni ancora attive
            If Not wcfSelfHost Is Nothing AndAlso wcfSelfHost.State = CommunicationState.Opened Then
                Dim ldEnd As DateTime

                For Each loConnect As WcfConnection In wcfSelfHost.WcfInstances
                    ' WcfCloseConnect can wait up to three seconds per session for its slot to be
                    ' released.
                    wcfSelfHost.WcfCloseConnect(loConnect)
                Next
                wcfSelfHost.Close()

                For Each loConnect As WcfConnection In wcfSelfHost.WcfInstances
                    If Not loConnect Is Nothing Then
                        loConnect.ReadDone.Set()
                    End If
                Next

                ldEnd = Date.Now.AddSeconds(5)
                While ldEnd > Date.Now
                    Thread.Sleep(50)
                    If wcfSelfHost.State = CommunicationState.Closed Then
                        WcfHostClose = True
                        Exit While
                    End If
                End While
            End If
        Catch ex As Exception
            ' On any failure the host is aborted, and the error is rethrown as a COMException
            ' naming this method.
            wcfSelfHost.Abort()
            Throw New COMException("Error on " & MethodBase.GetCurrentMethod().Name & ": """ & ex.Message & """", &H800400A3)
        End Try
    End Function

    Public Function WcfHostState() As Comm
        WcfHostState = Comm.Off
        If Not wcfSelfHost Is Nothing AndAlso wcfSelfHost.State = CommunicationState.Opened Then
            WcfHostState = Comm.Asyn
            For Each loConnect As WcfConnection In wcfSelfHost.WcfInstances
                If Not loConnect Is Nothing AndAlso loConnect.ClientConnect Then
                    WcfHostState = Comm.Sync
                    Exit For
                End If
            Next
        End If
    End Function

    Public Function WcfSend(ByVal psDataBuffer As String) As Boolean
        WcfSend = False
        If Not wcfSelfHost Is Nothing AndAlso wcfSelfHost.State = CommunicationState.Opened Then
            ' Sends to every connected session in slot order. The result is that of the last
            ' session sent to, or False if none is connected.
            For Each loConnect As WcfConnection In wcfSelfHost.WcfInstances
                If Not loConnect Is Nothing AndAlso loConnect.ClientConnect Then
                    WcfSend = wcfSelfHost.WcfSend(Encoding.Default.GetBytes(psDataBuffer), loConnect.InstanceIdx)
                End If
            Next
        End If
    End Function

#If 1 Then
    ' Host WCF Implementation
    Public Class WcfServiceHost
        Inherits ServiceHost

        ''' <summary>
        ''' Extends ServiceHost with a table of sessions by slot index and events that pass session
        ''' activity to CommWcfServSingle.
        ''' </summary>
        Delegate Sub WcfReceivedEventHandler(ByVal poWcfService As Object, ByVal byteBuffer() As Byte)
        Public Event WcfReceived As WcfReceivedEventHandler
        Delegate Sub WcfChangeStateEventHandler(ByVal poWcfService As Object, ByVal poStateInfo As Object)
        Public Event WcfChangeState As WcfChangeStateEventHandler

        ''' <summary>
        ''' Starts with one slot and is grown by Wcf_Connect. Entries stay in place after a session
        ''' closes, so loops check ClientConnect.
        ''' </summary>
        Public WcfInstances(0) As WcfConnection

        Public Sub New(ByVal serviceType As Type, ByVal ParamArray baseAdresses As Uri())
            MyBase.New(serviceType, baseAdresses)
            ' These fixed ten-second host timeouts are separate from the binding timeouts set by
            ' WcfBinding.
            CloseTimeout = New TimeSpan(0, 0, 10)
            OpenTimeout = New TimeSpan(0, 0, 10)
        End Sub

        Public Function WcfSend(ByVal byteBuffer() As Byte, ByVal WcfIdx As Long) As Boolean
            WcfSend = False
            ' The send runs only for an index inside the array. On failure, the session is marked
            ' disconnected and the error is rethrown with this method's name as Source.
            If WcfInstances.Length > WcfIdx And VarType(WcfInstances(WcfIdx)) > VariantType.Null Then
                Try
                    If CommWcfServSingle.FastSend Then
                        WcfInstances(WcfIdx).Send(byteBuffer)
                        WcfSend = True
                    Else
                        WcfSend = WcfInstances(WcfIdx).Sent(byteBuffer)
                    End If
                Catch ex As Exception
                    WcfInstances(WcfIdx).ClientConnect = False
                    Throw New COMException(ex.Message, &H800400A1) With {.Source = MethodBase.GetCurrentMethod().Name}
                End Try
            End If
        End Function

        ''' <summary>
        ''' If the session is connected, it sends ServClose. It then polls every 50 ms for up to
        ''' three seconds until the session's Dispose releases its InstanceUsed slot.
        ''' </summary>
        Public Function WcfCloseConnect(ByVal poWcfService As WcfConnection) As Boolean
            If Not poWcfService Is Nothing Then
                Dim liInstIdx As Integer = poWcfService.InstanceIdx
                If poWcfService.ClientConnect Then
                    Try
                        poWcfService.Close()
                    Catch ex As Exception
                        poWcfService = Nothing
                    End Try
                Else
                    poWcfService = Nothing
                End If
                Dim ldEnd As DateTime = Date.Now.AddSeconds(3)
                While WcfConnection.InstanceUsed(liInstIdx) And ldEnd > Date.Now
                    Thread.Sleep(50)
                End While

            End If
        End Function

        Public Sub Wcf_ReceivedData(ByVal poWcfService As Object, ByVal byteBuffer() As Byte)
            RaiseEvent WcfReceived(poWcfService, byteBuffer)
        End Sub

        ''' <summary>
        ''' Called from the session's ClientChangeState thread. The array grows to fit the new slot
        ''' index before the session is stored.
        ''' </summary>
        Public Sub Wcf_Connect(ByVal poWcfService As Object)
            Dim loWcfService As WcfConnection = CType(poWcfService, WcfConnection)
            If loWcfService.InstanceIdx >= WcfInstances.Length Then
                ReDim Preserve WcfInstances(loWcfService.InstanceIdx)
            End If
            ' If slot 0 is already connected when a later slot connects, the host reports a
            ' COMException for slot 0. It then closes every other stored session, so the newest
            ' session is left as the only one. For example, a second client at slot 1 causes slot
            ' 0 to be closed.
            If loWcfService.InstanceIdx >= 1 AndAlso Not WcfInstances(0) Is Nothing AndAlso WcfInstances(0).ClientConnect Then
                Dim loExc As New COMException("Reconnect for already connected client", &H800400A1)
                loExc.Source = MethodBase.GetCurrentMethod().Name
                RaiseEvent WcfChangeState(WcfInstances(0), loExc)
                WcfInstances(loWcfService.InstanceIdx) = loWcfService
                For Each loConnect As WcfConnection In WcfInstances
                    If Not loConnect Is Nothing AndAlso loConnect.InstanceIdx <> loWcfService.InstanceIdx Then WcfCloseConnect(loConnect)
                Next
            Else
                WcfInstances(loWcfService.InstanceIdx) = loWcfService
                ' A plain connect is reported with True as the state information, and Wcf_Close
                ' reports False.
                RaiseEvent WcfChangeState(poWcfService, True)
            End If
        End Sub

        Public Sub Wcf_Close(ByVal poWcfService As Object)
            RaiseEvent WcfChangeState(poWcfService, False)
        End Sub
    End Class
#End If

#If 1 Then
    ' Host WCF Interface
    <ServiceContract([Namespace]:="http://Microsoft.ServiceModel.Samples", SessionMode:=SessionMode.Required, CallbackContract:=GetType(CommWcfServSingle.IWcfCallback))> _
    Public Interface IWcf
        ''' <summary>
        ''' ClientConnect and ClientSent are request/reply; ClientSend is one-way.
        ''' SessionMode.Required gives each client its own WcfConnection.
        ''' </summary>
        <OperationContract()> _
        Function ClientConnect(ByRef piWcfIdx As Long) As Boolean
        <OperationContract()> _
        Function ClientSent(ByVal byteBuffer() As Byte) As Boolean
        <OperationContract(IsOneWay:=True)> _
        Sub ClientSend(ByVal byteBuffer() As Byte)
    End Interface

    ' WCF Callback Interface
    Public Interface IWcfCallback
        ''' <summary>
        ''' The client implements these, and the host calls them through the channel captured in
        ''' WcfConnection.New.
        ''' </summary>
        <OperationContract(IsOneWay:=True)> _
        Sub ServSend(ByVal byteBuffer() As Byte)
        <OperationContract()> _
        Function ServSent(ByVal byteBuffer() As Byte) As Boolean
        <OperationContract(IsOneWay:=True)> _
        Sub ServClose()
        <OperationContract()> _
        Function ServClosed() As Boolean
    End Interface
#End If
End Class

''' <summary>
''' COM-visible, so COM clients see these names and values.
''' </summary>
<ComVisible(True)> _
Public Enum CommEventConstants
    comBreak = 1001
    comFrame = 1004
    comOverrun = 1006
    comRxOver = 1008
    comRxParity = 1009
    comTxFull = 1010
    comDCB = 1011
    comEvCD = 5
    comEvCTS = 3
    comEvDSR = 4
    comEvRing = 6
    comEvReceive = 2
    comEvSend = 1
    comEvEOF = 7
End Enum

' WCF Client Interface
<System.CodeDom.Compiler.GeneratedCode("System.ServiceModel", "3.0.0.0"), _
 ServiceContract([Namespace]:="http://Microsoft.ServiceModel.Samples", ConfigurationName:="IWcf", CallbackContract:=GetType(IWcfCallback), SessionMode:=SessionMode.Required)> _
Friend Interface IWcf
    ''' <summary>
    ''' The explicit Action strings follow WCF's namespace/contract/operation pattern. Changing an
    ''' operation name on one side without the other would leave messages unmatched.
    ''' </summary>
    <OperationContract(Action:="http://Microsoft.ServiceModel.Samples/IWcf/ClientConnect", ReplyAction:="http://Microsoft.ServiceModel.Samples/IWcf/ClientConnectResponse")> _
    Function ClientConnect(ByRef piWcfIdx As Long) As Boolean
    <OperationContract(Action:="http://Microsoft.ServiceModel.Samples/IWcf/ClientSent", ReplyAction:="http://Microsoft.ServiceModel.Samples/IWcf/ClientSentResponse")> _
    Function ClientSent(ByVal byteBuffer() As Byte) As Boolean
    <OperationContract(IsOneWay:=True, Action:="http://Microsoft.ServiceModel.Samples/IWcf/ClientSend")> _
    Sub ClientSend(ByVal byteBuffer() As Byte)
End Interface

' WCF Client Callback Interface
<System.CodeDom.Compiler.GeneratedCode("System.ServiceModel", "3.0.0.0")> _
Friend Interface IWcfCallback
    <OperationContract(IsOneWay:=True, Action:="http://Microsoft.ServiceModel.Samples/IWcf/ServSend")> _
    Sub ServSend(ByVal byteBuffer() As Byte)
    <OperationContract(Action:="http://Microsoft.ServiceModel.Samples/IWcf/ServSent", ReplyAction:="http://Microsoft.ServiceModel.Samples/IWcf/ServSentResponse")> _
    Function ServSent(ByVal byteBuffer() As Byte) As Boolean
    <OperationContract(IsOneWay:=True, Action:="http://Microsoft.ServiceModel.Samples/IWcf/ServClose")> _
    Sub ServClose()
    <OperationContract(Action:="http://Microsoft.ServiceModel.Samples/IWcf/ServClosed", ReplyAction:="http://Microsoft.ServiceModel.Samples/IWcf/ServClosedResponse")> _
    Function ServClosed() As Boolean
End Interface

''' <summary>
''' LastLineOut repeats the highest value, so code that walks the levels can stop there. A new
''' member must update it.
''' </summary>
Friend Enum MessType
    LineMessLvl0 = 0
    LineMessLvl1_Err_RedBold = 1
    LineMessLvl1_Err = 2
    LineMessLvl1_RedBold = 3
    LineMessLvl1 = 4
    LineMessLvl2 = 5
    LineMessLvl3 = 6
    LineMessLvl4 = 7
    LineIn = 8
    LineInErr = 9
    LineOut = 10
    LineOutErr = 11
    LineXmlIn = 12
    LineXmlOut = 13
    LineDbAction = 14
    ''' <summary>
    ''' Marks the highest value.
    ''' </summary>
    LastLineOut = LineDbAction
End Enum
