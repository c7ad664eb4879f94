''' <summary>
''' Carries one control signal to ConsoleEvent subscribers; setting Cancel to True makes the native
''' handler return 1.
''' </summary>
Public Class ControlEventArgs
	Dim m_Key As ConsoleEventKey
	Dim m_Cancel As Boolean

	Public Sub New(ByVal key As ConsoleEventKey)
		m_Key = key
		m_Cancel = False
	End Sub

	Public ReadOnly Property Key() As ConsoleEventKey
		Get
			Return m_Key
		End Get
	End Property

	Public Property Cancel() As Boolean
		Get
			Return m_Cancel
		End Get
		Set(ByVal value As Boolean)
			m_Cancel = value
		End Set
	End Property
End Class
