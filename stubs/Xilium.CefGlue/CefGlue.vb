' Stand-in for Xilium.CefGlue, the .NET binding of the Chromium Embedded Framework (CEF): neither
' the binding nor the native engine can be had here. This file holds the binding's types that the
' project uses or overrides, under CEF's names; Engine.vb does their work. The stand-in makes no
' native window, draws nothing and runs no script: ExecuteJavaScript prints the script.

Public NotInheritable Class CefRuntime
    Friend Shared App As CefApp
    Friend Shared Settings As CefSettings
    Private Shared ReadOnly _factories As New Dictionary(Of String, CefSchemeHandlerFactory)

    Public Shared Sub Load()
        ' CefGlue loads the native engine here; the stand-in has none to load.
    End Sub

    Public Shared Sub Initialize(args As CefMainArgs, settings As CefSettings, application As CefApp)
        App = application
        CefRuntime.Settings = settings
        Engine.StartConsoleReader()
    End Sub

    ''' <summary>An empty domainName serves every domain of the scheme.</summary>
    Public Shared Function RegisterSchemeHandlerFactory(schemeName As String, domainName As String, factory As CefSchemeHandlerFactory) As Boolean
        SyncLock _factories
            _factories(schemeName.ToLower() & "://" & domainName.ToLower()) = factory
        End SyncLock
        Return True
    End Function

    Friend Shared Function FindSchemeHandlerFactory(url As String) As CefSchemeHandlerFactory
        If Not url.Contains(":") Then Return Nothing
        Dim scheme As String = url.Split(":"c)(0).ToLower()
        Dim domain As String = url.Substring(scheme.Length + 1).TrimStart("/"c).Split("/"c, "?"c, "#"c)(0).ToLower()
        Dim factory As CefSchemeHandlerFactory = Nothing
        SyncLock _factories
            If _factories.TryGetValue(scheme & "://" & domain, factory) OrElse _factories.TryGetValue(scheme & "://", factory) Then Return factory
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>Ends the engine thread and forgets the application and the scheme handler factories.</summary>
    Public Shared Sub Shutdown()
        Engine.Stop()
        SyncLock _factories
            _factories.Clear()
        End SyncLock
        App = Nothing
    End Sub
End Class

Public NotInheritable Class CefMainArgs
    Public Sub New(args As String())
    End Sub
End Class

Public NotInheritable Class CefSettings
    Public Property SingleProcess As Boolean
    Public Property MultiThreadedMessageLoop As Boolean
    Public Property RemoteDebuggingPort As Integer
End Class

Public MustInherit Class CefApp
    Protected Friend Overridable Function GetBrowserProcessHandler() As CefBrowserProcessHandler
        Return Nothing
    End Function

    Protected Friend Overridable Function GetRenderProcessHandler() As CefRenderProcessHandler
        Return Nothing
    End Function
End Class

Public MustInherit Class CefBrowserProcessHandler
End Class

Public MustInherit Class CefRenderProcessHandler
    Protected Friend Overridable Sub OnContextCreated(browser As CefBrowser, frame As CefFrame, context As CefV8Context)
    End Sub

    Protected Friend Overridable Sub OnContextReleased(browser As CefBrowser, frame As CefFrame, context As CefV8Context)
    End Sub

    ''' <summary>True cancels the navigation.</summary>
    Protected Friend Overridable Function OnBeforeNavigation(browser As CefBrowser, frame As CefFrame, request As CefRequest, navigation_type As CefNavigationType, isRedirect As Boolean) As Boolean
        Return False
    End Function
End Class

Public Enum CefNavigationType
    ' The stand-in's loads all come from LoadUrl.
    Other
End Enum

Public Enum CefState
    [Default]
    Enabled
    Disabled
End Enum

''' <summary>Browser settings; the stand-in keeps them but has no renderer to apply them.</summary>
Public NotInheritable Class CefBrowserSettings
    Public Property PageCache As CefState
    Public Property AuthorAndUserStyles As CefState
    Public Property ApplicationCache As CefState
    Public Property WebSecurity As CefState
    Public Property UniversalAccessFromFileUrls As CefState
    Public Property FileAccessFromFileUrls As CefState
    Public Property Java As CefState
    Public Property RemoteFonts As CefState
    Public Property TextAreaResize As CefState
    Public Property WebGL As CefState
    Public Property Plugins As CefState
    Public Property UserStyleSheetLocation As String
End Class

Public Structure CefRectangle
    Public Property X As Integer
    Public Property Y As Integer
    Public Property Width As Integer
    Public Property Height As Integer
End Structure

Public NotInheritable Class CefWindowInfo
    Friend ParentHandle As IntPtr

    Public Shared Function Create() As CefWindowInfo
        Return New CefWindowInfo()
    End Function

    Public Sub SetAsChild(parentHandle As IntPtr, rect As CefRectangle)
        Me.ParentHandle = parentHandle
    End Sub
End Class

Public NotInheritable Class CefBrowserHost
    Private ReadOnly _browser As CefBrowser

    Friend Sub New(browser As CefBrowser)
        _browser = browser
    End Sub

    ''' <summary>
    ''' Makes a browser on the engine thread, calls OnAfterCreated and loads url unless it is empty.
    ''' A right-button click on the window given to SetAsChild goes to the context-menu handler, and
    ''' a key pressed on it to the keyboard handler.
    ''' </summary>
    Public Shared Sub CreateBrowser(windowInfo As CefWindowInfo, client As CefClient, settings As CefBrowserSettings, url As String)
        Dim browser As New CefBrowser(client)
        Dim holder As Control = Control.FromHandle(windowInfo.ParentHandle)
        If holder IsNot Nothing Then
            AddHandler holder.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                              If e.Button = MouseButtons.Right Then Engine.Post(Sub() Engine.ContextMenu(browser, e.X, e.Y))
                                          End Sub
            AddHandler holder.KeyDown, Sub(sender As Object, e As KeyEventArgs) Engine.Post(Sub() Engine.Key(browser))
        End If
        Engine.Post(Sub()
                        Engine.Browsers.Add(browser)
                        Dim lifeSpan As CefLifeSpanHandler = client.GetLifeSpanHandler()
                        If lifeSpan IsNot Nothing Then lifeSpan.OnAfterCreated(browser)
                        If url <> "" Then Engine.Load(browser.GetMainFrame(), url)
                    End Sub)
    End Sub

    ''' <summary>IntPtr.Zero: the stand-in makes no native window.</summary>
    Public Function GetWindowHandle() As IntPtr
        Return IntPtr.Zero
    End Function

    ''' <summary>An address from the remote debugging port and the browser's identifier; nothing serves it.</summary>
    Public Function GetDevToolsUrl(http As Boolean) As String
        If CefRuntime.Settings Is Nothing OrElse CefRuntime.Settings.RemoteDebuggingPort = 0 Then Return ""
        Return If(http, "http", "ws") & "://localhost:" & CefRuntime.Settings.RemoteDebuggingPort & "/devtools/page/" & _browser.Identifier
    End Function
End Class

Public NotInheritable Class CefBrowser
    Private Shared _lastIdentifier As Integer
    Private ReadOnly _host As CefBrowserHost
    Private ReadOnly _mainFrame As CefFrame
    Friend ReadOnly Client As CefClient

    Friend Sub New(client As CefClient)
        Me.Client = client
        Identifier = Interlocked.Increment(_lastIdentifier)
        _host = New CefBrowserHost(Me)
        _mainFrame = New CefFrame(Me, True)
    End Sub

    Public ReadOnly Property Identifier As Integer

    Public Function GetHost() As CefBrowserHost
        Return _host
    End Function

    Public Function GetMainFrame() As CefFrame
        Return _mainFrame
    End Function

    Public Sub ReloadIgnoreCache()
        _mainFrame.LoadUrl(_mainFrame.Url)
    End Sub
End Class

Public NotInheritable Class CefFrame
    Friend ReadOnly Browser As CefBrowser
    Friend Context As CefV8Context
    Private _url As String = ""

    Friend Sub New(browser As CefBrowser, isMain As Boolean)
        Me.Browser = browser
        Me.IsMain = isMain
    End Sub

    Public ReadOnly Property IsMain As Boolean

    ''' <summary>The URL of the document shown, "" before the first load.</summary>
    Public Property Url As String
        Get
            Return _url
        End Get
        Friend Set(value As String)
            _url = value
        End Set
    End Property

    Public Sub LoadUrl(url As String)
        Engine.Post(Sub() Engine.Load(Me, url))
    End Sub

    ''' <summary>Runs nothing: there is no script engine. It prints "script &lt;frame URL&gt;: &lt;code&gt;".</summary>
    Public Sub ExecuteJavaScript(code As String, scriptUrl As String, startLine As Integer)
        Console.WriteLine("script " & Url & ": " & code)
    End Sub
End Class

Public NotInheritable Class CefRequest
    Friend Sub New()
    End Sub

    Public Property Url As String
End Class

Public NotInheritable Class CefResponse
    Public Property Status As Integer
    Public Property StatusText As String
    Public Property MimeType As String
End Class

Public NotInheritable Class CefCallback
    Private ReadOnly _continued As New ManualResetEventSlim()

    Public Sub [Continue]()
        _continued.Set()
    End Sub

    Friend Sub Wait()
        _continued.Wait()
    End Sub
End Class

Public NotInheritable Class CefV8Context
End Class

Public NotInheritable Class CefKeyEvent
End Class

Public NotInheritable Class CefAuthCallback
End Class

Public NotInheritable Class CefContextMenuParams
    Friend Sub New(x As Integer, y As Integer)
        Me.X = x
        Me.Y = y
    End Sub

    ''' <summary>The click's position in the browser's window.</summary>
    Public ReadOnly Property X As Integer
    Public ReadOnly Property Y As Integer
End Class

Public NotInheritable Class CefMenuModel
    Public Sub Clear()
        ' The stand-in shows no menu of its own, so there is nothing to clear.
    End Sub
End Class

Public Enum CefErrorCode
    Failed = -2
    Aborted = -3
    FileNotFound = -6
    ConnectionRefused = -102
    NameNotResolved = -105
    UnknownUrlScheme = -302
End Enum

Public MustInherit Class CefClient
    Protected Friend Overridable Function GetLifeSpanHandler() As CefLifeSpanHandler
        Return Nothing
    End Function

    Protected Friend Overridable Function GetContextMenuHandler() As CefContextMenuHandler
        Return Nothing
    End Function

    Protected Friend Overridable Function GetLoadHandler() As CefLoadHandler
        Return Nothing
    End Function

    Protected Friend Overridable Function GetDisplayHandler() As CefDisplayHandler
        Return Nothing
    End Function

    Protected Friend Overridable Function GetKeyboardHandler() As CefKeyboardHandler
        Return Nothing
    End Function

    Protected Friend Overridable Function GetRequestHandler() As CefRequestHandler
        Return Nothing
    End Function
End Class

Public MustInherit Class CefLifeSpanHandler
    Protected Friend Overridable Sub OnAfterCreated(browser As CefBrowser)
    End Sub
End Class

Public MustInherit Class CefContextMenuHandler
    Protected Friend Overridable Sub OnBeforeContextMenu(browser As CefBrowser, frame As CefFrame, state As CefContextMenuParams, model As CefMenuModel)
    End Sub
End Class

Public MustInherit Class CefLoadHandler
    Protected Friend Overridable Sub OnLoadStart(browser As CefBrowser, frame As CefFrame)
    End Sub

    Protected Friend Overridable Sub OnLoadEnd(browser As CefBrowser, frame As CefFrame, httpStatusCode As Integer)
    End Sub

    Protected Friend Overridable Sub OnLoadError(browser As CefBrowser, frame As CefFrame, errorCode As CefErrorCode, errorText As String, failedUrl As String)
    End Sub
End Class

''' <summary>The stand-in calls OnAddressChange and OnConsoleMessage; it has no title, status, tooltip or history.</summary>
Public MustInherit Class CefDisplayHandler
    Protected Friend Overridable Sub OnAddressChange(browser As CefBrowser, frame As CefFrame, url As String)
    End Sub

    Protected Friend Overridable Function OnConsoleMessage(browser As CefBrowser, message As String, source As String, line As Integer) As Boolean
        Return False
    End Function

    Protected Friend Overridable Sub OnLoadingStateChange(browser As CefBrowser, isLoading As Boolean, canGoBack As Boolean, canGoForward As Boolean)
    End Sub

    Protected Friend Overridable Sub OnStatusMessage(browser As CefBrowser, value As String)
    End Sub

    Protected Friend Overridable Sub OnTitleChange(browser As CefBrowser, title As String)
    End Sub

    Protected Friend Overridable Function OnTooltip(browser As CefBrowser, text As String) As Boolean
        Return False
    End Function
End Class

''' <summary>
''' A key pressed on the window given to SetAsChild goes to OnPreKeyEvent, then to OnKeyEvent unless
''' OnPreKeyEvent returned True; the stand-in has no OS event to hand on.
''' </summary>
Public MustInherit Class CefKeyboardHandler
    Protected Friend Overridable Function OnPreKeyEvent(browser As CefBrowser, keyEvent As CefKeyEvent, os_event As IntPtr, ByRef isKeyboardShortcut As Boolean) As Boolean
        Return False
    End Function

    Protected Friend Overridable Function OnKeyEvent(browser As CefBrowser, keyEvent As CefKeyEvent, osEvent As IntPtr) As Boolean
        Return False
    End Function
End Class

Public MustInherit Class CefRequestHandler
    ''' <summary>True cancels the request.</summary>
    Protected Friend Overridable Function OnBeforeResourceLoad(browser As CefBrowser, frame As CefFrame, request As CefRequest) As Boolean
        Return False
    End Function

    ''' <summary>Nothing lets the engine load the request itself.</summary>
    Protected Friend Overridable Function GetResourceHandler(browser As CefBrowser, frame As CefFrame, request As CefRequest) As CefResourceHandler
        Return Nothing
    End Function

    ''' <summary>The stand-in serves no authentication and never calls this.</summary>
    Protected Friend Overridable Function GetAuthCredentials(browser As CefBrowser, frame As CefFrame, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As CefAuthCallback) As Boolean
        Return False
    End Function
End Class

Public MustInherit Class CefSchemeHandlerFactory
    Protected Friend MustOverride Function Create(browser As CefBrowser, frame As CefFrame, schemeName As String, request As CefRequest) As CefResourceHandler
End Class

''' <summary>
''' Serves one request: ProcessRequest calls callback.Continue once the headers can be had,
''' GetResponseHeaders fills the response, and ReadResponse writes the body in pieces, returning
''' False once it has no more.
''' </summary>
Public MustInherit Class CefResourceHandler
    Protected Friend MustOverride Function ProcessRequest(request As CefRequest, callback As CefCallback) As Boolean
    Protected Friend MustOverride Sub GetResponseHeaders(response As CefResponse, ByRef responseLength As Long, ByRef redirectUrl As String)
    Protected Friend MustOverride Function ReadResponse(response As Stream, bytesToRead As Integer, ByRef bytesRead As Integer, callback As CefCallback) As Boolean
End Class
