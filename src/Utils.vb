' Helpers for running commands, finding local IPv4 addresses and reporting this assembly's
' version. Shell wraps a command line for cmd.exe and passes it to StartProcess, which starts the
' process and, if asked, polls until it exits or times out, killing it on timeout. GetLocalIP
' picks one entry from the list GetLocalIPs builds out of a DNS lookup of the host name.
' GetMyVersion reads the assembly's file version and trims or pads it to three parts.
Imports Microsoft
Imports System.Net
Imports System.Net.Dns
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.Diagnostics

Module Utils

    Public Function Shell( _
    ByVal psCmdLine As String, _
    Optional ByVal pbWaitForClose As Boolean = True, _
    Optional ByVal piTimeOut As Double = -1, _
    Optional ByVal pbKillOnTimeOut As Boolean = True, _
    Optional ByVal piWinStyle As ProcessWindowStyle = ProcessWindowStyle.Minimized, _
    Optional ByVal pbRunAsAdmin As Boolean = False _
      ) As Boolean

        Dim lsCmd As String = "cmd.exe"
        Dim lsCmdLine As String = psCmdLine

        ' The check ignores case: "dir" becomes "/C dir", while "/k dir" is passed unchanged. A
        ' null command line raises NullReferenceException.
        If Not psCmdLine.ToUpper.StartsWith("/K") And Not psCmdLine.ToUpper.StartsWith("/C") Then lsCmdLine = "/C " + lsCmdLine

        Dim loProcInfo As New ProcessStartInfo
        loProcInfo.WindowStyle = piWinStyle
        loProcInfo.FileName = lsCmd
        loProcInfo.Arguments = lsCmdLine
        If pbRunAsAdmin Then
            loProcInfo.Verb = "runas"
        End If
        Return StartProcess(loProcInfo, pbWaitForClose, piTimeOut, pbKillOnTimeOut)

    End Function

    Public Function StartProcess( _
  ByVal poProcInfo As ProcessStartInfo, _
  Optional ByVal pbWaitForClose As Boolean = True, _
  Optional ByVal piTimeOut As Double = -1, _
  Optional ByVal pbKillOnTimeOut As Boolean = True _
) As Boolean

        Dim lbBlnOK As Boolean = False
        Dim loProcBase As New Process

        loProcBase.StartInfo = poProcInfo

        Try
            ' The deadline is fixed before Start. A negative timeout such as the default -1
            ' disables it, because the check below requires piTimeOut >= 0; with 5 the loop stops
            ' after about five seconds.
            Dim loTimeout As Date = Date.Now.AddSeconds(piTimeOut)

            lbBlnOK = loProcBase.Start()

            'If the previous start throw a exception the while loop will be excluded
            While pbWaitForClose AndAlso Not loProcBase.HasExited
                loProcBase.Refresh()
                System.Threading.Thread.Sleep(100)

                If loProcBase.HasExited Then
                    Exit While
                End If
                If piTimeOut >= 0 AndAlso Date.Now > loTimeout Then
                    Exit While
                End If
            End While

        Catch
            ' The exception is rethrown unchanged; the Finally block still runs, killing and
            ' closing the process first.
            Throw
        Finally
            If pbWaitForClose Then
                If pbKillOnTimeOut AndAlso Not loProcBase Is Nothing Then
                    ' The process is killed only when the caller waited, the process started, and
                    ' it is still running, which after the loop means the timeout passed.
                    If lbBlnOK AndAlso Not loProcBase.HasExited Then
                        ' A process still running at the timeout is ended.
                        loProcBase.Kill()
                    End If
                End If

            End If
            ' Close releases the handle; a process left running goes on.
            loProcBase.Close()
        End Try

        ' The result reports only whether Start succeeded, not the exit code or whether a timeout
        ' occurred.
        Return lbBlnOK

    End Function

    Public Function GetLocalIP(Optional ByVal piDomainIdx As Int64 = 0) As String
        Dim lsIP As String = String.Empty

        ' Each call to GetLocalIPs repeats the DNS lookup. An index at or beyond the count returns
        ' an empty string.
        If GetLocalIPs.Length > piDomainIdx Then lsIP = GetLocalIPs(piDomainIdx)

        Return lsIP
    End Function

    Public Function GetLocalIPs() As String()
        Dim loAddrList As New List(Of String)


        For Each oAddrInfo As IPAddress In System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList
            ' Only IPv4 addresses are kept, in the order DNS returns them.
            If oAddrInfo.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                loAddrList.Add(oAddrInfo.ToString)
            End If
        Next

        Return loAddrList.ToArray
    End Function

    Public Function GetMyVersion() As String
        Dim loAssembly As Reflection.Assembly
        Dim lsVersion As String

        loAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        lsVersion = Diagnostics.FileVersionInfo.GetVersionInfo(loAssembly.Location).FileVersion

        Dim laVer() As String = lsVersion.Split(New Char() {"."})
        Dim lsRet As String = String.Empty
        For liIdx As Integer = 0 To 2
            If laVer.Length > liIdx Then
                lsRet += laVer(liIdx)
            Else
                lsRet += "0"
            End If
            If liIdx < 2 Then lsRet += "."
        Next

        Return lsRet

    End Function

End Module
