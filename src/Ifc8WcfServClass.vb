' Exposes a WCF host to COM callers by wrapping one CommWcfServSingle instance, re-raising its
' ChangeState and Received events as OnChangeState and OnReceived and passing every property and
' method straight through. Init reads positional settings laid out by ConfXml from a
' caller-supplied indexable object. It follows the client wrapper's Init but has no credentials or
' base address, and it can instead switch on the shared FastSend flag.
Imports System.Runtime.InteropServices

<ComClass(Ifc8WcfServClass.ClassId, Ifc8WcfServClass.InterfaceId, Ifc8WcfServClass.EventsId)>
Public Class Ifc8WcfServClass

    Public Const ClassId As String = "71D42CC5-8C59-4497-AC8D-D4283DC7B870"
    Public Const InterfaceId As String = "EE404C8D-8E33-4972-A2E7-126D1A9671E7"
    Public Const EventsId As String = "CBE984D8-4E4F-40AE-B1F0-198BB227F8DC"

    ''' <summary>
    ''' The wrapper owns this host port, and WithEvents enables the Handles clauses that forward its
    ''' events.
    ''' </summary>
    Private WithEvents moCommPort As New CommWcfServSingle
    Public Event OnChangeState(ByVal poStateInfo As Object)

    Private Sub moCommPort_WcfChangeState(poStateInfo As Object) Handles moCommPort.ChangeState
        RaiseEvent OnChangeState(poStateInfo)
    End Sub

    ''' <summary>
    ''' The handler's ByVal parameter means a subscriber's change to psBuffer never reaches the
    ''' port.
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
    ''' Index 5 holds the FastSend flag where the client holds credentials, so the two wrappers'
    ''' configuration arrays are not interchangeable.
    ''' </summary>
    Private Enum ConfXml As Integer
        Param = 0
        Port = 1
        OpenTimeOut = 2
        SendTimeOut = 3
        CloseTimeOut = 4
        FastSend = 5
    End Enum

    <ComVisible(True)>
    Public Function Init(psConfXml As Object) As Boolean
        ' Only the address and port are required. A failure on either clears the result, but the
        ' remaining settings are still read.
        Init = True
        If Not String.IsNullOrEmpty(psConfXml(ConfXml.Param)) Then
            moCommPort.HostAddr = psConfXml(ConfXml.Param).ToString()
            If moCommPort.HostAddr.ToUpper = "LOCAL" Then moCommPort.HostAddr = CommWcfServSingle.LOCAL_HOST_ADDR
        Else
            Init = False
        End If

        Dim lHostPort As Integer
        If Integer.TryParse(psConfXml(ConfXml.Port).ToString, lHostPort) Then
            moCommPort.HostPort = lHostPort
        Else
            Init = False
        End If

        ' Parsed values go to slots 0 to 2 for open, send and close, and an unparsable entry
        ' leaves its slot unchanged.
        If Integer.TryParse(psConfXml(ConfXml.OpenTimeOut).ToString, lHostPort) Then
            moCommPort.HostOpenSendCloseTimeOut(0) = lHostPort
        End If
        If Integer.TryParse(psConfXml(ConfXml.SendTimeOut).ToString, lHostPort) Then
            moCommPort.HostOpenSendCloseTimeOut(1) = lHostPort
        End If
        If Integer.TryParse(psConfXml(ConfXml.CloseTimeOut).ToString, lHostPort) Then
            moCommPort.HostOpenSendCloseTimeOut(2) = lHostPort
        End If

        ' Only an exact uppercase "Y" enables FastSend. Because it is accessed through the type it
        ' is Shared, so it applies to every CommWcfServSingle in the process. Any other value
        ' leaves it as it was, so nothing here turns it back off.
        If psConfXml(ConfXml.FastSend) = "Y" Then
            CommWcfServSingle.FastSend = True
        End If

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
    Public Function HostClose() As Boolean
        Return moCommPort.WcfHostClose()
    End Function

    <ComVisible(True)>
    Public Function HostOpen(pbAutomaticSelfRgister As Boolean) As Boolean
        Return moCommPort.WcfHostOpen(pbAutomaticSelfRgister)
    End Function

    <ComVisible(True)>
    Public Function HostRegister() As Boolean
        Return moCommPort.WcfHostRegister()
    End Function

    <ComVisible(True)>
    Public Function SendData(ByVal psBuffer As String) As Boolean
        Return moCommPort.WcfSend(psBuffer)
    End Function

    <ComVisible(True)>
    Public Function HostState() As Integer
        Return moCommPort.WcfHostState()
    End Function

End Class
