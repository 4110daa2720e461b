''' <summary>
''' Designer for the Chart control.
''' </summary>
Public Class ChartDesigner
    Inherits System.Windows.Forms.Design.ControlDesigner
End Class
