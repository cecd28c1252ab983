''' <summary>
''' Watches the messages of a window that another part owns: SubClass = True attaches to the handle
''' given to New and False releases it. Each message raises CallBackProc and is passed on unless the
''' handler cancels it.
''' </summary>
Public Class Subclass
	Inherits NativeWindow

	Public Event CallBackProc(ByRef m As Message, ByRef cancel As Boolean)

	Private _windowHandle As IntPtr

	Public Sub New(ByVal windowHandle As IntPtr)
		_windowHandle = windowHandle
	End Sub

	Public Property SubClass As Boolean
		Get
			Return Handle <> IntPtr.Zero
		End Get
		Set(ByVal value As Boolean)
			If value Then
				AssignHandle(_windowHandle)
			Else
				ReleaseHandle()
			End If
		End Set
	End Property

	Protected Overrides Sub WndProc(ByRef m As Message)
		Dim cancel As Boolean = False
		RaiseEvent CallBackProc(m, cancel)
		If Not cancel Then
			MyBase.WndProc(m)
		End If
	End Sub
End Class
