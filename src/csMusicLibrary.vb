Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Drives one MCI device at a time under the fixed alias "song". Every command in this class names
''' that alias, so a second instance shares and replaces the same song.
''' </summary>
Public Class csMusicLibrary

#Region "               GLOBAL VARIABLES      "

    ' Declare the API function to get the short path name of a file
    Private Declare Function getShortPathName Lib "kernel32" Alias _
        "GetShortPathNameA" (ByVal lpszLongPath As String, _
        ByVal lpszShortPath As String, ByVal cchBuffer As Integer) As Integer
    ' Declare the mciSendString function
    Private Declare Function mciSendString Lib "winmm.dll" Alias _
        "mciSendStringA" (ByVal lpstrCommand As String, _
        ByVal lpstrReturnString As String, _
        ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As _
        Integer
#End Region

#Region "                    PRIVATE VARIABLES      "

    ''' <summary>
    ''' Only _Filename, _lChanValue, _rChanValue and _muteOutput keep state between calls. Every
    ''' other field here is a scratch value that its getter sets, returns and resets to Nothing.
    ''' </summary>
    Private _cStatus As String = Nothing
    Private _DeviceName As String = Nothing
    Private _dMS As Integer = 0
    Private _dSec As Integer = 0
    Private _endOfSong As Boolean = False
    Private _Filename As String = Nothing
    Private _fDur As String = Nothing
    Private _fPos As String = Nothing
    Private _fTRemaining As String = Nothing
    Private _isPlaying As Boolean = False
    Private _lChanValue As Boolean = False
    Private _lChanVol As Integer = 0
    Private _bitrateBits As Integer = 0
    Private _bitrateKB As Integer = 0
    Private _playSpeed As Integer = 0
    Private _posMS As Integer = 0
    Private _posSec As Integer = 0
    Private _rChanValue As Boolean = False
    Private _rChanVol As Integer = 0
    Private _tRemainingMS As Integer = 0
    Private _tRemainingSec As Integer = 0
    Private _volLevel As Integer = 0
    Private _muteOutput As Boolean = False

#End Region

#Region "                NEEDED DECLARATIONS              "

    Public Sub playMusic()
        ' PURPOSE:  Play an audio file regardless of type
        '           NOTE: SET FILENAME PROPERTIE BEFORE CALLING
        '                 FUNCTION. FILENAMES CONTAINING SPACES
        '                 NEED TO BE EMCASED IN QUOTE(")
        ' RETURNS:  VOID
        '
        Try

            Dim rtnS, returnS As String
            'Close any current songs in MCI
            returnS = "close song"
            ' With a buffer length of 0, MCI writes nothing back; assigning 0 only gives the
            ' String argument a value, the string "0".
            rtnS = 0
            mciSendString(returnS, rtnS, 0, 0)

            'Open the song you want to play
            returnS = "open " & filename & " alias song"
            rtnS = 0
            mciSendString(returnS, rtnS, 0, 0)

            'Play the song you opened
            returnS = "play song"
            rtnS = 0
            mciSendString(returnS, rtnS, 0, 0)

        Catch ex As Exception
            ' MCI reports failures through its return value, so this Catch only sees .NET
            ' exceptions, which it shows instead of rethrowing.
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    Public Overloads Function getLongFilename(ByVal sShortName As String) As String
        '******************************************************************************
        '   PURPOSE:            Return the long filename based on a short filename
        '                       Convert short path name to long path name
        ' (12345678.txt) = "C:\Longfilename.txt"
        'NOTE: If expensive to run, it is probably called
        'to often.
        'Parameters:
        'sShortName:         Short filename to convert
        ' RETURNS:          A full long filename to the file passed in
        '                   Function will not search for files in the
        '                   subdirectories.
        '****************************************************************************
        Dim sLongName As String = Nothing       'A working copy of the file name
        Dim sFile As String = Nothing           'Used to check if a directory is a file
        Dim i As Integer = Nothing              'Position of a backslash in the path

        Try

            'Add the backslash so InStr will work
            sShortName = sShortName & "\"

            'Loop through each path of the short path name    
            i = InStr(4, sShortName, "\")
            'setting start point in the shortname string, i.e. after the C:\
            Do While i
                ' check for a directory 
                sFile = Dir(Left(sShortName, i - 1), FileAttribute.Directory Or FileAttribute.Hidden Or FileAttribute.System)
                ' If any segment does not exist, the result is "". On an exception the message box
                ' is shown and the result is Nothing.
                If sFile = "" Then
                    getLongFilename = ""
                    Exit Function
                End If

                ' Add the long name of the file to the path 
                sLongName = sLongName & "\" & sFile
                ' See if we looped to the end of the path 
                i = InStr(i + 1, sShortName, "\")
                'InStr() finds next occurrence of char in this case "\"
            Loop

            ' Puts back the two-character drive (C:) in front of the rebuilt \long\segments.
            getLongFilename = Left(sShortName, 2) & sLongName

            'some housekeeping
            sLongName = Nothing
            sFile = Nothing
            i = Nothing

        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Function

    Public ReadOnly Property endOfSong() As Boolean
        ' PURPOSE: To determine if the current song has completed
        '
        ' RETURNS: TRUE: current song has finished
        '          FALSE: current song has not finished
        '
        Get
            Dim p, length As Integer

            p = 0 : length = 0

            p = positionInSec() : length = durationInSec()

            ' When position or duration is 0, including before anything has played, _endOfSong is
            ' not consulted and the getter returns False. The comparison uses rounded seconds from
            ' two separate MCI queries.
            If p <> 0 AndAlso length <> 0 Then
                If p >= length Then
                    _endOfSong = True
                Else
                    _endOfSong = False
                End If

                endOfSong = _endOfSong

                p = Nothing
                length = Nothing
                ' Resets the field so no answer is cached between calls.
                _endOfSong = Nothing

            End If
        End Get
    End Property

    Public ReadOnly Property deviceName() As String
        ' PURPOSE:  Return the name of the device MCI is currently set to use
        ' RETURNS:  Name of MCI device 
        '
        Get
            Dim rtnS As String = Space(128)
            Dim returnS As String = "sysinfo song installname"
            mciSendString(returnS, rtnS, 128, 0)
            ' The raw 128-character buffer is returned without trimming.
            _DeviceName = rtnS
            deviceName = _DeviceName

            'some cleanup
            rtnS = Nothing
            _DeviceName = Nothing
        End Get
    End Property

    Public Property rightChannelMute() As Boolean
        ' PURPOSE: To set/return the right channel audio output
        ' RETURNS: t/f    t= audio OFF,  f = audio ON
        '
        Get
            ' Returns the last value set through this property, not a value read from MCI. Opening
            ' a new song does not reset it.
            rightChannelMute = _rChanValue
        End Get
        Set(ByVal Value As Boolean)
            Dim rtnS, returnS As String

            ' True sends "off", meaning the channel is muted.
            If Value = True Then
                returnS = "setaudio song right off"
                rtnS = 0
                mciSendString(returnS, rtnS, 0, 0)
                _rChanValue = Value
            Else
                returnS = "setaudio song right on"
                rtnS = 0
                mciSendString(returnS, rtnS, 0, 0)
                _rChanValue = Value
            End If
        End Set
    End Property

    Public Property leftChannelMute() As Boolean
        ' PURPOSE: To set/return the left channel audio output
        ' RETURNS: t/f    t= audio OFF,  f = audio ON
        '
        Get
            leftChannelMute = _lChanValue
        End Get
        Set(ByVal value As Boolean)
            Dim rtnS, returnS As String

            If value = True Then
                returnS = "setaudio song left off"
                rtnS = 0
                mciSendString(returnS, rtnS, 0, 0)
                _lChanValue = value
            Else
                returnS = "setaudio song left on"
                rtnS = 0
                mciSendString(returnS, rtnS, 0, 0)
                _lChanValue = value
            End If
        End Set
    End Property

    Public Property filename() As String
        ' PURPOSE: To Set/Return the name of the file to change/get 
        ' RETURNS: The filename
        Get
            filename = _Filename
        End Get
        Set(ByVal value As String)
            ' The name is stored trimmed and wrapped in double quotes, so a path with spaces stays
            ' one token in the MCI open command. Pass it unquoted: C:\My Music\a.mp3 is stored as
            ' "C:\My Music\a.mp3", and the getter returns the quoted form.
            _Filename = Chr(34) & Trim(value) & Chr(34)
        End Set
    End Property

    Public Function openPlaylist(ByVal thePath As String) As Collection
        '
        ' PURPOSE: To open a simple text file containing paths to audio
        '          files. The paths are stored in a collection and needs
        '          to be processed by the developer.
        'PARAMETERS:
        ' thePath is the path and filename of the playlist
        'RETURNS:
        ' A collection of file paths to audio files
        'NOTE:
        '1 This is a string collection, use the regular collection
        '  methods to update/add to/delete from a string Collection
        '
        Dim sLine As String
        Dim playListCol As Collection

        ' The reader is created outside the Try, so a missing or unreadable file throws to the
        ' caller instead of showing the message box.
        Dim fs As New StreamReader(thePath)
        sLine = Nothing

        'Re-Instantiate the collection
        playListCol = New Collection

        Try
            sLine = fs.ReadLine

            While Not sLine Is Nothing
                 ' Each line becomes one item as read, with empty lines included and no trimming
                 ' or check that the file exists.
                 playListCol.Add(sLine)
                 sLine = fs.ReadLine
            End While

            openPlaylist = playListCol

            'clean up
            playListCol = Nothing
            fs.Close()
            fs = Nothing

            sLine = Nothing

        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Function

    Public ReadOnly Property timeRemainingInMS() As Integer
        ' PURPOSE: To retrieve the amount of time remaining in the current
        '          song in miliseconds
        '
        ' NOTE: If no file is open the method will return 0
        '
        ' RETURNS: The time left of the current song in miliseconds
        '
        Get
            ' The left operand is read first, so durationInMS runs before positionInMS has set the
            ' time format. The length is in milliseconds only if that format is already in place.
            _tRemainingMS = durationInMS - positionInMS
            timeRemainingInMS = _tRemainingMS
            _tRemainingMS = Nothing
        End Get
    End Property

    Public ReadOnly Property timeRemainingInSec() As Integer
        ' PURPOSE: To retrieve how much time is left in the current song
        '          in seconds
        '
        ' RETURNS: returns the time left of the current song in seconds
        Get
            ' Each side is rounded to whole seconds on its own, so the result can differ from
            ' timeRemainingInMS / 1000. For 200,600 ms and 100,400 ms it returns 201 - 100 = 101,
            ' while the millisecond difference is 100,200.
            _tRemainingSec = durationInSec() - positionInSec()
            timeRemainingInSec = _tRemainingSec
            _tRemainingSec = Nothing
        End Get
    End Property

    Public ReadOnly Property formatTimeRemaining() As String
        ' PURPOSE: To format the remaining length of a song
        ' RETURNS: The remaining time of the current song formated
        Get
            Dim t As Integer = timeRemainingInMS

            _fTRemaining = formatTime(t)

            formatTimeRemaining = _fTRemaining

            _fTRemaining = Nothing
        End Get
    End Property

    Private Function afterLastBackSlash(ByVal path As String) As String
        ' PURPOSE: To return what follows the last backslash in the given path
        Dim i As Integer = 0
        Dim savei As Integer = 0 'variable to save i
        Dim slashPos As Integer = 0 'var to save slash position

        Try

            'Loop to find last backslash
            For i = 1 To Len(path)
                ' This keeps the last backslash found. The result is everything after it, or the
                ' whole path if there is none: C:\Music\a.b.mp3 gives a.b.mp3.
                slashPos = InStr(i, path, "\", CompareMethod.Text)
                If slashPos Then savei = slashPos
            Next i

            'get the return value
            afterLastBackSlash = Right(path, Len(path) - savei)

            'cleanup
            i = Nothing
            savei = Nothing
            slashPos = Nothing

        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Function

    Private Function rightLeft(ByVal source As String, ByVal token As String) As String
        ' PURPOSE: Return a string from the right of the input string to a certain
        '          character
        ' RETURNS: A string
        '
        Dim n As Integer = 0

        Try
            rightLeft = source
            n = Len(source)
            ' Scans from the right, so only the last token counts: a.b.mp3 gives a.b. A name with
            ' no token is returned whole, so fileNoPathOrExt keeps a file without an extension.
            Do While (n >= 1)
                If Mid(source, n, 1) = token Then
                    rightLeft = Left(source, n - 1)
                    Exit Function
                End If
                n -= 1
            Loop
            n = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Function

    Public Function fileNoPathOrExt(ByVal srcItem As String) As String
        ' PURPOSE: Remove the path and extension from the name of a file
        '
        ' Returns: A string
        '
        Dim tmp As String = Nothing
        Dim tmp2 As String = Nothing

        fileNoPathOrExt = Nothing

        Try
            'Get what follows the last backslash in the path
            tmp = afterLastBackSlash(srcItem)

            'Go from the right to the first "." and return string
            'to the left. Value is in tmp2
            tmp2 = rightLeft(tmp, ".")

            'set the return value of the function
            fileNoPathOrExt = tmp2

            'clean up
            tmp = Nothing
            tmp2 = Nothing

            Exit Function

        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

        '
        ' BUGS:
        ' None are known
        '

    End Function

    ' Private Methods
    Private Function noEndChar(ByVal srcList As Array) As String
        ' PURPOSE: A function to get the leading character of the members
        '          of the string array (the last one is returned)
        Dim c As Integer = 0

        Try
            ' Returns the first character of the last element only. An empty array returns
            ' Nothing.
            For c = 0 To (srcList.Length - 1)
                noEndChar = Left(srcList.GetValue(c), 1)
            Next
            c = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Function

    Public Sub savePlaylist(ByVal pathSave As String, ByVal srcList As Collection)
        '
        ' PURPOSE: Save a string collection in Plain text file
        '        
        ' Parameters: 1 pathSave = path and filename of new playlist
        '             2 srcList = collection of the playlist
        '
        ' Return: A text file containing as many paths
        '         in the srcList collection
        '
        Dim c As Integer = 0
        Dim songPath As String = Nothing

        ' StreamWriter(path) overwrites an existing file. It is created outside the Try, so a bad
        ' path throws to the caller.
        Dim fs As New StreamWriter(pathSave)

        Try
            With srcList
                For c = 0 To (.Count - 1)
                    ' Collection indexes start at 1, hence c + 1. Items are written one per line,
                    ' which openPlaylist reads back in the same order.
                    songPath = .Item(c + 1)
                    fs.WriteLine(songPath)
                Next
            End With
            fs.Flush()
            'Clean up
            fs.Close()
            fs = Nothing
            c = Nothing
            songPath = Nothing

        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    ' Public READ/WRITE Methods
    Public Property playSpeed() As Integer
        '
        'PURPOSE: Set/Get the current playback speed of the
        '         current song
        '
        'RETURNS: The current play speed in sample rate (Hz) (44,100 samples or 44.1 kHz)
        '
        'BUGS/BAD CODE: No known
        '
        'NOTE:
        ' Typical sample rates are 8,000 16,000 11,025 44,100 22,050 for mp3 files
        '
        Get
            Dim rtnS As String = Space(128)
            Dim returnS As String = "status song speed"
            mciSendString(returnS, rtnS, 128, 0)

            ' Val reads only the leading number in the reply buffer and ignores the padding after
            ' it.
            _playSpeed = Val(rtnS)

            playSpeed = _playSpeed

            'some cleanup
            rtnS = Nothing
            _playSpeed = Nothing

        End Get
        Set(ByVal value As Integer)
            Dim returnS As String = "set song speed " & value
            Dim rtnS As String = ""
            mciSendString(returnS, rtnS, 0, 0)

        End Set
    End Property

    Public Property volumeLevel() As Integer
        '
        ' PURPOSE: Set/Get the current volume level of the MPlayer control
        '          The volume levels range from 1 (lowest) to 100 (highest)
        '
        ' RETURNS: The current volume level of the MPlayer control or sets 
        '          the volume level of the playback
        '
        Get
            Dim rtnS As String = Space(128)
            Dim returnS As String = "status song volume"
            mciSendString(returnS, rtnS, 128, 0)

            _volLevel = Val(rtnS)

            volumeLevel = _volLevel

            'some cleanup
            rtnS = Nothing
            _volLevel = Nothing
        End Get
        Set(ByVal value As Integer)
            Dim returnS As String = "setaudio song volume to " & value
            Dim rtnS As String = 0
            mciSendString(returnS, rtnS, 0, 0)
        End Set
    End Property

    Public ReadOnly Property positionInMS() As Integer
        ' PURPOSE: To get the current position of the song
        ' RETURNS: The current position of the song in miliseconds
        '
        Get
            Dim rtnS As String = Space(128), returnS, t As String
            t = 0

            ' The time format is set to milliseconds before the position query so the value is in
            ' ms whatever format was set before. It also stays set for later length queries and
            ' seeks on this alias.
            returnS = "set song time format milliseconds"
            mciSendString(returnS, t, 0, 0)
            returnS = "status song position"
            mciSendString(returnS, rtnS, 128, 0)

            _posMS = Val(rtnS)
            positionInMS = _posMS

            'some cleanup
            rtnS = Nothing
            _posMS = Nothing
        End Get
    End Property

    Public ReadOnly Property positionInSec() As Integer
        ' PURPOSE: Get the current position of the song in seconds
        ' 
        ' RETURNS: The numberof seconds into a of the
        '          current song
        Get
            ' This rounds, not truncates: 12,600 ms gives 13 and 12,500 ms gives 12.
            _posSec = positionInMS() / 1000

            positionInSec = _posSec

            _posSec = Nothing

        End Get
    End Property

    Public ReadOnly Property formatPosition() As String
        ' PURPOSE: To format the position of a song
        ' RETURNS: The position of the current song formated
        Get
            Dim t As Integer, minutes As Integer
            t = 0
            minutes = 0

            t = positionInSec

            ' Minutes and seconds only, with no hours field: 45 s gives 0:45, 75 s gives 1:15 and
            ' 3725 s gives 62:05.
            If (t < 60) Then
                _fPos = "0:" & Format(t, "00")
            End If

            If (t > 59) Then
                minutes = Int(t / 60)
                t = t - (minutes * 60)

                _fPos = Format(minutes, "0") & ":" & Format(t, "00")
            End If

            formatPosition = _fPos

            'some cleanup
            t = Nothing
            minutes = Nothing
            _fPos = Nothing

        End Get
    End Property

    Public Property muteSoundOutput() As Boolean
        ' PURPOSE: To set/return if no audio is being produced
        '          The Media player will still handle the events
        '          and increment the position in the sound.
        '
        ' RETURNS:  true to mute the audio output
        Get
            muteSoundOutput = _muteOutput
        End Get
        Set(ByVal value As Boolean)
            Dim rtnS, returnS As String

            ' Mutes both channels with one command. The left and right mute flags are not updated
            ' by this.
            If value = True Then
                returnS = "set song audio all off"
                rtnS = 0
                mciSendString(returnS, rtnS, 0, 0)
                _muteOutput = value
            Else
                returnS = "set song audio all on"
                rtnS = 0
                mciSendString(returnS, rtnS, 0, 0)
                _muteOutput = value
            End If
        End Set
    End Property

    Public ReadOnly Property mp3BitrateBits() As Integer
        '
        ' PURPOSE: Return the bitrate of the currently playing song
        '          This method does a FileLen on the file to get the 
        '          size and divides the length of the song to get
        '          The testing of the property shows that this is a rate
        '          aproximataly 6-16 bits off the official MP3 bit rate
        '          or at least this is correct on the majority of MP3 files
        '          I have tested
        ' RETURNS:  The avg bits per second of an mp3 file as a number
        '           of bits. To get the value in KB use the actual 
        '           value of the property dividedy 1000
        '
        Get
            Dim rtnS As String = filename
            Dim tempI As Integer = 0

            'see if the MP3 file ends with .mp3 and is open with a length
            If rtnS.EndsWith("mp3" & """") = True AndAlso durationInSec > 0 Then
                ' remove the quotes from the string

                'The string will contain quotes around spaces, these
                'next lines of code remove the quotes.
                tempI = Len(rtnS) - 1
                ' get all from the right
                rtnS = Right(rtnS, tempI)

                'Get everything from the left
                ' account for the back quote
                rtnS = Left(rtnS, (Len(rtnS) - 1))

                'Get the size of the file in bytes
                tempI = FileLen(rtnS)

                ' convert size in bytes to size in bits
                tempI = tempI * 8

                'get the bitrate for the given time
                _bitrateBits = (tempI / durationInSec)
            Else
                _bitrateBits = 0
            End If

            mp3BitrateBits = _bitrateBits

            tempI = Nothing
            rtnS = Nothing
            _bitrateBits = Nothing

        End Get
    End Property

    Public Sub changePosition(ByVal theSecond As Integer)
        ' PURPOSE: To change the position of the current song
        ' RETURNS:  Nothing
        Try
            ' convert seconds to miliseconds
            theSecond = theSecond * 1000

            Dim returnS, rtnS As String

            ' While playing, "play from" jumps and keeps playing. Otherwise "seek to" only moves
            ' the position and does not start playback.
            If isPlaying Then
                returnS = "play song from " & theSecond
                rtnS = 0
                mciSendString(returnS, rtnS, 0, 0)
            End If
            If Not isPlaying Then
                returnS = "seek song to " & theSecond
                rtnS = 0
                mciSendString(returnS, rtnS, 0, 0)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    ' Public methods
    Public Sub closeAudioDevices()
        ' PURPOSE: To close all open Audio devices
        ' NOTE: If no device is open an error will occur
        Try
            ' "close all" closes every MCI device this application opened, not only the "song"
            ' alias.
            Dim returnS As String = "close all"
            Dim rtnS As String = 0
            mciSendString(returnS, rtnS, 0, 0)

        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    Public Sub stopPlay()
        Try
            ' Stop leaves the device open. playMusic or closeAudioDevices releases it.
            Dim returnS As String = "stop song"
            Dim rtnS As String = 0
            mciSendString(returnS, rtnS, 0, 0)

        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    Public Sub pausePlay()
        '
        ' PURPOSE:  To pause an audio object
        '
        Try
            Dim returnS As String = "pause song"
            Dim rtnS As String = 0
            mciSendString(returnS, rtnS, 0, 0)

        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    ' Public Read Methods
    Public ReadOnly Property durationInMS() As Integer
        ' PURPOSE: To get the duration of the song
        ' RETURNS: The current length of the song in miliseconds
        '
        Get
            Dim rtnS As String = Space(128), returnS As String

            returnS = "status song length"
            mciSendString(returnS, rtnS, 128, 0)

            _dMS = Val(rtnS)
            durationInMS = _dMS

            'some cleanup
            rtnS = Nothing
            _dMS = Nothing

        End Get
    End Property

    Public ReadOnly Property mp3BitrateKB() As Integer
        '
        Get

            ' Rounds half to even when stored: 128,000 gives 128 and 127,500 gives 128.
            _bitrateKB = mp3BitrateBits / 1000

            mp3BitrateKB = _bitrateKB

            _bitrateKB = Nothing

        End Get
    End Property

    Public Property leftVolume() As Integer
        ' PURPOSE: Define the left volume of the current song
        '          This is an INTEGRAL value from 0 (no volume) to 1000 (max volume).
        '          Send the volume command with a value equal to "1000 * desired volume"
        '          The value will be scaled to from 0% to 100% volume by the audio device 
        Get
            Dim rtnS As String = Space(128), returnS As String

            returnS = "status song left volume"

            mciSendString(returnS, rtnS, 128, 0)

            _lChanVol = Val(rtnS)

            leftVolume = _lChanVol

            'some cleanup
            rtnS = Nothing
            _lChanVol = Nothing
        End Get
        Set(ByVal value As Integer)
            Dim returnS As String = "setaudio song left volume to " & value
            Dim rtnS As String = 0
            mciSendString(returnS, rtnS, 0, 0)
        End Set
    End Property

    Public Property rightVolume() As Integer
        ' PURPOSE: Define the right volume of the current song
        '          This is an INTEGRAL value from 0 (no volume) to 1000 (max volume).
        '          Send the volume command with a value equal to "1000 * desired volume" 
        Get
            Dim rtnS As String = Space(128), returnS As String
            returnS = "status song right volume"

            mciSendString(returnS, rtnS, 128, 0)

            _rChanVol = Val(rtnS)

            rightVolume = _rChanVol

            'some cleanup
            rtnS = Nothing
            _rChanVol = Nothing
        End Get
        Set(ByVal value As Integer)
            Dim returnS As String = "setaudio song right volume to " & value
            Dim rtnS As String = 0
            mciSendString(returnS, rtnS, 0, 0)
        End Set
    End Property

    Public ReadOnly Property formatDuration() As String
        ' PURPOSE: To format the length of a song
        '          into hh:mm:ss format
        ' RETURNS:  Teh length of a song in hh:mm:ss format 
        '           (0 to infinity)
        Get
            Dim rtnS As String = Space(128), returnS As String
            Dim n As Integer = 0

            ' "ms" is the short form of milliseconds, so the length read next is in ms, as
            ' formatTime expects.
            returnS = "set song time format ms"
            mciSendString(returnS, rtnS, 128, 0)

            returnS = "status song length"
            mciSendString(returnS, rtnS, 128, 0)

            n = Val(rtnS)
            _fDur = formatTime(n)

            formatDuration = _fDur

            'some cleanup
            rtnS = Nothing
            n = Nothing
            _fDur = Nothing

        End Get
    End Property

    Private Function formatTime(ByVal timein As Integer) As String
        ' PURPOSE: To get the time in hh:mm:ss format 
        '
        Dim hh, mm, ss As Integer

        Try
            ' Dividing by 1000 into an Integer rounds half to even rather than truncating: 61,500
            ' ms becomes 62 s and is shown as 1:02.
            timein = timein / 1000

            hh = Int(timein / 3600)

            timein = timein Mod 3600

            mm = Int(timein / 60)

            timein = timein Mod 60

            ss = timein

            Dim retVal As String

            ' Hours appear only when nonzero, and minutes are never padded. 3,725,000 ms gives
            ' 1:2:05, and 59,000 ms gives 0:59.
            If hh > 0 Then
                retVal = Trim(Str(hh)) & ":"
            Else
                retVal = ""
            End If

            If mm >= 10 Then
                retVal = retVal & Trim(Str(mm))
            ElseIf mm > 0 Then
                retVal = retVal & Trim(Str(mm))
            Else
                retVal = retVal & "0"
            End If

            retVal = retVal & ":"

            ' Seconds 1 to 9 get a leading zero, and 0 gives "00", so seconds are always two
            ' digits.
            If ss >= 10 Then
                retVal = retVal & Trim(Str(ss))
            ElseIf ss > 0 Then
                retVal = retVal & "0" & Trim(Str(ss))
            Else
                retVal = retVal & "00"
            End If

            formatTime = retVal

            'Clean up
            hh = Nothing
            mm = Nothing
            ss = Nothing
            timein = Nothing

            retVal = Nothing
            Exit Function

        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Function

    Public ReadOnly Property durationInSec() As Integer
        ' PURPOSE: To get the duration of the song
        ' RETURNS: The current length of the song in seconds
        '
        Get
            _dSec = durationInMS() / 1000

            durationInSec = _dSec

            _dSec = Nothing
        End Get
    End Property

    ' Public Methods
    Public Sub resumePlay()
        '
        ' PURPOSE: To restart the playing from paused of an audio object
        '
        Try
            ' Meant to follow pausePlay; playback continues from where it paused.
            Dim returnS As String = "resume song"
            Dim rtnS As String = 0
            mciSendString(returnS, rtnS, 0, 0)

        Catch ex As Exception
            MessageBox.Show(ex.Message, " Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    Public ReadOnly Property currentStatus() As String
        ' PURPOSE: Get the current state that the
        '          player is in: playing, paused, stopped
        Get
            Dim rtnS As String = Space(128), returnS As String
            returnS = "status song mode"
            mciSendString(returnS, rtnS, 128, 0)

            _cStatus = Trim(rtnS)

            currentStatus = _cStatus

            'some cleanup
            rtnS = Nothing
            _cStatus = Nothing

        End Get
    End Property

    Public ReadOnly Property isPlaying() As Boolean
        ' PURPOSE: To check if the current MCI device is Playing
        ' RETURNS:  t/f   True if playing, False otherwise
        '
        Get
            Dim rtnS As String = Space(7), returnS As String

            returnS = "status song mode"
            ' MCI counts the closing NUL in the size, so the 7 characters take 8.
            mciSendString(returnS, rtnS, Len(rtnS) + 1, 0)

            ' Exact comparison, so "paused", "stopped" or any other mode gives False.
            If rtnS = "playing" Then
                _isPlaying = True
            Else
                _isPlaying = False
            End If

            isPlaying = _isPlaying

            'some cleanup
            rtnS = Nothing
            _isPlaying = Nothing

        End Get
    End Property

#End Region

End Class
