Imports System.Threading

''' <summary>One Speaker.exe beside the server stand-in for the speaking tests, its window at 0, 0.</summary>
Public Class SpeakerFixture
    Implements IDisposable
    ''' <summary>
    ''' Through IClassFixture, one Rig and one Speaker.exe serve every test in SpeakingTests, so
    ''' state carries over from test to test.
    ''' </summary>
    Public ReadOnly R As New Rig
    Public ReadOnly Files As String = Path.Combine(Path.GetTempPath(), "speaker-files-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Files)
        ' The window is seeded at 0, 0 so that the fixed Click coordinates in the tests hit its
        ' buttons.
        Rig.Seed("Calls", "lMainLeft", "0", "lMainTop", "0", "gAutoConnectTimeout", "1")
        Rig.Seed("Default", "NTimeToStay", "1500")
        R.StartServer()
        R.StartConnected("Calls")
    End Sub

    ''' <summary>A file on the stand-in's side: a tone of seconds (a WAV), or size random bytes.</summary>
    Public Function MakeFile(ByVal name As String, Optional ByVal seconds As Integer = 0, Optional ByVal size As Integer = 0) As String
        Dim file As String = Path.Combine(Files, name)
        If seconds > 0 Then
            ' sox writes a 440 Hz tone at 22050 samples per second and 16 bits. For 2 seconds that
            ' is 22050 × 2 × 2 = 88200 data bytes plus a 44-byte header, which gives the 88244 the
            ' tests pass. One second gives 44144 and three seconds give 132344.
            Rig.Tool("sox", "-n -r 22050 -b 16 """ & file & """ synth " & seconds & " sine 440")
        Else
            ' An upper bound of size - 1 gives exactly size bytes.
            Dim data(size - 1) As Byte
            ' Seeding Random with the size makes each size always produce the same bytes.
            Dim random As New Random(size)
            random.NextBytes(data)
            IO.File.WriteAllBytes(file, data)
        End If
        Return file
    End Function

    Public Function Local(ByVal name As String) As String
        ' This is the speaker's local copy of a fetched file, compared byte for byte with the
        ' original.
        Return Path.Combine(Rig.Folder, "wave_files", name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        R.Dispose()
    End Sub
End Class

''' <summary>What the server asks of the speaker, typed on the stand-in.</summary>
Public Class SpeakingTests
    Implements IClassFixture(Of SpeakerFixture)
    Private ReadOnly f As SpeakerFixture
    Private ReadOnly r As Rig

    Public Sub New(ByVal fixture As SpeakerFixture)
        f = fixture
        r = fixture.R
        ' Each test begins unmuted and idle, whatever the previous test left behind.
        r.Type("UnMuteAudio")
        Rig.Until(Function() r.Type("IsBusy") = "False")
    End Sub

    Private Function From() As Integer
        ' Marks like this let waits and Skip look only at lines printed after the point where they
        ' were taken.
        Return Rig.Count(r.ServerLines)
    End Function

    Private Function Heard() As Integer
        Return Rig.Count(r.SpeakerLines)
    End Function

    <Fact>
    Public Sub SpeakTextSpeaksAndSaysSpeakDoneWhenFinished()
        Dim s As Integer = From(), h As Integer = Heard()
        ' The answer comes while speech is still running: IsBusy is True and there is no SpeakDone
        ' yet. SpeakDone follows only after the speech line is printed.
        r.Type("SpeakText ""the garage door is open"" False")
        Assert.Equal("True", r.Type("IsBusy"))
        Assert.DoesNotContain(r.ServerLines.Skip(s), Function(l) l.Contains("SpeakDone"))
        Rig.WaitFor(r.SpeakerLines, "[speech] English (America) on Stand-in wave output", h, Function(l) l.EndsWith(": the garage door is open"))
        Rig.WaitFor(r.ServerLines, "CALL SpeakDone(", s)
        Assert.Equal("False", r.Type("IsBusy"))
    End Sub

    <Fact>
    Public Sub PlayWaveFileFetchesTheFilePlaysItAndSaysSpeakDone()
        Dim tone As String = f.MakeFile("tone.wav", seconds:=2)
        Dim s As Integer = From(), h As Integer = Heard()
        r.Type("PlayWaveFile " & tone & " 88244")
        ' Parts are asked for from byte 1. The 88244 bytes fit in one part.
        Rig.WaitFor(r.ServerLines, "CALL GetFilePart(""" & tone & """, 1, 88244)", s)
        Assert.Equal(File.ReadAllBytes(tone), File.ReadAllBytes(f.Local("tone.wav")))
        ' The player line reports the tone's length of 2.00 seconds.
        Rig.WaitFor(r.SpeakerLines, "[AxWindowsMediaPlayer4] playing", h, Function(l) l.Contains("tone.wav (2.00 s"))
        Assert.Equal("True", r.Type("IsBusy"))
        Rig.WaitFor(r.ServerLines, "CALL SpeakDone(", s)

        s = From()
        r.Type("AudioPlayDone")
        Rig.WaitFor(r.ServerLines, "CALL WaveDone(", s)
    End Sub

    <Fact>
    Public Sub FilesAreFetchedInPartsOf100000ByteForByte()
        ' With parts of 100000 and offsets starting at 1: 100000 bytes take one part; 100001 take
        ' "1, 100000" then "100001, 1"; 200000 take two full parts.
        For Each size As Integer In {100000, 100001, 200000}
            Dim name As String = "part" & size & ".bin"
            Dim file As String = f.MakeFile(name, size:=size)
            Dim s As Integer = From()
            r.Type("PlayWaveFile " & file & " " & size)
            ' The lines are collected without waiting, so every part request must have been made
            ' before PlayWaveFile answers.
            Dim parts As String() = r.ServerLines.Skip(s).Where(Function(l) l.StartsWith("CALL GetFilePart(")).ToArray()
            Dim expected As New List(Of String) From {"1, 100000"}
            If size = 100001 Then expected.Add("100001, 1")
            If size = 200000 Then expected.Add("100001, 100000")
            Assert.Equal(expected.Select(Function(p) "CALL GetFilePart(""" & file & """, " & p & ")"), parts)
            Assert.Equal(IO.File.ReadAllBytes(file), IO.File.ReadAllBytes(f.Local(name)))
            Rig.WaitFor(r.ServerLines, "CALL SpeakDone(", s)
        Next
    End Sub

    <Fact>
    Public Sub TheCachedFileIsFetchedAgainOnlyWhenNewerOnTheServerOrEmpty()
        Dim file As String = f.MakeFile("cached.bin", size:=5000)
        Dim fetches As Func(Of Integer, Integer) = Function(s) r.ServerLines.Skip(s).Count(Function(l) l.StartsWith("CALL GetFilePart("))
        Dim s0 As Integer = From()
        r.Type("PlayWaveFile " & file & " 5000")
        ' Played twice, the unchanged file is fetched once. The GetFileDate call shows that the
        ' server's date is checked instead.
        r.Type("PlayWaveFile " & file & " 5000")
        Assert.Equal(1, fetches(s0))
        Assert.Contains(r.ServerLines.Skip(s0), Function(l) l.StartsWith("CALL GetFileDate("))

        ' Moving the server copy an hour later makes it newer than the cache, so it is fetched
        ' again.
        IO.File.SetLastWriteTime(file, DateTime.Now.AddHours(1))
        Dim s1 As Integer = From()
        r.Type("PlayWaveFile " & file & " 5000")
        Assert.Equal(1, fetches(s1))

        IO.File.SetLastWriteTime(file, DateTime.Now.AddHours(-1))
        ' Now the server copy is older, but the cached copy is emptied. It is still fetched once,
        ' and the cache is back to 5000 bytes.
        IO.File.WriteAllBytes(f.Local("cached.bin"), New Byte() {})
        Dim s2 As Integer = From()
        r.Type("PlayWaveFile " & file & " 5000")
        Assert.Equal(1, fetches(s2))
        Assert.Equal(5000, New FileInfo(f.Local("cached.bin")).Length)
    End Sub

    <Fact>
    Public Sub MediaPlayAndEachMediaFunction()
        Dim song As String = f.MakeFile("song.wav", seconds:=3)
        Dim h As Integer = Heard()
        r.Type("MEDIAPlay " & song & " 132344")
        ' MEDIAPlay shows on player 3, while PlayWaveFile shows on player 4.
        Rig.WaitFor(r.SpeakerLines, "[AxWindowsMediaPlayer3] playing", h, Function(l) l.Contains("song.wav (3.00 s"))
        ' The doubled quotes put an empty argument "" on the typed line.
        Assert.Equal("True", r.Type("MEDIAFunction MEDIA_STATUS_GET """""))
        r.Type("MEDIAFunction MEDIA_VOLUME_SET 30")
        Assert.Equal("30", r.Type("MEDIAFunction MEDIA_VOLUME_GET """""))
        ' MEDIA_PLAY on a playing file leaves the status False until MEDIA_UNPAUSE sets it True
        ' again.
        r.Type("MEDIAFunction MEDIA_PLAY """"")
        Assert.Equal("False", r.Type("MEDIAFunction MEDIA_STATUS_GET """""))
        r.Type("MEDIAFunction MEDIA_UNPAUSE """"")
        Assert.Equal("True", r.Type("MEDIAFunction MEDIA_STATUS_GET """""))
        r.Type("MEDIAFunction MEDIA_STOP """"")
        Assert.Equal("False", r.Type("MEDIAFunction MEDIA_STATUS_GET """""))
        h = Heard()
        r.Type("MEDIAFunction MEDIA_MUTE """"")
        r.Type("MEDIAFunction MEDIA_UNPAUSE """"")
        ' Playback resumes with the volume of 30 kept and the player muted.
        Rig.WaitFor(r.SpeakerLines, "[AxWindowsMediaPlayer3] playing", h, Function(l) l.EndsWith("volume 30, muted)"))
        r.Type("MEDIAFunction MEDIA_UNMUTE """"")
        r.Type("MEDIAFunction MEDIA_STOP """"")
        Assert.Equal(song, r.Type("MEDIAFunction MEDIA_FILENAME_GET """""))
        ' MEDIA_FILENAME_SET changes the name that MEDIA_FILENAME_GET reports.
        r.Type("MEDIAFunction MEDIA_FILENAME_SET /music/other.mp3")
        Assert.Equal("/music/other.mp3", r.Type("MEDIAFunction MEDIA_FILENAME_GET """""))
    End Sub

    <Fact>
    Public Sub SpeakToFileWritesTheSpeechIntoAWaveFile()
        Dim target As String = Path.Combine(f.Files, "spoken.wav")
        r.Type("SpeakToFile ""one two three four five six seven eight"" " & target)
        Dim seconds As Double = SpeechLib.SpVoice.WaveSeconds(target)
        ' Eight spoken words are expected to give a file between 2 and 8 seconds long.
        Assert.InRange(seconds, 2.0, 8.0)

        Dim h As Integer = Heard()
        ' The optional third argument chooses the voice, and the speech line names it.
        r.Type("SpeakToFile ""guten tag"" " & target & " German")
        Rig.WaitFor(r.SpeakerLines, "[speech] German into " & target, h)
    End Sub

    <Fact>
    Public Sub MutedSpeechAndWavesAreNotPlayedButStillReported()
        r.Type("MuteAudio")
        Assert.Equal("True", r.Type("GetMuteStatus"))
        Dim tone As String = f.MakeFile("muted.wav", seconds:=1)
        Dim s As Integer = From(), h As Integer = Heard()
        r.Type("PlayWaveFile " & tone & " 44144")
        ' While muted, WaveDone and SpeakDone are still reported, but nothing is fetched and
        ' nothing is played.
        Rig.WaitFor(r.ServerLines, "CALL WaveDone(", s)
        r.Type("SpeakText ""nobody hears this"" False")
        Rig.WaitFor(r.ServerLines, "CALL SpeakDone(", s)
        ' The pause lets any late player or speech line arrive before the count is compared.
        Thread.Sleep(1000)
        Assert.Equal(h, Heard())
        Assert.DoesNotContain(r.ServerLines.Skip(s), Function(l) l.StartsWith("CALL GetFilePart("))
        r.Type("UnMuteAudio")
        Assert.Equal("False", r.Type("GetMuteStatus"))
    End Sub

    <Fact>
    Public Sub TheMuteButtonTogglesMute()
        ' These coordinates hit the mute button of the window seeded at 0, 0. A second click at
        ' 576 turns mute off again.
        Rig.Click(225, 128)
        Assert.Equal("True", r.Type("GetMuteStatus"))
        Dim h As Integer = Heard()
        r.Type("SpeakText ""muted by the button"" False")
        ' The wait starts one line back, so a SpeakDone that is already the last line is still
        ' found.
        Rig.WaitFor(r.ServerLines, "CALL SpeakDone(", From() - 1)
        Rig.Click(225, 128)
        Assert.Equal("False", r.Type("GetMuteStatus"))
        Assert.Equal(h, Heard())
    End Sub

    <Fact>
    Public Sub SetVolumeTakesZeroToHundredOnly()
        r.Type("SetVolume 40")
        Assert.Equal("40", r.Type("GetVolume"))
        ' 150 is outside 0 to 100, so it is ignored and 40 remains.
        r.Type("SetVolume 150")
        Assert.Equal("40", r.Type("GetVolume"))
    End Sub

    <Fact>
    Public Sub PausedSpeechWaitsAndStopSpeakingCutsItShort()
        Dim s As Integer = From()
        r.Type("SpeakText ""this is a long sentence that takes the speaker several seconds to say from its beginning to its very end"" False")
        Assert.Equal("12", r.Type("GetPauseStatus"))
        r.Type("PauseAudio")
        ' Eight seconds of pause still leave the speaker busy, so the pause holds the speech.
        ' StopSpeaking then ends it within 1.5 seconds.
        Thread.Sleep(8000)
        Assert.Equal("True", r.Type("IsBusy"))
        r.Type("UnPauseAudio")
        r.Type("StopSpeaking")
        Thread.Sleep(1500)
        Assert.Equal("False", r.Type("IsBusy"))
        Assert.Equal("4", r.Type("GetPauseStatus"))
        Rig.WaitFor(r.ServerLines, "CALL SpeakDone(", s)
    End Sub

    <Fact>
    Public Sub SendMessageShowsABalloonOnlyWhenAsked()
        ' A balloon from an earlier test may still be showing. Because BalloonShown samples one
        ' pixel, the test waits up to 60 seconds for it to clear.
        Rig.Until(Function() Not Rig.BalloonShown(), 60)
        ' SendMessage with False answers 0 and shows no balloon. With True it does show one.
        Assert.Equal("0", r.Type("SendMessage ""quietly logged"" False"))
        Thread.Sleep(1000)
        Assert.False(Rig.BalloonShown())
        r.Type("SendMessage ""the front door is open"" True")
        Thread.Sleep(1000)
        Assert.True(Rig.BalloonShown())
    End Sub

    <Fact>
    Public Sub SpokenTextShowsABalloon()
        Rig.Until(Function() Not Rig.BalloonShown(), 60)
        r.Type("SpeakText ""a balloon for this"" False")
        Thread.Sleep(1000)
        Assert.True(Rig.BalloonShown())
    End Sub

    <Fact>
    Public Sub VoiceAndSpeed()
        ' SetVoice answers 1 when a voice matches and 0 when none does, and a failed call keeps
        ' the current voice. Matching ignores case, and GetVoiceName reports the voice's own
        ' spelling.
        Assert.Equal("1", r.Type("SetVoice ""German"""))
        Assert.Equal("German", r.Type("GetVoiceName"))
        Assert.Equal("0", r.Type("SetVoice ""No Such Voice"""))
        Assert.Equal("German", r.Type("GetVoiceName"))
        Assert.Equal("1", r.Type("SetVoice ""english (america)"""))
        Assert.Equal("English (America)", r.Type("GetVoiceName"))
        ' SetSpeakingSpeed answers the previous speed: setting 3 answers 0, and setting back to 0
        ' answers 3.
        Assert.Equal("0", r.Type("SetSpeakingSpeed 3"))
        Assert.Equal("3", r.Type("SetSpeakingSpeed 0"))
    End Sub

End Class
