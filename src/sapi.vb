' Wraps the Microsoft Speech API voice and in-process recognizer, and runs a listen-mode state
' machine around a grammar built by gSpeakHost. InitTTS and InitVR create the voice, recognition
' context and grammar object that the other methods use, so they come before Init, which fetches
' phrases, applies the output device and enters the first mode. SetListenMode writes the grammar
' file if it is missing, loads it once, and calls StartListening, which switches grammar rules on
' or off by rule ID for the current ListenMode. Recognition results are rewritten, reported to
' gSpeakHost, and the exit and attention rules change the mode. Speak turns the recognizer off
' while output plays; IsSpeaking and the 200 ms TmrListen turn it back on, and TmrCommands returns
' commands mode to attention after gCommandTimeout seconds.
Option Explicit On
Imports Microsoft.VisualBasic.FileIO
Imports HomeSeerAPI
Imports System.Text
Imports System.IO
Public Class sapi
    ''' <summary>
    ''' The text-to-speech voice created by InitTTS; every speak, voice, output, rate and volume
    ''' method goes through it.
    ''' </summary>
    Private WithEvents gSP As SpeechLib.SpVoice
    ''' <summary>
    ''' Declared WithEvents so its Recognition and FalseRecognition events reach the handlers below;
    ''' InitVR limits its events to those two kinds.
    ''' </summary>
    Private WithEvents RecoContext As SpeechLib.SpInProcRecoContext
    Dim Recognizer As SpeechLib.ISpeechRecognizer
    ''' <summary>
    ''' A class-level field that GetDeviceList, GetVoiceList, SetOutput and SetVoice reuse as their
    ''' loop variable, so after a loop it holds the last token visited.
    ''' </summary>
    Dim Token As SpeechLib.ISpeechObjectToken
    Dim Grammar As SpeechLib.ISpeechRecoGrammar
    ''' <summary>
    ''' SetSpeaker leaves this on the last profile it examined, matched or not.
    ''' </summary>
    Dim tokenObject As SpeechLib.SpObjectToken ' set a currently selected Token
    Dim theRecognizers As SpeechLib.ISpeechObjectTokens
    Dim gRules As SpeechLib.ISpeechGrammarRules
    Dim gRule As SpeechLib.ISpeechGrammarRule
    Dim State As SpeechLib.ISpeechGrammarRuleState

    ''' <summary>
    ''' Saved by SetListenMode only when it switches from a listening mode into MODE_NOT_LISTENING.
    ''' </summary>
    Public LastListenMode As listen_modes = listen_modes.MODE_COMMANDS
    ''' <summary>
    ''' The mode last requested; SetListenMode sets it before starting the recognizer because
    ''' StartListening reads it to pick the rule states.
    ''' </summary>
    Public ListenMode As listen_modes
    ''' <summary>
    ''' Whether the recognizer has really been set active; it can be false while gIsListening is
    ''' true, as after Speak, and StartListening and StopListening only act when this flag calls for
    ''' a change.
    ''' </summary>
    Private ActuallyListening As Boolean

    ''' <summary>
    ''' Repeats every 200 ms once Init runs, turning recognition back on when it should be listening
    ''' but is not and nothing is being spoken.
    ''' </summary>
    Private WithEvents TmrListen As New System.Timers.Timer
    ''' <summary>
    ''' Armed by SetListenMode each time commands mode is entered and disabled when it fires.
    ''' </summary>
    Private WithEvents TmrCommands As New System.Timers.Timer

    Public TTSInitialized As Boolean

    Public VRInitialized As Boolean

    Public GrammarLoaded As Boolean = False
    ''' <summary>
    ''' A decimal language ID held as a string; InitVR replaces it with the recognizer's first
    ''' supported language, and CreateGrammarFile writes it in hex into the grammar, e.g. "1031"
    ''' gives Hex(1031) = "407".
    ''' </summary>
    Public VRLanguageID As String = "1033"

    ''' <summary>
    ''' Rule IDs that StartListening toggles and that the Recognition handler branches on for the
    ''' matched rule.
    ''' </summary>
    Public Const VC_EXIT As Integer = 94000
    Public Const VC_YES As Integer = 94001
    Public Const VC_NO As Integer = 94002
    Public Const VC_ATTENTION As Integer = 94003
    Public Const VC_ATTENTION_plus As Integer = 94004

    Public Enum listen_modes
        MODE_NOT_LISTENING = 0
        MODE_ATTENTION = 1
        MODE_COMMANDS = 2
        MODE_CONFIRM = 3
    End Enum


    ''' <summary>
    ''' Stops recognition if it is active, picks the first recognizer profile whose description
    ''' equals speaker_name exactly (case and spaces count), logs the outcome and then restarts
    ''' recognition.
    ''' </summary>
    Public Sub SetSpeaker(ByVal speaker_name As String)
        Dim ix As Integer
        Dim Found As Boolean = False
        Dim ReStart As Boolean = False

        If Me.ActuallyListening = True Then
            StopListening()
            ReStart = True
        End If

        Try
            Dim profiles As SpeechLib.ISpeechObjectTokens

            profiles = Me.RecoContext.Recognizer.GetProfiles("", "")
            For ix = 0 To profiles.Count - 1
                tokenObject = profiles.Item(ix)
                If (tokenObject.GetDescription() = speaker_name) Then
                    Me.RecoContext.Recognizer.Profile = tokenObject
                    Found = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            gMainForm.WriteLog("Error setting a new speaker: " & ex.Message)
            Exit Sub
        End Try

        If Found = False Then
            gMainForm.WriteLog("Warning, Voice recognition speaker " & speaker_name & " was not found on this system. Create the speaker in the Speech control panel.")
        Else
            gMainForm.WriteLog("Voice recognition speaker profile has been change to " & speaker_name)
        End If
        If ReStart = True Then
            StartListening(False)
        End If
    End Sub
    ''' <summary>
    ''' Returns "" when gSP is not set or the call fails.
    ''' </summary>
    Public Function GetCurrentAudioDevice() As String
        Dim Result As String = ""
        Try
            Result = gSP.AudioOutput.GetDescription
        Catch ex As Exception
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Returns the output device tokens; an empty collection when there are none or the call fails.
    ''' </summary>
    Public Function GetDeviceList() As Collection
        Dim tempCol1 As New Collection
        Try
            If gSP.GetAudioOutputs.Count > 0 Then
                For Each Token In gSP.GetAudioOutputs
                    tempCol1.Add(Token)
                Next
            End If
        Catch ex As Exception
        End Try
        Return tempCol1
    End Function
    ''' <summary>
    ''' Returns the installed voice tokens; an empty collection when there are none or the call
    ''' fails.
    ''' </summary>
    Public Function GetVoiceList() As Collection
        Dim tempCol1 As New Collection
        Try
            If gSP.GetVoices.Count > 0 Then
                For Each Token In gSP.GetVoices
                    tempCol1.Add(Token)
                Next
            End If
        Catch ex As Exception
        End Try
        Return tempCol1
    End Function
    ''' <summary>
    ''' Selects the first output whose description matches sOutput after trimming and lowercasing
    ''' both sides, e.g. " Speakers " matches "speakers"; with no match the output stays as it was.
    ''' </summary>
    Public Sub SetOutput(ByVal sOutput As String)
        On Error Resume Next
        If gSP.GetAudioOutputs.Count > 0 Then
            For Each Token In gSP.GetAudioOutputs
                If Token.GetDescription.Trim().ToLower = sOutput.Trim.ToLower Then
                    Me.gSP.AudioOutput = Token
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Matches voice descriptions the same trimmed, case-insensitive way as SetOutput; the
    ''' half-second silence below is queued even when no voice matched.
    ''' </summary>
    Public Sub SetVoice(ByVal sVoice As String)
        On Error Resume Next
        If gSP.GetVoices.Count > 0 Then
            For Each Token In gSP.GetVoices
                If Token.GetDescription.Trim.ToLower = sVoice.Trim.ToLower Then
                    Me.gSP.Voice = Token
                    GC.Collect() ' Maybe this will do some voice and SP memory leak cleanup??
                    Exit For
                End If
            Next
        End If
        'emulate a pause after setting the output voice... MS's internals are not thread safe 
        'and causes crashes here if we speak right away after the voice change. 
        Me.gSP.Speak("<Silence msec=""500""/>", SpeechLib.SpeechVoiceSpeakFlags.SVSFIsXML + SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)

    End Sub

    ''' <summary>
    ''' Returns the description of the current voice, or "" when no voice object exists.
    ''' </summary>
    Public Function GetVoiceName() As String
        On Error Resume Next
        'leave here, because sometimes the voice name is blank during creating and destroying
        'also throws exceptions during this.
        If gSP Is Nothing Then Return ""
        Token = Me.gSP.Voice
        Return (Token.GetDescription())
    End Function
    ''' <summary>
    ''' The value is passed straight to the voice's Rate; a failing assignment is ignored.
    ''' </summary>
    Public Sub SetSpeed(ByVal Speed As Integer)
        Try
            Me.gSP.Rate = Speed
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' On an exception the function ends without a Return, so it yields 0.
    ''' </summary>
    Public Function GetSpeed() As Integer
        Try
            Return Me.gSP.Rate
        Catch ex As Exception
        End Try
    End Function
    'Get or Set the volume
    Public Sub SetVolume(ByVal Vol As Integer)
        On Error Resume Next
        If (Vol >= 0) And (Vol < 101) Then
            Me.gSP.Volume = Vol
        End If
    End Sub
    Public Function GetVolume() As Short
        Return CShort(Me.gSP.Volume)
    End Function


    ''' <summary>
    ''' Writes the grammar XML once per host and instance; if the file already exists it is kept as
    ''' is, so new phrases reach the recognizer only after the file is removed.
    ''' </summary>
    Private Sub CreateGrammarFile()
        Dim Grammar As String = ""
        ' With host "pc1" and instance "a" this is gWorkingDir &
        ' "\Grammar\Grammar_pc1#a_Final.xml"; SetListenMode builds the same path to load it.
        Dim GrammarFile As String = gWorkingDir & "\Grammar\Grammar_" & gLocalHostName.Trim & "#" & gInstanceName.Trim & "_Final.xml"
        If File.Exists(GrammarFile) = True Then Exit Sub
        Try
            Grammar = gSpeakHost.CreateGrammar(gLocalHostName, gInstanceName, gAttentionPhrase, gYesPhrase, gNoPhrase, gIgnorePhrase)
            ' A Nothing or blank grammar is logged and no file is written, so the later load fails
            ' and sets gFatalProblem.
            If Grammar Is Nothing Then Grammar = ""
            If Grammar.Trim = "" Then
                gMainForm.WriteLog("Error creating grammar file! (CreateGrammar empty)")
                Exit Sub
            End If

            'replace the en-us code with our language name
            If VRLanguageID <> "1033" Then
                ' Only the exact text LANGID="409" is replaced.
                Grammar = Grammar.Replace("LANGID=""409""", "LANGID=""" & Hex(Val(VRLanguageID)) & """")
            End If

            ' A failure to create the folder is ignored here; the write below then throws and the
            ' outer Catch logs it.
            If System.IO.Directory.Exists(gWorkingDir & "\Grammar") = False Then
                Try
                    System.IO.Directory.CreateDirectory(gWorkingDir & "\Grammar")
                Catch
                End Try
            End If
            ' Overwrites any file with the system's default ANSI encoding.
            My.Computer.FileSystem.WriteAllText(GrammarFile, Grammar, False, Encoding.Default)
        Catch ex As Exception
            gMainForm.WriteLog("Error creating grammar file! : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Always returns 0. With VR enabled it records the mode, loads the grammar if needed and
    ''' restarts the recognizer with the rules for that mode.
    ''' </summary>
    Public Function SetListenMode(ByVal mode As listen_modes) As Integer
        Dim GrammarFile As String

        If gVREnabled = False Then
            Return 0
        End If

        ' Checking the current mode keeps a second NOT_LISTENING request from overwriting the
        ' saved mode with NOT_LISTENING.
        If mode = listen_modes.MODE_NOT_LISTENING And Me.ListenMode <> listen_modes.MODE_NOT_LISTENING Then
            Me.LastListenMode = Me.ListenMode
        End If


        CreateGrammarFile()
        GrammarFile = gWorkingDir & "\Grammar\Grammar_" & gLocalHostName.Trim & "#" & gInstanceName.Trim & "_Final.xml"

        Me.ListenMode = mode
        Select Case mode
            Case listen_modes.MODE_NOT_LISTENING
                ' This branch is the only place that clears gIsListening.
                If gIsListening = True Then
                    Me.StopListening()
                    gIsListening = False
                End If
            Case listen_modes.MODE_ATTENTION
                ' Stopping first clears ActuallyListening, since StartListening does nothing while
                ' it is true and would otherwise keep the old mode's rule states.
                If gIsListening = True Then
                    Me.StopListening()
                End If

                ' The grammar loads once until RebuildVR clears GrammarLoaded; a failed load sets
                ' gFatalProblem, which blocks every later load and leaves StartListening only
                ' reporting the error.
                If gFatalProblem = False And Me.GrammarLoaded = False Then
                    Try
                        Me.Grammar.CmdLoadFromFile(GrammarFile, SpeechLib.SpeechLoadOption.SLODynamic)
                        Me.GrammarLoaded = True
                    Catch ex As Exception
                        gFatalProblem = True
                        gMainForm.WriteLog("Error loading grammar file " & GrammarFile & " : " & ex.Message)
                    End Try
                End If

                If Me.GrammarLoaded Then
                    Try
                        Me.StartListening(False)
                    Catch ex As System.Exception
                        gMainForm.WriteLog("Exception enabling recognition (" & mode.ToString & "): " & ex.Message)
                    End Try
                End If

                gSpeakHost.Reset_mDoIt(gLocalHostName, gInstanceName)

                ' Set even when the grammar failed to load, so TmrListen keeps calling
                ' StartListening, which then shows the error status.
                gIsListening = True
            Case listen_modes.MODE_CONFIRM
                If gIsListening = True Then
                    Me.StopListening()

                End If

                ' Same load-once step as in attention mode, with the same gFatalProblem rule.
                If gFatalProblem = False And Me.GrammarLoaded = False Then
                    Try
                        Me.Grammar.CmdLoadFromFile(GrammarFile, SpeechLib.SpeechLoadOption.SLODynamic)
                        Me.GrammarLoaded = True
                    Catch ex As Exception
                        gFatalProblem = True
                        gMainForm.WriteLog("Error loading grammar file " & GrammarFile & " : " & ex.Message)
                    End Try
                End If

                If Me.GrammarLoaded Then
                    Try
                        Me.StartListening(False)
                    Catch ex As Exception
                        gMainForm.WriteLog("Exception enabling recognition (" & mode.ToString & "): " & ex.Message)
                    End Try
                End If

                gIsListening = True
            Case listen_modes.MODE_COMMANDS
                If gIsListening = True Then
                    Me.StopListening()
                End If
                ' Same load-once step again; commands mode differs only in arming the timeout
                ' below.
                If gFatalProblem = False And Me.GrammarLoaded = False Then
                    Try
                        Me.Grammar.CmdLoadFromFile(GrammarFile, SpeechLib.SpeechLoadOption.SLODynamic)
                        GrammarLoaded = True
                    Catch ex As Exception
                        gFatalProblem = True
                        gMainForm.WriteLog("Error loading grammar file " & GrammarFile & " : " & ex.Message)
                    End Try
                End If

                If GrammarLoaded Then
                    Try
                        StartListening(False)
                    Catch ex As System.Exception
                        gMainForm.WriteLog("Exception enabling recognition (" & mode.ToString & "): " & ex.Message)
                    End Try
                End If

                gIsListening = True
                ' Disabling before setting the interval restarts the countdown, so each entry gets
                ' the full timeout, e.g. gCommandTimeout 10 gives 10000 ms.
                Me.TmrCommands.Enabled = False
                Me.TmrCommands.Interval = (gCommandTimeout * 1000)
                Me.TmrCommands.Enabled = True
        End Select
        gMainForm.SyncListenMenu()
    End Function

    ''' <summary>
    ''' On failure TTSInitialized stays False and a message box reports the error.
    ''' </summary>
    Public Sub InitTTS()
        Try
            gSP = New SpeechLib.SpVoice
            TTSInitialized = True
        Catch ex As Exception
            MsgBox("Error initializing text-to-speech, probably not installed: " & ex.Message)
        End Try
    End Sub

    Public Sub InitVR()

        ' With VR disabled, the recognizer, context and grammar are never created.
        If gVREnabled = False Then Exit Sub

        Try
            Recognizer = New SpeechLib.SpInprocRecognizer
            Dim cat As New SpeechLib.SpObjectTokenCategory
            ' Reads the default audio input from the speech audio-input category and uses it as
            ' the recognizer's microphone.
            cat.SetId("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\AudioInput", False)
            Dim t As New SpeechLib.SpObjectToken
            t.SetId(cat.Default)
            Recognizer.AudioInput = t
            RecoContext = CType(Recognizer.CreateRecoContext(), SpeechLib.SpInProcRecoContext)

            RecoContext.EventInterests = SpeechLib.SpeechRecoEvents.SRERecognition Or SpeechLib.SpeechRecoEvents.SREFalseRecognition
            Dim x As SpeechLib.ISpeechRecognizerStatus = RecoContext.Recognizer.Status
            VRLanguageID = x.SupportedLanguages(0)
            ' All modes share this one grammar object; StartListening only changes which of its
            ' rules are active.
            Grammar = RecoContext.CreateGrammar(1)
            VRInitialized = True
        Catch ex As Exception
            gMainForm.WriteLog("Error initializing voice recognition, maybe not installed?: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after InitTTS and InitVR: fetches phrases, reapplies the output device, reloads the
    ''' grammar and enters attention or not-listening mode from gIsListening, then starts TmrListen.
    ''' </summary>
    Public Sub Init()
        On Error Resume Next
        ' Both timers raise Elapsed on the form's thread, as the recognition events and the
        ' form's own calls run, so their listen mode changes never overlap.
        TmrListen.SynchronizingObject = gMainForm
        TmrCommands.SynchronizingObject = gMainForm
        ' Setting the flag here makes the check below always fetch the phrases.
        gPhrasesChanged = True
        ' RebuildVR re-enters ListenMode, so this makes that first entry attention mode when
        ' listening was on.
        If gIsListening = True Then Me.ListenMode = listen_modes.MODE_ATTENTION

        If gPhrasesChanged Then
            GetPhrases()
        End If

        RebuildVR()
        If gIsListening Then
            SetListenMode(listen_modes.MODE_ATTENTION)
        Else
            SetListenMode(listen_modes.MODE_NOT_LISTENING)
        End If
        TmrListen.AutoReset = True
        TmrListen.Interval = 200
        TmrListen.Enabled = True


    End Sub

    ''' <summary>
    ''' The flag is cleared before the host call, so a failed call is not retried through Init's
    ''' check.
    ''' </summary>
    Public Sub GetPhrases()
        Try
            gPhrasesChanged = False
            gSpeakHost.SetAttentionPhrases(gAttentionPhrase, gAttentionAckPhrase, gIgnorePhrase, gIgnoreAckPhrase, gLocalHostName, gInstanceName)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns "" when there is no host or its call fails.
    ''' </summary>
    Private Function BuildAttentionMenu() As String

        If gSpeakHost Is Nothing = False Then
            Try
                Return gSpeakHost.GetAttentionMenu(gLocalHostName, gInstanceName)
            Catch ex As Exception
                gMainForm.WriteLog("Error in build attention menu: " & ex.Message)
            End Try
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Clearing GrammarLoaded makes SetListenMode reload the grammar file, which CreateGrammarFile
    ''' leaves untouched if it already exists.
    ''' </summary>
    Public Sub RebuildVR()
        On Error Resume Next

        SetOutput(gTTSDevice)

        GrammarLoaded = False
        SetListenMode(ListenMode)
    End Sub

    ''' <summary>
    ''' Rule ID 0 switches all top-level rules off, and the purge state discards queued audio;
    ''' ActuallyListening is cleared even when these calls throw.
    ''' </summary>
    Public Sub StopListening()
        If gVREnabled = False Then Exit Sub
        If Me.ActuallyListening = True Then
            Try
                Me.Grammar.CmdSetRuleIdState(0, SpeechLib.SpeechRuleState.SGDSInactive)
                Me.RecoContext.Recognizer.State = SpeechLib.SpeechRecognizerState.SRSInactiveWithPurge
            Catch ex As Exception
                gMainForm.WriteLog("Error in stop listen: " & ex.Message)
            End Try
            Me.ActuallyListening = False
        End If
        gMainForm.UpdateStatusVR("Not Listening")
    End Sub
    ''' <summary>
    ''' force lets it run in MODE_NOT_LISTENING; no rule states are changed then, and only the
    ''' recognizer is made active.
    ''' </summary>
    Public Sub StartListening(ByVal force As Boolean)
        If gVREnabled = False Then Exit Sub
        If Me.ListenMode <> listen_modes.MODE_NOT_LISTENING Or force = True Then
            If Me.ActuallyListening = False Then
                Try
                    If gFatalProblem = True Then

                    Else
                        ' Without a grammar it hands over to SetListenMode(MODE_ATTENTION), which
                        ' loads the file and calls back here; this ends because the load either
                        ' sets GrammarLoaded or sets gFatalProblem.
                        If Me.GrammarLoaded = False Then
                            SetListenMode(listen_modes.MODE_ATTENTION)
                        Else
                            Select Case ListenMode
                                Case listen_modes.MODE_ATTENTION
                                    ' Attention: every top-level rule off, then only the attention
                                    ' rule on.
                                    Me.Grammar.CmdSetRuleIdState(0, SpeechLib.SpeechRuleState.SGDSInactive)
                                    Me.Grammar.CmdSetRuleIdState(VC_ATTENTION, SpeechLib.SpeechRuleState.SGDSActive)
                                Case listen_modes.MODE_COMMANDS
                                    ' Commands: rule 0 turns all top-level rules on first, then
                                    ' yes, no and attention are turned off; the reverse order
                                    ' would switch them back on.
                                    Me.Grammar.CmdSetRuleIdState(0, SpeechLib.SpeechRuleState.SGDSActive)
                                    Me.Grammar.CmdSetRuleIdState(VC_YES, SpeechLib.SpeechRuleState.SGDSInactive)
                                    Me.Grammar.CmdSetRuleIdState(VC_NO, SpeechLib.SpeechRuleState.SGDSInactive)
                                    Me.Grammar.CmdSetRuleIdState(VC_ATTENTION, SpeechLib.SpeechRuleState.SGDSInactive)
                                Case listen_modes.MODE_CONFIRM
                                    ' Confirm: only the yes and no rules stay active.
                                    Me.Grammar.CmdSetRuleIdState(0, SpeechLib.SpeechRuleState.SGDSInactive)
                                    Me.Grammar.CmdSetRuleIdState(VC_YES, SpeechLib.SpeechRuleState.SGDSActive)
                                    Me.Grammar.CmdSetRuleIdState(VC_NO, SpeechLib.SpeechRuleState.SGDSActive)
                            End Select
                            Me.RecoContext.Recognizer.State = SpeechLib.SpeechRecognizerState.SRSActive

                            Me.ActuallyListening = True
                        End If
                    End If
                Catch ex As Exception
                    gMainForm.WriteLog("Error in StartListening: " & ex.Message)

                End Try
            End If
            ' The status is refreshed whenever the mode is listening or force is set, even when
            ' the recognizer was already active.
            If gFatalProblem = True Then
                gMainForm.UpdateStatusVR("Error loading the grammar or in starting listening mode.")
            ElseIf Me.ListenMode = listen_modes.MODE_ATTENTION Then
                gMainForm.UpdateStatusVR("Listening for Attention (" & gAttentionPhrase & ")")
            Else
                If Me.ListenMode = listen_modes.MODE_CONFIRM Then
                    gMainForm.UpdateStatusVR("Listening for Confirmation (" & gYesPhrase & " or " & gNoPhrase & ")")
                Else
                    gMainForm.UpdateStatusVR("Listening for Commands")
                End If
            End If
        End If
        gMainForm.SyncListenMenu()
    End Sub
    ''' <summary>
    ''' Text containing ":\" is played as a wave file path, e.g. "C:\x.wav"; anything else is spoken
    ''' asynchronously as SAPI XML.
    ''' </summary>
    Public Sub Speak(ByVal txt As String, ByVal wait As Boolean)
        Dim WaveFile As Boolean
        Try
            If InStr(txt, ":\") > 0 Then

                Try
                    gWavePlayer.FilenameSet(txt)
                    gWavePlayer.Play()
                    WaveFile = True
                Catch ex As Exception
                    gMainForm.WriteLog("Error speaking WAVE file: " & ex.Message)
                    Exit Sub
                End Try
            Else
                gSP.Speak(txt, SpeechLib.SpeechVoiceSpeakFlags.SVSFIsXML + SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
            End If
        Catch ex As Exception
            gMainForm.WriteLog("Error in Speak: " & ex.Message)
            Exit Sub
        End Try
        ' The recognizer is turned off after output starts; IsSpeaking or TmrListen turns it on
        ' again once gIsListening is still set.
        If gIsListening Then
            StopListening()
        End If
        ' A wave file is always waited for, whatever wait says; DoEvents keeps the form, and the
        ' timers tied to it, running during the wait.
        If WaveFile Then
            Do
                System.Threading.Thread.Sleep(100)
                System.Windows.Forms.Application.DoEvents()
            Loop Until gWavePlayer.IsPlaying = False
        Else

            ' Each poll of IsSpeaking may also restart listening once the speech ends.
            If wait Then
                Do
                    System.Threading.Thread.Sleep(100)
                    System.Windows.Forms.Application.DoEvents()
                Loop Until Me.IsSpeaking = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The purge flag drops current and queued speech and leaves only a half-second silence in the
    ''' queue.
    ''' </summary>
    Public Sub StopSpeaking()
        gSP.Speak("<Silence msec=""500""/>", SpeechLib.SpeechVoiceSpeakFlags.SVSFIsXML + SpeechLib.SpeechVoiceSpeakFlags.SVSFPurgeBeforeSpeak + SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync)
    End Sub
    ''' <summary>
    ''' Waits at most 10 ms for the voice queue; when it is empty, listening is restarted if
    ''' gIsListening is set, so a call can switch on the recognizer. An exception counts as not
    ''' speaking.
    ''' </summary>
    Public Function IsSpeaking() As Boolean
        Try
            If gSP.WaitUntilDone(10) = True Then
                IsSpeaking = False
                If gIsListening Then StartListening(False)
            Else
                IsSpeaking = True
            End If
        Catch
            IsSpeaking = False
        End Try
    End Function
    ''' <summary>
    ''' Errors from the voice are ignored.
    ''' </summary>
    Public Sub Pause()
        Try
            gSP.Pause()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Errors from the voice are ignored.
    ''' </summary>
    Public Sub UnPause()
        Try
            gSP.Resume()

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Rewrites the recognized text, reports it to gSpeakHost and handles the exit and attention
    ''' rules itself, e.g. "dim to twenty five" splits into dim, to, twenty, five; a NUMBER property
    ''' with FirstElement 2, two elements and value 25 gives dim, to, 25 and an empty slot, which is
    ''' rejoined as "dim to 25".
    ''' </summary>
    Private Sub RecoContext_Recognition(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal RecognitionType As SpeechLib.SpeechRecognitionType, ByVal Result As SpeechLib.ISpeechRecoResult) Handles RecoContext.Recognition
        Dim NumProps As Integer, i, k, c As Integer
        Dim s2() As String

        Dim SpokenString As String = ""
        Dim SpokenStringOriginal As String = ""
        Dim RuleId As Integer

        'retrieve the text
        On Error Resume Next 'generates an error, but it still works, odd
        ' GetText(0, -1, True) returns every element with display replacements applied.
        SpokenString = Result.PhraseInfo.GetText(0, -1, True)
        SpokenStringOriginal = SpokenString

        If Result.PhraseInfo.Properties Is Nothing Then
            'no properties

        Else
            NumProps = Result.PhraseInfo.Properties.Count
            ' Element indexes are used as positions in this split, which assumes each element is
            ' one space-separated word.
            s2 = Strings.Split(SpokenString)

            'The actual result will contain the values assigned to the strings listed in the Property='x' area of the xml definition
            'in the case of NUMBER, it actually will be returned with the original words, not the number (like if you said "1"
            'it would return "one" in the result. Thus the need to check the category object property for when the NUMBER tag is
            'used in the xml and replace it later with the actual value


            If NumProps > 0 Then
                For i = 0 To NumProps - 1

                    If Result.PhraseInfo.Properties.Item(i).Name = "NUMBER" Then
                        'look for the NUMBER tag in the returned values
                        k = Result.PhraseInfo.Properties.Item(i).FirstElement
                        'note that for Number properties, despite the returned result name being something like "two" if that were in the phrase,
                        'Ms passes it back to us as the number as corresponds to the number: 2. This is good, but ONLY happens with NUMBER
                        'text, not other substitutions.
                        s2(k) = CStr(Result.PhraseInfo.Properties.Item(i).Value)


                        If Result.PhraseInfo.Properties.Item(i).NumberOfElements > 1 Then
                            For c = 1 To Result.PhraseInfo.Properties.Item(i).NumberOfElements - 1
                                s2(k + c) = ""
                            Next
                        End If
                    End If

                    If Result.PhraseInfo.Properties.Item(i).Name = "TYPE_STRING" Then
                        'look for the TYPE_STRING tag in the returned values
                        'these will be the variable strings we have added but don't know exactly what they'll be before hand.
                        k = Result.PhraseInfo.Properties.Item(i).FirstElement
                        s2(k) = CStr(Result.PhraseInfo.Properties.Item(i).Value)

                        If Result.PhraseInfo.Properties.Item(i).NumberOfElements > 1 Then
                            For c = 1 To Result.PhraseInfo.Properties.Item(i).NumberOfElements - 1
                                s2(k + c) = ""
                            Next
                        End If
                    End If

                Next

                ' Emptied slots are skipped when the words are rejoined, so words covered by a
                ' property leave no extra spaces.
                SpokenString = ""
                For i = 0 To UBound(s2)
                    If s2(i) <> "" Then SpokenString = SpokenString & " " & s2(i)
                Next
                SpokenString = SpokenString.Trim

            End If

        End If

        'now retrieve the rule id number
        If SpokenString = "" Then
            SpokenString = "*"
        Else
            RuleId = Result.PhraseInfo.Rule.Id()
        End If

        ' Yes and no rules are passed on as plain "yes" and "no" whatever words matched.
        If RuleId = VC_YES Then SpokenString = "yes"
        If RuleId = VC_NO Then SpokenString = "no"

        ' SetLastVR still gets the unaltered original text; only the Recognize call below sees the
        ' yes/no replacement of it.
        gSpeakHost.SetLastVR(SpokenStringOriginal, SpokenString, RuleId, gLocalHostName, gInstanceName)
        If RuleId = VC_YES Then SpokenStringOriginal = "yes"
        If RuleId = VC_NO Then SpokenStringOriginal = "no"
        Select Case RuleId
            ' The exit rule speaks the ignore acknowledgement if one is set and returns to
            ' attention mode.
            Case VC_EXIT
                If gIgnoreAckPhrase <> "" Then
                    gSpeakHost.SpeakFromClient(gIgnoreAckPhrase, gLocalHostName & ":" & gInstanceName)
                End If
                Me.SetListenMode(listen_modes.MODE_ATTENTION)
            ' The attention rule speaks its acknowledgement and enters commands mode, which arms
            ' the command timeout.
            Case VC_ATTENTION
                If gAttentionAckPhrase <> "" Then
                    gSpeakHost.SpeakFromClient(gAttentionAckPhrase, gLocalHostName & ":" & gInstanceName)
                End If
                Me.SetListenMode(listen_modes.MODE_COMMANDS)
            Case Else
                gSpeakHost.Recognize(SpokenStringOriginal, SpokenString, RuleId, gLocalHostName, gInstanceName)
        End Select

    End Sub


    ''' <summary>
    ''' Maps "CONFIRM", "ATTENTION" and "COMMAND" to modes; any other string, including a
    ''' not-listening request, is ignored.
    ''' </summary>
    Public Sub SetVRState(ByVal state As String)
        Select Case state
            Case "CONFIRM"
                Me.SetListenMode(listen_modes.MODE_CONFIRM)
            Case "ATTENTION"
                Me.SetListenMode(listen_modes.MODE_ATTENTION)
            Case "COMMAND"
                Me.SetListenMode(listen_modes.MODE_COMMANDS)
            Case Else
        End Select
    End Sub

    Private Sub TmrListen_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TmrListen.Elapsed
        ' VB's And does not short-circuit, so IsSpeaking runs on every tick and may itself call
        ' StartListening.
        If gIsListening = True And Me.ActuallyListening = False And Me.IsSpeaking = False Then
            Me.StartListening(False)
        End If
    End Sub

    ''' <summary>
    ''' Only in commands mode and with gSpeakFalseVR set: speaks gDoNotUnderstand and re-enters
    ''' commands mode, which restarts the command timeout.
    ''' </summary>
    Private Sub RecoContext_FalseRecognition(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal Result As SpeechLib.ISpeechRecoResult) Handles RecoContext.FalseRecognition
        If gSpeakFalseVR = True Then
            If Me.ListenMode = listen_modes.MODE_COMMANDS Then
                Try
                    gSpeakHost.SpeakFromClient(gDoNotUnderstand, gLocalHostName & ":" & gInstanceName)
                Catch
                End Try
                SetListenMode(listen_modes.MODE_COMMANDS)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Disabling stops repeated firing. In MODE_NOT_LISTENING the mode is left alone.
    ''' </summary>
    Private Sub TmrCommands_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TmrCommands.Elapsed
        TmrCommands.Enabled = False
        ' The timer is only disabled when the mode changes elsewhere, so if commands mode moved on
        ' to confirm, this still returns to attention when the timeout runs out.
        If Me.ListenMode <> listen_modes.MODE_NOT_LISTENING Then
            SetListenMode(listen_modes.MODE_ATTENTION)
        End If
    End Sub

End Class
