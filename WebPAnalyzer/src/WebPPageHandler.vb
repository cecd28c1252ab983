Imports Electrichromium
Imports Xilium.CefGlue

''' <summary>
''' The host of BrowserWebP, the page being analysed: each PNG or JPEG image that the page asks for
''' is converted to WebP with cwebp, recorded in gAssetManager and served to the page as WebP.
''' </summary>
Public Class WebPPageHandler
    Implements IElectriChromium

    Public Sub BrowserMouseDown() Implements IElectriChromium.BrowserMouseDown
        ' A mouse-down on the page hides any open context menu.
        modTestAppGlobals.getMainForm.ContextMenuStrip1.Hide()
    End Sub

    Public Sub consoleMessage(msg As String) Implements IElectriChromium.consoleMessage
    End Sub

    Public Function GetAuthCredentials(browser As CefBrowser, frame As CefFrame, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As CefAuthCallback) As Boolean Implements IElectriChromium.GetAuthCredentials
        Return False
    End Function

    ''' <summary>
    ''' Runs on the engine's thread. Anything but a PNG or JPEG image, or an image that cannot be
    ''' had or converted, gets Nothing, and the engine then loads it itself.
    ''' </summary>
    Public Function GetResourceHandler(browser As CefBrowser, frame As CefFrame, request As CefRequest) As CefResourceHandler Implements IElectriChromium.GetResourceHandler
        Try
            Dim extension As String = System.IO.Path.GetExtension(New Uri(request.Url).AbsolutePath).ToLower()
            If extension = ".jpeg" Then extension = ".jpg"
            If extension <> ".png" AndAlso extension <> ".jpg" Then
                Return Nothing
            End If

            ' A GUID with the "N" format is 32 hex digits without hyphens; it names both the
            ' original and its .webp in the scratch directory.
            Dim baseName As String = System.IO.Path.Combine(getScratchDirectory(), Guid.NewGuid().ToString("N"))
            Dim asset As New AssetInfo
            asset.originalURL = request.Url
            asset.originalTempName = baseName & extension
            asset.webPFileName = baseName & ".webp"

            Using client As New System.Net.WebClient
                ' The image is fetched again with WebClient, outside the engine, into the
                ' original's temporary file.
                client.DownloadFile(request.Url, asset.originalTempName)
            End Using

            ' Trim drops the trailing space that an empty cmdline leaves: quality 80, method 4 and
            ' no cmdline give "-q 80 -m 4".
            Dim switches As String = ("-q " & My.Settings.quality & " -m " & My.Settings.method & " " & My.Settings.cmdline).Trim()
            ' The file paths are quoted, so paths with spaces still reach cwebp as single
            ' arguments.
            Dim psi As New ProcessStartInfo("cwebp", switches & " """ & asset.originalTempName & """ -o """ & asset.webPFileName & """")
            psi.UseShellExecute = False
            psi.RedirectStandardError = True
            Using cwebp As Process = Process.Start(psi)
                ' Reading the error output to the end before WaitForExit stops cwebp from blocking
                ' on a full pipe.
                cwebp.StandardError.ReadToEnd()
                cwebp.WaitForExit()
            End Using
            ' The only sign of a failed conversion is a missing output file; Nothing then lets the
            ' engine load the original image.
            If Not System.IO.File.Exists(asset.webPFileName) Then
                Return Nothing
            End If

            Dim webP As Byte() = System.IO.File.ReadAllBytes(asset.webPFileName)
            asset.originalFileSize = CInt(New System.IO.FileInfo(asset.originalTempName).Length)
            asset.webPFileSize = webP.Length
            ' Negative when the WebP is larger; getAllAssets puts those last.
            asset.savings = asset.originalFileSize - asset.webPFileSize
            gAssetManager.addAsset(asset)

            gRecentSwitches = switches
            ' Records when the latest conversion finished.
            lastConversion = Environment.TickCount
            Return New AppSchemeHandler(webP, "image/webp")
        Catch ex As Exception
            Debug.Print(ex.Message)
            Return Nothing
        End Try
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
    End Sub

    Public Sub OnLoadError(browser As CefBrowser, frame As CefFrame, errorCode As CefErrorCode, errorText As String, failedUrl As String) Implements IElectriChromium.OnLoadError
        ' A load error still ends the load in frmMain, passing True.
        modTestAppGlobals.getMainForm.doLoadComplete(True)
    End Sub

    ''' <summary>A new page starts a new set of assets; frmMain's timer reports them once conversions stop.</summary>
    Public Sub OnLoadStart(browser As CefBrowser, frame As CefFrame) Implements IElectriChromium.OnLoadStart
        ' Clearing at each load start means the set holds only images converted since the last one
        ' began.
        gAssetManager.clearAssets()
        modTestAppGlobals.getMainForm.Timer1.Enabled = True
    End Sub

    Public Sub RegisterCustomSchemes() Implements IElectriChromium.RegisterCustomSchemes
    End Sub

    Public Sub ShowContextMenu(x As Integer, y As Integer) Implements IElectriChromium.ShowContextMenu
        ' x and y arrive in screen coordinates, which is what ContextMenuStrip.Show(Point)
        ' expects.
        modTestAppGlobals.getMainForm.ContextMenuStrip1.Show(New Point(x, y))
    End Sub

    Public Sub V8ContextCreated() Implements IElectriChromium.V8ContextCreated
    End Sub
End Class
