''' <summary>
''' When a SmartComboBox is placed on a form, sets its starting values: owner-drawn variable rows,
''' 16 drop-down items, no separators, empty text and a width of 180.
''' </summary>
Public Class SmartComboBoxDesigner
    Inherits System.Windows.Forms.Design.ControlDesigner
    Public Overrides Sub OnSetComponentDefaults()
        With CType(Component, SmartComboBox)
            .ColumnSeparators = False
            .DrawMode = DrawMode.OwnerDrawVariable
            .ItemHeight = 15
            .ListRowHeight = 19
            .MaxDropDownItems = 16
            .SpecialFill = Enums.FillWith.Normal
            .Text = ""
            .Width = 180
        End With
    End Sub
End Class
