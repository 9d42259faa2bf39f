' Stand-in for the web service that Ifc8HttpClien talks to, on System.Net.HttpListener. Start it as
' `mono WebService.exe <prefix> [key]`, for instance with the prefix http://127.0.0.1:8090/.
' - POST "Open" or "Close" (connection request): the body back, Action-Type: ConnectResponse and
'   DestResult: Sync for Open, Asyn for Close. GET: 200.
' - POST "ReceiveDataRequest" (poll): Action-Type: ReceiveDataResponse, with DestResult: DATA and
'   the oldest queued message as body, or DestResult: Sync when none is queued.
' - any other POST: with the header Action-Type: SendDataRequest the body is queued for the polls
'   and the answer is Action-Type: SendDataResponse, DestResult: Sync; without it the body is sent
'   back with no Action-Type.
' - started with a key, a request whose IfcAuthKey header differs from it gets 401.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class WebService

    Private ReadOnly moListener As New HttpListener
    Private ReadOnly msKey As String
    Private ReadOnly moQueue As New ConcurrentQueue(Of String)

    Public Shared Sub Main(ByVal args As String())
        Dim loService As New WebService(args(0), If(args.Length > 1, args(1), Nothing))
        Console.WriteLine("WebService stand-in listening on " & args(0))
        loService.Serve()
    End Sub

    Public Sub New(ByVal psPrefix As String, Optional ByVal psKey As String = Nothing)
        msKey = psKey
        moListener.Prefixes.Add(psPrefix)
        moListener.Start()
    End Sub

    ''' <summary>
    ''' Serves on a background thread, for a caller that runs the stand-in in its own process.
    ''' </summary>
    Public Sub Start()
        With New Thread(AddressOf Serve)
            .IsBackground = True
            .Start()
        End With
    End Sub

    Public Sub [Stop]()
        moListener.Close()
    End Sub

    Private Sub Serve()
        While moListener.IsListening
            Dim loContext As HttpListenerContext
            Try
                loContext = moListener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Answer(loContext.Request, loContext.Response)
        End While
    End Sub

    Private Sub Answer(ByVal poRequest As HttpListenerRequest, ByVal poResponse As HttpListenerResponse)
        Dim lsBody As String
        Using loReader As New StreamReader(poRequest.InputStream, Encoding.UTF8)
            lsBody = loReader.ReadToEnd()
        End Using
        Dim lsAnswer As String = String.Empty
        If msKey IsNot Nothing AndAlso poRequest.Headers("IfcAuthKey") <> msKey Then
            poResponse.StatusCode = 401
        ElseIf poRequest.HttpMethod <> "POST" Then
            ' A GET gets 200 with no body.
        ElseIf lsBody = "Open" OrElse lsBody = "Close" Then
            poResponse.Headers("Action-Type") = "ConnectResponse"
            poResponse.Headers("DestResult") = If(lsBody = "Open", "Sync", "Asyn")
            lsAnswer = lsBody
        ElseIf lsBody = "ReceiveDataRequest" Then
            poResponse.Headers("Action-Type") = "ReceiveDataResponse"
            poResponse.Headers("DestResult") = If(moQueue.TryDequeue(lsAnswer), "DATA", "Sync")
        ElseIf poRequest.Headers("Action-Type") = "SendDataRequest" Then
            moQueue.Enqueue(lsBody)
            poResponse.Headers("Action-Type") = "SendDataResponse"
            poResponse.Headers("DestResult") = "Sync"
        Else
            lsAnswer = lsBody
        End If
        Dim lyAnswer As Byte() = Encoding.UTF8.GetBytes(If(lsAnswer, String.Empty))
        poResponse.ContentLength64 = lyAnswer.Length
        poResponse.OutputStream.Write(lyAnswer, 0, lyAnswer.Length)
        poResponse.Close()
    End Sub
End Class
