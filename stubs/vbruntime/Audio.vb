' Stand-in, under Mono only, for one member of Visual Basic's run-time library:
' My.Computer.Audio.Play(Stream, AudioPlayMode). Mono's SoundPlayer reads the stream on a pool
' thread after the call returns, so a caller that closes its stream (Vbl.PlaySound) ends the
' process. This one reads the whole stream first and hands the copy to the run-time's Audio.
Namespace My

    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property Audio As New WholeStreamAudio
    End Class

    Friend Class WholeStreamAudio
        Inherits Microsoft.VisualBasic.Devices.Audio

        Public Shadows Sub Play(ByVal stream As IO.Stream, ByVal playMode As AudioPlayMode)
            Dim Copy As New IO.MemoryStream
            stream.CopyTo(Copy)
            Copy.Position = 0
            MyBase.Play(Copy, playMode)
        End Sub

    End Class

End Namespace
