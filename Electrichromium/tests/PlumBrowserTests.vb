Imports Electrichromium
Imports Xilium.CefGlue

''' <summary>
''' Each test builds its own form on TestHost's single UI thread and then waits on the
''' RecordingHost's Heard queue; the tests run one at a time.
''' </summary>
Public Class PlumBrowserTests

    Private Shared ReadOnly Hello As String = Server.Root & "hello.html"

    Shared Sub New()
        ' The key is the URL's AbsolutePath, which PageServer looks up; the shared constructor
        ' runs before any test reads Hello.
        Server.Pages("/hello.html") = Text.Encoding.UTF8.GetBytes("<html><body>hello</body></html>")
    End Sub

    ''' <summary>
    ''' A shown form that holds a PlumBrowser on parent (else on the form itself), navigated to url
    ''' before its handle exists, as a program does; host comes through getIElectriChromiumHandler.
    ''' </summary>
    Private Shared Function Show(host As IElectriChromium, Optional url As String = "", Optional parent As Control = Nothing) As PlumBrowser
        ' The whole body runs through Invoke on the UI thread, because controls have to be made
        ' and shown on the thread that runs the message loop.
        Return OnUi(Function()
                        Dim form As New Form()
                        Dim browser As New PlumBrowser()
                        ' A Nothing host leaves the ByRef handler Nothing, and the control then
                        ' hosts itself.
                        AddHandler browser.getIElectriChromiumHandler, Sub(ByRef handler As IElectriChromium) handler = host
                        ' The default "" serves tests that only need the control and not a page.
                        browser.Navigate(url)
                        If parent Is Nothing Then
                            form.Controls.Add(browser)
                        Else
                            ' Putting the browser inside parent makes parent its Parent; when
                            ' parent is an IElectriChromium, it becomes the host ahead of the one
                            ' handed over.
                            form.Controls.Add(parent)
                            parent.Controls.Add(browser)
                        End If
                        form.Show()
                        Return browser
                    End Function)
    End Function

    <Fact>
    Public Sub APageLoadsAndTheHostHearsItOnTheUiThread()
        Dim host As New RecordingHost()
        Show(host, Hello)

        ' The exact text carries no " (off the UI thread)" suffix, so a match also proves the
        ' event came on the UI thread.
        Assert.True(host.HasHeard("load end 200"))
        ' V8 entries are left out because their place among the load events is not fixed; the
        ' remaining order must be start, address, end.
        Assert.Equal({"load start", "address " & Hello, "load end 200"}, host.Heard.Where(Function(h) Not h.StartsWith("V8")).ToArray())
        Assert.Single(host.Heard.Where(Function(h) h.StartsWith("V8 context created")))
    End Sub

    <Fact>
    Public Sub AConsoleMessageOfThePageReachesTheHost()
        Dim host As New RecordingHost()
        Show(host, Hello)
        Assert.True(host.HasHeard("load end 200"))

        ' The line goes onto the engine's redirected standard input, as a console.log of the Hello
        ' page; the host hears only the message part.
        Type(Hello & " showpage~about now")

        Assert.True(host.HasHeard("console showpage~about now"))
    End Sub

    <Fact>
    Public Sub TheHostsResourceHandlerServesTheRequest()
        Dim host As New RecordingHost With {.Served = "<html><body>served</body></html>"}
        ' A .invalid host never resolves, so the only possible source of a 200 load end is the
        ' host's ServedPage.
        Show(host, "http://pages.invalid/served.html")

        Assert.True(host.HasHeard("load end 200"))
        Assert.Contains("address http://pages.invalid/served.html", host.Heard)
    End Sub

    <Fact>
    Public Sub ARightClickReachesTheHostsContextMenuAtScreenCoordinates()
        Dim host As New RecordingHost()
        Dim browser As PlumBrowser = Show(host)

        ' Client point 10,20 goes in, and the screen point that the host must receive comes back.
        Dim expected As Point = RightClick(browser, 10, 20)

        Assert.True(host.HasHeard("context menu " & expected.X & "," & expected.Y))
    End Sub

    <Fact>
    Public Sub AKeyPressedOnTheBrowserReachesTheHostOnTheUiThread()
        Dim host As New RecordingHost()
        Dim browser As PlumBrowser = Show(host)

        ' OnKeyDown is raised through reflection, as the control itself would raise it.
        PressKey(browser, Keys.A)

        Assert.True(host.HasHeard("key"))
    End Sub

    <Fact>
    Public Sub TheBrowserIsRegisteredUnderItsIdentifierUntilItsHandleIsDestroyed()
        Dim host As New RecordingHost()
        Dim browser As PlumBrowser = Show(host, Hello)
        Assert.True(host.HasHeard("load end 200"))
        ' Browser is set before "load end" is heard, so it is already there once HasHeard returns.
        Dim identifier As Integer = host.Browser.Identifier
        Assert.Same(browser, gActiveControls(identifier))

        ' Closing the form destroys the control's handle. The entry can go after Close returns, so
        ' the test polls for it.
        OnUi(Sub() browser.FindForm().Close())

        Assert.True(WaitFor(Function() Not gActiveControls.ContainsKey(identifier)))
    End Sub

    <Fact>
    Public Sub TheDispatchersPassOverSubframesAndUnknownBrowsers()
        Dim host As New RecordingHost()
        Show(host, Hello)
        Assert.True(host.HasHeard("load end 200"))
        Dim known As CefBrowser = host.Browser
        ' A browser that no control has registered.
        Dim stranger As New CefBrowser(Nothing)
        Dim contextsHeard As Func(Of Integer) = Function() host.Heard.Where(Function(h) h.StartsWith("V8 context created")).Count()
        Assert.Equal(1, contextsHeard())

        ' Neither a non-main frame of a known browser nor the main frame of a stranger raises
        ' V8ContextCreated, so the count stays at 1.
        dispatchV8ContextCreated(known, New CefFrame(known, False), Nothing)
        dispatchV8ContextCreated(stranger, stranger.GetMainFrame(), Nothing)
        dispatchV8ContextReleased(stranger, stranger.GetMainFrame(), Nothing)
        Assert.False(dispatchBeforeNavigation(stranger, stranger.GetMainFrame(), Nothing, CefNavigationType.Other, False))
        Assert.Equal(1, contextsHeard())

        ' Only the known browser's main frame reaches the host, which makes 2.
        dispatchV8ContextCreated(known, known.GetMainFrame(), Nothing)
        Assert.Equal(2, contextsHeard())
    End Sub

    <Fact>
    Public Sub AControlThatIsItsOwnHostKeepsTheSameOriginPolicyAndFileUrlsTheirOwn()
        ' A Nothing host leaves the control as its own host, so these are its own GetSettings
        ' defaults.
        Dim created As CefBrowserSettings = Show(Nothing)._IElectriChromiumHost.GetSettings()

        Assert.Equal(CefState.Enabled, created.WebSecurity)
        Assert.Equal(CefState.Disabled, created.UniversalAccessFromFileUrls)
        Assert.Equal(CefState.Disabled, created.FileAccessFromFileUrls)
    End Sub

    <Fact>
    Public Sub TheHostIsTheParentElseTheOneHandedOverElseTheControlItself()
        Dim parentHost As New RecordingHost()
        Dim handed As New RecordingHost()

        ' RecordingHost is a Panel, so it can be the parent as well, and it wins over the host
        ' handed over.
        Assert.Same(parentHost, Show(handed, parent:=parentHost)._IElectriChromiumHost)
        Assert.Same(handed, Show(handed)._IElectriChromiumHost)
        Dim alone As PlumBrowser = Show(Nothing)
        Assert.Same(alone, alone._IElectriChromiumHost)
    End Sub
End Class
