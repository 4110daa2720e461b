''' <summary>
''' When a SmartBox is placed on a form, sets its starting values, with the string input type chosen
''' before the others, a transparent back colour and validation turned on.
''' </summary>
Public Class SmartBoxDesigner
    Inherits System.Windows.Forms.Design.ControlDesigner
    Public Overrides Sub OnSetComponentDefaults()
        With CType(Component, SmartBox)
            .BoxType = Enums.SmartBoxInputType.StringBox   'Must Set This First

            .CharacterCasing = Enums.SmartBoxCharacterCasing.Normal

            .BackColor = Color.FromKnownColor(KnownColor.Transparent)
            .NormalColor = Color.FromKnownColor(KnownColor.Window)
            .CausesValidation = True
        End With
    End Sub
End Class
