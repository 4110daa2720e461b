Partial Class SmartList
  Inherits System.Windows.Forms.ListView

  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing AndAlso (components IsNot Nothing) Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  Private components As System.ComponentModel.Container = Nothing

  <DebuggerStepThrough()>
  Private Sub InitializeComponent()
    components = New System.ComponentModel.Container()
  End Sub

End Class
