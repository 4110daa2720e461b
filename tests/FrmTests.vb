<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class FrmTests

    <Test>
    Public Sub ToolStripButtonsPerOption()
        Dim Form As New Form
        Dim Strip As ToolStrip = Nothing
        Common.USERLEVEL = Enums.SecurityLevel.Restricted
        Try
            Frm.SetupToolStrip(Form, Strip, New Enums.ToolOption() {Enums.ToolOption.First, Enums.ToolOption.Separator, Enums.ToolOption.ImportCSV, Enums.ToolOption.ClearData, Enums.ToolOption.ReadKeyfob})
        Finally
            Common.USERLEVEL = Enums.SecurityLevel.Supervisor
        End Try
        Assert.AreSame(Strip, Form.Controls("ToolStrip"))
        Assert.AreEqual(5, Strip.Items.Count)
        Assert.IsInstanceOf(Of ToolStripSeparator)(Strip.Items(1))
        Dim First As ToolStripItem = Strip.Items(0)
        Assert.AreEqual("First", First.Text)
        Assert.AreEqual("Move To The First Record", First.ToolTipText)
        Assert.AreEqual(New Size(40, 57), First.Size)
        Assert.AreEqual("Import CSV", Strip.Items(2).Text)
        Assert.AreEqual("Read Fob", Strip.Items(4).Text)
        Assert.IsTrue(Strip.Items.Cast(Of ToolStripItem).Where(Function(i) TypeOf i Is ToolStripButton).All(Function(i) i.Image IsNot Nothing))
        Assert.IsTrue(Strip.Items(2).Enabled)
        Assert.IsFalse(Strip.Items(3).Enabled, "Clear Data is disabled for a Restricted user")
        Form.Dispose()
    End Sub

    <Test>
    Public Sub BuzzerPlaysThroughTheSoundDevice()
        Dim SoundFile As String = Environment.GetEnvironmentVariable("IXRORIO_SOUND_FILE")
        Assume.That(SoundFile, [Is].Not.Null, "run through test.sh, which sets the sound stand-in")
        IO.File.Delete(SoundFile)
        Vbl.PlaySound(Enums.StandardSound.Buzzer, True)
        ' The device writes whole buffers while it plays; the last part follows when it closes.
        Assert.Greater(New IO.FileInfo(SoundFile).Length, 0)
    End Sub

End Class
