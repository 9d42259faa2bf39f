' Exposes an HTTP client to COM callers by wrapping a single CommHttpClien instance. Each method
' and property forwards to that inner object, and its three events are re-raised with types a COM
' client can consume. Outgoing data goes through SendData, and replies come back through the
' OnReceived event. Connection-state changes and monitor text arrive through OnChangeState and
' OnMonDisplayMess. The wrapper keeps no state of its own beyond the inner instance, except the
' certificate-error flag, which lives at type level.
Imports System.Runtime.InteropServices
Imports System.Net

''' <summary>
''' ComClass takes the three GUID constants below as the class, interface and event-interface
''' identities, so registered COM clients stay bound to them only while these strings stay
''' unchanged.
''' </summary>
<ComClass(Ifc8HttpClien.ClassId, Ifc8HttpClien.InterfaceId, Ifc8HttpClien.EventsId)> _
Public Class Ifc8HttpClien

    Public Const ClassId As String = "ded06b77-aed3-41d4-af65-d22774d84660"
    Public Const InterfaceId As String = "abe53cf4-5604-46a6-8c53-16b28f05e730"
    Public Const EventsId As String = "6f935253-fc96-42e7-9238-99d9aa4e8383"
    
    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below attach to this field, and creating it here
    ''' gives each wrapper its own inner client from construction onward.
    ''' </summary>
    Private WithEvents moCommPort As New CommHttpClien
    
    
    Public Event OnChangeState(ByVal piCommState As Integer)
    ''' <summary>
    ''' The Comm value is widened to Integer, so COM clients see a plain number rather than the .NET
    ''' enum type.
    ''' </summary>
    Private Sub moCommPort_HttpChangeState(ByVal piCommState As Comm) Handles moCommPort.ChangeState
        RaiseEvent OnChangeState(piCommState)
    End Sub
    ''' <summary>
    ''' The handler raises this with its own ByVal copy of the buffer, so a COM handler that changes
    ''' psBuffer does not change anything inside CommHttpClien.
    ''' </summary>
    Public Event OnReceived(ByRef psBuffer As String, ByVal poComErr As Object)
    Private Sub moCommPort_HttpReceived(ByVal psBuffer As String, ByVal poComErr As System.Runtime.InteropServices.COMException) Handles moCommPort.OnReceived
        ' Stays Nothing when no error came with the data, so COM clients can test for an empty
        ' error argument.
        Dim objErr As Object = Nothing
        If Not poComErr Is Nothing Then
            ' The exception is flattened into a three-element string array: index 0 holds the
            ' error code as text, index 1 the message and index 2 the source.
            objErr = New String() {CStr(poComErr.ErrorCode), poComErr.Message, poComErr.Source}
        End If
        RaiseEvent OnReceived(psBuffer, objErr)
    End Sub

    Public Event OnMonDisplayMess(piLineMessLvl As Integer, psBuffer As String)
    ''' <summary>
    ''' MessType is passed on as an Integer level, for the same COM-visibility reason as the state
    ''' event.
    ''' </summary>
    Private Sub moCommPort_OnMonDisplayMess(piLineMessLvl As MessType, psBuffer As String) Handles moCommPort.OnMonDisplayMess
        RaiseEvent OnMonDisplayMess(piLineMessLvl, psBuffer)
    End Sub

    <ComVisible(True)> _
    Public Function GetVersion() As String
        Return Utils.GetMyVersion
    End Function
    <ComVisible(True)> _
    Public Function HttpInit(ByRef psResultDescr As String) As Boolean
        Return moCommPort.HttpClienInit(psResultDescr)
    End Function
    <ComVisible(True)> _
    Public Property CommAllow() As Short
        Get
            Return moCommPort.CommAllow
        End Get
        Set(ByVal Value As Short)
            moCommPort.CommAllow = Value
        End Set
    End Property
    ''' <summary>
    ''' Both the getter and the setter go directly to the inner State, so setting this from COM
    ''' changes the client's state without any check in this class.
    ''' </summary>
    <ComVisible(True)> _
    Public Property CommState() As Short
        Get
            Return moCommPort.State
        End Get
        Set(ByVal Value As Short)
            moCommPort.State = Value
        End Set
    End Property
    <ComVisible(True)> _
    Public ReadOnly Property WebServState() As Short
        Get
            Return moCommPort.WebServState
        End Get
    End Property

    <ComVisible(True)> _
    Public Function SendData(ByVal psBuffer As String) As Boolean
        Return moCommPort.HttpSend(psBuffer)
    End Function
    
    <ComVisible(True)> _
    Public Property HttpOpenMethode() As String
        Get
            Return moCommPort.HttpOpenMethode
        End Get
        Set(ByVal Value As String)
            moCommPort.HttpOpenMethode = Value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property RequestHeader() As String
        Get
            Return moCommPort.RequestHeader
        End Get
        Set(ByVal Value As String)
            moCommPort.RequestHeader = Value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property RequestHeaderPoll() As String
        Get
            Return moCommPort.RequestHeaderPoll
        End Get
        Set(ByVal Value As String)
            moCommPort.RequestHeaderPoll = Value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property RequestHeaderConn() As String
        Get
            Return moCommPort.RequestHeaderConn
        End Get
        Set(ByVal Value As String)
            moCommPort.RequestHeaderConn = Value
        End Set
    End Property

    <ComVisible(True)> _
    Public Property HttpUrl() As String
        Get
            Return moCommPort.HttpUrl
        End Get
        Set(ByVal Value As String)
            moCommPort.HttpUrl = Value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property HttpUsr() As String
        Get
            Return moCommPort.HttpUsr
        End Get
        Set(ByVal Value As String)
            moCommPort.HttpUsr = Value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property HttpPw() As String
        Get
            Return moCommPort.HttpPw
        End Get
        Set(ByVal Value As String)
            moCommPort.HttpPw = Value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property HttpLogin() As String
        Get
            Return moCommPort.HttpLogin
        End Get
        Set(ByVal Value As String)
            moCommPort.HttpLogin = Value
        End Set
    End Property
    <ComVisible(True)> _
    Public Function SetSecProt(ByVal psSecProtInfo As String) As Boolean
        Return moCommPort.SetSecProt(psSecProtInfo)
    End Function
    ''' <summary>
    ''' HttpsCertErrIgnore is reached through the type name rather than moCommPort, so setting it
    ''' from one wrapper affects every CommHttpClien in the process.
    ''' </summary>
    <ComVisible(True)> _
    Public Property HttpsCertErrIgnore() As Boolean
        Get
            Return CommHttpClien.HttpsCertErrIgnore
        End Get
        Set(ByVal Value As Boolean)
            CommHttpClien.HttpsCertErrIgnore = Value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property HttpsClientCertInfo() As String
        Get
            Return moCommPort.ClientCertInfo
        End Get
        Set(ByVal Value As String)
            moCommPort.ClientCertInfo = Value
        End Set
    End Property
    ''' <summary>
    ''' A new WebProxy is built from host and port on each call and replaces whatever proxy the
    ''' inner client held before.
    ''' </summary>
    <ComVisible(True)> _
    Public Sub SetHttpProxy(psAddress As String, piPort As Integer)
        moCommPort.HttpProxy = New WebProxy(psAddress, piPort)
    End Sub
    ''' <summary>
    ''' Reads and writes the inner poll timer's own Interval, which is why the property type is
    ''' Double.
    ''' </summary>
    <ComVisible(True)> _
    Public Property PollTimerInterval() As Double
        Get
            Return moCommPort.PollTimer.Interval
        End Get
        Set(ByVal value As Double)
            moCommPort.PollTimer.Interval = value
        End Set
    End Property
    ''' <summary>
    ''' Toggling this starts or stops the inner poll timer directly, with no other bookkeeping in
    ''' this wrapper.
    ''' </summary>
    <ComVisible(True)> _
    Public Property PollTimerEnable() As Boolean
        Get
            Return moCommPort.PollTimer.Enabled
        End Get
        Set(ByVal value As Boolean)
            moCommPort.PollTimer.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' The timeout values are forwarded unchanged, and no range or sign check is made in this
    ''' class.
    ''' </summary>
    <ComVisible(True)> _
    Public Property ResolveTimeOut() As Integer
        Get
            Return moCommPort.ResolveTimeOut
        End Get
        Set(ByVal value As Integer)
            moCommPort.ResolveTimeOut = value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property ConnectTimeOut() As Integer
        Get
            Return moCommPort.ConnectTimeOut
        End Get
        Set(ByVal value As Integer)
            moCommPort.ConnectTimeOut = value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property SendTimeout() As Integer
        Get
            Return moCommPort.SendTimeout
        End Get
        Set(ByVal value As Integer)
            moCommPort.SendTimeout = value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property ReceiveTimeOut() As Integer
        Get
            Return moCommPort.ReceiveTimeOut
        End Get
        Set(ByVal value As Integer)
            moCommPort.ReceiveTimeOut = value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property HttpReplyTimeOut() As Integer
        Get
            Return moCommPort.HttpReplyTimeOut
        End Get
        Set(ByVal value As Integer)
            moCommPort.HttpReplyTimeOut = value
        End Set
    End Property
    ''' <summary>
    ''' The authentication key is stored only in the inner client, and this property just reads it
    ''' back from there.
    ''' </summary>
    <ComVisible(True)> _
    Public Property IfcAuthKey() As String
        Get
            Return moCommPort.IfcAuthKey
        End Get
        Set(ByVal value As String)
            moCommPort.IfcAuthKey = value
        End Set
    End Property

    
End Class
