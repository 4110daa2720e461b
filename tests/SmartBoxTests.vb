<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SmartBoxTests

    Private Function NewBox(ByVal struct As SmartBoxStructure) As SmartBox
        Dim Box As New SmartBox
        Box.Setup(struct)
        Return Box
    End Function

    <Test>
    Public Sub StringBoxCasingAndToggleButton()
        Dim Box As SmartBox = NewBox(New SmartBoxStructure(Enums.SmartBoxInputType.StringBox, 30))
        Box.CharacterCasing = Enums.SmartBoxCharacterCasing.Capitalise
        Box.Text = "JOHN MCDONALD o'neil"
        Assert.AreEqual("John McDonald O'Neil", Box.Text)
    End Sub

    <Test>
    Public Sub MinimumValueShowsMessage()
        Dim Box As SmartBox = NewBox(New SmartBoxStructure(Enums.SmartBoxInputType.NumberBox, 6))
        Box.MinimumValue = 5
        Box.Text = "3"
        Using Closer As New MsgBoxCloser
            Dim Valid As Boolean = CBool(GetType(SmartBox).GetMethod("InputIsValid", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Box, Nothing))
            Assert.IsFalse(Valid)
            Assert.AreEqual(1, Closer.Texts.Count)
            StringAssert.Contains(Common.TXTValueIsLess, Closer.Texts(0))
        End Using
    End Sub

End Class
