Imports System.IO
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Playback and what MCI reports. Every instance drives the one MCI alias "song", here through
''' the stand-in for winmm.dll in stubs/, so these tests never run in parallel.
''' </summary>
Public Class playbackTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test and calls Dispose after it, so each test starts
    ''' with no song open and leaves the shared "song" alias closed for the next one.
    ''' </summary>
    Private ReadOnly music As New csMusicLibrary

    ' Writes silence as an 8 kHz, 8-bit mono WAV; the name holds a space, as MCI paths may.
    Private Shared Function writeWav(ByVal seconds As Integer) As String
        ' The name depends only on the length, so tests asking for the same length rewrite one
        ' file; this holds only because the assembly attribute stops tests running in parallel.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "csMusicLibrary " & seconds & "s.wav")
        ' At 8000 samples per second and one byte per sample, the data size in bytes equals the
        ' frame count: 5 seconds gives 40000 bytes and a RIFF size of 40036, the 36 covering the
        ' header bytes after the size field.
        Dim frames As Integer = 8000 * seconds
        Using w As New BinaryWriter(File.Create(path))
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + frames)
            w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt ")) : w.Write(16)
            w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000)
            w.Write(CShort(1)) : w.Write(CShort(8))
            w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(frames)
            ' 8-bit PCM is unsigned and centred on 128, so every sample is silence.
            w.Write(Enumerable.Repeat(CByte(128), frames).ToArray())
        End Using
        Return path
    End Function

    Private Sub play(ByVal seconds As Integer)
        music.filename = writeWav(seconds)
        music.playMusic()
    End Sub

    ' A 75 second song, stopped at its sixtieth second.
    Private Sub stopAtSixtiethSecond()
        play(75)
        ' Stopping first means the seek leaves the song stopped, so the position stays at exactly
        ' 60000 ms and does not move on.
        music.stopPlay()
        music.changePosition(60)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        music.closeAudioDevices()
    End Sub

    <Fact>
    Public Sub playMusicPlaysTheQuotedFilename()
        Dim path As String = writeWav(5)
        ' Setting filename trims the outer spaces and wraps the path in double quotes, as the next
        ' assertion shows, so a path with a space stays one argument.
        music.filename = " " & path & " "
        Assert.Equal(Chr(34) & path & Chr(34), music.filename)
        music.playMusic()
        ' Playback is shown by the position growing over 300 ms, not by a status string.
        Dim before As Integer = music.positionInMS
        Thread.Sleep(300)
        Assert.True(music.positionInMS > before)
    End Sub

    <Fact>
    Public Sub pauseHoldsThePositionAndResumePlaysOn()
        play(5)
        Thread.Sleep(100)
        music.pausePlay()
        Assert.StartsWith("paused", music.currentStatus)
        Dim held As Integer = music.positionInMS
        Thread.Sleep(300)
        ' While paused the position must not move at all, hence exact equality.
        Assert.Equal(held, music.positionInMS)
        music.resumePlay()
        Thread.Sleep(300)
        Assert.True(music.positionInMS > held)
    End Sub

    <Fact>
    Public Sub stopPlayStops()
        play(5)
        music.stopPlay()
        Assert.StartsWith("stopped", music.currentStatus)
        Assert.False(music.isPlaying)
    End Sub

    <Fact>
    Public Sub changePositionPlaysOnOnlyWhilePlaying()
        play(75)
        ' A seek during playback keeps playing, so the position may already be past 60000 and up
        ' to one second is allowed; after a stop the seek leaves the song stopped at exactly 10000
        ' ms.
        music.changePosition(60)
        Assert.True(music.isPlaying)
        Assert.InRange(music.positionInMS, 60000, 61000)
        music.stopPlay()
        music.changePosition(10)
        Assert.False(music.isPlaying)
        Assert.Equal(10000, music.positionInMS)
    End Sub

    <Fact>
    Public Sub closeAudioDevicesClosesTheSong()
        play(5)
        music.closeAudioDevices()
        ' After closing, the duration reads 0, the same value Program takes as a failed open.
        Assert.Equal(0, music.durationInMS)
    End Sub

    <Fact>
    Public Sub durationOfA75SecondSong()
        play(75)
        ' 75000 ms is 75 seconds and formats as minutes:seconds, 1:15.
        Assert.Equal(75000, music.durationInMS)
        Assert.Equal(75, music.durationInSec)
        Assert.Equal("1:15", music.formatDuration)
    End Sub

    <Fact>
    Public Sub positionAtTheSixtiethSecond()
        stopAtSixtiethSecond()
        Assert.Equal(60000, music.positionInMS)
        Assert.Equal(60, music.positionInSec)
        ' Seconds are padded to two digits but minutes are not: 60 s shows as 1:00 and 9 s as
        ' 0:09.
        Assert.Equal("1:00", music.formatPosition)
        music.changePosition(9)
        Assert.Equal("0:09", music.formatPosition)
    End Sub

    <Fact>
    Public Sub timeRemainingAfterTheSixtiethSecond()
        stopAtSixtiethSecond()
        ' Remaining time is duration minus position: 75000 - 60000 = 15000 ms, shown as 0:15.
        Assert.Equal(15000, music.timeRemainingInMS)
        Assert.Equal(15, music.timeRemainingInSec)
        Assert.Equal("0:15", music.formatTimeRemaining)
    End Sub

    <Fact>
    Public Sub endOfSongOnlyAtTheEnd()
        ' With no song open, endOfSong reads false.
        Assert.False(music.endOfSong)
        stopAtSixtiethSecond()
        Assert.False(music.endOfSong)
        ' Only a position at the full 75 seconds counts as the end.
        music.changePosition(75)
        Assert.True(music.endOfSong)
    End Sub

    <Fact>
    Public Sub statusFollowsThePlayer()
        play(5)
        Assert.StartsWith("playing", music.currentStatus)
        Assert.True(music.isPlaying)
        music.pausePlay()
        ' A paused song no longer counts as playing.
        Assert.False(music.isPlaying)
    End Sub

    <Fact>
    Public Sub deviceNameNamesTheFormat()
        play(5)
        ' The name comes from the device for the open file; Program cuts it at the first NUL
        ' before printing.
        Assert.StartsWith("WAV", music.deviceName)
    End Sub

    <Fact>
    Public Sub volumesReadBackWhatWasSet()
        play(5)
        music.volumeLevel = 300
        Assert.Equal(300, music.volumeLevel)
        music.leftVolume = 200
        music.rightVolume = 800
        Assert.Equal(200, music.leftVolume)
        Assert.Equal(800, music.rightVolume)
        ' volumeLevel reads back the average of the two channels: (200 + 800) / 2 = 500.
        Assert.Equal(500, music.volumeLevel)
    End Sub

    <Fact>
    Public Sub mutesReadBackWhatWasSet()
        play(5)
        music.leftChannelMute = True
        music.rightChannelMute = True
        music.muteSoundOutput = True
        ' Unmuting the right channel leaves the left mute and the overall mute set, so each flag
        ' is kept on its own.
        music.rightChannelMute = False
        Assert.True(music.leftChannelMute)
        Assert.False(music.rightChannelMute)
        Assert.True(music.muteSoundOutput)
    End Sub

    <Fact>
    Public Sub playSpeedIsTheSampleRateUntilSet()
        play(5)
        ' Until a speed is set, playSpeed reads the file's 8000 Hz sample rate.
        Assert.Equal(8000, music.playSpeed)
        music.playSpeed = 11025
        Assert.Equal(11025, music.playSpeed)
    End Sub

    <Fact>
    Public Sub mp3BitrateOnlyForMp3Files()
        music.filename = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "tone-16kbps.mp3")
        ' Before playMusic the bitrate reads 0; the 16 kbps MP3 then reads 15 to 18, and opening a
        ' WAV brings it back to 0.
        Assert.Equal(0, music.mp3BitrateBits)
        music.playMusic()
        Assert.InRange(music.mp3BitrateKB, 15, 18)
        play(5)
        Assert.Equal(0, music.mp3BitrateBits)
    End Sub

    <Fact>
    Public Sub aMissingFileOpensNothing()
        play(5)
        music.filename = IO.Path.Combine(IO.Path.GetTempPath(), "no such song.wav")
        music.playMusic()
        ' Opening a missing file after a good one leaves nothing open: duration 0 and not playing,
        ' so the earlier song is not kept.
        Assert.Equal(0, music.durationInMS)
        Assert.False(music.isPlaying)
    End Sub
End Class
