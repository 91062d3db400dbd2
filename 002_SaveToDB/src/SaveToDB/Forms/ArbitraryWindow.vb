' Wraps a raw window handle so it can be passed wherever WinForms expects an IWin32Window.
Namespace SaveToDB.Forms
	Public Class ArbitraryWindow
		Implements IWin32Window
		Sub New(ByVal handle As IntPtr)
			MyBase.New()
			_Handle = handle
		End Sub
		Private _Handle As IntPtr
		Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
			Get
				Return _Handle
			End Get
		End Property
	End Class
End Namespace
