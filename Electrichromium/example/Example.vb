Imports Electrichromium
Imports Xilium.CefGlue

''' <summary>
''' The library's example: one PlumBrowser on a form. It shows the URL given on the command line,
''' prints the host's events, saves the control's picture as a PNG (the second argument, else
''' capture.png) once the page has loaded, and closes.
''' </summary>
Public Class Example
	Inherits Form

	''' <summary>
	''' Filling the form gives the page its whole client area, and WithEvents is what lets the
	''' Handles clause below hook the control's getIElectriChromiumHandler event.
	''' </summary>
	Private WithEvents _browser As New PlumBrowser With {.Dock = DockStyle.Fill}
	''' <summary>
	''' Set once in New and read by SaveCaptureAndClose as the PNG's file path.
	''' </summary>
	Private _capturePath As String

	Public Shared Sub Main(ByVal args As String())
		Application.Run(New Example(args(0), If(args.Length > 1, args(1), "capture.png")))
	End Sub

	Public Sub New(ByVal url As String, ByVal capturePath As String)
		_capturePath = capturePath
		Text = url
		Controls.Add(_browser)
		' Navigate is called in the constructor, before Application.Run has shown the form.
		_browser.Navigate(url)
	End Sub

	''' <summary>
	''' Example is a Form and not an IElectriChromium, so the control does not take its parent as
	''' host and raises this event instead; the ByRef argument carries the chosen host back.
	''' </summary>
	Private Sub _browser_getIElectriChromiumHandler(ByRef handler As IElectriChromium) Handles _browser.getIElectriChromiumHandler
		' The host keeps this form so that its load events can save the picture or close the form.
		handler = New ExampleHost(Me)
	End Sub

	''' <summary>
	''' Reached from ExampleHost.OnLoadEnd on the UI thread. Using disposes the bitmap once it is
	''' saved, and Close ends Application.Run, so the program exits after the first saved capture.
	''' </summary>
	Friend Sub SaveCaptureAndClose()
		Using capture As Bitmap = _browser.getScreenCapture()
			capture.Save(_capturePath, Imaging.ImageFormat.Png)
		End Using
		Console.WriteLine("saved " & _capturePath)
		Close()
	End Sub
End Class

''' <summary>The example's host: prints what the browser reports.</summary>
Public Class ExampleHost
	Implements IElectriChromium

	Private _form As Example

	Public Sub New(ByVal form As Example)
		_form = form
	End Sub

	''' <summary>
	''' Runs for whichever frame reports a load end. The first call saves and closes the form, so
	''' later ones find it closing.
	''' </summary>
	Public Sub OnLoadEnd(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal httpStatusCode As Integer) Implements IElectriChromium.OnLoadEnd
		Console.WriteLine("load end " & frame.Url & " " & httpStatusCode)
		_form.SaveCaptureAndClose()
	End Sub

	Public Sub OnAddressChange(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal url As String) Implements IElectriChromium.OnAddressChange
		Console.WriteLine("address " & url)
	End Sub

	Public Sub consoleMessage(ByVal msg As String) Implements IElectriChromium.consoleMessage
		Console.WriteLine("console " & msg)
	End Sub

	Public Function GetSettings() As CefBrowserSettings Implements IElectriChromium.GetSettings
		Return New CefBrowserSettings()
	End Function

	''' <summary>
	''' Nothing lets the engine load every request itself.
	''' </summary>
	Public Function GetResourceHandler(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest) As CefResourceHandler Implements IElectriChromium.GetResourceHandler
		Return Nothing
	End Function

	Public Function GetAuthCredentials(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal isProxy As Boolean, ByVal host As String, ByVal port As Integer, ByVal realm As String, ByVal scheme As String, ByVal callback As CefAuthCallback) As Boolean Implements IElectriChromium.GetAuthCredentials
		Return False
	End Function

	''' <summary>
	''' handleLoad and cancelLoad are left untouched.
	''' </summary>
	Public Function OnBeforeResourceLoad(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal request As CefRequest, ByRef handleLoad As Boolean, ByRef cancelLoad As Boolean) As Boolean Implements IElectriChromium.OnBeforeResourceLoad
		Return False
	End Function

	Public Sub OnLoadStart(ByVal browser As CefBrowser, ByVal frame As CefFrame) Implements IElectriChromium.OnLoadStart
	End Sub

	Public Sub OnLoadError(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal errorCode As CefErrorCode, ByVal errorText As String, ByVal failedUrl As String) Implements IElectriChromium.OnLoadError
		Console.WriteLine("load error " & failedUrl & " " & errorText)
		' A failed load closes the form without a capture, so no PNG is written.
		_form.Close()
	End Sub

	''' <summary>
	''' The events below have no use in the example and are left empty.
	''' </summary>
	Public Sub BrowserMouseDown() Implements IElectriChromium.BrowserMouseDown
	End Sub

	Public Sub OnKeyEvent(ByVal browser As CefBrowser, ByVal keyEvent As CefKeyEvent, ByVal osEvent As IntPtr) Implements IElectriChromium.OnKeyEvent
	End Sub

	Public Sub RegisterCustomSchemes() Implements IElectriChromium.RegisterCustomSchemes
	End Sub

	Public Sub ShowContextMenu(ByVal x As Integer, ByVal y As Integer) Implements IElectriChromium.ShowContextMenu
	End Sub

	Public Sub V8ContextCreated() Implements IElectriChromium.V8ContextCreated
	End Sub
End Class
