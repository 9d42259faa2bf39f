Imports System.IO.Ports
Imports System.Threading

''' <summary>
''' The serial port that Ifc8ComExClass drives, on System.IO.Ports.SerialPort. The port is watched
''' by a timer rather than through DataReceived and PinChanged, which Mono never raises, and the
''' receive threshold is kept here because Mono's SerialPort cannot set it.
''' </summary>
Friend Class RS232

    ''' <summary>
    ''' Runs on a timer thread while moWatchLock is held; Monitor locks are reentrant, so the
    ''' callback may call GetData on this instance from that same thread.
    ''' </summary>
    Delegate Sub StatusChangedCallback(piComEvt As CommEventConstants)

    Private ReadOnly moStatusChanged As StatusChangedCallback
    Private ReadOnly moPort As New SerialPort
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on thread-pool threads, so ticks 20 ms apart can overlap
    ''' when one takes longer than the interval.
    ''' </summary>
    Private WithEvents moWatchTimer As New Timers.Timer(20)
    Private ReadOnly moWatchLock As New Object
    ''' <summary>
    ''' Characters of the input buffer already reported by comEvReceive.
    ''' </summary>
    Private miReported As Integer
    ''' <summary>
    ''' Last seen levels of CTS, DSR and CD; a tick raises an event only when a fresh reading
    ''' differs from the stored level.
    ''' </summary>
    Private mbCts As Boolean
    Private mbDsr As Boolean
    Private mbCd As Boolean

    ''' <summary>
    ''' Zero or less turns comEvReceive off; otherwise it fires once at least this many characters
    ''' have arrived since the last report or read.
    ''' </summary>
    Friend Property ReceivedBytesThreshold As Integer
    Friend Property NonOverlapped As Boolean

    Friend Sub New(poStatusChanged As StatusChangedCallback)
        moStatusChanged = poStatusChanged
    End Sub

    Friend Shared ReadOnly Property AvailablePorts As String()
        Get
            Return SerialPort.GetPortNames()
        End Get
    End Property

    Friend Property Port As String
        Get
            Return moPort.PortName
        End Get
        Set(value As String)
            moPort.PortName = value
        End Set
    End Property

    Friend Property BaudRate As Integer
        Get
            Return moPort.BaudRate
        End Get
        Set(value As Integer)
            moPort.BaudRate = value
        End Set
    End Property

    Friend Property Parity As Parity
        Get
            Return moPort.Parity
        End Get
        Set(value As Parity)
            moPort.Parity = value
        End Set
    End Property

    Friend Property DataBit As Integer
        Get
            Return moPort.DataBits
        End Get
        Set(value As Integer)
            moPort.DataBits = value
        End Set
    End Property

    ''' <summary>
    ''' The number of stop bits: 1 or 2.
    ''' </summary>
    Friend Property StopBit As Integer
        Get
            Return moPort.StopBits
        End Get
        Set(value As Integer)
            ' StopBits.One and StopBits.Two have the values 1 and 2, so the number casts straight
            ' onto the enum.
            moPort.StopBits = CType(value, StopBits)
        End Set
    End Property

    Friend Property Dtr As Boolean
        Get
            Return moPort.DtrEnable
        End Get
        Set(value As Boolean)
            moPort.DtrEnable = value
        End Set
    End Property

    Friend Property Rts As Boolean
        Get
            Return moPort.RtsEnable
        End Get
        Set(value As Boolean)
            moPort.RtsEnable = value
        End Set
    End Property

    Friend ReadOnly Property Dsr As Boolean
        Get
            Return moPort.DsrHolding
        End Get
    End Property

    Friend ReadOnly Property Cts As Boolean
        Get
            Return moPort.CtsHolding
        End Get
    End Property

    Friend ReadOnly Property IsOpen As Boolean
        Get
            Return moPort.IsOpen
        End Get
    End Property

    Friend ReadOnly Property InBufferCount As Integer
        Get
            Return moPort.BytesToRead
        End Get
    End Property

    Friend Sub Open()
        moPort.Open()
        SyncLock moWatchLock
            ' Baselines are taken right after opening, so lines already asserted at open raise no
            ' event and the reported count starts from zero.
            miReported = 0
            mbCts = moPort.CtsHolding
            mbDsr = moPort.DsrHolding
            mbCd = moPort.CDHolding
        End SyncLock
        moWatchTimer.Start()
    End Sub

    Friend Sub Close()
        ' The timer stops first; taking the lock then waits for any tick in progress, and a tick
        ' still queued finds the port closed and exits.
        moWatchTimer.Stop()
        SyncLock moWatchLock
            moPort.Close()
        End SyncLock
    End Sub

    ''' <summary>
    ''' With NonOverlapped the call returns once the output buffer is empty, otherwise as soon as
    ''' the text is queued.
    ''' </summary>
    Friend Sub Write(psBuffer As String)
        moPort.Write(psBuffer)
        ' Sleep(1) yields between checks; there is no timeout, so the call waits for as long as
        ' bytes stay queued for output.
        While NonOverlapped AndAlso moPort.BytesToWrite > 0
            Thread.Sleep(1)
        End While
    End Sub

    Friend Function GetData() As String
        SyncLock moWatchLock
            ' Reading empties the input buffer, so the reported count restarts at zero; doing both
            ' under the lock keeps a tick from comparing the old count with the emptied buffer.
            miReported = 0
            Return moPort.ReadExisting()
        End SyncLock
    End Function

    Private Sub moWatchTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles moWatchTimer.Elapsed
        ' Overlapping ticks are skipped, as in CommHttpClien.
        If Not Monitor.TryEnter(moWatchLock) Then Exit Sub
        Try
            If Not moPort.IsOpen Then Exit Sub
            Dim liCount As Integer = moPort.BytesToRead
            ' If the buffer shrank, the baseline follows it down. Example with threshold 4: 5
            ' bytes raise the event and set miReported to 5, 7 bytes give a difference of 2 and no
            ' event, and 9 bytes raise it again.
            If liCount < miReported Then miReported = liCount
            If ReceivedBytesThreshold > 0 AndAlso liCount - miReported >= ReceivedBytesThreshold Then
                miReported = liCount
                moStatusChanged(CommEventConstants.comEvReceive)
            End If
            ' Each line is checked on its own, so one tick can raise several events, after any
            ' receive event.
            LineWatch(mbCts, moPort.CtsHolding, CommEventConstants.comEvCTS)
            LineWatch(mbDsr, moPort.DsrHolding, CommEventConstants.comEvDSR)
            LineWatch(mbCd, moPort.CDHolding, CommEventConstants.comEvCD)
        Finally
            Monitor.Exit(moWatchLock)
        End Try
    End Sub

    ''' <summary>
    ''' pbLast is ByRef so the stored field itself is updated; both rising and falling edges raise
    ''' the event once.
    ''' </summary>
    Private Sub LineWatch(ByRef pbLast As Boolean, pbNow As Boolean, piComEvt As CommEventConstants)
        If pbLast <> pbNow Then
            pbLast = pbNow
            moStatusChanged(piComEvt)
        End If
    End Sub
End Class
