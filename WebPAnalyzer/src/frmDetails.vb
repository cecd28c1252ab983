''' <summary>
''' Hosts an embedded Chromium page that shows file details, with three parts: a scheme factory, a
''' page handler and a data record. The factory answers each call with a new AppSchemeHandler, so no
''' handler object is shared between requests. The page handler answers the browser's callbacks, and
''' most of them do nothing or decline. Its two working members are GetSettings, which returns
''' getDefaultCEFSettings(), and OnLoadEnd, which pushes the saved quality, method and cmdline into
''' the page. AssetInfo only carries per-asset names and sizes and has no logic.
''' </summary>
Public Class AppSchemeFactory
    Inherits Xilium.CefGlue.CefSchemeHandlerFactory

    ''' <summary>
    ''' All the arguments are ignored, so every browser, frame, scheme and request gets the same
    ''' kind of handler.
    ''' </summary>
    Protected Overrides Function Create(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame, schemeName As String, request As Xilium.CefGlue.CefRequest) As Xilium.CefGlue.CefResourceHandler
        Return New AppSchemeHandler()
    End Function
End Class

Public Class DetailsPageHandler
    Implements Electrichromium.IElectriChromium

    ''' <summary>
    ''' The empty members satisfy the interface, so mouse, console, key, address and load-start
    ''' events leave no trace here.
    ''' </summary>
    Public Sub BrowserMouseDown() Implements Electrichromium.IElectriChromium.BrowserMouseDown

    End Sub

    Public Sub consoleMessage(msg As String) Implements Electrichromium.IElectriChromium.consoleMessage

    End Sub

    Public Function GetAuthCredentials(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As Xilium.CefGlue.CefAuthCallback) As Boolean Implements Electrichromium.IElectriChromium.GetAuthCredentials

        ' Always returns False and never touches the callback, so this page never supplies
        ' credentials to a server or proxy.
        Return False
    End Function

    Public Function GetResourceHandler(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame, request As Xilium.CefGlue.CefRequest) As Xilium.CefGlue.CefResourceHandler Implements Electrichromium.IElectriChromium.GetResourceHandler

        ' Returns Nothing for every request, so this handler never serves resources itself.
        Return Nothing
    End Function

    Public Function GetSettings() As Xilium.CefGlue.CefBrowserSettings Implements Electrichromium.IElectriChromium.GetSettings

        ' Uses the common default settings, so this page behaves like any other caller of
        ' getDefaultCEFSettings.
        Return getDefaultCEFSettings()
    End Function

    Public Sub OnAddressChange(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame, url As String) Implements Electrichromium.IElectriChromium.OnAddressChange

    End Sub

    Public Function OnBeforeResourceLoad(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame, request As Xilium.CefGlue.CefRequest, ByRef handleLoad As Boolean, ByRef cancelLoad As Boolean) As Boolean Implements Electrichromium.IElectriChromium.OnBeforeResourceLoad

        ' Returns False and leaves handleLoad and cancelLoad as they came in, so no load is taken
        ' over or stopped here.
        Return False
    End Function

    Public Sub OnKeyEvent(browser As Xilium.CefGlue.CefBrowser, keyEvent As Xilium.CefGlue.CefKeyEvent, osEvent As IntPtr) Implements Electrichromium.IElectriChromium.OnKeyEvent

    End Sub

    ''' <summary>
    ''' A null cmdline becomes an empty string before it is serialised, so the third argument is
    ''' always a quoted string and never null.
    ''' </summary>
    Public Sub OnLoadEnd(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame, httpStatusCode As Integer) Implements Electrichromium.IElectriChromium.OnLoadEnd
        ' The script goes to the main frame, not to the frame that raised the event, so a finished
        ' subframe also triggers the call on the main page.
        ' Runs after every frame load, so the page's settings are reapplied each time it reloads.
        ' With quality 80, method 4 and cmdline -mt, the script is updateSettings(80,4,"-mt"). The
        ' numbers go in bare and cmdline goes in as a JavaScript string literal, so the page must
        ' define updateSettings before loading ends.
        browser.GetMainFrame().ExecuteJavaScript("updateSettings(" + CStr(My.Settings.quality) + "," + CStr(My.Settings.method) + "," + New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(If(My.Settings.cmdline, "")) + ");", "", 0)
    End Sub

    Public Sub OnLoadError(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame, errorCode As Xilium.CefGlue.CefErrorCode, errorText As String, failedUrl As String) Implements Electrichromium.IElectriChromium.OnLoadError

    End Sub

    Public Sub OnLoadStart(browser As Xilium.CefGlue.CefBrowser, frame As Xilium.CefGlue.CefFrame) Implements Electrichromium.IElectriChromium.OnLoadStart

    End Sub

    ''' <summary>
    ''' Does nothing, so this handler registers no schemes of its own.
    ''' </summary>
    Public Sub RegisterCustomSchemes() Implements Electrichromium.IElectriChromium.RegisterCustomSchemes

    End Sub

    Public Sub ShowContextMenu(x As Integer, y As Integer) Implements Electrichromium.IElectriChromium.ShowContextMenu

    End Sub

    Public Sub V8ContextCreated() Implements Electrichromium.IElectriChromium.V8ContextCreated

    End Sub
End Class

''' <summary>
''' The sizes and savings are Integer fields, so each one holds values only up to Integer.MaxValue.
''' </summary>
Public Class AssetInfo
    Public Property originalURL As String
    Public Property originalTempName As String
    Public Property originalFileSize As Integer
    Public Property webPFileName As String
    Public Property webPFileSize As Integer
    Public Property savings As Integer

End Class
