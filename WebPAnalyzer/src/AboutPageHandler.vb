' Handles callbacks for an about page shown in an embedded CEF browser. The page's script asks for
' actions by writing marker strings to the console, and consoleMessage turns each known marker
' into a Process.Start call that opens an external page. GetSettings supplies browser settings
' with an inline user style sheet. The other interface members return False or Nothing, or have
' empty bodies.
Imports Electrichromium
Imports Xilium.CefGlue
Imports System.Diagnostics
Public Class AboutPageHandler
    Implements Electrichromium.IElectriChromium

    Public Sub consoleMessage(msg As String) Implements IElectriChromium.consoleMessage

        ' This marker is compared exactly and ignored. Every other marker is compared after
        ' lowercasing both sides, so "~SHOWTWITTER~" still matches "~showTwitter~". A message that
        ' matches nothing falls through without effect.
        If msg = "plum~dom~loaded" Then
            Return
        ElseIf msg.ToLower = "~showPlumHomePage~".ToLower Then
            Process.Start("http://www.aldebex.example?source=webpanalyzer")
        ElseIf msg.ToLower = "~showStudioHomePage~".ToLower Then
            Process.Start("http://www.aldebex.example/studio.aspx?source=webpanalyzer")
        ElseIf msg.ToLower = "~showWebPHomePage~".ToLower Then
            Process.Start("https://developers.google.com/speed/webp/?source=aldebex")
        ElseIf msg.ToLower = "~showChromiumHomePage~".ToLower Then
            Process.Start("http://www.chromium.org/Home")
        ElseIf msg.ToLower = "~showPlumContactPage~".ToLower Then
            Process.Start("http://www.aldebex.example/contact.aspx")
        ElseIf msg.ToLower = "~showTwitter~".ToLower Then
            Process.Start("https://twitter.com/intent/follow?region=follow_link&screen_name=SampleDeveloper&tw_p=followbutton&variant=2.0")
        End If
    End Sub

    Public Function GetAuthCredentials(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As Xilium.CefGlue.CefAuthCallback) As Boolean Implements Electrichromium.IElectriChromium.GetAuthCredentials
        ' Returning False declines to supply credentials for any authentication challenge, whether
        ' from a proxy or a host.
        Return False
    End Function

    Public Function GetResourceHandler(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame, request As Xilium.CefGlue.CefRequest) As Xilium.CefGlue.CefResourceHandler Implements Electrichromium.IElectriChromium.GetResourceHandler
        ' Nothing means no custom handler is given, whatever the request.
        Return Nothing
    End Function


    Public Function GetSettings() As Xilium.CefGlue.CefBrowserSettings Implements Electrichromium.IElectriChromium.GetSettings
        ' The user styles are base64-encoded into a data URI, so the style sheet travels inside
        ' the setting itself rather than as a file location.
        Dim retVal = getDefaultCEFSettings()
        retVal.UserStyleSheetLocation = "data:text/css;charset=utf-8;base64," & EncodeTo64(GetUserStyles)
        Return retVal
    End Function

    Public Sub BrowserMouseDown() Implements IElectriChromium.BrowserMouseDown

    End Sub

    Public Function OnBeforeResourceLoad(browser As CefBrowser, frame As CefFrame, request As CefRequest, ByRef handleLoad As Boolean, ByRef cancelLoad As Boolean) As Boolean _
       Implements IElectriChromium.OnBeforeResourceLoad
        ' Returns False and never assigns handleLoad or cancelLoad, so both keep whatever values
        ' the caller passed in.
        Return False
    End Function

    ''' <summary>
    ''' This callback and the key, load, address, scheme, context-menu and V8 callbacks that follow
    ''' have empty bodies, so those events are received and dropped.
    ''' </summary>
    Public Sub OnKeyEvent(browser As CefBrowser, keyEvent As CefKeyEvent, osEvent As System.IntPtr) _
        Implements IElectriChromium.OnKeyEvent

    End Sub

    Public Sub OnLoadEnd(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame, httpStatusCode As Integer) _
    Implements Electrichromium.IElectriChromium.OnLoadEnd

    End Sub

    Public Sub OnLoadError(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame, errorCode As Xilium.CefGlue.CefErrorCode, errorText As String, failedUrl As String) _
    Implements Electrichromium.IElectriChromium.OnLoadError

    End Sub


    Public Sub OnLoadStart(browser As CefBrowser, frame As CefFrame) _
    Implements IElectriChromium.OnLoadStart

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
