Imports Electrichromium
Imports Xilium.CefGlue

''' <summary>
''' Browser callback handler that does two things: it reacts to marker strings the page writes to
''' its console, and it supplies the browser settings; every other callback is empty or returns
''' False or Nothing.
''' </summary>
Public Class HomeUIHandler
    Implements IElectriChromium

    Public Sub BrowserMouseDown() Implements IElectriChromium.BrowserMouseDown
    End Sub

    ''' <summary>
    ''' Each recognised marker exits the Sub at once, so at most one action runs per message, and
    ''' any other text is ignored.
    ''' </summary>
    Public Sub consoleMessage(msg As String) Implements IElectriChromium.consoleMessage
        ' The DOM-loaded marker is compared case-sensitively and does nothing; it returns before
        ' the case-insensitive marker checks below.
        If msg = "plum~dom~loaded" Then
            Exit Sub
        End If
        ' Both sides are lowercased, so the marker matches in any letter case, but only as the
        ' whole message, never as part of a longer one.
        If msg.ToLower = ("~showPlumHomePage~").ToLower Then
            ' Process.Start with a URL hands it to the shell, which opens it in the user's default
            ' browser rather than in the embedded one.
            Process.Start("http://www.vendor-site.example?source=webpanalyzer")
            Exit Sub
        End If
        If msg.ToLower = ("~showWebPHomePage~").ToLower Then
            Process.Start("https://developers.google.com/speed/webp/?source=vendorsite")
            Exit Sub
        End If
    End Sub

    Public Function GetAuthCredentials(browser As CefBrowser, frame As CefFrame, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As CefAuthCallback) As Boolean Implements IElectriChromium.GetAuthCredentials
        Return False
    End Function

    Public Function GetResourceHandler(browser As CefBrowser, frame As CefFrame, request As CefRequest) As CefResourceHandler Implements IElectriChromium.GetResourceHandler
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts from the shared defaults and sets the user stylesheet as a base64 data URL of
    ''' GetUserStyles, which blocks dragging and text selection on the page.
    ''' </summary>
    Public Function GetSettings() As CefBrowserSettings Implements IElectriChromium.GetSettings
        Dim rv As CefBrowserSettings = getDefaultCEFSettings()
        rv.UserStyleSheetLocation = "data:text/css;charset=utf-8;base64," + modTestAppGlobals.EncodeTo64(modTestAppGlobals.GetUserStyles())
        Return rv
    End Function

    Public Function OnBeforeResourceLoad(browser As CefBrowser, frame As CefFrame, request As CefRequest, ByRef handleLoad As Boolean, ByRef cancelLoad As Boolean) As Boolean Implements IElectriChromium.OnBeforeResourceLoad
        Return False
    End Function

    Public Sub OnKeyEvent(browser As CefBrowser, keyEvent As CefKeyEvent, osEvent As IntPtr) Implements IElectriChromium.OnKeyEvent
    End Sub

    Public Sub OnLoadEnd(browser As CefBrowser, frame As CefFrame, httpStatusCode As Integer) Implements IElectriChromium.OnLoadEnd
    End Sub

    Public Sub OnLoadError(browser As CefBrowser, frame As CefFrame, errorCode As CefErrorCode, errorText As String, failedUrl As String) Implements IElectriChromium.OnLoadError
    End Sub

    Public Sub OnLoadStart(browser As CefBrowser, frame As CefFrame) Implements IElectriChromium.OnLoadStart
    End Sub

    Public Sub RegisterCustomSchemes() Implements IElectriChromium.RegisterCustomSchemes
    End Sub

    Public Sub ShowContextMenu(x As Integer, y As Integer) Implements IElectriChromium.ShowContextMenu
    End Sub

    Public Sub V8ContextCreated() Implements IElectriChromium.V8ContextCreated
    End Sub

    Public Sub OnAddressChange(browser As CefBrowser, frame As CefFrame, url As String) Implements IElectriChromium.OnAddressChange
    End Sub
End Class
