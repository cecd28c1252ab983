Imports Xilium.CefGlue


Public Class PlumBrowserProcessHandler
	Inherits CefBrowserProcessHandler


End Class

Public Class PlumContextMenuHandler
	Inherits CefContextMenuHandler

	Private _userControl As PlumBrowser
	Private _IContextMenuHandler As IContextMenuHandler

	Public Sub New(ByVal ctl As PlumBrowser)
		_userControl = ctl

		_IContextMenuHandler = _userControl
	End Sub

	Protected Overrides Sub OnBeforeContextMenu(ByVal browser As CefBrowser, ByVal frame As CefFrame, ByVal state As CefContextMenuParams, ByVal model As CefMenuModel)
		Dim cancelDefaultMenu As Boolean = False
		_IContextMenuHandler.OnBeforeContextMenu(state, cancelDefaultMenu)
		If cancelDefaultMenu Then
			model.Clear()
		End If

		MyBase.OnBeforeContextMenu(browser, frame, state, model)
	End Sub

End Class
