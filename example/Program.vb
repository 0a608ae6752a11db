Imports csMusicLibraryPro

''' <summary>Plays the audio file named on the command line to its end, printing where it is.</summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length <> 1 Then
            Console.WriteLine("usage: mono csMusicLibraryExample.exe <audio file>")
            Return 2
        End If

        Dim music As New csMusicLibrary
        music.filename = args(0)
        music.playMusic()
        If music.durationInMS = 0 Then
            Console.WriteLine("could not open " & music.filename)
            Return 1
        End If

        ' MCI hands back a fixed-size buffer: the name ends at its first NUL.
        Console.WriteLine("device:   " & Split(music.deviceName, Chr(0))(0))
        Console.WriteLine("length:   " & music.formatDuration)
        Do Until music.endOfSong
            Console.WriteLine("position: " & music.formatPosition)
            Threading.Thread.Sleep(1000)
        Loop
        Console.WriteLine("position: " & music.formatPosition)
        music.closeAudioDevices()
        Return 0
    End Function

End Module
