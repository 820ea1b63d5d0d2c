' STAND-IN for the WebView2 control (Microsoft.Web.WebView2.WinForms): there is no WebView2 runtime
' here. It hands the page to Debian's Chromium, in a window laid over the control, and runs scripts in
' it through the DevTools protocol, returning each result as JSON text as WebView2 does.
Imports System.Net.WebSockets
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Global.Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control

        ''' <summary>Raised on the UI thread once the page set in Source has loaded.</summary>
        Public Event NavigationCompleted As EventHandler

        Private SourceUri As Uri
        Private Browser As Process
        Private ReadOnly ProfileFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "talmera-chromium-" & Guid.NewGuid().ToString("N"))
        Private ReadOnly Socket As New ClientWebSocket
        Private ReadOnly Replies As New Dictionary(Of Integer, TaskCompletionSource(Of JToken))
        Private NextId As Integer

        Public Property Source As Uri
            Get
                Return SourceUri
            End Get
            Set(value As Uri)
                SourceUri = value
                ' Each set starts a new Chromium and raises NavigationCompleted before the setter
                ' returns. The real control navigates its one browser and raises the event later
                ' from the message loop.
                StartBrowser()
            End Set
        End Property

        Private Sub StartBrowser()
            Dim place = PointToScreen(Point.Empty)
            Browser = Process.Start("chromium", String.Join(" ", {
                "--no-sandbox --test-type --disable-gpu --no-first-run --disable-background-networking --disable-component-update --disable-sync",
                "--allow-file-access-from-files --remote-debugging-port=0 --log-level=3",
                """--user-data-dir=" & ProfileFolder & """",
                "--window-position=" & place.X & "," & place.Y, "--window-size=" & Width & "," & Height,
                """--app=" & SourceUri.AbsoluteUri & """"}))
            ' Chromium writes the port it listens on into the profile folder.
            Dim portFile = IO.Path.Combine(ProfileFolder, "DevToolsActivePort")
            Dim port As String = Nothing
            For i = 1 To 300
                If IO.File.Exists(portFile) Then port = IO.File.ReadAllLines(portFile).FirstOrDefault()
                If Not String.IsNullOrEmpty(port) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Dim targets = JArray.Parse(New Net.WebClient().DownloadString("http://127.0.0.1:" & port & "/json/list"))
            Dim page = targets.Where(Function(t) CStr(t("type")) = "page").First()
            Socket.ConnectAsync(New Uri(CStr(page("webSocketDebuggerUrl"))), CancellationToken.None).Wait()
            Dim receiver As New Thread(AddressOf ReceiveReplies) With {.IsBackground = True}
            receiver.Start()
            Do Until ExecuteScriptAsync("document.readyState").Result = """complete"""
                Threading.Thread.Sleep(50)
            Loop
            ' EventArgs.Empty is passed here, where the real control passes
            ' CoreWebView2NavigationCompletedEventArgs carrying IsSuccess and a navigation id.
            RaiseEvent NavigationCompleted(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Runs the script in the page; the task's result is the script's value as JSON ("null" for none).</summary>
        Public Function ExecuteScriptAsync(script As String) As Task(Of String)
            Return CallDevTools("Runtime.evaluate", New JObject From {{"expression", script}, {"returnByValue", True}}).ContinueWith(
                Function(reply)
                    Dim value = reply.Result.SelectToken("result.value")
                    Return If(value Is Nothing, "null", value.ToString(Formatting.None))
                End Function)
        End Function

        ''' <summary>Lays Chromium's window over the control, wherever the form's layout puts it.</summary>
        Private Sub PlaceWindow() Handles Me.Move, Me.Resize
            If Browser Is Nothing Then Return
            Dim place = PointToScreen(Point.Empty)
            Dim window = CallDevTools("Browser.getWindowForTarget", New JObject).Result
            CallDevTools("Browser.setWindowBounds", New JObject From {{"windowId", window("windowId")},
                {"bounds", New JObject From {{"left", place.X}, {"top", place.Y}, {"width", Width}, {"height", Height}}}})
        End Sub

        Private Function CallDevTools(method As String, parameters As JObject) As Task(Of JToken)
            Dim reply As New TaskCompletionSource(Of JToken)
            SyncLock Replies
                NextId += 1
                Replies(NextId) = reply
                Dim message = New JObject From {{"id", NextId}, {"method", method}, {"params", parameters}}.ToString(Formatting.None)
                Dim bytes = System.Text.Encoding.UTF8.GetBytes(message)
                Task.Run(Function() Socket.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, CancellationToken.None)).Wait()
            End SyncLock
            Return reply.Task
        End Function

        Private Sub ReceiveReplies()
            Dim buffer(65535) As Byte
            Dim message As New IO.MemoryStream
            Try
                Do While Socket.State = WebSocketState.Open
                    Dim part = Socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).Result
                    message.Write(buffer, 0, part.Count)
                    If Not part.EndOfMessage Then Continue Do
                    Dim reply = JObject.Parse(System.Text.Encoding.UTF8.GetString(message.ToArray()))
                    message.SetLength(0)
                    If reply("id") Is Nothing Then Continue Do
                    Dim waiting As TaskCompletionSource(Of JToken)
                    SyncLock Replies
                        waiting = Replies(CInt(reply("id")))
                        Replies.Remove(CInt(reply("id")))
                    End SyncLock
                    waiting.SetResult(reply("result"))
                Loop
            Catch
            End Try
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If Browser IsNot Nothing AndAlso Not Browser.HasExited Then
                Browser.Kill()
                Browser.WaitForExit()
            End If
            Try
                IO.Directory.Delete(ProfileFolder, True)
            Catch
            End Try
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
