Imports Xilium.CefGlue

''' <summary>
''' The host of a PlumBrowser: the object that the control hands the engine's events to, on the UI
''' thread. It is the control's parent when that is an IElectriChromium, else the one that the
''' getIElectriChromiumHandler event hands over, else the control itself.
''' </summary>
Public Interface IElectriChromium
	''' <summary>
	''' WebPPageHandler uses this to hide its context menu when the mouse goes down on the page.
	''' </summary>
	Sub BrowserMouseDown()
	''' <summary>
	''' The page's console text without its URL: the line typed as "URL showpage~about now" arrives
	''' here as "showpage~about now".
	''' </summary>
	Sub consoleMessage(ByVal msg As String)
	''' <summary>
	''' The hosts here return False, which gives the engine no credentials for the request.
	''' </summary>
	Function GetAuthCredentials(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal isProxy As Boolean, ByVal host As String, ByVal port As Integer, ByVal realm As String, ByVal scheme As String, ByVal callback As CefAuthCallback) As Boolean
	''' <summary>
	''' Nothing lets the engine load the request itself; a handler returned here answers the request
	''' in its place, as ServedPage and AppSchemeHandler do.
	''' </summary>
	Function GetResourceHandler(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest) As CefResourceHandler
	''' <summary>
	''' Settings for the browser being created. A control that is its own host keeps web security on
	''' and file URLs limited to their own file.
	''' </summary>
	Function GetSettings() As CefBrowserSettings
	''' <summary>
	''' In a page load this comes between OnLoadStart and OnLoadEnd.
	''' </summary>
	Sub OnAddressChange(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal url As String)
	Function OnBeforeResourceLoad(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest, ByRef handleLoad As Boolean, ByRef cancelLoad As Boolean) As Boolean
	''' <summary>
	''' Arrives on the UI thread, like the other members here.
	''' </summary>
	Sub OnKeyEvent(ByVal browser As CefBrowser, ByVal keyEvent As CefKeyEvent, ByVal osEvent As IntPtr)
	''' <summary>
	''' httpStatusCode is the HTTP status, such as 200 for a page the server found.
	''' </summary>
	Sub OnLoadEnd(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal httpStatusCode As Integer)
	Sub OnLoadError(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal errorCode As CefErrorCode, ByVal errorText As String, ByVal failedUrl As String)
	Sub OnLoadStart(ByVal browser As CefBrowser, ByVal frame As CefFrame)
	Sub RegisterCustomSchemes()
	''' <summary>
	''' x and y are screen coordinates, so they can go straight to ContextMenuStrip.Show.
	''' </summary>
	Sub ShowContextMenu(ByVal x As Integer, ByVal y As Integer)
	''' <summary>
	''' Raised once per context of a control's main frame; a subframe's context, or one of a browser
	''' that no control registered, does not reach the host.
	''' </summary>
	Sub V8ContextCreated()
End Interface

Public Interface ILifeSpanHandler
	''' <summary>
	''' Called with the browser once it has been created.
	''' </summary>
	Sub OnAfterCreated(ByVal browser As CefBrowser)
	Sub OnBeforePopup(ByVal targetURL As String)
End Interface

Public Interface IContextMenuHandler
	Sub OnBeforeContextMenu(ByVal state As CefContextMenuParams, ByRef cancelDefaultMenu As Boolean)
End Interface

Public Interface ILoadHandler
	Sub OnLoadStart(ByVal browser As CefBrowser, ByVal frame As CefFrame)
	Sub OnLoadEnd(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal httpStatusCode As Integer)
	Sub OnLoadError(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal errorCode As CefErrorCode, ByVal errorText As String, ByVal failedUrl As String)
End Interface

Public Interface IDisplayHandler
	Sub OnAddressChange(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal url As String)
	''' <summary>
	''' True keeps the message from going to the engine's own console output.
	''' </summary>
	Function OnConsoleMessage(ByVal browser As CefBrowser, ByVal message As String, ByVal source As String, ByVal line As Integer) As Boolean
	Sub OnLoadingStateChange(ByVal browser As CefBrowser, ByVal isLoading As Boolean, ByVal canGoBack As Boolean, ByVal canGoForward As Boolean)
	Sub OnStatusMessage(ByVal browser As CefBrowser, ByVal value As String)
	Sub OnTitleChange(ByVal browser As CefBrowser, ByVal title As String)
	Function OnTooltip(ByVal browser As CefBrowser, ByVal text As String) As Boolean
End Interface

Public Interface IKeyboardHandler
	Function OnKeyEvent(ByVal browser As CefBrowser, ByVal keyEvent As CefKeyEvent, ByVal osEvent As IntPtr) As Boolean
	''' <summary>
	''' True marks the key as handled before the page sees it; setting isKeyboardShortcut instead
	''' passes it on to OnKeyEvent as a shortcut.
	''' </summary>
	Function OnPreKeyEvent(ByVal browser As CefBrowser, ByVal keyEvent As CefKeyEvent, ByVal os_event As IntPtr, ByRef isKeyboardShortcut As Boolean) As Boolean
End Interface

Public Interface IRequestHandler
	Function GetAuthCredentials(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal isProxy As Boolean, ByVal host As String, ByVal port As Integer, ByVal realm As String, ByVal scheme As String, ByVal callback As CefAuthCallback) As Boolean
	Function GetResourceHandler(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest) As CefResourceHandler
	Function OnBeforeResourceLoad(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest, ByRef handleLoad As Boolean, ByRef cancelLoad As Boolean) As Boolean
End Interface

''' <summary>V8 contexts of a control's main frame, handed on by modGlobals' dispatchers.</summary>
Public Interface IV8ContextMessage
	Sub V8Create(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal context As CefV8Context)
	Sub V8Released(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal context As CefV8Context)
End Interface

''' <summary>A navigation of a control's main frame, handed on by modGlobals.dispatchBeforeNavigation; True cancels it.</summary>
Public Interface IBeforeNavigateMessage
	''' <summary>
	''' For a browser that no control has registered, dispatchBeforeNavigation returns False without
	''' asking anyone, so the navigation goes ahead.
	''' </summary>
	Function OnBeforeNavigation(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest, ByVal navigationType As CefNavigationType, ByVal isRedirect As Boolean) As Boolean
End Interface
