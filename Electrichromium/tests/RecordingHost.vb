Imports System.Collections.Concurrent
Imports Electrichromium
Imports Xilium.CefGlue

''' <summary>
''' A host that writes down what it hears, each with " (off the UI thread)" where it came on
''' another thread. It is a Panel, so that it can hold a PlumBrowser too.
''' </summary>
Public Class RecordingHost
    Inherits Panel
    Implements IElectriChromium

    ''' <summary>
    ''' Hear may run on engine threads while the test thread reads, so this has to be a
    ''' ConcurrentQueue; Contains walks a snapshot.
    ''' </summary>
    Public ReadOnly Heard As New ConcurrentQueue(Of String)
    ''' <summary>What GetResourceHandler serves; Nothing lets the engine load the request itself.</summary>
    Public Served As String
    ''' <summary>The browser of the last load end.</summary>
    Public Browser As CefBrowser

    Private Sub Hear(what As String)
        ' The suffix changes the text, so a check for "load end 200" fails when the event came off
        ' the UI thread.
        Heard.Enqueue(what & If(Thread.CurrentThread Is UiThread, "", " (off the UI thread)"))
    End Sub

    Public Function HasHeard(what As String) As Boolean
        ' Polls every 50 ms for up to 20 seconds and needs an exact match, suffix included.
        Return WaitFor(Function() Heard.Contains(what))
    End Function

    Public Sub OnLoadStart(browser As CefBrowser, frame As CefFrame) Implements IElectriChromium.OnLoadStart
        Hear("load start")
    End Sub

    Public Sub OnAddressChange(browser As CefBrowser, frame As CefFrame, url As String) Implements IElectriChromium.OnAddressChange
        Hear("address " & url)
    End Sub

    Public Sub OnLoadEnd(browser As CefBrowser, frame As CefFrame, httpStatusCode As Integer) Implements IElectriChromium.OnLoadEnd
        ' Set before Hear, so a test that has heard "load end" can read Browser right away.
        Me.Browser = browser
        Hear("load end " & httpStatusCode)
    End Sub

    Public Sub OnLoadError(browser As CefBrowser, frame As CefFrame, errorCode As CefErrorCode, errorText As String, failedUrl As String) Implements IElectriChromium.OnLoadError
        ' Records the error's name, such as "load error " followed by the CefErrorCode value.
        Hear("load error " & errorCode.ToString())
    End Sub

    Public Sub V8ContextCreated() Implements IElectriChromium.V8ContextCreated
        Hear("V8 context created")
    End Sub

    Public Sub consoleMessage(msg As String) Implements IElectriChromium.consoleMessage
        Hear("console " & msg)
    End Sub

    Public Sub ShowContextMenu(x As Integer, y As Integer) Implements IElectriChromium.ShowContextMenu
        ' The coordinates are kept exactly as given, for example "context menu 110,220", so that a
        ' test can compare them with PointToScreen.
        Hear("context menu " & x & "," & y)
    End Sub

    Public Function GetResourceHandler(browser As CefBrowser, frame As CefFrame, request As CefRequest) As CefResourceHandler Implements IElectriChromium.GetResourceHandler
        ' Each request gets a new ServedPage, so each one starts reading at position 0.
        Return If(Served Is Nothing, Nothing, New ServedPage(Served))
    End Function

    Public Function GetSettings() As CefBrowserSettings Implements IElectriChromium.GetSettings
        Return New CefBrowserSettings()
    End Function

    Public Function OnBeforeResourceLoad(browser As CefBrowser, frame As CefFrame, request As CefRequest, ByRef handleLoad As Boolean, ByRef cancelLoad As Boolean) As Boolean Implements IElectriChromium.OnBeforeResourceLoad
        Return False
    End Function

    Public Function GetAuthCredentials(browser As CefBrowser, frame As CefFrame, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As CefAuthCallback) As Boolean Implements IElectriChromium.GetAuthCredentials
        Return False
    End Function

    ''' <summary>
    ''' The events below are left out of Heard, except for keys.
    ''' </summary>
    Public Sub BrowserMouseDown() Implements IElectriChromium.BrowserMouseDown
    End Sub

    Public Sub OnKeyEvent(browser As CefBrowser, keyEvent As CefKeyEvent, osEvent As IntPtr) Implements IElectriChromium.OnKeyEvent
        Hear("key")
    End Sub

    Public Sub RegisterCustomSchemes() Implements IElectriChromium.RegisterCustomSchemes
    End Sub
End Class

''' <summary>A resource handler that serves one HTML text.</summary>
Public Class ServedPage
    Inherits CefResourceHandler

    ''' <summary>
    ''' The UTF-8 bytes, whose length GetResponseHeaders reports.
    ''' </summary>
    Private ReadOnly _body As Byte()
    ''' <summary>
    ''' How far ReadResponse has got; it carries over from one call to the next.
    ''' </summary>
    Private _position As Integer

    Public Sub New(html As String)
        _body = Text.Encoding.UTF8.GetBytes(html)
    End Sub

    Protected Overrides Function ProcessRequest(request As CefRequest, callback As CefCallback) As Boolean
        ' The body is ready already, so the request goes on at once; True says this handler takes
        ' it.
        callback.Continue()
        Return True
    End Function

    Protected Overrides Sub GetResponseHeaders(response As CefResponse, ByRef responseLength As Long, ByRef redirectUrl As String)
        ' The 200 set here is the status the host later hears as "load end 200".
        response.Status = 200
        response.MimeType = "text/html"
        responseLength = _body.Length
    End Sub

    Protected Overrides Function ReadResponse(response As Stream, bytesToRead As Integer, ByRef bytesRead As Integer, callback As CefCallback) As Boolean
        ' For a 30-byte body read 16 at a time, the calls give 16, then 14, then 0; the 0 returns
        ' False and ends the response.
        bytesRead = Math.Min(bytesToRead, _body.Length - _position)
        response.Write(_body, _position, bytesRead)
        _position += bytesRead
        Return bytesRead > 0
    End Function
End Class
