Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Runs on the loopback plug of stubs/serial: a pty made by socat that echoes what is written, and
''' libptyloop.so (LD_PRELOAD) wiring DTR to DSR and CD, RTS to CTS.
''' </summary>
Public Class SerialTests
    Implements IDisposable

    Private ReadOnly msDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly msPort As String = Path.Combine(msDir, "ttyLoop")
    Private ReadOnly moSocat As Process
    Private ReadOnly moCom As New Ifc8ComExClass
    Private ReadOnly moEvents As New Concurrent.ConcurrentQueue(Of CommEventConstants)

    Public Sub New()
        moSocat = Process.Start(New ProcessStartInfo("socat", "PTY,link=" & msPort & ",raw,echo=0 PIPE") With {.UseShellExecute = False})
        Assert.True(WaitFor(Function() File.Exists(msPort)), "socat made no pty")
        AddHandler moCom.OnComm, Sub(e) moEvents.Enqueue(e)
        moCom.CommPort = msPort
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moCom.PortOpen = False
        moSocat.Kill()
        moSocat.WaitForExit()
        Directory.Delete(msDir, True)
    End Sub

    <Fact>
    Public Sub AvailablePortsAreTheMachinesPorts()
        Assert.Equal(IO.Ports.SerialPort.GetPortNames(), moCom.AvailablePorts)
    End Sub

    <Fact>
    Public Sub SettingsApplyAndThePortOpensAndCloses()
        Assert.Equal("9600,N,8,1,False", moCom.Settings)
        moCom.Settings = "9600,E,8,1"
        Assert.Equal("9600,E,8,1,False", moCom.Settings)
        Assert.Equal(msPort, moCom.CommPort)
        moCom.PortOpen = True
        Assert.True(moCom.PortOpen)
        moCom.PortOpen = False
        Assert.False(moCom.PortOpen)
    End Sub

    <Fact>
    Public Sub SentDataComesBackThroughThePlug()
        moCom.Settings = "19200,N,8,2,Y"
        Assert.Equal("19200,N,8,2,True", moCom.Settings)
        moCom.PortOpen = True
        moCom.SendData("hello")
        Assert.True(WaitFor(Function() moCom.InBufferCount = 5))
        Dim lsData As String = Nothing
        moCom.GetData(lsData)
        Assert.Equal("hello", lsData)
        Assert.Equal(0, moCom.InBufferCount)
    End Sub

    <Fact>
    Public Sub ReceiveEventComesOnceTheThresholdIsReached()
        moCom.PortOpen = True
        moCom.RThreshold = 3
        moCom.SendData("ab")
        Assert.True(WaitFor(Function() moCom.InBufferCount = 2))
        Thread.Sleep(100)
        Assert.Empty(moEvents)
        moCom.SendData("c")
        Assert.True(WaitFor(Function() moEvents.Count > 0))
        Thread.Sleep(100)
        Assert.Equal({CommEventConstants.comEvReceive}, moEvents.ToArray())
    End Sub

    <Fact>
    Public Sub ModemLinesFollowDtrAndRts()
        moCom.PortOpen = True
        moCom.RThreshold = 0
        moCom.DTRSet = False
        moCom.RTSSet = False
        ' Both lines are driven low first, and the test waits until the plug reports DSR and CTS
        ' low. The sleep and the drain then throw away any events from that change, so the checks
        ' below see only events caused by raising the lines.
        Assert.True(WaitFor(Function() Not moCom.DsrHolding AndAlso Not moCom.CtsHolding))
        Thread.Sleep(100)
        While moEvents.TryDequeue(Nothing)
        End While

        moCom.DTRSet = True
        ' DsrHolding is read right after DTRSet, with no polling, so the property must already
        ' reflect the line. The matching comEvDSR event may come later, so it is polled for.
        Assert.True(moCom.DsrHolding)
        Assert.True(WaitFor(Function() moEvents.Contains(CommEventConstants.comEvDSR)))
        moCom.RTSSet = True
        Assert.True(moCom.CtsHolding)
        Assert.True(WaitFor(Function() moEvents.Contains(CommEventConstants.comEvCTS)))
        Assert.True(moCom.DTRSet AndAlso moCom.RTSSet)
    End Sub

    <Fact>
    Public Sub BadPortAndShortSettingsRaise()
        ' Opening a path that does not exist must throw and leave PortOpen False. A Settings
        ' string with only three fields is rejected with an exception.
        moCom.CommPort = Path.Combine(msDir, "noSuchTty")
        Assert.ThrowsAny(Of Exception)(Sub() moCom.PortOpen = True)
        Assert.False(moCom.PortOpen)
        Assert.ThrowsAny(Of Exception)(Sub() moCom.Settings = "9600,N,8")
    End Sub
End Class
