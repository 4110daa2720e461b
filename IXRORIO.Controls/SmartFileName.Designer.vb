Partial Class SmartFileName
	Inherits System.Windows.Forms.ComboBox

	Public Sub New()
		MyBase.New()
		InitializeComponent()
		'Add any initialization after the InitializeComponent() call
	End Sub

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing AndAlso Not components Is Nothing Then
			components.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub

	Private components As System.ComponentModel.Container = Nothing

	<Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		components = New System.ComponentModel.Container()
	End Sub

End Class
