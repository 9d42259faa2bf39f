' Exposes a serial port to COM clients by wrapping one RS232 object and forwarding each property
' and call to it. The constructor hands RS232 a callback to StatusChanged, which re-raises each
' notification as the OnComm event, so port status reaches COM clients as events. Settings parses
' a comma-separated line, pushes each part to the port and keeps the parsed values so the getter
' can echo them back. PortOpen resets the receive threshold on every open, so a custom RThreshold
' has to be set after opening.
Imports System.Net.Sockets
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports Microsoft

''' <summary>
''' ComClass ties the three GUID constants below to the class, its default interface and its event
''' interface, in that order.
''' </summary>
<ComClass(Ifc8ComExClass.ClassId, Ifc8ComExClass.InterfaceId, Ifc8ComExClass.EventsId)>
Public Class Ifc8ComExClass


#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "A29B1BA1-FE07-3238-AA5E-FFECBBA6D631"
    Public Const InterfaceId As String = "1E097790-C240-312C-BEE8-BC740D5C61F1"
    Public Const EventsId As String = "C6FE2DC3-1208-38D0-94DB-0F59BAD5038B"
#End Region ' COM GUIDs

    ''' <summary>
    ''' Holds the last values given to Settings, so the getter can return them in the same
    ''' comma-separated order; until then the port's own defaults, 9600,N,8,1.
    ''' </summary>
    Private Structure ComSettings
        Dim Rate As Integer
        Dim Parity As String
        Dim DataBit As Integer
        Dim StopBit As Integer
        Dim NonOverlapped As Boolean
    End Structure

    ''' <summary>
    ''' Created once in New and never replaced; every public member below forwards to this one
    ''' instance.
    ''' </summary>
    Private moCommPort As RS232
    ''' <summary>
    ''' Holding the delegate in a field keeps it referenced for as long as this object lives,
    ''' alongside the copy passed to RS232.
    ''' </summary>
    Private StatusChangedDelegate As RS232.StatusChangedCallback
    ''' <summary>
    ''' Until Settings is assigned, the getter returns "9600,N,8,1,False", since NonOverlapped
    ''' starts as False.
    ''' </summary>
    Private mtSettings As ComSettings = New ComSettings With {.Rate = 9600, .Parity = "N", .DataBit = 8, .StopBit = 1}

    Public Sub New()
        ' The delegate must exist before RS232 is constructed, because the port receives it as a
        ' constructor argument.
        StatusChangedDelegate = New RS232.StatusChangedCallback(AddressOf StatusChanged)

        moCommPort = New RS232(StatusChangedDelegate)
    End Sub

    <ComVisible(True)>
    Public Function GetVersion() As String
        Return Utils.GetMyVersion
    End Function
    Public Event OnComm(piComEvt As CommEventConstants)
    ''' <summary>
    ''' Only code in this assembly can call this, so OnComm is raised only through the callback
    ''' handed to RS232.
    ''' </summary>
    Friend Sub StatusChanged(piComEvt As CommEventConstants)
        RaiseEvent OnComm(piComEvt)
    End Sub

    <ComVisible(True)>
    Public ReadOnly Property AvailablePorts As String()
        Get
            ' Shared member of RS232, so it can be read before any port is chosen or opened.
            Return RS232.AvailablePorts
        End Get
    End Property

    <ComVisible(True)>
    Sub SendData(psBuffer As String)
        moCommPort.Write(psBuffer)
    End Sub 'SendData

    <ComVisible(True)>
    Sub GetData(ByRef psBuffer As String)
        ' The data comes back through the ByRef argument rather than a return value.
        psBuffer = moCommPort.GetData
    End Sub 'GetData


    <ComVisible(True)>
    Public Property PortOpen() As Boolean
        Get
            Return moCommPort.IsOpen
        End Get
        Set(Value As Boolean)
            If Value Then
                ' Every open forces the threshold to 1, overwriting any RThreshold value assigned
                ' while the port was closed.
                moCommPort.ReceivedBytesThreshold = 1
                moCommPort.Open()
            Else
                moCommPort.Close()
            End If
        End Set
    End Property

    <ComVisible(True)>
    Public Property CommPort() As String
        Get
            Return moCommPort.Port
        End Get
        Set(Value As String)
            moCommPort.Port = Value
        End Set
    End Property

    <ComVisible(True)>
    Public Property DTRSet() As Boolean
        Get
            Return moCommPort.Dtr
        End Get
        Set(Value As Boolean)
            moCommPort.Dtr = Value
        End Set
    End Property

    <ComVisible(True)>
    Public Property RTSSet() As Boolean
        Get
            Return moCommPort.Rts
        End Get
        Set(Value As Boolean)
            moCommPort.Rts = Value
        End Set
    End Property

    <ComVisible(True)>
    Public ReadOnly Property DsrHolding() As Boolean
        Get
            Return moCommPort.Dsr
        End Get
    End Property

    <ComVisible(True)>
    Public ReadOnly Property CtsHolding() As Boolean
        Get
            Return moCommPort.Cts
        End Get
    End Property

    <ComVisible(True)>
    Public Property RThreshold() As Integer
        Get
            Return moCommPort.ReceivedBytesThreshold
        End Get
        Set(Value As Integer)
            moCommPort.ReceivedBytesThreshold = Value
        End Set
    End Property


    <ComVisible(True)>
    Public ReadOnly Property InBufferCount() As Integer
        Get
            Return moCommPort.InBufferCount
        End Get
    End Property

    <ComVisible(True)>
    Public Property Settings() As String
        Get
            ' The fifth field is Boolean.ToString, so it reads "True" or "False", while the setter
            ' treats only "Y" as true.
            Settings = mtSettings.Rate.ToString & "," & mtSettings.Parity & "," & _
            mtSettings.DataBit.ToString & "," & mtSettings.StopBit.ToString & "," & mtSettings.NonOverlapped.ToString
        End Get
        Set(Value As String)
            ' Each field is converted implicitly: a non-numeric rate raises InvalidCastException,
            ' and fewer than four fields raises IndexOutOfRangeException. In both cases the fields
            ' assigned earlier stay applied.
            mtSettings.Rate = Split(Value, ",")(0)
            moCommPort.BaudRate = mtSettings.Rate

            mtSettings.Parity = Split(Value, ",")(1)
            ' The match is exact and case-sensitive, so "N", "S", "o" or any other text selects no
            ' parity. The raw text is still stored, so a setting of "o" reads back as "o".
            If mtSettings.Parity = "O" Then
                moCommPort.Parity = IO.Ports.Parity.Odd
            ElseIf mtSettings.Parity = "E" Then
                moCommPort.Parity = IO.Ports.Parity.Even
            ElseIf mtSettings.Parity = "M" Then
                moCommPort.Parity = IO.Ports.Parity.Mark
            Else
                moCommPort.Parity = IO.Ports.Parity.None
            End If

            mtSettings.DataBit = Split(Value, ",")(2)
            moCommPort.DataBit = mtSettings.DataBit
            mtSettings.StopBit = Split(Value, ",")(3)
            moCommPort.StopBit = mtSettings.StopBit

            mtSettings.NonOverlapped = False
            ' The fifth field is optional: "9600,N,8,1" gives False, and "19200,E,7,1,Y" gives
            ' True.
            If Split(Value, ",").Length >= 5 Then
                If Split(Value, ",")(4) = "Y" Then mtSettings.NonOverlapped = True
            End If
            moCommPort.NonOverlapped = mtSettings.NonOverlapped
        End Set
    End Property


End Class
