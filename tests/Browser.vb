Imports System.Diagnostics
Imports System.IO
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

''' <summary>Headless Chromium, driven over its DevTools protocol, for the tests of the page's script.</summary>
Public Class Browser
    Implements IDisposable

    ''' <summary>
    ''' Headless Chromium is started once per Browser and killed in Dispose.
    ''' </summary>
    Private ReadOnly chromium As Process
    ''' <summary>
    ''' A fresh random profile folder keeps each run's browser state apart. Dispose deletes it.
    ''' </summary>
    Private ReadOnly profile As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly socket As New ClientWebSocket
    Private ReadOnly json As New JavaScriptSerializer
    ''' <summary>
    ''' Each request takes the next id, and Eval uses it to pick its own reply out of the socket's
    ''' traffic.
    ''' </summary>
    Private lastId As Integer

    Public Sub New()
        ' The DevTools port is fixed at 9222, the same one the constructor polls below.
        ' about:blank gives a page target to attach to.
        chromium = Process.Start(New ProcessStartInfo("chromium", "--headless --no-sandbox --disable-gpu --disable-quic --no-first-run --disable-background-networking " &
                                                      "--disable-component-update --disable-sync --window-size=1400,900 --remote-debugging-port=9222 --user-data-dir=" & profile & " about:blank") With {
                                                      .UseShellExecute = False, .RedirectStandardError = True})
        ' Reading stderr asynchronously keeps the redirected pipe drained so that Chromium does
        ' not stall writing to it.
        chromium.BeginErrorReadLine()
        Dim target As String = Nothing
        Using client As New Net.Http.HttpClient
            ' The DevTools endpoint is polled up to 100 times, 100 ms apart, so about ten seconds.
            ' Failures while Chromium is still starting are swallowed and retried.
            For i As Integer = 1 To 100
                Try
                    Dim targets = json.Deserialize(Of List(Of Dictionary(Of String, Object)))(client.GetStringAsync("http://127.0.0.1:9222/json/list").Result)
                    ' The first target of type page is taken, and its WebSocket URL is used for
                    ' all later commands.
                    target = CStr(targets.First(Function(t) CStr(t("type")) = "page")("webSocketDebuggerUrl"))
                    Exit For
                Catch ex As Exception
                    Thread.Sleep(100)
                End Try
            Next
        End Using
        socket.ConnectAsync(New Uri(target), CancellationToken.None).Wait()
    End Sub

    ''' <summary>Runs the script in the page and gives its value as text.</summary>
    Public Function Eval(script As String) As String
        lastId += 1
        ' returnByValue asks for the value itself rather than a remote object handle.
        Dim message As String = json.Serialize(New With {.id = lastId, .method = "Runtime.evaluate", .params = New With {.expression = script, .returnByValue = True}})
        socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(message)), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
        ' Events and other replies are read and dropped until the reply carrying this call's id
        ' arrives.
        Do
            Dim answer = json.Deserialize(Of Dictionary(Of String, Object))(Receive())
            If answer.ContainsKey("id") AndAlso CInt(answer("id")) = lastId Then
                Dim result = CType(CType(answer("result"), Dictionary(Of String, Object))("result"), Dictionary(Of String, Object))
                ' A result with no value, such as undefined, gives Nothing. Convert.ToString turns
                ' a JavaScript true into "True", which WaitFor compares against.
                Return If(result.ContainsKey("value"), Convert.ToString(result("value")), Nothing)
            End If
        Loop
    End Function

    ''' <summary>Evaluates the condition until it is true, for up to ten seconds.</summary>
    Public Function WaitFor(condition As String) As Boolean
        For i As Integer = 1 To 100
            ' "!!" forces the condition to a Boolean, so the reply is exactly "True" or "False".
            If Eval("!!(" & condition & ")") = "True" Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    Private Function Receive() As String
        ' A message can arrive in several frames. Each frame is appended to the stream until
        ' EndOfMessage, and only then is the text decoded.
        Dim buffer(65535) As Byte
        Dim text As New MemoryStream
        Dim part As WebSocketReceiveResult
        Do
            part = socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).Result
            text.Write(buffer, 0, part.Count)
        Loop Until part.EndOfMessage
        Return Encoding.UTF8.GetString(text.ToArray())
    End Function

    ''' <summary>
    ''' The socket is closed first, then Chromium is stopped and waited for, so that its files are
    ''' released before the profile folder is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        socket.Dispose()
        If Not chromium.HasExited Then chromium.Kill()
        chromium.WaitForExit()
        Try
            ' An IOException is ignored, because files can still be held briefly after Chromium
            ' exits.
            Directory.Delete(profile, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
