Imports System.IO
Imports Xunit

''' <summary>Playlists and file names, which need no MCI.</summary>
Public Class fileTests

    ''' <summary>
    ''' xUnit creates a new class instance for each test, so every test starts with its own
    ''' csMusicLibrary and no playlist state carries over.
    ''' </summary>
    Private ReadOnly music As New csMusicLibrary

    <Fact>
    Public Sub playlistIsReadBackInOrder()
        Dim list As New Collection
        ' The empty entry and the paths with spaces check that blank items and spaces survive the
        ' save and reload unchanged and in order.
        For Each item As String In {"C:\Music\b.mp3", "C:\My Music\a song.wav", "", "/music/c.ogg"}
            list.Add(item)
        Next
        Dim path As String = IO.Path.GetTempFileName()
        music.savePlaylist(path, list)
        Assert.Equal(list.Cast(Of String)(), music.openPlaylist(path).Cast(Of String)())
        ' A playlist path that does not exist must raise FileNotFoundException, not return an
        ' empty collection.
        Assert.Throws(Of FileNotFoundException)(Function() music.openPlaylist(path & ".missing"))
    End Sub

    <Fact>
    Public Sub fileNoPathOrExtKeepsTheInnerDots()
        ' Only the last extension is dropped, so "a.b.mp3" gives "a.b".
        Assert.Equal("a.b", music.fileNoPathOrExt("C:\Music\a.b.mp3"))
    End Sub

    <Fact>
    Public Sub getLongFilenameWalksEachSegment()
        Dim root As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Directory.CreateDirectory(IO.Path.Combine(root, "Sub Dir"))
        Directory.CreateDirectory(IO.Path.Combine(root, "work"))
        File.WriteAllText(IO.Path.Combine(root, "Sub Dir", "My Song.mp3"), "")
        ' The relative path is resolved from the work directory, and the result keeps its relative
        ' form; a segment that does not exist yields "".
        Environment.CurrentDirectory = IO.Path.Combine(root, "work")
        Assert.Equal("..\Sub Dir\My Song.mp3", music.getLongFilename("..\Sub Dir\My Song.mp3"))
        Assert.Equal("", music.getLongFilename("..\No Dir\My Song.mp3"))
    End Sub
End Class
