Imports System.ServiceModel
Imports System.Security.Principal
Imports System.Text
Imports System.Threading

''' <summary>
''' Client side of the duplex service that CommWcfServSingle hosts: it calls the top-level IWcf
''' and answers the host through IWcfCallback.
''' </summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Friend Class CommWcfClien
    Implements IWcfCallback

    Public Property HostAddr As String = CommWcfServSingle.LOCAL_HOST_ADDR
    Public Property HostPort As Integer = 8001
    Public Property HostUri As String = CommWcfServSingle.WCF_HOST_URI
    Public Property ClientBaseAddr As String
    ''' <summary>
    ''' Ordered as open, send and close, in ms.
    ''' </summary>
    Public Property HostOpenSendCloseTimeOut As Integer() = {60000, 11000, 10000}
    ''' <summary>
    ''' User, password and domain; no Windows credentials are given while the user is empty.
    ''' </summary>
    Public Property HostCredentials As String() = {"", "", ""}

    Private moFactory As DuplexChannelFactory(Of IWcf)
    Private moChannel As IWcf

    Public Event ChangeState(ByVal poStateInfo As Object)
    Public Event Received(ByVal psBuffer As String)

    Public Function WcfClienInit() As Boolean
        moFactory = New DuplexChannelFactory(Of IWcf)(New InstanceContext(Me), CommWcfServSingle.WcfBinding(HostOpenSendCloseTimeOut),
                                                      New EndpointAddress(CommWcfServSingle.WcfAddress(HostAddr, HostPort, HostUri)))
        If Not String.IsNullOrEmpty(HostCredentials(0)) Then
            moFactory.Credentials.Windows.ClientCredential = New Net.NetworkCredential(HostCredentials(0), HostCredentials(1), HostCredentials(2))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Hands back the slot index that the host assigned to this session.
    ''' </summary>
    Public Function ConnectClient(ByRef piWcfServiceIdx As Integer) As Boolean
        Dim liIdx As Long
        moChannel = moFactory.CreateChannel()
        CType(moChannel, ICommunicationObject).Open()
        ConnectClient = moChannel.ClientConnect(liIdx)
        piWcfServiceIdx = liIdx
        RaiseEvent ChangeState(True)
    End Function

    Public Function WcfSend(ByVal psBuffer As String) As Boolean
        Return moChannel.ClientSent(Encoding.Default.GetBytes(psBuffer))
    End Function

    Public Function WcfClienState() As Comm
        If ServClosed() Then Return Comm.Off
        Return Comm.Sync
    End Function

    Public Function WcfClienClose() As Boolean
        If moChannel IsNot Nothing Then CloseChannel()
        If moFactory IsNot Nothing Then moFactory.Close()
        RaiseEvent ChangeState(False)
        Return True
    End Function

    ''' <summary>
    ''' A channel that does not close within the close timeout is aborted: under Mono the host
    ''' never answers the end of a NetTcp session.
    ''' </summary>
    Private Sub CloseChannel()
        Try
            CType(moChannel, ICommunicationObject).Close(TimeSpan.FromMilliseconds(HostOpenSendCloseTimeOut(2)))
        Catch ex As Exception
            CType(moChannel, ICommunicationObject).Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Reserves ClientBaseAddr for the Everyone account, as WcfHostRegister does for the host.
    ''' </summary>
    Public Function WcfClienRegister() As Boolean
        If String.IsNullOrEmpty(ClientBaseAddr) OrElse ClientBaseAddr.IndexOfAny(" ""&|<>^%".ToCharArray()) >= 0 Then Return False
        Try
            Dim loEveryone As NTAccount = CType(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing).Translate(GetType(NTAccount)), NTAccount)
            Return Utils.Shell("netsh http add urlacl " & ClientBaseAddr & " user=" & loEveryone.Value, True, 20, True, ProcessWindowStyle.Hidden, True)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub ServSend(ByVal byteBuffer() As Byte) Implements IWcfCallback.ServSend
        RaiseEvent Received(Encoding.Default.GetString(byteBuffer))
    End Sub

    Private Function ServSent(ByVal byteBuffer() As Byte) As Boolean Implements IWcfCallback.ServSent
        RaiseEvent Received(Encoding.Default.GetString(byteBuffer))
        Return True
    End Function

    ''' <summary>
    ''' The channel is closed on another thread, since it cannot close inside its own callback.
    ''' </summary>
    Private Sub ServClose() Implements IWcfCallback.ServClose
        ThreadPool.QueueUserWorkItem(Sub()
                                         CloseChannel()
                                         RaiseEvent ChangeState(False)
                                     End Sub)
    End Sub

    Private Function ServClosed() As Boolean Implements IWcfCallback.ServClosed
        Return moChannel Is Nothing OrElse CType(moChannel, ICommunicationObject).State <> CommunicationState.Opened
    End Function
End Class
