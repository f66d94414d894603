Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The bill API's side for the tests: a listener on a free loopback port that records each posted
''' path and body and answers with Answer.
''' </summary>
Public Class ApiListener
    Implements IDisposable

    ''' <summary>
    ''' A single listener serves every request until Dispose closes it.
    ''' </summary>
    Private ReadOnly mobjListener As New HttpListener
    Public ReadOnly Url As String
    ''' <summary>
    ''' Appended in arrival order by the callback; the fixture clears both lists before each test.
    ''' </summary>
    Public ReadOnly Paths As New List(Of String)
    Public ReadOnly Bodies As New List(Of String)
    ''' <summary>
    ''' Read afresh for each request, so a test can change the answer between two sends.
    ''' </summary>
    Public Property Answer As String = "200"

    Public Sub New()
        ' Port 0 lets the system pick a free port. The port is read and then released so that the
        ' HttpListener can bind the same URL.
        Dim objPort As New TcpListener(IPAddress.Loopback, 0)
        objPort.Start()
        Url = "http://127.0.0.1:" & CType(objPort.LocalEndpoint, IPEndPoint).Port & "/"
        objPort.Stop()
        mobjListener.Prefixes.Add(Url)
        mobjListener.Start()
        ' Only one request is awaited at a time; OnRequest arms the next one.
        mobjListener.BeginGetContext(AddressOf OnRequest, Nothing)
    End Sub

    Private Sub OnRequest(ByVal ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ' EndGetContext throws once Dispose has closed the listener; the callback then ends
            ' without arming another wait.
            ctx = mobjListener.EndGetContext(ar)
        Catch ex As Exception
            Return
        End Try
        ' Re-armed before handling, so a later post is accepted while this body is still being
        ' read.
        mobjListener.BeginGetContext(AddressOf OnRequest, Nothing)
        Using sr As New StreamReader(ctx.Request.InputStream)
            Paths.Add(ctx.Request.Url.AbsolutePath)
            Bodies.Add(sr.ReadToEnd())
        End Using
        Dim bytAnswer As Byte() = Text.Encoding.UTF8.GetBytes(Answer)
        ctx.Response.OutputStream.Write(bytAnswer, 0, bytAnswer.Length)
        ctx.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mobjListener.Close()
    End Sub
End Class
