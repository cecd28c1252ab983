Imports System.Collections.Concurrent
Imports System.Net
Imports Electrichromium

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share, as a program holds it: one UI thread with a message loop, which PlumBrowser
''' hands the engine's events to; the engine's standard input, where a page's console messages are
''' typed, and its standard output; and a web server on 127.0.0.1.
''' </summary>
Public Module TestHost
    Public ReadOnly UiThread As Thread
    Public ReadOnly Server As New PageServer()
    Private ReadOnly _typed As New BlockingCollection(Of String)
    Private ReadOnly _printed As New StringWriter()
    Private ReadOnly _output As TextWriter = TextWriter.Synchronized(_printed)
    Private _holder As Form

    Private Class TypedInput
        Inherits TextReader

        Public Overrides Function ReadLine() As String
            Return _typed.Take()
        End Function
    End Class

    Sub New()
        Console.SetIn(New TypedInput())
        Console.SetOut(_output)
        ' The UI thread touches no field of this module before it is ready: it would wait for this
        ' constructor, which waits for it.
        Dim ready As New ManualResetEventSlim()
        Dim holder As Form = Nothing
        UiThread = New Thread(Sub()
                                  holder = New Form With {.Text = "tests"}
                                  ' The last control's removal shuts the engine down, so one stays.
                                  holder.Controls.Add(New PlumBrowser())
                                  AddHandler holder.Shown, Sub() ready.Set()
                                  Application.Run(holder)
                              End Sub) With {.IsBackground = True}
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
        ready.Wait()
        _holder = holder
    End Sub

    Public Function OnUi(Of T)(work As Func(Of T)) As T
        Return DirectCast(_holder.Invoke(work), T)
    End Function

    Public Sub OnUi(work As Action)
        _holder.Invoke(work)
    End Sub

    ''' <summary>Types "&lt;page URL&gt; &lt;message&gt;", as a page's console.log.</summary>
    Public Sub Type(line As String)
        _typed.Add(line)
    End Sub

    ''' <summary>All that the engine and the program printed so far.</summary>
    Public Function Printed() As String
        SyncLock _output
            Return _printed.ToString()
        End SyncLock
    End Function

    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > deadline Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>Raises an event of control as the control itself does, through its protected method onEvent (such as OnKeyDown).</summary>
    Private Sub Raise(control As Control, onEvent As String, e As EventArgs)
        GetType(Control).GetMethod(onEvent, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control, {e})
    End Sub

    ''' <summary>Clicks the right button at x, y on control, on the UI thread; returns that point on the screen.</summary>
    Public Function RightClick(control As Control, x As Integer, y As Integer) As Point
        Return OnUi(Function()
                        Raise(control, "OnMouseClick", New MouseEventArgs(MouseButtons.Right, 1, x, y, 0))
                        Return control.PointToScreen(New Point(x, y))
                    End Function)
    End Function

    ''' <summary>Presses key on control, on the UI thread.</summary>
    Public Sub PressKey(control As Control, key As Keys)
        OnUi(Sub() Raise(control, "OnKeyDown", New KeyEventArgs(key)))
    End Sub

    ''' <summary>A port that nothing listens on.</summary>
    Public Function FreePort() As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function
End Module

''' <summary>Serves Pages (path to bytes) on 127.0.0.1, with the MIME type of the path's extension.</summary>
Public Class PageServer
    Public ReadOnly Pages As New ConcurrentDictionary(Of String, Byte())
    Public ReadOnly Root As String
    Private ReadOnly _listener As New HttpListener()

    Public Sub New()
        Root = "http://127.0.0.1:" & FreePort() & "/"
        _listener.Prefixes.Add(Root)
        _listener.Start()
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext = _listener.GetContext()
            Dim body As Byte() = Nothing
            If Pages.TryGetValue(context.Request.Url.AbsolutePath, body) Then
                context.Response.ContentType = Web.MimeMapping.GetMimeMapping(context.Request.Url.AbsolutePath)
                context.Response.OutputStream.Write(body, 0, body.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub
End Class
