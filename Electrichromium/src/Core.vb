Imports Xilium.CefGlue


''' <summary>
''' Overrides nothing, so the engine gets base-class behavior for every browser-process callback;
''' PlumApp holds one instance and returns it from GetBrowserProcessHandler.
''' </summary>
Public Class PlumBrowserProcessHandler
	Inherits CefBrowserProcessHandler


End Class

''' <summary>
''' Adapter between the engine's context-menu callback and the PlumBrowser it was built for; it
''' turns the control's cancel answer into an empty menu model.
''' </summary>
Public Class PlumContextMenuHandler
	Inherits CefContextMenuHandler

	Private _userControl As PlumBrowser
	Private _IContextMenuHandler As IContextMenuHandler

	Public Sub New(ByVal ctl As PlumBrowser)
		_userControl = ctl

		' PlumBrowser implements IContextMenuHandler, so this is the same control seen through the
		' interface; each adapter below repeats this pattern with its own interface.
		_IContextMenuHandler = _userControl
	End Sub

	''' <summary>
	''' PlumBrowser's implementation posts its own menu to the UI thread and sets cancelDefaultMenu
	''' to True, so with that control the engine's menu is emptied every time.
	''' </summary>
	Protected Overrides Sub OnBeforeContextMenu(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal state As CefContextMenuParams, ByVal model As CefMenuModel)
		' Starts False so the engine's menu survives unless the control sets the ByRef flag.
		Dim cancelDefaultMenu As Boolean = False
		_IContextMenuHandler.OnBeforeContextMenu(state, cancelDefaultMenu)
		If cancelDefaultMenu Then
			' Emptying the model is how the default menu is suppressed: this callback has no
			' return value, and an empty model leaves the engine nothing to show.
			model.Clear()
		End If

		MyBase.OnBeforeContextMenu(browser, frame, state, model)
	End Sub

End Class

Public Class PlumLifeSpanHandler
	Inherits CefLifeSpanHandler

	Private _userControl As PlumBrowser
	Private _ILifeSpanHandler As ILifeSpanHandler

	Public Sub New(ByVal ctl As PlumBrowser)
		_userControl = ctl

		_ILifeSpanHandler = _userControl
	End Sub

	''' <summary>
	''' Fires once the native browser exists; until then PlumBrowser has no CefBrowser, and its
	''' Navigate only stores the URL for the control's OnAfterCreated to load.
	''' </summary>
	Protected Overrides Sub OnAfterCreated(ByVal browser As CefBrowser)
		_ILifeSpanHandler.OnAfterCreated(browser)
	End Sub

End Class

''' <summary>
''' Pure pass-through: PlumBrowser, not this adapter, filters these callbacks to the main frame and
''' moves them to the UI thread.
''' </summary>
Public Class PlumLoadHandler
	Inherits CefLoadHandler

	Private _userControl As PlumBrowser
	Private _ILoadHandler As ILoadHandler

	Public Sub New(ByVal ctl As PlumBrowser)
		_userControl = ctl

		_ILoadHandler = _userControl
	End Sub

	Protected Overrides Sub OnLoadStart(ByVal browser As CefBrowser, ByVal frame As CefFrame)
		_ILoadHandler.OnLoadStart(browser, frame)
	End Sub

	Protected Overrides Sub OnLoadEnd(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal httpStatusCode As Integer)
		_ILoadHandler.OnLoadEnd(browser, frame, httpStatusCode)
	End Sub

	Protected Overrides Sub OnLoadError(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal errorCode As CefErrorCode, ByVal errorText As String, ByVal failedUrl As String)
		_ILoadHandler.OnLoadError(browser, frame, errorCode, errorText, failedUrl)
	End Sub

End Class

''' <summary>
''' Forwards the six display callbacks; the two Boolean results come from the control, whose
''' implementations return False so the engine keeps its default console and tooltip handling.
''' </summary>
Public Class PlumDisplayHandler
	Inherits CefDisplayHandler

	Private _userControl As PlumBrowser
	Private _IDisplayHandler As IDisplayHandler

	Public Sub New(ByVal ctl As PlumBrowser)
		_userControl = ctl

		_IDisplayHandler = _userControl
	End Sub

	Protected Overrides Sub OnAddressChange(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal url As String)
		_IDisplayHandler.OnAddressChange(browser, frame, url)
	End Sub

	Protected Overrides Function OnConsoleMessage(ByVal browser As CefBrowser, ByVal message As String, ByVal source As String, ByVal line As Integer) As Boolean
		Return _IDisplayHandler.OnConsoleMessage(browser, message, source, line)
	End Function

	Protected Overrides Sub OnLoadingStateChange(ByVal browser As CefBrowser, ByVal isLoading As Boolean, ByVal canGoBack As Boolean, ByVal canGoForward As Boolean)
		_IDisplayHandler.OnLoadingStateChange(browser, isLoading, canGoBack, canGoForward)
	End Sub

	Protected Overrides Sub OnStatusMessage(ByVal browser As CefBrowser, ByVal value As String)
		_IDisplayHandler.OnStatusMessage(browser, value)
	End Sub

	Protected Overrides Sub OnTitleChange(ByVal browser As CefBrowser, ByVal title As String)
		_IDisplayHandler.OnTitleChange(browser, title)
	End Sub

	Protected Overrides Function OnTooltip(ByVal browser As CefBrowser, ByVal text As String) As Boolean
		Return _IDisplayHandler.OnTooltip(browser, text)
	End Function

End Class

Public Class PlumKeyboardHandler
	Inherits CefKeyboardHandler

	Private _userControl As PlumBrowser
	Private _IKeyboardHandler As IKeyboardHandler

	Public Sub New(ByVal ctl As PlumBrowser)
		_userControl = ctl

		_IKeyboardHandler = _userControl
	End Sub

	''' <summary>
	''' isKeyboardShortcut is passed ByRef straight through, so whatever the control writes reaches
	''' the engine.
	''' </summary>
	Protected Overrides Function OnPreKeyEvent(ByVal browser As CefBrowser, ByVal keyEvent As CefKeyEvent, ByVal os_event As IntPtr, ByRef isKeyboardShortcut As Boolean) As Boolean
		Return _IKeyboardHandler.OnPreKeyEvent(browser, keyEvent, os_event, isKeyboardShortcut)
	End Function

	Protected Overrides Function OnKeyEvent(ByVal browser As CefBrowser, ByVal keyEvent As CefKeyEvent, ByVal osEvent As IntPtr) As Boolean
		Return _IKeyboardHandler.OnKeyEvent(browser, keyEvent, osEvent)
	End Function

End Class

Public Class PlumRequestHandler
	Inherits CefRequestHandler

	Private _userControl As PlumBrowser
	Private _IRequestHandler As IRequestHandler

	Public Sub New(ByVal ctl As PlumBrowser)
		_userControl = ctl

		_IRequestHandler = _userControl
	End Sub

	''' <summary>
	''' The engine sees the cancelLoad flag the control sets by reference: True cancels the request,
	''' while the default False below lets it load.
	''' </summary>
	Protected Overrides Function OnBeforeResourceLoad(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest) As Boolean
		Dim handleLoad As Boolean = False
		Dim cancelLoad As Boolean = False
		_IRequestHandler.OnBeforeResourceLoad(browser, frame, request, handleLoad, cancelLoad)
		Return cancelLoad
	End Function

	''' <summary>
	''' Nothing from the control (PlumBrowser's own host default returns Nothing) lets the engine
	''' fetch the resource itself.
	''' </summary>
	Protected Overrides Function GetResourceHandler(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest) As CefResourceHandler
		Return _IRequestHandler.GetResourceHandler(browser, frame, request)
	End Function

	''' <summary>
	''' PlumBrowser returns False here, which makes the engine cancel the authentication request.
	''' </summary>
	Protected Overrides Function GetAuthCredentials(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal isProxy As Boolean, ByVal host As String, ByVal port As Integer, ByVal realm As String, ByVal scheme As String, ByVal callback As CefAuthCallback) As Boolean
		Return _IRequestHandler.GetAuthCredentials(browser, frame, isProxy, host, port, realm, scheme, callback)
	End Function

End Class

''' <summary>
''' Hands the render process's V8 contexts and navigations to modGlobals' dispatchers.
''' </summary>
Public Class PlumRenderProcessHandler
	Inherits CefRenderProcessHandler

	''' <summary>
	''' Each frame gets its own JavaScript context, so this can fire several times for one page
	''' load.
	''' </summary>
	Protected Overrides Sub OnContextCreated(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal context As CefV8Context)
		dispatchV8ContextCreated(browser, frame, context)
	End Sub

	Protected Overrides Sub OnContextReleased(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal context As CefV8Context)
		dispatchV8ContextReleased(browser, frame, context)
	End Sub

	''' <summary>
	''' The dispatcher's Boolean goes back to the engine, where True cancels the navigation.
	''' </summary>
	Protected Overrides Function OnBeforeNavigation(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest, ByVal navigation_type As CefNavigationType, ByVal isRedirect As Boolean) As Boolean
		Return dispatchBeforeNavigation(browser, frame, request, navigation_type, isRedirect)
	End Function

End Class

''' <summary>
''' The CefApp passed to CefRuntime.Initialize; it supplies one process handler of each kind.
''' </summary>
Public Class PlumApp
	Inherits CefApp

	''' <summary>
	''' Created once per PlumApp and handed out on every request, so the engine always sees the same
	''' two handler objects.
	''' </summary>
	Private _browserProcessHandler As New PlumBrowserProcessHandler
	Private _renderProcessHandler As New PlumRenderProcessHandler

	Protected Overrides Function GetBrowserProcessHandler() As CefBrowserProcessHandler
		Return _browserProcessHandler
	End Function

	Protected Overrides Function GetRenderProcessHandler() As CefRenderProcessHandler
		Return _renderProcessHandler
	End Function

End Class

''' <summary>
''' Loads and starts the engine once for the process (modGlobals.initRuntime) and shuts it down
''' when the last control is gone (modGlobals.RemoveControl).
''' </summary>
Public Class PlumRuntimeWrapper

	Public Sub New()
		' Loading the native library has to come before any other CefRuntime call, including
		' Initialize below.
		CefRuntime.Load()

		Dim settings As New CefSettings()
		' The dispatchers look controls up in this process's gActiveControls, and PlumBrowser
		' marshals every callback to the UI thread itself.
		settings.SingleProcess = True
		' The engine runs its own message loop on a separate thread, so the WinForms loop needs no
		' CefRuntime.DoMessageLoopWork pump.
		settings.MultiThreadedMessageLoop = True
		' Without a port the engine serves no DevTools, and DevToolsURL stays empty.
		settings.RemoteDebuggingPort = 9222

		' Passing the process arguments lets the engine read its command-line switches; the engine
		' takes its process handlers from the new PlumApp.
		CefRuntime.Initialize(New CefMainArgs(Environment.GetCommandLineArgs()), settings, New PlumApp())
	End Sub

	''' <summary>
	''' After this no CefRuntime call may be made, and the engine cannot be initialized again in the
	''' same process.
	''' </summary>
	Public Sub Shutdown()
		CefRuntime.Shutdown()
	End Sub

End Class
