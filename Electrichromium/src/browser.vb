Imports System.ComponentModel.Design
Imports System.Runtime.InteropServices
Imports Xilium.CefGlue


<System.ComponentModel.Designer("System.Windows.Forms.Design.ParentControlDesigner,System.Design", GetType(IDesigner))> _
Partial Public Class PlumBrowser
	Inherits UserControl
	Implements ILifeSpanHandler, IContextMenuHandler, ILoadHandler, IDisplayHandler, IKeyboardHandler, IV8ContextMessage, IRequestHandler, IBeforeNavigateMessage, IElectriChromium

	''' <summary>
	''' Typed delegates for BeginInvoke: engine callbacks arrive on engine threads, and each safe*
	''' target they wrap runs later on the thread that owns this control's handle.
	''' </summary>
	Private Delegate Sub ContextMenuDelegate(x As Integer, y As Integer)
	Private Delegate Sub WindowEventDelegate()

	Private Delegate Sub OnAddressChangeDelegate(browser As CefBrowser, frame As CefFrame, url As [String])
	''' <summary>
	''' Only the message text crosses to the UI thread; source and line stay behind.
	''' </summary>
	Private Delegate Sub OnConsoleMessageDelegate(msg As [String])
	Private Delegate Sub OnKeyEventDelegate(browser As CefBrowser, keyEvent As CefKeyEvent, osEvent As IntPtr)
	Private Delegate Sub OnLoadEndDelegate(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal httpStatusCode As Integer)
	Private Delegate Sub OnLoadErrorDelegate(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal errorCode As CefErrorCode, ByVal errorText As String, ByVal failedUrl As String)
	Private Delegate Sub OnLoadStartDelegate(ByVal browser As CefBrowser, frame As CefFrame)
	Private Delegate Sub OnPreKeyEventDelegate(ByVal browser As CefBrowser, ByVal keyEvent As CefKeyEvent, ByVal os_event As IntPtr, ByRef isKeyboardShortcut As Boolean)


	''' <summary>
	''' WithEvents wires its CallBackProc event to _subclass_CallBackProc, which sees the render
	''' window's raw messages.
	''' </summary>
	Private WithEvents _subclass As Subclass
	''' <summary>
	''' Last child window found under the engine window by safeSubclass; stays IntPtr.Zero if the
	''' engine window has no children.
	''' </summary>
	Private _renderWindowHandle As IntPtr
	Private _client As PlumClient
	Private _windowInfo As CefWindowInfo
	Private _settings As CefBrowserSettings
	Private _cefBrowser As CefBrowser
	''' <summary>
	''' Top-level engine window inside this control; IntPtr.Zero until OnAfterCreated, and that zero
	''' check gates both resizing and subclassing.
	''' </summary>
	Private _cefBrowserWindowHandle As IntPtr
	''' <summary>
	''' Last URL given to Navigate, kept even before the browser exists so OnAfterCreated can load
	''' it.
	''' </summary>
	Private _url As String
	Private _userStyles As String
	''' <summary>
	''' Receiver of every forwarded event, resolved in HandleCreated: an IElectriChromium parent
	''' first, then a getIElectriChromiumHandler subscriber, then this control, whose own
	''' implementations do little or nothing.
	''' </summary>
	Public Property _IElectriChromiumHost As IElectriChromium
	''' <summary>
	''' Subscribers assign the handler through the ByRef argument when HandleCreated raises this
	''' event.
	''' </summary>
	Public Event getIElectriChromiumHandler(ByRef handler As IElectriChromium)

	Public Sub New()
		' Empty so Len(_url) is 0 and OnAfterCreated loads nothing until Navigate is called.
		_url = ""
		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub

	''' <summary>
	''' Order matters: the host is resolved, the runtime started, schemes registered and only then
	''' the browser requested; CreateBrowser returns before the browser exists, which arrives later
	''' through OnAfterCreated.
	''' </summary>
	Private Sub Browser_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
		If Me.DesignMode = True Then
			Return
		End If

		If TypeOf Parent Is IElectriChromium Then
			' This control is embeded inside another IElectriChromium control. use that iElectriChromium object as the browser events.
			_IElectriChromiumHost = DirectCast(Parent, IElectriChromium)
		Else
			' A subscriber can replace the value; if the property was still Nothing and nobody
			' assigns it, the control becomes its own host.
			RaiseEvent getIElectriChromiumHandler(_IElectriChromiumHost)
			If _IElectriChromiumHost Is Nothing Then
				_IElectriChromiumHost = Me
			End If
		End If

		If Me.DesignMode Then
			Return
		End If


		' The first control in the process starts the runtime; later controls skip this step once
		' gbRuntimeInitialized is True.
		If Not gbRuntimeInitialized Then
			initRuntime()
		End If

		' Runs for every control whose handle is created, before CreateBrowser, not once per
		' process.
		_IElectriChromiumHost.RegisterCustomSchemes()


		' PlumClient builds the handler adapters that route engine callbacks back to this control.
		_client = New PlumClient(Me)

		' Information used when creating the native window.
		'
		_windowInfo = CefWindowInfo.Create()

		' On Windows we need to specify certain flags that will be passed to
		' CreateWindowEx().
		_windowInfo.SetAsChild(Me.Handle, New CefRectangle() With {
			.X = 0,
			.Y = 0,
			.Width = Me.Width,
			.Height = Me.Height
		})

		' Specify CEF browser settings here.
		'
		If Not _IElectriChromiumHost Is Nothing Then
			' After the fallback above the host is never Nothing, so settings come from the host;
			' a self-hosted control uses its own GetSettings.
			_settings = _IElectriChromiumHost.GetSettings()
		End If

		' The browser starts on an empty URL; the real page is loaded from _url in OnAfterCreated.
		CefBrowserHost.CreateBrowser(_windowInfo, _client, _settings, "")
	End Sub

	''' <summary>
	''' Reached through PlumLifeSpanHandler on the engine's thread; the browser reference, window
	''' handle, subclass and registration are all set before the pending URL is loaded.
	''' </summary>
	Public Sub OnAfterCreated(ByVal browser As CefBrowser) Implements ILifeSpanHandler.OnAfterCreated
		If Me.DesignMode Then
			Return
		End If

		_cefBrowser = browser

		_cefBrowserWindowHandle = browser.GetHost().GetWindowHandle()

		' Subclassing needs a real window to search under, so a zero handle skips it and leaves
		' _subclass unset.
		If _cefBrowserWindowHandle <> IntPtr.Zero Then safeSubclass()

		' Registered under this browser so RemoveControl can find it later by the browser's
		' Identifier.
		modGlobals.addControl(browser, Me)

		' Len gives 0 for an empty string, which converts to False; a URL of, say, 17 characters
		' passed to Navigate before creation gives 17 and is loaded here.
		If Len(_url) Then
			Navigate(_url)
		End If


	End Sub

	Delegate Function EnumWindowProcess(Handle As IntPtr, Parameter As IntPtr) As Boolean


	<DllImport("User32.dll")> _
	Private Shared Function EnumChildWindows(ByVal WindowHandle As IntPtr, Callback As EnumWindowProcess, ByVal lParam As IntPtr) As Boolean
	End Function

	''' <summary>
	''' EnumChildWindows visits every descendant of the engine window, and EnumWindow overwrites
	''' _renderWindowHandle on each visit, so the window subclassed is the last one enumerated.
	''' </summary>
	Private Sub safeSubclass()
		EnumChildWindows(_cefBrowserWindowHandle, AddressOf EnumWindow, IntPtr.Zero)

		_subclass = New Subclass(_renderWindowHandle)
		_subclass.SubClass = True

	End Sub
	Private Function EnumWindow(Handle As IntPtr, Parameter As IntPtr) As Boolean
		_renderWindowHandle = Handle

		' True keeps the enumeration going to the end.
		Return True
	End Function


	''' <summary>
	''' The menu parameters are read here, on the engine's thread, and only their X and Y cross to
	''' the UI thread; setting the flag makes PlumContextMenuHandler clear the engine's own menu.
	''' </summary>
	Public Sub OnBeforeContextMenu(ByVal state As CefContextMenuParams, ByRef cancelDefaultMenu As Boolean) Implements IContextMenuHandler.OnBeforeContextMenu

		Dim del As New ContextMenuDelegate(AddressOf safeShowContextMenu)
		BeginInvoke(del, state.X, state.Y)

		cancelDefaultMenu = True

	End Sub

	Private Sub PlumBrowser_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
		If Me.DesignMode Then
			Return
		End If

		' If the browser never finished creating, _cefBrowser is Nothing and no removal happens.
		If _cefBrowser IsNot Nothing Then RemoveControl(_cefBrowser.Identifier)

	End Sub

	''' <summary>
	''' Win32 SetWindowPos flags; pairs with equal values, such as DrawFrame and FrameChanged, are
	''' aliases of one flag.
	''' </summary>
	<Flags> _
	Private Enum SetWindowPosFlags As UInt32
		SynchronousWindowPosition = &H4000
		DeferErase = &H2000
		DrawFrame = &H20
		FrameChanged = &H20
		HideWindow = &H80
		DoNotActivate = &H10
		DoNotCopyBits = &H100
		IgnoreMove = &H2
		DoNotChangeOwnerZOrder = &H200
		DoNotRedraw = &H8
		DoNotReposition = &H200
		DoNotSendChangingEvent = &H400
		IgnoreResize = &H1
		IgnoreZOrder = &H4
		ShowWindow = &H40
	End Enum

	<DllImport("user32.dll", SetLastError:=True)>
	Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Int32, ByVal Y As Int32, ByVal cx As Int32, ByVal cy As Int32, uFlags As SetWindowPosFlags) As Boolean
	End Function

	Private Sub PlumBrowser_Resize(sender As Object, e As EventArgs) Handles Me.Resize
		' IgnoreMove keeps the engine window at the 0,0 set by SetAsChild and IgnoreZOrder makes
		' the IntPtr.Zero insert-after argument ignored; before OnAfterCreated the handle is zero
		' and the size comes from the SetAsChild rectangle.
		If (_cefBrowserWindowHandle <> IntPtr.Zero) Then SetWindowPos(_cefBrowserWindowHandle, IntPtr.Zero, 0, 0, Width, Height, SetWindowPosFlags.IgnoreMove Or SetWindowPosFlags.IgnoreZOrder)
	End Sub

	Public Sub OnBeforePopup(ByVal targetURL As String) Implements ILifeSpanHandler.OnBeforePopup
	End Sub


	Public Sub OnLoadEnd(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal httpStatusCode As Integer) Implements ILoadHandler.OnLoadEnd
		' Only main-frame loads reach the host: a page with two iframes raises three load ends
		' here and the host sees one.
		If frame.IsMain Then

			Dim del As New OnLoadEndDelegate(AddressOf safeOnLoadEnd)
			BeginInvoke(del, browser, frame, httpStatusCode)

		End If
	End Sub
	Private Sub safeOnLoadEnd(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal httpStatusCode As Integer)
		_IElectriChromiumHost.OnLoadEnd(browser, frame, httpStatusCode)
	End Sub
	''' <summary>
	''' No frame filter here, so errors from subframes reach the host too.
	''' </summary>
	Public Sub OnLoadError(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal errorCode As CefErrorCode, ByVal errorText As String, ByVal failedUrl As String) Implements ILoadHandler.OnLoadError

		Dim del As New OnLoadErrorDelegate(AddressOf safeOnLoadError)
		BeginInvoke(del, browser, frame, errorCode, errorText, failedUrl)

	End Sub

	Private Sub safeOnLoadError(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal errorCode As CefErrorCode, ByVal errorText As String, ByVal failedUrl As String)

		 _IElectriChromiumHost.OnLoadError(browser, frame, errorCode, errorText, failedUrl)
	End Sub
	Public Sub OnLoadStart(ByVal browser As CefBrowser, frame As CefFrame) Implements ILoadHandler.OnLoadStart
		If frame.IsMain Then

			Dim del As New OnLoadStartDelegate(AddressOf safeOnLoadStart)
			BeginInvoke(del, browser, frame)

		End If
	End Sub

	Private Sub safeOnLoadStart(ByVal browser As CefBrowser, ByVal frame As CefFrame)
		_IElectriChromiumHost.OnLoadStart(browser, frame)
	End Sub


	Public Sub OnAddressChange(browser As CefBrowser, frame As CefFrame, url As [String]) Implements IDisplayHandler.OnAddressChange

		Dim del As New OnAddressChangeDelegate(AddressOf safeAddressChange)
		BeginInvoke(del, browser, frame, url)

	End Sub

	Private Sub safeAddressChange(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal url As [String])

	 _IElectriChromiumHost.OnAddressChange(browser, frame, url)

	End Sub

	''' <summary>
	''' Returns False at once so the engine keeps its default console handling; the host gets the
	''' text later, including the marker that V8Create's injected listener logs.
	''' </summary>
	Public Function OnConsoleMessage(ByVal browser As CefBrowser, ByVal message As String, ByVal [source] As String, ByVal line As Integer) As Boolean Implements IDisplayHandler.OnConsoleMessage

		Dim del As New OnConsoleMessageDelegate(AddressOf safeConsoleMessage)
		BeginInvoke(del, message)

		Return False
	End Function

	Private Sub safeConsoleMessage(ByVal msg As String)
		 _IElectriChromiumHost.consoleMessage(msg)
	End Sub

	''' <summary>
	''' The URL is stored whether or not the browser exists, and any exception from loading is
	''' caught and discarded, so this never throws.
	''' </summary>
	Public Sub Navigate(ByVal url As String)
		_url = url
		Try
			If _cefBrowser IsNot Nothing Then
				_cefBrowser.GetMainFrame().LoadUrl(url)
			End If
		Catch ex As Exception
		End Try

	End Sub


	Public Sub OnLoadingStateChange(ByVal browser As CefBrowser, ByVal isLoading As Boolean, ByVal canGoBack As Boolean, ByVal canGoForward As Boolean) Implements IDisplayHandler.OnLoadingStateChange

	End Sub

	Public Sub OnStatusMessage(ByVal browser As CefBrowser, ByVal value As String) Implements IDisplayHandler.OnStatusMessage

	End Sub

	Public Sub OnTitleChange(ByVal browser As CefBrowser, ByVal title As String) Implements IDisplayHandler.OnTitleChange

	End Sub

	''' <summary>
	''' False leaves tooltip display to the engine.
	''' </summary>
	Public Function OnTooltip(ByVal browser As CefBrowser, ByVal text As String) As Boolean Implements IDisplayHandler.OnTooltip
		Return False
	End Function

	''' <summary>
	''' The host hears about the key later, on the UI thread, so it cannot consume it; False lets
	''' the engine process the key normally.
	''' </summary>
	Public Function OnKeyEvent(browser As CefBrowser, keyEvent As CefKeyEvent, osEvent As IntPtr) As Boolean Implements IKeyboardHandler.OnKeyEvent
		Dim del As New OnKeyEventDelegate(AddressOf safeKeyEvent)
		BeginInvoke(del, browser, keyEvent, osEvent)
		Return False
	End Function

	Private Sub safeKeyEvent(browser As CefBrowser, keyEvent As CefKeyEvent, osEvent As IntPtr)

		 _IElectriChromiumHost.OnKeyEvent(browser, keyEvent, osEvent)

	End Sub


	''' <summary>
	''' False lets every key reach the engine; isKeyboardShortcut is left unchanged.
	''' </summary>
	Public Function OnPreKeyEvent(ByVal browser As CefBrowser, ByVal keyEvent As CefKeyEvent, ByVal os_event As IntPtr, ByRef isKeyboardShortcut As Boolean) As Boolean Implements IKeyboardHandler.OnPreKeyEvent
		Return False
	End Function

	Public Sub V8Create(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal context As CefV8Context) Implements IV8ContextMessage.V8Create

		' Registers a DOMContentLoaded listener that logs a fixed marker; the marker returns
		' through OnConsoleMessage to the host's consoleMessage, which is how the host can tell
		' the DOM is ready. The script targets the main frame whichever frame's context was
		' created.
		ExecuteJavaScript("document.addEventListener('DOMContentLoaded', function() {console.log('plum~dom~loaded');}, false);")


		If _IElectriChromiumHost IsNot Nothing Then
			' Called directly, not posted with BeginInvoke, so it runs on whichever thread the
			' dispatcher called V8Create from.
			_IElectriChromiumHost.V8ContextCreated()

		End If
	End Sub

	Public Sub V8Released(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal context As CefV8Context) Implements IV8ContextMessage.V8Released


	End Sub

	Public ReadOnly Property DevToolsURL As String
		Get
			If _cefBrowser IsNot Nothing Then
				Return _cefBrowser.GetHost().GetDevToolsUrl(True)
			End If
			' Also returned before OnAfterCreated has set _cefBrowser.
			Return ""
		End Get
	End Property

	Public Sub Reload()
		' ReloadIgnoreCache refetches the page instead of reusing cached copies.
		If _cefBrowser IsNot Nothing Then _cefBrowser.ReloadIgnoreCache()
	End Sub

	Public Sub ExecuteJavaScript(ByVal script As String)
		Try
			_cefBrowser.GetMainFrame().ExecuteJavaScript(script, "", 0)
		Catch ex As Exception
		End Try
	End Sub


	Public Function GetAuthCredentials(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal isProxy As Boolean, ByVal host As String, ByVal port As Integer, ByVal realm As String, ByVal scheme As String, ByVal callback As CefAuthCallback) As Boolean Implements IRequestHandler.GetAuthCredentials
		' False makes the engine cancel the authentication request.
		Return False
	End Function

	Public Shadows Function GetResourceHandler(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest) As CefResourceHandler Implements IRequestHandler.GetResourceHandler
		' Called directly on the engine's thread rather than posted, because the engine needs the
		' returned handler at once; the host implementation therefore runs off the UI thread.
		Return _IElectriChromiumHost.GetResourceHandler(browser, frame, request)
	End Function

	Public Function OnBeforeResourceLoad(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest, ByRef handleLoad As Boolean, ByRef cancelLoad As Boolean) As Boolean Implements IRequestHandler.OnBeforeResourceLoad
		' Also synchronous on the engine's thread; PlumRequestHandler turns the cancelLoad value
		' set here into the engine's answer.
		Return _IElectriChromiumHost.OnBeforeResourceLoad(browser, frame, request, handleLoad, cancelLoad)
	End Function

	Public Function OnBeforeNavigation(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest, ByVal navigationType As CefNavigationType, ByVal isRedirect As Boolean) As Boolean Implements IBeforeNavigateMessage.OnBeforeNavigation
		' False lets every navigation proceed.
		Return False
	End Function

	Public Function getScreenCapture() As Bitmap
		Return getCapture(Me, False)
	End Function

	Private Sub safeShowContextMenu(x As Integer, y As Integer)
	 ' Adds the control's screen origin to the view-relative click: control at screen (100, 200)
	 ' and a click at (10, 20) give (110, 220).
	 _IElectriChromiumHost.ShowContextMenu(PointToScreen(New Point(0, 0)).X + x, PointToScreen(New Point(0, 0)).Y + y)
	End Sub

	Private Sub _subclass_CallBackProc(ByRef m As System.Windows.Forms.Message, ByRef cancel As Boolean) Handles _subclass.CallBackProc

		' Messages arrive on the thread that owns the render window, so the host call is posted
		' with BeginInvoke; 513 is the Win32 left-button-down message.
		Select Case m.Msg
			Case 513 ' user clicked anywhere on the window.
				Dim del As New WindowEventDelegate(AddressOf safeDismissContextMenu)
				BeginInvoke(del)
		End Select
	End Sub
	Private Sub safeDismissContextMenu()
		 ' Lets the host hide a menu it opened from ShowContextMenu.
		 _IElectriChromiumHost.BrowserMouseDown()
	End Sub

	Private Function GetDefaultCefSettings() As CefBrowserSettings
		Dim sets As New CefBrowserSettings
		sets.PageCache = CefState.Disabled
		sets.AuthorAndUserStyles = CefState.Enabled
		sets.ApplicationCache = CefState.Enabled
		sets.WebSecurity = CefState.Enabled
		sets.UniversalAccessFromFileUrls = CefState.Disabled
		sets.FileAccessFromFileUrls = CefState.Disabled
		sets.Java = CefState.Disabled
		sets.RemoteFonts = CefState.Enabled
		sets.TextAreaResize = CefState.Disabled
		sets.WebGL = CefState.Enabled
		sets.Plugins = CefState.Enabled
		sets.UserStyleSheetLocation = "data:text/css;charset=utf-8;base64," & modGlobals.EncodeTo64(" ::-webkit-scrollbar {display:none;width: 0px;} img {-webkit-user-drag: none;} a {-webkit-user-drag: none;}  body {-webkit-user-drag: none} body {zoom:1; cursor: default} body {-webkit-user-select: none}")

		Return sets
	End Function

	''' <summary>
	''' The control's own IElectriChromium members, used when it is its own host, are empty or
	''' return False or Nothing, except GetSettings.
	''' </summary>
	Public Sub BrowserMouseDown() Implements IElectriChromium.BrowserMouseDown

	End Sub

	''' <summary>
	''' The 1 suffix keeps this IElectriChromium member apart from the same-named IRequestHandler
	''' method above, which forwards to the host.
	''' </summary>
	Public Function GetAuthCredentials1(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal isProxy As Boolean, ByVal host As String, ByVal port As Integer, ByVal realm As String, ByVal scheme As String, ByVal callback As CefAuthCallback) As Boolean Implements IElectriChromium.GetAuthCredentials
		Return False
	End Function

	Public Function GetResourceHandler1(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest) As CefResourceHandler Implements IElectriChromium.GetResourceHandler
		' Nothing lets the engine load the resource itself.
		Return Nothing

	End Function

	''' <summary>
	''' Settings used when the control is its own host: page cache off, web security on, file URLs
	''' kept from reaching other files or origins, Java off, WebGL and plugins on.
	''' </summary>
	Public Function GetSettings() As CefBrowserSettings Implements IElectriChromium.GetSettings
		Dim sets As New CefBrowserSettings
		sets.PageCache = CefState.Disabled
		sets.AuthorAndUserStyles = CefState.Enabled
		sets.ApplicationCache = CefState.Enabled
		sets.WebSecurity = CefState.Enabled
		sets.UniversalAccessFromFileUrls = CefState.Disabled
		sets.FileAccessFromFileUrls = CefState.Disabled
		sets.Java = CefState.Disabled
		sets.RemoteFonts = CefState.Enabled
		sets.TextAreaResize = CefState.Disabled
		sets.WebGL = CefState.Enabled
		sets.Plugins = CefState.Enabled
		' The user style sheet is passed as a base64 data URL built from the CSS text: it hides
		' scrollbars and blocks dragging and text selection.
		sets.UserStyleSheetLocation = "data:text/css;charset=utf-8;base64," & modGlobals.EncodeTo64(" ::-webkit-scrollbar {display:none;width: 0px;} img {-webkit-user-drag: none;} a {-webkit-user-drag: none;}  body {-webkit-user-drag: none} body {zoom:1; cursor: default} body {-webkit-user-select: none}")

		Return sets
	End Function

	''' <summary>
	''' Reads the main frame's current URL, so it can differ from the last Navigate argument while a
	''' page is loading or after a redirect; empty before the browser exists.
	''' </summary>
	Public ReadOnly Property url As String
		Get
			If _cefBrowser IsNot Nothing Then
				Return _cefBrowser.GetMainFrame().Url

			End If
			Return ""
		End Get
	End Property

	Public Function OnBeforeResourceLoad1(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest, ByRef handleLoad As Boolean, ByRef cancelLoad As Boolean) As Boolean Implements IElectriChromium.OnBeforeResourceLoad
		' cancelLoad stays False, so every request proceeds.
		Return False
		End Function

	Public Sub OnKeyEvent1(ByVal browser As CefBrowser, ByVal keyEvent As CefKeyEvent, ByVal osEvent As IntPtr) Implements IElectriChromium.OnKeyEvent

	End Sub

	Public Sub OnLoadEnd1(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal httpStatusCode As Integer) Implements IElectriChromium.OnLoadEnd

	End Sub

	Public Sub OnLoadError1(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal errorCode As CefErrorCode, ByVal errorText As String, ByVal failedUrl As String) Implements IElectriChromium.OnLoadError

	End Sub

	Public Sub OnLoadStart1(ByVal browser As CefBrowser, ByVal frame As CefFrame) Implements IElectriChromium.OnLoadStart

	End Sub

	Public Sub ShowContextMenu(ByVal x As Integer, ByVal y As Integer) Implements IElectriChromium.ShowContextMenu

	End Sub

	Public Sub V8ContextCreated() Implements IElectriChromium.V8ContextCreated

	End Sub

	Public Sub RegisterCustomSchemes() Implements IElectriChromium.RegisterCustomSchemes

	End Sub


	Public Sub consoleMessage(ByVal msg As String) Implements IElectriChromium.consoleMessage

	End Sub

	Public Sub OnAddressChange1(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal url As String) Implements IElectriChromium.OnAddressChange

	End Sub
End Class

''' <summary>
''' One per PlumBrowser, built in HandleCreated; it wraps the same control in six adapters, kept in
''' fields so the engine gets the same objects on each request.
''' </summary>
Public Class PlumClient
	Inherits CefClient

	Private _userControl As PlumBrowser
	Private _lifeSpanHandler As PlumLifeSpanHandler
	Private _contextMenuHandler As PlumContextMenuHandler
	Private _loadHandler As PlumLoadHandler
	Private _displayHandler As PlumDisplayHandler
	Private _keyboardHandler As PlumKeyboardHandler
	Private _requestHandler As PlumRequestHandler

	Public Sub New(ByVal ctl As PlumBrowser)
		_userControl = ctl
		_lifeSpanHandler = New PlumLifeSpanHandler(_userControl)
		_contextMenuHandler = New PlumContextMenuHandler(_userControl)
		_loadHandler = New PlumLoadHandler(_userControl)
		_displayHandler = New PlumDisplayHandler(_userControl)
		_keyboardHandler = New PlumKeyboardHandler(_userControl)
		_requestHandler = New PlumRequestHandler(_userControl)

	End Sub

	Protected Overrides Function GetLifeSpanHandler() As CefLifeSpanHandler
		Return _lifeSpanHandler
	End Function

	Protected Overrides Function GetContextMenuHandler() As CefContextMenuHandler
		Return _contextMenuHandler
	End Function

	Protected Overrides Function GetLoadHandler() As CefLoadHandler
		Return _loadHandler
	End Function

	Protected Overrides Function GetDisplayHandler() As CefDisplayHandler
		Return _displayHandler
	End Function


	Protected Overrides Function GetKeyboardHandler() As CefKeyboardHandler
		Return _keyboardHandler
	End Function

	Protected Overrides Function GetRequestHandler() As CefRequestHandler
		Return _requestHandler
	End Function
End Class
