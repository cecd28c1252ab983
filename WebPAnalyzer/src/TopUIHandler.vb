Imports Electrichromium
Imports Xilium.CefGlue


''' <summary>
''' Handler for the top toolbar browser: it registers the app scheme, styles the toolbar, and
''' refocuses it after each load. Its console messages switch which browser panel on frmMain is
''' shown, start new WebPAnalyzer.exe processes, open URLs externally, or navigate the WebP browser.
''' </summary>
Public Class TopUIHandler
    Implements IElectriChromium

    Public Sub BrowserMouseDown() Implements IElectriChromium.BrowserMouseDown
    End Sub

    Public Function GetAuthCredentials(browser As CefBrowser, frame As CefFrame, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As CefAuthCallback) As Boolean Implements IElectriChromium.GetAuthCredentials
        Return False
    End Function

    Public Function GetResourceHandler(browser As CefBrowser, frame As CefFrame, request As CefRequest) As CefResourceHandler Implements IElectriChromium.GetResourceHandler
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same flags as getDefaultCEFSettings but is built inline, so changes to the shared
    ''' defaults are not picked up here.
    ''' </summary>
    Public Function GetSettings() As CefBrowserSettings Implements IElectriChromium.GetSettings
        Dim rv As New CefBrowserSettings
        rv.PageCache = CefState.Disabled
        rv.AuthorAndUserStyles = CefState.Enabled
        rv.ApplicationCache = CefState.Enabled
        rv.WebSecurity = CefState.Enabled
        rv.UniversalAccessFromFileUrls = CefState.Disabled
        rv.FileAccessFromFileUrls = CefState.Disabled
        rv.Java = CefState.Disabled
        rv.RemoteFonts = CefState.Enabled
        rv.TextAreaResize = CefState.Disabled
        rv.WebGL = CefState.Enabled
        rv.Plugins = CefState.Enabled
        ' The stylesheet text is inline rather than from GetUserStyles; beyond blocking drag and
        ' selection, it hides scrollbars and sets zoom to 1.
        rv.UserStyleSheetLocation = "data:text/css;charset=utf-8;base64," + modTestAppGlobals.EncodeTo64(" ::-webkit-scrollbar {display:none;width: 0px;} img {-webkit-user-drag: none;} a {-webkit-user-drag: none;}  body {-webkit-user-drag: none} body {zoom:1; cursor: default} body {-webkit-user-select: none}")

        Return rv
    End Function

    Public Function OnBeforeResourceLoad(browser As CefBrowser, frame As CefFrame, request As CefRequest, ByRef handleLoad As Boolean, ByRef cancelLoad As Boolean) As Boolean Implements IElectriChromium.OnBeforeResourceLoad
        Return False
    End Function

    Public Sub OnKeyEvent(browser As CefBrowser, keyEvent As CefKeyEvent, osEvent As IntPtr) Implements IElectriChromium.OnKeyEvent
    End Sub

    Public Sub OnLoadEnd(browser As CefBrowser, frame As CefFrame, httpStatusCode As Integer) Implements IElectriChromium.OnLoadEnd
        ' Returns keyboard focus to the toolbar browser after each load, reached through the main
        ' form.
        modTestAppGlobals.getMainForm.BrowserTopUI.Focus()
    End Sub

    Public Sub OnLoadError(browser As CefBrowser, frame As CefFrame, errorCode As CefErrorCode, errorText As String, failedUrl As String) Implements IElectriChromium.OnLoadError
    End Sub

    Public Sub OnLoadStart(browser As CefBrowser, frame As CefFrame) Implements IElectriChromium.OnLoadStart
    End Sub

    Public Sub RegisterCustomSchemes() Implements IElectriChromium.RegisterCustomSchemes
        'add the needed custom schemes here
        Call CefRuntime.RegisterSchemeHandlerFactory("app", "", New AppSchemeFactory)

    End Sub

    Public Sub ShowContextMenu(x As Integer, y As Integer) Implements IElectriChromium.ShowContextMenu
    End Sub

    Public Sub V8ContextCreated() Implements IElectriChromium.V8ContextCreated
    End Sub

    Public Sub OnAddressChange(browser As CefBrowser, frame As CefFrame, url As String) Implements IElectriChromium.OnAddressChange
    End Sub

    ''' <summary>
    ''' The showpage and epnav checks are independent, so a message containing both markers runs
    ''' both. Any exception, such as a missing token after the tilde or frmMain not being open, is
    ''' caught and only printed to debug output.
    ''' </summary>
    Public Sub consoleMessage(ByVal msg As String) Implements IElectriChromium.consoleMessage
        ' This is Nothing when no form named frmMain is open; the same form is also reached
        ' through getMainForm.
        Dim mainForm As frmMain = My.Application.OpenForms("frmMain")
        Try
            If InStr(msg, "showpage~") <> 0 Then
                Dim tokens As String() = Split(msg, "~")
                ' The page name is the second tilde-separated token, lowercased, so
                ' "showpage~About" selects the about panel; names not listed do nothing.
                Dim pageName As String = tokens(1)
                Select Case pageName.ToLower
                    Case "about"
                        ' Panel cases share one pattern: hideAllBrowsers first, then make the
                        ' target visible and bring it to the front.
                        mainForm.hideAllBrowsers()
                        mainForm.BrowserAbout.Visible = True
                        mainForm.BrowserAbout.BringToFront()
                    Case "webp"
                        mainForm.hideAllBrowsers()
                        ' The original-page browser is also sent to the back before the WebP
                        ' browser is raised.
                        mainForm.BrowserOriginalPage.SendToBack()
                        mainForm.BrowserWebP.Visible = True
                        mainForm.BrowserWebP.BringToFront()
                    Case "home"
                        mainForm.hideAllBrowsers()
                        mainForm.BrowserHomeUI.Visible = True
                        mainForm.BrowserHomeUI.BringToFront()
                        ' Home reloads the start page each time it is shown.
                        mainForm.BrowserHomeUI.Navigate("app://start.html")

                    Case "original"
                        ' Len gives 0 for an empty or Nothing URL, which converts to False, so a
                        ' new instance starts only when the WebP browser has a URL; that URL is
                        ' passed as a -showurl= argument.
                        If Len(modTestAppGlobals.getMainForm.BrowserWebP.url) Then
                            Dim psi As New System.Diagnostics.ProcessStartInfo
                            psi.Arguments = "-showurl=" & modTestAppGlobals.getMainForm.BrowserWebP.url
                            psi.FileName = My.Application.Info.DirectoryPath & "\WebPAnalyzer.exe"
                            System.Diagnostics.Process.Start(psi)
                        End If
                    Case "settings"
                        mainForm.hideAllBrowsers()
                        mainForm.BrowserSettings.Visible = True
                        mainForm.BrowserSettings.BringToFront()
                    Case "details"
                        mainForm.hideAllBrowsers()
                        mainForm.BrowserDetails.Visible = True
                        mainForm.BrowserDetails.BringToFront()

                    Case "debugger-ui"
                        ' These two cases start another WebPAnalyzer.exe with a browser's DevTools
                        ' URL as its whole command line, while debugger-topui and debugger-details
                        ' hand the DevTools URL straight to the shell.
                        Process.Start(My.Application.Info.DirectoryPath & "\WebPAnalyzer.exe", mainForm.BrowserTopUI.DevToolsURL)


                    Case "debugger-browser"
                        Process.Start(My.Application.Info.DirectoryPath & "\WebPAnalyzer.exe", mainForm.BrowserWebP.DevToolsURL)

                    Case "debugger-topui"
                        Process.Start(mainForm.BrowserTopUI.DevToolsURL)

                    Case "launch-original"
                        Dim originalUri As Uri = Nothing
                        If Uri.TryCreate(modTestAppGlobals.getMainForm.BrowserWebP.url, UriKind.Absolute, originalUri) AndAlso (originalUri.Scheme = Uri.UriSchemeHttp OrElse originalUri.Scheme = Uri.UriSchemeHttps) Then
                            Process.Start(originalUri.AbsoluteUri)
                        End If

                    Case "debugger-webp"
                        Dim psi As New System.Diagnostics.ProcessStartInfo
                        If Len(modTestAppGlobals.getMainForm.BrowserWebP.url) And (modTestAppGlobals.getMainForm.BrowserWebP.url.StartsWith("app://") = False) Then
                            psi.Arguments = "-showurl=" & mainForm.BrowserWebP.DevToolsURL
                            psi.FileName = My.Application.Info.DirectoryPath & "\WebPAnalyzer.exe"
                            System.Diagnostics.Process.Start(psi)
                        End If

                    Case "debugger-details"
                        Process.Start(mainForm.BrowserDetails.DevToolsURL)

                End Select

            End If
            If InStr(msg, "epnav~") <> 0 Then
                Dim tokens As String() = Split(msg, "~")
                ' The second tilde-separated token is the target URL.
                Dim navURL As String = tokens(1)
                If modTestAppGlobals.getMainForm.BrowserWebP.url.StartsWith("app://") Then
                    modTestAppGlobals.getMainForm.BrowserWebP.ExecuteJavaScript("clearNoPageMsg();")
                End If
                ' Processes pending window messages before the browser is raised and navigated.
                My.Application.DoEvents()
                modTestAppGlobals.getMainForm.BrowserWebP.Visible = True
                modTestAppGlobals.getMainForm.BrowserWebP.BringToFront()
                ' Navigation goes through frmMain.DoNavigate, after the WebP browser has been made
                ' visible and brought to the front.
                mainForm.DoNavigate(tokens(1))

            End If
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub


End Class
