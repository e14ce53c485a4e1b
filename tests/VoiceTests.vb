Imports System.Threading

''' <summary>One Speaker.exe beside the server stand-in with two voice commands, for the voice tests.</summary>
Public Class VoiceFixture
    Implements IDisposable
    ''' <summary>
    ''' One Rig and one Speaker.exe serve every VoiceTests test.
    ''' </summary>
    Public ReadOnly R As New Rig

    Public Sub New()
        ' The command timeout is 8. VoiceTests.Dispose and the timeout test sleep 8.5 seconds to
        ' let it run out.
        Rig.Seed("Voice", "lMainLeft", "0", "lMainTop", "0", "gAutoConnectTimeout", "1", "gCommandTimeout", "8")
        R.StartServer("""turn on the ?kitchen lights"" ""what time is it""")
        R.StartConnected("Voice")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        R.Dispose()
    End Sub
End Class

''' <summary>Listening, the grammar, attention, commands and confirmation.</summary>
Public Class VoiceTests
    Implements IClassFixture(Of VoiceFixture), IDisposable
    Private ReadOnly r As Rig
    ''' <summary>
    ''' This is the same grammar file name that Rig.StartSpeaker deletes for the instance "Voice".
    ''' </summary>
    Private Shared ReadOnly GrammarFile As String = Path.Combine(Rig.Folder, "Grammar", "Grammar_" & Net.Dns.GetHostName() & "#Voice_Final.xml")

    Public Sub New(ByVal fixture As VoiceFixture)
        r = fixture.R
        ' Each test starts in mode 1, and the modes map as 1 attention, 2 command and 3 confirm,
        ' as ListeningCallsAndVRChangedRebuildsTheGrammar checks.
        r.Type("SetListenMode 1")
        Quiet()
    End Sub

    ''' <summary>Lets the command timeout (8 s, seeded) of this test run out: its timer, once started, returns to attention mode whatever the mode is then.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.Sleep(8500)
    End Sub

    ''' <summary>Waits until the speaker has said what it was asked to, so that it listens again.</summary>
    Private Sub Quiet()
        ' The first pause lets speech that was just asked for make the speaker busy. The last
        ' pause gives it time to listen again after it goes idle.
        Thread.Sleep(300)
        Rig.Until(Function() r.Type("IsBusy") = "False")
        Thread.Sleep(300)
    End Sub

    ''' <summary>Says words and returns the stand-in's lines that follow within a second and a half.</summary>
    Private Function Hear(ByVal words As String) As String()
        Dim from As Integer = Rig.Count(r.ServerLines)
        r.Say(words)
        Thread.Sleep(1500)
        Dim lines As String() = r.ServerLines.Skip(from).ToArray()
        Quiet()
        Return lines
    End Function

    Private Shared Function Spoken(ByVal text As String) As Predicate(Of String)
        ' This matches a SpeakFromClient call whose first argument is exactly the text.
        Return Function(l) l.StartsWith("CALL SpeakFromClient(""" & text & """")
    End Function

    Private Shared Function Recognized(ByVal words As String, ByVal rule As Integer) As Predicate(Of String)
        ' This matches a Recognize call that carries the recognized words and the rule number.
        Return Function(l) l.StartsWith("CALL Recognize(") AndAlso l.Contains(", """ & words & """, " & rule & ", ")
    End Function

    <Fact>
    Public Sub AttentionThenACommandAnUnknownSentenceAndTheIgnorePhrase()
        ' The attention word is matched ignoring case. It switches to mode 2, and the reply is the
        ' "yes sire" phrase sent at login.
        Assert.Contains(Hear("Computer"), Spoken("yes sire"))
        Assert.Equal("2", r.Type("GetListenMode"))
        Assert.Contains(Hear("turn on the lights"), Recognized("turn on the lights", 1))
        Assert.Contains(Hear("open the pod bay doors"), Spoken("I don't understand"))
        Assert.Equal("2", r.Type("GetListenMode"))
        ' The ignore phrase is repeated back and returns the speaker to attention mode.
        Assert.Contains(Hear("good bye"), Spoken("good bye"))
        Assert.Equal("1", r.Type("GetListenMode"))
    End Sub

    <Fact>
    Public Sub NoCommandForTheCommandTimeoutReturnsToAttention()
        Hear("computer")
        Assert.Equal("2", r.Type("GetListenMode"))
        ' With no command for the 8-second timeout, the speaker returns to mode 1, and a command
        ' sentence is then ignored.
        Thread.Sleep(8500)
        Assert.Equal("1", r.Type("GetListenMode"))
        Assert.Empty(Hear("what time is it"))
    End Sub

    <Fact>
    Public Sub ConfirmationReportsYesAndNo()
        r.Type("SetVRState CONFIRM")
        ' In confirm mode, "yes please" is reported as "yes" with rule 94001. "no thank you" and
        ' plain "no" are both reported as "no" with rule 94002.
        Assert.Contains(Hear("yes please"), Recognized("yes", 94001))
        Assert.Contains(Hear("no thank you"), Recognized("no", 94002))
        Assert.Contains(Hear("no"), Recognized("no", 94002))
    End Sub

    <Fact>
    Public Sub EachModeListensOnlyForItsOwnRules()
        ' In attention mode, command and confirm sentences get nothing.
        Assert.Empty(Hear("turn on the lights"))
        Assert.Empty(Hear("yes please"))
        r.Type("SetVRState CONFIRM")
        ' Confirm mode ignores both commands and the attention word.
        Assert.Empty(Hear("what time is it"))
        Assert.Empty(Hear("computer"))
        r.Type("SetVRState COMMAND")
        ' Command mode answers the attention word and the no phrase as unknown sentences.
        Assert.Contains(Hear("computer"), Spoken("I don't understand"))
        Assert.Contains(Hear("no thank you"), Spoken("I don't understand"))
    End Sub

    <Fact>
    Public Sub OptionalWordsMayBeLeftOutButNoOtherWord()
        r.Type("SetVRState COMMAND")
        Assert.Contains(Hear("turn on the kitchen lights"), Recognized("turn on the kitchen lights", 1))
        ' Capital letters and a trailing "!" still match.
        Assert.Contains(Hear("Turn on the lights!"), Recognized("turn on the lights", 1))
        ' Leaving out a word that is not optional fails, and so does adding a word.
        Assert.Contains(Hear("turn on lights"), Spoken("I don't understand"))
        Assert.Contains(Hear("turn on the kitchen lights now"), Spoken("I don't understand"))
    End Sub

    <Fact>
    Public Sub TheListenButtonAndTheRecognitionMenuToggleListening()
        r.Type("StopListen")
        r.Type("SetListenMode 0")
        ' The listen button at 225, 162 starts listening in mode 1 from mode 0, and the grammar
        ' file is written.
        Rig.Click(225, 162)
        Assert.Equal("True", r.Type("GetListenStatus"))
        Assert.Equal("1", r.Type("GetListenMode"))
        Assert.True(File.Exists(GrammarFile))
        Assert.Contains(Hear("computer"), Spoken("yes sire"))
        Rig.Click(225, 162)
        Assert.Equal("False", r.Type("GetListenStatus"))
        Assert.Empty(Hear("computer"))

        ' These two clicks open the recognition menu and choose its item. Listening turns on, and
        ' gIsListening True is saved in the instance's ini section.
        Rig.Click(183, 15)
        Rig.Click(220, 39)
        Assert.Equal("True", r.Type("GetListenStatus"))
        Assert.Equal("True", New CiniFile With {.INIFile = Path.Combine(Rig.Folder, "Config", "Speaker.ini")}.GetFile("voice-Settings", "gIsListening"))
    End Sub

    <Fact>
    Public Sub ListeningCallsAndVRChangedRebuildsTheGrammar()
        r.Type("StopListen")
        Assert.Equal("False", r.Type("GetListenStatus"))
        r.Type("StartListen")
        Assert.Equal("True", r.Type("GetListenStatus"))
        r.Type("SetVRState COMMAND")
        Assert.Equal("2", r.Type("GetListenMode"))
        r.Type("SetVRState CONFIRM")
        Assert.Equal("3", r.Type("GetListenMode"))
        r.Type("SetVRState ATTENTION")
        Assert.Equal("1", r.Type("GetListenMode"))
        ' SetSpeaker answers "(nothing)" for any name, known or not.
        Assert.Equal("(nothing)", r.Type("SetSpeaker ""Default Speaker"""))
        Assert.Equal("(nothing)", r.Type("SetSpeaker ""Nobody"""))
        Assert.Contains(Hear("computer"), Spoken("yes sire"))

        r.Send("commands ""open the garage""")
        r.Type("VRChanged")
        Rig.Until(Function() File.Exists(GrammarFile) AndAlso File.ReadAllText(GrammarFile).Contains("open the garage"))
        Quiet()
        Hear("computer")
        Assert.Contains(Hear("open the garage"), Recognized("open the garage", 1))
        ' The fixture's command list is put back, so later tests see the grammar they expect.
        r.Send("commands ""turn on the ?kitchen lights"" ""what time is it""")
        r.Type("VRChanged")
        Rig.Until(Function() File.Exists(GrammarFile) AndAlso File.ReadAllText(GrammarFile).Contains("what time"))
    End Sub

End Class

''' <summary>Speakers with recognition off, and with the "I don't understand" option off.</summary>
Public Class VoiceOptionTests

    <Fact>
    Public Sub WithRecognitionDisabledAMessageSaysSo()
        Using r As New Rig
            ' With recognition disabled, the listen button leads to a window titled "Speaker", and
            ' listening stays off.
            Rig.Seed("NoVoice", "lMainLeft", "0", "lMainTop", "0", "gVREnabled", "False")
            r.StartServer()
            r.StartConnected("NoVoice")
            Rig.Click(225, 162)
            ' xdotool prints a window id only when a window with that exact title exists.
            Rig.Until(Function() Rig.Tool("xdotool", "search --name ""^Speaker$""") <> "")
            Assert.Equal("False", r.Type("GetListenStatus"))
        End Using
    End Sub

    <Fact>
    Public Sub WithTheOptionOffAnUnknownSentenceIsNotAnswered()
        Using r As New Rig
            ' With gSpeakFalseVR False, the unknown sentence gets no reply. The known sentence
            ' said after it is still recognized, which shows that the first one was heard.
            Rig.Seed("Silent", "gSpeakFalseVR", "False", "gAutoConnectTimeout", "1")
            r.StartServer("""what time is it""")
            r.StartConnected("Silent")
            ' Command mode is set directly, without saying the attention word.
            r.Type("SetListenMode 2")
            Thread.Sleep(500)
            Dim from As Integer = Rig.Count(r.ServerLines)
            r.Say("open the pod bay doors")
            r.Say("what time is it")
            Rig.WaitFor(r.ServerLines, "CALL Recognize(""what time is it""", from)
            Assert.DoesNotContain(r.ServerLines.Skip(from), Function(l) l.StartsWith("CALL SpeakFromClient("))
        End Using
    End Sub

End Class
