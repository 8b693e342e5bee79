' Plays a WAV file through the FMOD class: dotnet run --project example -- sound.wav [loop]
Module Program
    Function Main(ByVal args As String()) As Integer
        ' With no file argument the program prints usage and exits with code 1 before any player
        ' is created.
        If args.Length = 0 Then
            Console.WriteLine("usage: Example sound.wav [loop]")
            Return 1
        End If
        ' Using disposes the player when the block ends, even if a call inside throws.
        Using sound As New FMOD.FMOD()
            ' Only an exact, case-sensitive "loop" as the second argument selects looping; any
            ' other extra argument plays once.
            If args.Length > 1 AndAlso args(1) = "loop" Then sound.PlayLoop(args(0)) Else sound.Play(args(0))
            Console.WriteLine($"DLLVersion {sound.DLLVersion}, Length1 {sound.Length1} bytes, LengthMs {sound.LengthMs} ms")
            ' Five samples 200 ms apart follow roughly one second of playback.
            For i As Integer = 1 To 5
                Threading.Thread.Sleep(200)
                Console.WriteLine($"Position {sound.Position}")
            Next
            ' Integer division halves the byte length, so a 4000-byte sound seeks to 2000.
            sound.Position = sound.Length1 \ 2
            Console.WriteLine($"Seek to {sound.Length1 \ 2}: Position {sound.Position}")
            sound.Stop1()
            Console.WriteLine($"After Stop1: Length1 {sound.Length1}")
        End Using
        Return 0
    End Function
End Module
