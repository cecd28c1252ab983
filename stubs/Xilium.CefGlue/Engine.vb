' Stand-in for Xilium.CefGlue, the .NET binding of the Chromium Embedded Framework (CEF): neither
' the binding nor the native engine can be had here. This file is the stand-in's own engine: one
' thread on which every handler is called back, as CEF calls back on threads of its own, and the
' request path that loads a document and its images. It keeps no layout, draws nothing and runs no
' script; a page's console messages are typed on standard input as "<page URL> <message>".
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Text.RegularExpressions

Friend Module Engine
    Private ReadOnly _work As New BlockingCollection(Of Action)
    Private _thread As Thread
    Private _reader As Thread
    ''' <summary>The environment variable set by the process whose stand-in reads the typed lines.</summary>
    Private Const ReaderMark As String = "CEF_STAND_IN_READS_INPUT"
    ''' <summary>Every browser made so far; touched only on the engine thread.</summary>
    Friend ReadOnly Browsers As New List(Of CefBrowser)

    ''' <summary>The outcome of one request: a document or image, or the error that stopped it.</summary>
    Private Class Resource
        Public Status As Integer
        Public MimeType As String = ""
        Public Data As Byte() = {}
        Public ErrorCode As CefErrorCode
        Public ErrorText As String
    End Class

    ''' <summary>Queues work for the engine thread, which starts with the first piece and ends at Shutdown.</summary>
    Friend Sub Post(work As Action)
        SyncLock _work
            If _work.IsAddingCompleted Then Return
            If _thread Is Nothing Then
                _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "CEF stand-in"}
                _thread.Start()
            End If
            _work.Add(work)
        End SyncLock
    End Sub

    Friend Sub [Stop]()
        SyncLock _work
            _work.CompleteAdding()
        End SyncLock
    End Sub

    Private Sub Run()
        For Each work As Action In _work.GetConsumingEnumerable()
            Try
                work()
            Catch ex As Exception
                ' A failing handler ends its own callback, not the engine.
                Console.Error.WriteLine("engine: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Reads "&lt;page URL&gt; &lt;message&gt;" lines from standard input, each one a console message of
    ''' the pages that show that URL, until the input ends. Only the first process of a family reads
    ''' them: it marks its environment, which the processes that it starts inherit.
    ''' </summary>
    Friend Sub StartConsoleReader()
        If _reader IsNot Nothing OrElse Environment.GetEnvironmentVariable(ReaderMark) IsNot Nothing Then Return
        Environment.SetEnvironmentVariable(ReaderMark, "1")
        Dim input As TextReader = Console.In
        _reader = New Thread(Sub()
                                 Dim line As String = input.ReadLine()
                                 Do While line IsNot Nothing
                                     Dim space As Integer = line.IndexOf(" "c)
                                     If space > 0 Then
                                         Dim url As String = line.Substring(0, space)
                                         Dim message As String = line.Substring(space + 1)
                                         Post(Sub() ConsoleMessage(url, message))
                                     End If
                                     line = input.ReadLine()
                                 Loop
                             End Sub) With {.IsBackground = True, .Name = "CEF stand-in console"}
        _reader.Start()
    End Sub

    Private Sub ConsoleMessage(url As String, message As String)
        For Each browser As CefBrowser In Browsers
            Dim display As CefDisplayHandler = browser.Client.GetDisplayHandler()
            If browser.GetMainFrame().Url = url AndAlso display IsNot Nothing Then display.OnConsoleMessage(browser, message, url, 0)
        Next
    End Sub

    Friend Sub ContextMenu(browser As CefBrowser, x As Integer, y As Integer)
        Dim menu As CefContextMenuHandler = browser.Client.GetContextMenuHandler()
        If menu IsNot Nothing Then menu.OnBeforeContextMenu(browser, browser.GetMainFrame(), New CefContextMenuParams(x, y), New CefMenuModel())
    End Sub

    Friend Sub Key(browser As CefBrowser)
        Dim keyboard As CefKeyboardHandler = browser.Client.GetKeyboardHandler()
        If keyboard Is Nothing Then Return
        Dim keyEvent As New CefKeyEvent()
        Dim isKeyboardShortcut As Boolean
        If Not keyboard.OnPreKeyEvent(browser, keyEvent, IntPtr.Zero, isKeyboardShortcut) Then keyboard.OnKeyEvent(browser, keyEvent, IntPtr.Zero)
    End Sub

    ''' <summary>Loads url into frame and then the images of the document, calling the handlers as CEF does.</summary>
    Friend Sub Load(frame As CefFrame, url As String)
        Dim browser As CefBrowser = frame.Browser
        Dim request As New CefRequest With {.Url = url}
        Dim render As CefRenderProcessHandler = If(CefRuntime.App Is Nothing, Nothing, CefRuntime.App.GetRenderProcessHandler())
        If render IsNot Nothing Then
            If render.OnBeforeNavigation(browser, frame, request, CefNavigationType.Other, False) Then Return
            If frame.Context IsNot Nothing Then render.OnContextReleased(browser, frame, frame.Context)
        End If
        frame.Context = Nothing

        Dim loader As CefLoadHandler = browser.Client.GetLoadHandler()
        If loader IsNot Nothing Then loader.OnLoadStart(browser, frame)
        Dim document As Resource = Fetch(browser, frame, request)
        If document.ErrorText IsNot Nothing Then
            Console.WriteLine("error " & url & " " & document.ErrorCode.ToString() & " " & document.ErrorText)
            If loader IsNot Nothing Then loader.OnLoadError(browser, frame, document.ErrorCode, document.ErrorText, url)
            Return
        End If

        frame.Url = url
        Dim display As CefDisplayHandler = browser.Client.GetDisplayHandler()
        If display IsNot Nothing Then display.OnAddressChange(browser, frame, url)
        frame.Context = New CefV8Context()
        If render IsNot Nothing Then render.OnContextCreated(browser, frame, frame.Context)
        If document.MimeType.StartsWith("text/html") Then
            Dim html As String = Text.Encoding.UTF8.GetString(document.Data)
            For Each img As Match In Regex.Matches(html, "<img\b[^>]*?\bsrc\s*=\s*[""']?([^""'\s>]+)", RegexOptions.IgnoreCase)
                Fetch(browser, frame, New CefRequest With {.Url = Resolve(url, WebUtility.HtmlDecode(img.Groups(1).Value))})
            Next
        End If
        Console.WriteLine("load " & url & " " & document.Status)
        If loader IsNot Nothing Then loader.OnLoadEnd(browser, frame, document.Status)
    End Sub

    Private Function Resolve(pageUrl As String, src As String) As String
        If Regex.IsMatch(src, "^[a-zA-Z][a-zA-Z0-9+.-]*:") Then Return src
        Return New Uri(New Uri(pageUrl), src).AbsoluteUri
    End Function

    Private Function Failure(code As CefErrorCode, text As String) As Resource
        Return New Resource With {.ErrorCode = code, .ErrorText = text}
    End Function

    ''' <summary>
    ''' One request: from the scheme handler factory of its scheme, else from the client's request
    ''' handler, else from the network or the disk.
    ''' </summary>
    Private Function Fetch(browser As CefBrowser, frame As CefFrame, request As CefRequest) As Resource
        Dim handler As CefResourceHandler = Nothing
        Dim scheme As String = request.Url.Split(":"c)(0).ToLower()
        Dim factory As CefSchemeHandlerFactory = CefRuntime.FindSchemeHandlerFactory(request.Url)
        If factory IsNot Nothing Then
            handler = factory.Create(browser, frame, scheme, request)
        Else
            Dim requests As CefRequestHandler = browser.Client.GetRequestHandler()
            If requests IsNot Nothing Then
                If requests.OnBeforeResourceLoad(browser, frame, request) Then Return Failure(CefErrorCode.Aborted, "The request was cancelled.")
                handler = requests.GetResourceHandler(browser, frame, request)
            End If
        End If
        If handler IsNot Nothing Then Return Read(handler, request)
        If scheme = "file" Then
            Dim path As String = Uri.UnescapeDataString(request.Url.Substring("file://".Length))
            If Not File.Exists(path) Then Return Failure(CefErrorCode.FileNotFound, "The file was not found.")
            Return New Resource With {.Status = 200, .MimeType = Web.MimeMapping.GetMimeMapping(path), .Data = File.ReadAllBytes(path)}
        End If
        If scheme <> "http" AndAlso scheme <> "https" Then Return Failure(CefErrorCode.UnknownUrlScheme, "The URL scheme is unknown.")
        Return Download(request.Url)
    End Function

    Private Function Download(url As String) As Resource
        Dim response As HttpWebResponse
        Try
            response = WebRequest.Create(url).GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            response = ex.Response
        Catch ex As WebException
            Select Case ex.Status
                Case WebExceptionStatus.NameResolutionFailure : Return Failure(CefErrorCode.NameNotResolved, ex.Message)
                Case WebExceptionStatus.ConnectFailure : Return Failure(CefErrorCode.ConnectionRefused, ex.Message)
                Case Else : Return Failure(CefErrorCode.Failed, ex.Message)
            End Select
        End Try
        Using response
            Dim data As New MemoryStream()
            response.GetResponseStream().CopyTo(data)
            Return New Resource With {.Status = response.StatusCode, .MimeType = response.ContentType, .Data = data.ToArray()}
        End Using
    End Function

    ''' <summary>Reads a resource handler as CEF does: ProcessRequest, GetResponseHeaders, then ReadResponse until it ends.</summary>
    Private Function Read(handler As CefResourceHandler, request As CefRequest) As Resource
        Dim callback As New CefCallback()
        If Not handler.ProcessRequest(request, callback) Then Return Failure(CefErrorCode.Aborted, "The resource handler cancelled the request.")
        callback.Wait()
        Dim response As New CefResponse()
        Dim length As Long = -1
        Dim redirectUrl As String = Nothing
        handler.GetResponseHeaders(response, length, redirectUrl)
        Using data As New MemoryStream()
            Dim bytesRead As Integer
            Do
                bytesRead = 0
            Loop While handler.ReadResponse(data, 65536, bytesRead, callback) AndAlso bytesRead > 0
            Return New Resource With {.Status = response.Status, .MimeType = If(response.MimeType, ""), .Data = data.ToArray()}
        End Using
    End Function
End Module
