''' <summary>
''' Test helper: what a user does, through the X server (Frm's pointer calls and the user32
''' stand-in), with the message loop pumped meanwhile.
''' </summary>
Public Module UserInput

    Public Sub Pump(ByVal milliseconds As Integer)
        Dim Until As Date = Date.Now.AddMilliseconds(milliseconds)
        Do While Date.Now < Until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Public Sub MoveTo(ByVal target As Point)
        Dim Screen As Rectangle = Windows.Forms.Screen.PrimaryScreen.Bounds
        Frm.MouseMove((target.X * 65536 + Screen.Width - 1) \ Screen.Width, (target.Y * 65536 + Screen.Height - 1) \ Screen.Height)
    End Sub

    ''' <summary>
    ''' Moves the pointer to a screen point and clicks the left button.
    ''' </summary>
    Public Sub ClickAt(ByVal target As Point)
        MoveTo(target)
        Frm.MouseClick()
        Pump(300)
    End Sub

    ''' <summary>
    ''' Gives a form's window the X input focus and then runs the xdotool keyboard command given.
    ''' </summary>
    Public Sub Typing(ByVal form As Form, ByVal command As String)
        Process.Start("xdotool", "windowfocus --sync " & form.Handle.ToString & " " & command).WaitForExit()
    End Sub

End Module

''' <summary>
''' Test helper: each test of a fixture that inherits this gets a shown form at the screen's top
''' left.
''' </summary>
Public MustInherit Class HostedTests

    Protected Host As Form

    <SetUp>
    Public Sub OpenHost()
        Host = New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0), .Size = New Size(600, 400)}
        Host.Show()
    End Sub

    <TearDown>
    Public Sub CloseHost()
        Host.Dispose()
    End Sub

End Class
