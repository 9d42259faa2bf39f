Imports System.Net
Imports System.Threading

Module Helpers

    ''' <summary>
    ''' Checks the condition every 10 ms for up to 5 s and returns False on timeout, leaving the
    ''' caller to assert.
    ''' </summary>
    Function WaitFor(poCondition As Func(Of Boolean)) As Boolean
        Dim ldEnd As Date = Date.Now.AddMilliseconds(5000)
        While Not poCondition()
            If Date.Now > ldEnd Then Return False
            Thread.Sleep(10)
        End While
        Return True
    End Function

    Function FreePort() As Integer
        ' Port 0 lets the system pick a free port, which is released again before it is returned.
        Dim loFree As New Sockets.TcpListener(IPAddress.Loopback, 0)
        loFree.Start()
        FreePort = CType(loFree.LocalEndpoint, IPEndPoint).Port
        loFree.Stop()
    End Function
End Module
