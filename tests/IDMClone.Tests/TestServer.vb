' Serves in-memory byte arrays over HTTP on a loopback port, so download code can be tested
' against real sockets. The constructor starts the listener and an accept loop that hands each
' request to Serve on its own task, so requests run concurrently. Serve looks up the path in Files
' and answers HEAD with only the length. It streams GET bodies in 16 KB chunks, honouring one
' "bytes=first-last" range when HonourRanges is set. Tests set the public properties first, then
' read Ranges and MaxRunning.
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' An HTTP server on 127.0.0.1 for the download tests: answers HEAD and GET for the files it holds,
''' with Accept-Ranges and Range support, 404 for anything else, and can go slowly.
''' </summary>
Public Class TestServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()
    Private _running As Integer
    Public ReadOnly Property BaseUrl As String
    Public ReadOnly Files As New ConcurrentDictionary(Of String, Byte())()
    ''' <summary>The Range header of every GET, in arrival order ("" when there was none).</summary>
    Public ReadOnly Ranges As New ConcurrentQueue(Of String)()
    Public Property DelayPerChunkMs As Integer
    Public Property HonourRanges As Boolean = True
    Public Property ContentDisposition As String
    Public Property MaxRunning As Integer

    Public Sub New()
        ' Port 0 lets the OS pick a free port; the probe is stopped so HttpListener can bind that
        ' number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        BaseUrl = $"http://127.0.0.1:{port}/"
        _listener.Prefixes.Add(BaseUrl)
        _listener.Start()
        Task.Run(AddressOf AcceptLoop)
    End Sub

    Public Shared Function MakeBytes(length As Integer) As Byte()
        Dim data = New Byte(length - 1) {}
        For i = 0 To length - 1
            ' The i \ 251 term stops the pattern repeating every 256 bytes: i=256 gives (1792+1)
            ' Mod 256 = 1, not 0 as at i=0.
            data(i) = CByte((i * 7 + i \ 251) Mod 256)
        Next
        Return data
    End Function

    Private Async Function AcceptLoop() As Task
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = Await _listener.GetContextAsync()
            Catch
                ' GetContextAsync throws once Dispose closes the listener, which ends the loop.
                Return
            End Try
            ' Not awaited, so the loop accepts the next request while this one streams.
            Dim unused = Task.Run(Function() Serve(context))
        End While
    End Function

    Private Async Function Serve(context As HttpListenerContext) As Task
        Dim response = context.Response
        Try
            Dim data As Byte() = Nothing
            ' Keys have no leading slash, e.g. "a.bin" for /a.bin.
            If Not Files.TryGetValue(context.Request.Url.AbsolutePath.TrimStart("/"c), data) Then
                response.StatusCode = 404
                Return
            End If
            response.Headers("Accept-Ranges") = "bytes"
            If ContentDisposition IsNot Nothing Then response.Headers("Content-Disposition") = ContentDisposition
            If context.Request.HttpMethod = "HEAD" Then
                response.ContentLength64 = data.Length
                Return
            End If
            Dim range = If(context.Request.Headers("Range"), String.Empty)
            Ranges.Enqueue(range)
            Dim first = 0L, last = data.Length - 1L
            ' For "bytes=100-" on 1000 bytes: first 100, last 999, status 206, Content-Range
            ' "bytes 100-999/1000". With HonourRanges False the whole body goes out with 200.
            If HonourRanges AndAlso range.StartsWith("bytes=") Then
                Dim parts = range.Substring(6).Split("-"c)
                first = Long.Parse(parts(0))
                If parts(1) <> String.Empty Then last = Math.Min(last, Long.Parse(parts(1)))
                response.StatusCode = 206
                response.Headers("Content-Range") = $"bytes {first}-{last}/{data.Length}"
            End If
            response.ContentLength64 = last - first + 1
            ' The lock on Files keeps concurrent Serve calls from losing updates to MaxRunning.
            Dim running = Interlocked.Increment(_running)
            SyncLock Files
                MaxRunning = Math.Max(MaxRunning, running)
            End SyncLock
            Try
                Dim position = first
                While position <= last
                    Dim count = CInt(Math.Min(16384, last - position + 1))
                    Await response.OutputStream.WriteAsync(data, CInt(position), count)
                    position += count
                    If DelayPerChunkMs > 0 Then Await Task.Delay(DelayPerChunkMs)
                End While
            Finally
                Interlocked.Decrement(_running)
            End Try
        Catch
            ' The client went away, as a paused download does.
        Finally
            Try
                ' Closing sends 404 and HEAD replies; errors from an already dropped connection
                ' are ignored.
                response.Close()
            Catch
            End Try
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
