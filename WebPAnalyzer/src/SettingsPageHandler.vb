Imports Electrichromium
Imports Xilium.CefGlue

''' <summary>
''' Two-way link between the settings page and My.Settings: the page writes "key~value" console
''' messages that update quality, method and cmdline, and OnLoadEnd pushes the stored values back
''' into the page after each load.
''' </summary>
Public Class SettingsPageHandler
    Implements IElectriChromium

    Public Sub BrowserMouseDown() Implements IElectriChromium.BrowserMouseDown
    End Sub

    ''' <summary>
    ''' Matching is by substring anywhere in the lowercased message; the checks run in order and
    ''' each exits on a match, so only the earliest matching key is handled.
    ''' </summary>
    Public Sub consoleMessage(msg As String) Implements IElectriChromium.consoleMessage
        If msg.ToLower.Contains("quality~") Then
            ' "quality~80" splits into {"quality","80"} and stores 80; "quality~" or a non-numeric
            ' value makes CInt throw out of this Sub.
            Dim tokens As String() = Split(msg.ToLower, "~")
            My.Settings.quality = CInt(tokens(1))
            Exit Sub
        End If
        If msg.ToLower.Contains("method~") Then
            ' Same format as quality, so "method~6" stores 6.
            Dim tokens As String() = Split(msg.ToLower, "~")
            My.Settings.method = CInt(tokens(1))
            Exit Sub
        End If
        If msg.ToLower.Contains("cmdline~") Then
            ' Splits the original-case message into at most two parts, so the value keeps its
            ' letter case and any further tildes: "cmdline~-m 6~x" stores "-m 6~x".
            Dim tokens As String() = Split(msg, "~", 2)
            My.Settings.cmdline = tokens(1)
            Exit Sub
        End If

        If msg.ToLower.Contains("setdefaults~") Then
            ' The reset values reach the page only when OnLoadEnd next calls updateSettings.
            My.Settings.quality = 75
            My.Settings.method = 4
            My.Settings.cmdline = ""
            Exit Sub
        End If

    End Sub

    Public Function GetAuthCredentials(browser As CefBrowser, frame As CefFrame, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As CefAuthCallback) As Boolean Implements IElectriChromium.GetAuthCredentials
        Return False
    End Function

    Public Function GetResourceHandler(browser As CefBrowser, frame As CefFrame, request As CefRequest) As CefResourceHandler Implements IElectriChromium.GetResourceHandler
        Return Nothing
    End Function

    Public Function GetSettings() As CefBrowserSettings Implements IElectriChromium.GetSettings
        Return getDefaultCEFSettings()
    End Function

    Public Sub OnAddressChange(browser As CefBrowser, frame As CefFrame, url As String) Implements IElectriChromium.OnAddressChange
    End Sub

    Public Function OnBeforeResourceLoad(browser As CefBrowser, frame As CefFrame, request As CefRequest, ByRef handleLoad As Boolean, ByRef cancelLoad As Boolean) As Boolean Implements IElectriChromium.OnBeforeResourceLoad
        Return False
    End Function

    Public Sub OnKeyEvent(browser As CefBrowser, keyEvent As CefKeyEvent, osEvent As IntPtr) Implements IElectriChromium.OnKeyEvent
    End Sub

    Public Sub OnLoadEnd(browser As CefBrowser, frame As CefFrame, httpStatusCode As Integer) Implements IElectriChromium.OnLoadEnd
        ' Runs on every load end, including frame loads, and always targets the main frame rather
        ' than the frame argument.
        Dim f As CefFrame = browser.GetMainFrame
        ' With the defaults this builds updateSettings(75,4,""); the serializer turns cmdline into
        ' a quoted, escaped JavaScript string literal, so quotes in it stay inside the literal,
        ' and If() uses "" when cmdline is Nothing.
        Dim s As String = "updateSettings(" & CStr(My.Settings.quality) & "," & CStr(My.Settings.method) & "," & New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(If(My.Settings.cmdline, "")) & ");"
        f.ExecuteJavaScript(s, "", 0)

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
End Class
