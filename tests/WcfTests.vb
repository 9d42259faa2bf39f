Imports System.IO
Imports System.Runtime.InteropServices
Imports Xunit

''' <summary>
''' Host and clients on 127.0.0.1 and a free port. The host's session slots are shared by the
''' whole process, so every test closes what it opened.
''' </summary>
Public Class WcfTests
    Implements IDisposable

    ''' <summary>
    ''' A port found free when this instance is built, kept as a string because Init takes string
    ''' fields.
    ''' </summary>
    Private ReadOnly msPort As String
    Private ReadOnly moHost As New Ifc8WcfServClass
    ''' <summary>
    ''' Holds the raw OnChangeState arguments: True, False, and also COMException objects (see
    ''' SecondClientClosesTheFirst), hence the Object type.
    ''' </summary>
    Private ReadOnly moHostStates As New Concurrent.ConcurrentQueue(Of Object)
    Private ReadOnly moHostReceived As New Concurrent.ConcurrentQueue(Of String)

    Public Sub New()
        msPort = FreePort().ToString()
        AddHandler moHost.OnChangeState, Sub(s) moHostStates.Enqueue(s)
        AddHandler moHost.OnReceived, Sub(ByRef b) moHostReceived.Enqueue(b)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose calls HostClose even after a test has closed the host itself, as in
        ' HostCloseClosesTheClient, so a repeated HostClose has to be tolerated.
        moHost.HostClose()
    End Sub

    ''' <summary>
    ''' Builds a client with a nine-field config: address, port, three numeric fields, three empty
    ''' fields and an empty ninth field, which is the address ClienRegister reserves. psPort lets a
    ''' test aim at a second host. Init and then ClienInit must both succeed before ClienConnect.
    ''' </summary>
    Private Function NewClient(poStates As Concurrent.ConcurrentQueue(Of Object), poReceived As Concurrent.ConcurrentQueue(Of String), Optional psPort As String = Nothing) As Ifc8WcfClienClass
        Dim loClient As New Ifc8WcfClienClass
        AddHandler loClient.OnChangeState, Sub(s) poStates.Enqueue(s)
        AddHandler loClient.OnReceived, Sub(ByRef b) poReceived.Enqueue(b)
        Assert.True(loClient.Init(New Object() {"127.0.0.1", If(psPort, msPort), "5000", "3000", "1000", "", "", "", ""}))
        Assert.True(loClient.ClienInit())
        Return loClient
    End Function

    ''' <summary>
    ''' The sixth host field is the FastSend flag, "N" or "Y". HostOpen(False) opens without
    ''' registering the address first.
    ''' </summary>
    Private Sub OpenHost(Optional psFastSend As String = "N")
        Assert.True(moHost.Init(New Object() {"127.0.0.1", msPort, "5000", "3000", "1000", psFastSend}))
        Assert.True(moHost.HostOpen(False))
    End Sub

    ''' <summary>
    ''' Returns the client by assigning to the function name. The method comes back only once
    ''' HostState is 0, so callers start with a live session. ClienConnect gets a literal 0, so the
    ''' index it returns is dropped.
    ''' </summary>
    Private Function OpenHostAndConnect(psFastSend As String, poStates As Concurrent.ConcurrentQueue(Of Object), poReceived As Concurrent.ConcurrentQueue(Of String)) As Ifc8WcfClienClass
        OpenHost(psFastSend)
        OpenHostAndConnect = NewClient(poStates, poReceived)
        Assert.True(OpenHostAndConnect.ClienConnect(0))
        Assert.True(WaitFor(Function() moHost.HostState() = 0))
    End Function

    <Fact>
    Public Sub InitTakesTheConfigArray()
        ' "local" in any case reads back as "LocalHost", and the port is parsed to the integer
        ' 8123. An empty address or a non-numeric port makes Init return False, for the host and
        ' for the client.
        Assert.True(moHost.Init(New Object() {"local", "8123", "1000", "2000", "3000", "N"}))
        Assert.Equal("LocalHost", moHost.HostAddr)
        Assert.Equal(8123, moHost.HostPort)
        Assert.False(moHost.Init(New Object() {"", "8123", "", "", "", ""}))
        Assert.False(moHost.Init(New Object() {"127.0.0.1", "port", "", "", "", ""}))

        Dim loClient As New Ifc8WcfClienClass
        Assert.True(loClient.Init(New Object() {"LOCAL", "8124", "1000", "2000", "3000", "user", "pwd", "dom", "http://+:8125/x"}))
        Assert.Equal("LocalHost", loClient.HostAddr)
        Assert.Equal(8124, loClient.HostPort)
        Assert.False(loClient.Init(New Object() {"", "x", "", "", "", "", "", "", ""}))
    End Sub

    <Fact>
    Public Sub ClientConnectsToTheHost()
        OpenHost()
        ' HostState is -1 once the host is open with no client, and 0 while a session is
        ' connected. A client reports -2 when it is not connected and 0 when it is.
        Assert.Equal(-1, moHost.HostState())
        Dim loStates As New Concurrent.ConcurrentQueue(Of Object)
        Dim loClient = NewClient(loStates, New Concurrent.ConcurrentQueue(Of String))
        Assert.Equal(-2, loClient.ClienState())

        ' liIdx starts at -1 so the test can see ClienConnect write 0 through the ByRef for the
        ' first session.
        Dim liIdx As Integer = -1
        Assert.True(loClient.ClienConnect(liIdx))
        Assert.Equal(0, liIdx)
        ' The client's True is checked without waiting, so ClienConnect raises OnChangeState
        ' before it returns. The host's True arrives later and is polled for.
        Assert.Equal({True}, loStates.ToArray())
        Assert.True(WaitFor(Function() moHostStates.Contains(True)))
        Assert.Equal(0, moHost.HostState())
        Assert.Equal(0, loClient.ClienState())

        Assert.True(loClient.ClienClose())
        ' ClienClose raises False before returning. The host later gets False and drops back to
        ' -1, ready for another client.
        Assert.Equal({True, False}, loStates.ToArray())
        Assert.Equal(-2, loClient.ClienState())
        Assert.True(WaitFor(Function() moHostStates.Contains(False)))
        Assert.Equal(-1, moHost.HostState())
    End Sub

    <Fact>
    Public Sub DataGoesBothWaysWithAndWithoutFastSend()
        ' Both FastSend modes run the same exchange. The host is closed at the end of each pass so
        ' the next OpenHost can reopen the same msPort.
        For Each lsFastSend As String In {"N", "Y"}
            Dim loReceived As New Concurrent.ConcurrentQueue(Of String)
            Dim loClient = OpenHostAndConnect(lsFastSend, New Concurrent.ConcurrentQueue(Of Object), loReceived)

            Assert.True(loClient.SendData("x" & lsFastSend))
            Assert.True(WaitFor(Function() moHostReceived.Contains("x" & lsFastSend)))
            ' Without FastSend the host waits for the client's answer, which Mono's WCF never
            ' hands back to a host: there SendData fails after a minute, or never returns, and
            ' the text arrives.
            Dim loSend = Task.Run(Function() moHost.SendData("y" & lsFastSend))
            Assert.True(WaitFor(Function() loReceived.Contains("y" & lsFastSend)))
            ' Only with FastSend "Y" must the host's SendData finish and return True. In "N" mode
            ' the task is left running.
            If lsFastSend = "Y" Then Assert.True(WaitFor(Function() loSend.IsCompleted) AndAlso loSend.Result)
            loClient.ClienClose()
            moHost.HostClose()
        Next
    End Sub

    <Fact>
    Public Sub TextsSentOneAfterTheOtherAllArriveInOrder()
        ' The host's handler takes its time, as a COM client's may.
        AddHandler moHost.OnReceived, Sub(ByRef b) Threading.Thread.Sleep(100)
        ' This second handler sleeps 100 ms per text next to the queueing one. Five quick sends
        ' therefore pile up at the host, and SequenceEqual demands exactly a, b, c, d, e in that
        ' order with nothing extra.
        Dim loClient = OpenHostAndConnect("N", New Concurrent.ConcurrentQueue(Of Object), New Concurrent.ConcurrentQueue(Of String))
        Dim laSent As String() = {"a", "b", "c", "d", "e"}
        For Each lsSent As String In laSent
            Assert.True(loClient.SendData(lsSent))
        Next
        Assert.True(WaitFor(Function() moHostReceived.SequenceEqual(laSent)))
        loClient.ClienClose()
    End Sub

    <Fact>
    Public Sub SecondClientClosesTheFirst()
        Dim loFirstStates As New Concurrent.ConcurrentQueue(Of Object)
        Dim loFirst = OpenHostAndConnect("N", loFirstStates, New Concurrent.ConcurrentQueue(Of String))

        Dim loSecond = NewClient(New Concurrent.ConcurrentQueue(Of Object), New Concurrent.ConcurrentQueue(Of String))
        Dim liIdx As Integer
        ' The second connection gets index 1. The host reports it by passing a COMException with
        ' error code &H800400A1 through OnChangeState. The first client is told False and goes to
        ' -2, while the second stays connected at 0.
        Assert.True(loSecond.ClienConnect(liIdx))
        Assert.Equal(1, liIdx)
        Assert.True(WaitFor(Function() moHostStates.OfType(Of COMException).Any()))
        Assert.Equal(&H800400A1, moHostStates.OfType(Of COMException).First().ErrorCode)
        Assert.True(WaitFor(Function() loFirstStates.Contains(False)))
        Assert.Equal(-2, loFirst.ClienState())
        Assert.Equal(0, loSecond.ClienState())
        loSecond.ClienClose()
        loFirst.ClienClose()
    End Sub

    <Fact>
    Public Sub TwoHostsServeTheirOwnClients()
        ' A second host on another free port runs beside the first. Its client's session leaves
        ' the first host's state at 0. Finally closes the other host even when an assertion fails.
        Dim loFirst = OpenHostAndConnect("N", New Concurrent.ConcurrentQueue(Of Object), New Concurrent.ConcurrentQueue(Of String))
        Dim lsOtherPort As String = FreePort().ToString()
        Dim loOther As New Ifc8WcfServClass
        Assert.True(loOther.Init(New Object() {"127.0.0.1", lsOtherPort, "5000", "3000", "1000", "N"}))
        Assert.True(loOther.HostOpen(False))
        Try
            Dim loSecond = NewClient(New Concurrent.ConcurrentQueue(Of Object), New Concurrent.ConcurrentQueue(Of String), lsOtherPort)
            Assert.True(loSecond.ClienConnect(0))
            Assert.True(WaitFor(Function() loOther.HostState() = 0))
            Assert.Equal(0, moHost.HostState())
            loSecond.ClienClose()
        Finally
            loOther.HostClose()
        End Try
        loFirst.ClienClose()
    End Sub

    ''' <summary>
    ''' The host's threads of a session, named WCF_Serv_..., end with the session or the host.
    ''' </summary>
    <Fact>
    Public Sub SessionThreadsEndWithTheSessionOrTheHost()
        ' The first client is closed at once. The test waits for HostState -1 and for no WCF_Serv_
        ' threads, so the later count of 2 comes only from the new session. HostClose with that
        ' client still connected must bring the count back to 0.
        OpenHostAndConnect("N", New Concurrent.ConcurrentQueue(Of Object), New Concurrent.ConcurrentQueue(Of String)).ClienClose()
        Assert.True(WaitFor(Function() moHost.HostState() = -1))
        Assert.True(WaitFor(Function() SessionThreads() = 0))

        Dim loClient = NewClient(New Concurrent.ConcurrentQueue(Of Object), New Concurrent.ConcurrentQueue(Of String))
        Assert.True(loClient.ClienConnect(0))
        Assert.True(WaitFor(Function() SessionThreads() = 2))
        moHost.HostClose()
        Assert.True(WaitFor(Function() SessionThreads() = 0))
        loClient.ClienClose()
    End Sub

    ''' <summary>
    ''' Counts threads by reading each /proc/self/task/&lt;tid&gt;/comm, the kernel's thread name,
    ''' which is cut to 15 characters; the 9-character prefix fits. An IOException is ignored
    ''' because a thread can exit between the listing and the read.
    ''' </summary>
    Private Shared Function SessionThreads() As Integer
        Dim liThreads As Integer = 0
        For Each lsTask As String In Directory.GetDirectories("/proc/self/task")
            Try
                If File.ReadAllText(Path.Combine(lsTask, "comm")).StartsWith("WCF_Serv_") Then liThreads += 1
            Catch ex As IOException
            End Try
        Next
        Return liThreads
    End Function

    <Fact>
    Public Sub HostCloseClosesTheClient()
        Dim loStates As New Concurrent.ConcurrentQueue(Of Object)
        Dim loClient = OpenHostAndConnect("N", loStates, New Concurrent.ConcurrentQueue(Of String))

        ' Closing the host with a client connected gives -2, which is distinct from the -1 of an
        ' open host with no client. No text is delivered, the client is told False, and ClienClose
        ' still returns True on the dropped client.
        Assert.True(moHost.HostClose())
        Assert.Equal(-2, moHost.HostState())
        Assert.Empty(moHostReceived)
        Assert.True(WaitFor(Function() loStates.Contains(False)))
        Assert.Equal(-2, loClient.ClienState())
        Assert.True(loClient.ClienClose())
    End Sub

    <Fact>
    Public Sub RegisterReservesTheAddresses()
        ' Reservations are checked through the file named by NETSH_URLACL, which ends up holding
        ' one "url Everyone" line per reservation.
        Dim lsAcl As String = Path.GetTempFileName()
        Dim lsPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("NETSH_URLACL", lsAcl)
        Try
            Assert.True(moHost.Init(New Object() {"local", msPort, "", "", "", ""}))
            ' HostOpen(True) registers the address before it opens.
            Assert.True(moHost.HostOpen(True))
            Dim loClient As New Ifc8WcfClienClass
            ' ClienRegister returns False before Init has given the client an address.
            Assert.False(loClient.ClienRegister())
            loClient.Init(New Object() {"local", msPort, "", "", "", "", "", "", "http://127.0.0.1:" & msPort & "/client"})
            Assert.True(loClient.ClienRegister())
            Assert.Equal({"http://+:" & msPort & "/Ifc/WcfCommService Everyone", "http://127.0.0.1:" & msPort & "/client Everyone"}, File.ReadAllLines(lsAcl))

            ' An address containing a space makes HostRegister and ClienRegister return False, and
            ' no line is added, so the file still has two lines.
            moHost.HostAddr = "bad host"
            Assert.False(moHost.HostRegister())
            loClient.Init(New Object() {"local", msPort, "", "", "", "", "", "", "http://bad host/"})
            Assert.False(loClient.ClienRegister())
            Assert.Equal(2, File.ReadAllLines(lsAcl).Length)

            ' A netsh that hangs and ignores a request to end is killed when the 20 s wait runs out.
            Dim lsBin As String = Directory.CreateDirectory(lsAcl & ".bin").FullName
            ' The fake netsh writes its PID, ignores SIGTERM with trap '', and then execs sleep,
            ' which keeps the same PID. The pid file therefore names the sleeping process. chmod
            ' is needed because WriteAllText sets no execute bit.
            File.WriteAllText(lsBin & "/netsh", "#!/bin/sh" & vbLf & "echo $$ > " & lsBin & "/pid" & vbLf & "trap '' TERM" & vbLf & "exec sleep 60" & vbLf)
            Process.Start("chmod", "+x " & lsBin & "/netsh").WaitForExit()
            ' Putting lsBin first on PATH makes this script the netsh that gets run.
            Environment.SetEnvironmentVariable("PATH", lsBin & ":" & lsPath)
            moHost.HostAddr = "127.0.0.1"
            ' HostRegister still returns True here. The process disappearing from /proc shows it
            ' was killed rather than left hanging.
            Assert.True(moHost.HostRegister())
            Assert.True(WaitFor(Function() Not Directory.Exists("/proc/" & File.ReadAllText(lsBin & "/pid").Trim())))
        Finally
            ' The environment is shared by the whole process, so PATH is restored and NETSH_URLACL
            ' cleared before other tests run.
            Environment.SetEnvironmentVariable("PATH", lsPath)
            Environment.SetEnvironmentVariable("NETSH_URLACL", Nothing)
            File.Delete(lsAcl)
            If Directory.Exists(lsAcl & ".bin") Then Directory.Delete(lsAcl & ".bin", True)
        End Try
    End Sub
End Class
