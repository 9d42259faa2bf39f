' Exposes a WCF client connection to COM callers by wrapping one CommWcfClien instance. Its
' ChangeState and Received events are re-raised as OnChangeState and OnReceived, and every public
' property and method passes straight through to it. Init copies positional settings, laid out by
' the ConfXml enum, from a caller-supplied indexable object into the wrapped port.
Imports System.Runtime.InteropServices

<ComClass(Ifc8WcfClienClass.ClassId, Ifc8WcfClienClass.InterfaceId, Ifc8WcfClienClass.EventsId)>
Public Class Ifc8WcfClienClass

    ''' <summary>
    ''' These fixed GUIDs are passed to ComClass and define the COM identity of the class, its
    ''' interface and its event interface.
    ''' </summary>
    Public Const ClassId As String = "2E81AB23-F20F-4F5A-AC93-DBBB0CAD8445"
    Public Const InterfaceId As String = "62D246DE-FF72-4BAD-A3FA-3AE0434C6E4D"
    Public Const EventsId As String = "E438859C-D291-48F5-A742-D30259F9B79A"

    ''' <summary>
    ''' The wrapper owns this single port, and WithEvents lets the Handles clauses below forward its
    ''' events.
    ''' </summary>
    Private WithEvents moCommPort As New CommWcfClien
    Public Event OnChangeState(ByVal poStateInfo As Object)

    Private Sub moCommPort_WcfChangeState(poStateInfo As Object) Handles moCommPort.ChangeState
        RaiseEvent OnChangeState(poStateInfo)
    End Sub

    ''' <summary>
    ''' The event is declared ByRef, but the handler passes its own ByVal copy, so a subscriber that
    ''' changes psBuffer does not alter the port's data.
    ''' </summary>
    Public Event OnReceived(ByRef psBuffer As String)

    Private Sub moCommPort_WcfReceived(psBuffer As String) Handles moCommPort.Received
        RaiseEvent OnReceived(psBuffer)
    End Sub

    <ComVisible(True)>
    Public Function GetVersion() As String
        Return Utils.GetMyVersion()
    End Function

    ''' <summary>
    ''' These are the positions of each setting inside the array passed to Init. For example, index
    ''' 1 must hold the port and indexes 5 to 7 the user, password and domain.
    ''' </summary>
    Private Enum ConfXml As Integer
        Param = 0
        Port = 1
        OpenTimeOut = 2
        SendTimeOut = 3
        CloseTimeOut = 4
        HostUser = 5
        HostPwd = 6
        HostDomain = 7
        ClientBaseAddr = 8
    End Enum

    <ComVisible(True)>
    Public Function Init(psConfXml As Object) As Boolean
        ' The result starts True and is cleared by a failed required setting, but processing
        ' continues so the optional settings are still applied.
        Init = True
        If Not String.IsNullOrEmpty(psConfXml(ConfXml.Param)) Then
            moCommPort.HostAddr = psConfXml(ConfXml.Param).ToString()
            ' The comparison is case-insensitive, so "local" or "Local" also maps to the shared
            ' local address constant.
            If moCommPort.HostAddr.ToUpper = "LOCAL" Then moCommPort.HostAddr = CommWcfServSingle.LOCAL_HOST_ADDR
        Else
            Init = False
        End If

        Dim lHostPort As Integer
        ' A non-numeric port such as "80a" fails TryParse, leaves HostPort unchanged and makes
        ' Init return False.
        If Integer.TryParse(psConfXml(ConfXml.Port).ToString, lHostPort) Then
            moCommPort.HostPort = lHostPort
        Else
            Init = False
        End If

        ' An empty entry keeps whatever base address the port already has.
        If Not String.IsNullOrEmpty(psConfXml(ConfXml.ClientBaseAddr)) Then
            moCommPort.ClientBaseAddr = psConfXml(ConfXml.ClientBaseAddr)
        End If

        ' lHostPort is reused as a scratch integer. Slots 0 to 2 hold open, send and close, so
        ' "30" in element 2 sets slot 0 to 30, while "x" leaves slot 0 untouched and does not
        ' affect the result.
        If Integer.TryParse(psConfXml(ConfXml.OpenTimeOut).ToString, lHostPort) Then
            moCommPort.HostOpenSendCloseTimeOut(0) = lHostPort
        End If
        If Integer.TryParse(psConfXml(ConfXml.SendTimeOut).ToString, lHostPort) Then
            moCommPort.HostOpenSendCloseTimeOut(1) = lHostPort
        End If
        If Integer.TryParse(psConfXml(ConfXml.CloseTimeOut).ToString, lHostPort) Then
            moCommPort.HostOpenSendCloseTimeOut(2) = lHostPort
        End If

        ' Credentials are copied without any check, so empty entries overwrite earlier values.
        moCommPort.HostCredentials(0) = psConfXml(ConfXml.HostUser).ToString
        moCommPort.HostCredentials(1) = psConfXml(ConfXml.HostPwd).ToString
        moCommPort.HostCredentials(2) = psConfXml(ConfXml.HostDomain).ToString
    End Function

    <ComVisible(True)>
    Public Property HostAddr As String
        Get
            Return moCommPort.HostAddr
        End Get
        Set(value As String)
            moCommPort.HostAddr = value
        End Set
    End Property

    <ComVisible(True)>
    Public Property HostPort As Integer
        Get
            Return moCommPort.HostPort
        End Get
        Set(value As Integer)
            moCommPort.HostPort = value
        End Set
    End Property

    <ComVisible(True)>
    Public Property HostUri As String
        Get
            Return moCommPort.HostUri
        End Get
        Set(value As String)
            moCommPort.HostUri = value
        End Set
    End Property

    <ComVisible(True)>
    Public Function ClienClose() As Boolean
        Return moCommPort.WcfClienClose()
    End Function

    <ComVisible(True)>
    Public Function ClienInit() As Boolean
        Return moCommPort.WcfClienInit()
    End Function

    <ComVisible(True)>
    Public Function ClienConnect(ByRef piWcfServiceIdx As Integer) As Boolean
        Return moCommPort.ConnectClient(piWcfServiceIdx)
    End Function

    <ComVisible(True)>
    Public Function ClienRegister() As Boolean
        Return moCommPort.WcfClienRegister()
    End Function

    <ComVisible(True)>
    Public Function SendData(ByVal psBuffer As String) As Boolean
        Return moCommPort.WcfSend(psBuffer)
    End Function

    <ComVisible(True)>
    Public Function ClienState() As Integer
        Return moCommPort.WcfClienState()
    End Function

End Class
