' Stand-in for SpeechLib, the system speech engine's automation types (SAPI 5), which is not to be
' had here. Only the members the Speaker client calls. Speech is synthesized by espeak-ng and
' "played" on the stand-in output device by waiting its length (one line per utterance on
' standard error), or written to a WAV file. The microphone is stood in by text: each line on
' the program's standard input is one utterance, matched against the loaded grammar's rules.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace SpeechLib

    Public Enum SpeechVoiceSpeakFlags
        SVSFDefault = 0
        SVSFlagsAsync = 1
        SVSFPurgeBeforeSpeak = 2
        SVSFIsXML = 8
    End Enum

    Public Enum SpeechStreamFileMode
        SSFMOpenForRead = 0
        SSFMCreateForWrite = 3
    End Enum

    Public Enum SpeechLoadOption
        SLOStatic = 0
        SLODynamic = 1
    End Enum

    Public Enum SpeechRuleState
        SGDSInactive = 0
        SGDSActive = 1
    End Enum

    Public Enum SpeechRecognizerState
        SRSInactive = 0
        SRSActive = 1
        SRSActiveAlways = 2
        SRSInactiveWithPurge = 3
    End Enum

    <Flags()> Public Enum SpeechRecoEvents
        SRERecognition = 16
        SREFalseRecognition = 8192
    End Enum

    Public Enum SpeechRecognitionType
        SRTStandard = 0
    End Enum

    Public Interface ISpeechObjectToken
        ReadOnly Property Id As String
        Function GetDescription(Optional ByVal Locale As Integer = 0) As String
    End Interface

    Public Interface ISpeechObjectTokens
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Function Item(ByVal Index As Integer) As ISpeechObjectToken
    End Interface

    Public Interface ISpeechGrammarRules
    End Interface

    Public Interface ISpeechGrammarRule
    End Interface

    Public Interface ISpeechGrammarRuleState
    End Interface

    Public Class SpObjectToken
        Implements ISpeechObjectToken
        Private mId As String = ""
        Private mDescription As String = ""

        Public Sub New()
        End Sub

        Friend Sub New(ByVal id As String, ByVal description As String)
            mId = id
            mDescription = description
        End Sub

        Public Sub SetId(ByVal Id As String, Optional ByVal CategoryID As String = "", Optional ByVal CreateIfNotExist As Boolean = False)
            mId = Id
            mDescription = Id.Substring(Id.LastIndexOf("\"c) + 1)
        End Sub

        Public ReadOnly Property Id As String Implements ISpeechObjectToken.Id
            Get
                Return mId
            End Get
        End Property

        Public Function GetDescription(Optional ByVal Locale As Integer = 0) As String Implements ISpeechObjectToken.GetDescription
            Return mDescription
        End Function
    End Class

    Friend Class SpObjectTokens
        Inherits List(Of ISpeechObjectToken)
        Implements ISpeechObjectTokens

        Public ReadOnly Property Count1 As Integer Implements ISpeechObjectTokens.Count
            Get
                Return Count
            End Get
        End Property

        Public Function Item1(ByVal Index As Integer) As ISpeechObjectToken Implements ISpeechObjectTokens.Item
            Return Me(Index)
        End Function
    End Class

    Public Class SpObjectTokenCategory
        Private mId As String = ""

        Public Sub SetId(ByVal Id As String, Optional ByVal CreateIfNotExist As Boolean = False)
            mId = Id
        End Sub

        ''' <summary>The category's one token: the standard-input microphone for AudioInput.</summary>
        Public ReadOnly Property [Default] As String
            Get
                Return mId & "\TokenEnums\Standard input"
            End Get
        End Property
    End Class

    Public Class SpFileStream
        Public FileName As String

        Public Sub Open(ByVal FileName As String, Optional ByVal FileMode As SpeechStreamFileMode = SpeechStreamFileMode.SSFMOpenForRead, Optional ByVal DoEvents As Boolean = False)
            Me.FileName = FileName.Replace("\"c, Path.DirectorySeparatorChar)
            If FileMode = SpeechStreamFileMode.SSFMCreateForWrite Then File.WriteAllBytes(Me.FileName, New Byte() {})
        End Sub

        ''' <summary>
        ''' Close does nothing in this stub. SAPI's SpFileStream.Close closes the file.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    ''' <summary>Text to speech through espeak-ng, queued and spoken on a thread of its own.</summary>
    Public Class SpVoice
        Public Const OutputDeviceName As String = "Stand-in wave output"
        Private Shared ReadOnly voices As New SpObjectTokens
        Private ReadOnly queue As New Queue(Of String)
        Private worker As Thread
        Private busy As Boolean
        Private paused As Boolean
        Private purges As Integer
        Public Voice As ISpeechObjectToken
        Public Rate As Integer
        Public Volume As Integer = 100
        Public AudioOutput As ISpeechObjectToken = New SpObjectToken("AudioOutput\" & OutputDeviceName, OutputDeviceName)
        Public AudioOutputStream As SpFileStream

        Public Sub New()
            Voice = GetVoices().Item(0)
        End Sub

        ''' <summary>espeak-ng's voices, its American English first: id the language code, description the voice name.</summary>
        Public Function GetVoices(Optional ByVal RequiredAttributes As String = "", Optional ByVal OptionalAttributes As String = "") As ISpeechObjectTokens
            SyncLock voices
                If voices.Count = 0 Then
                    Dim listing As String = Run("--voices", Nothing)
                    For Each line As String In listing.Split(ControlChars.Lf).Skip(1)
                        Dim f() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                        If f.Length >= 4 Then voices.Add(New SpObjectToken(f(1), f(3).Replace("_"c, " "c)))
                    Next
                    ' The default voice first, as the engine lists it.
                    Dim english As ISpeechObjectToken = voices.Find(Function(t) t.Id = "en-us")
                    If english IsNot Nothing Then voices.Remove(english) : voices.Insert(0, english)
                End If
            End SyncLock
            Return voices
        End Function

        Public Function GetAudioOutputs(Optional ByVal RequiredAttributes As String = "", Optional ByVal OptionalAttributes As String = "") As ISpeechObjectTokens
            Return New SpObjectTokens From {AudioOutput}
        End Function

        ''' <summary>
        ''' The result is always 1. SAPI returns the stream number of the queued utterance.
        ''' </summary>
        Public Function Speak(ByVal Text As String, Optional ByVal Flags As SpeechVoiceSpeakFlags = SpeechVoiceSpeakFlags.SVSFDefault) As Integer
            SyncLock queue
                If (Flags And SpeechVoiceSpeakFlags.SVSFPurgeBeforeSpeak) <> 0 Then
                    queue.Clear()
                    purges += 1
                End If
                If (Flags And SpeechVoiceSpeakFlags.SVSFIsXML) = 0 Then Text = Text.Replace("&", "&amp;").Replace("<", "&lt;")
                queue.Enqueue(Text)
                If worker Is Nothing Then
                    worker = New Thread(AddressOf SpeakLoop)
                    worker.IsBackground = True
                    worker.Start()
                End If
                Monitor.PulseAll(queue)
            End SyncLock
            If (Flags And SpeechVoiceSpeakFlags.SVSFlagsAsync) = 0 Then WaitUntilDone(-1)
            Return 1
        End Function

        ''' <summary>True when all queued speech is done, waiting at most msTimeout (-1: no limit).</summary>
        Public Function WaitUntilDone(ByVal msTimeout As Integer) As Boolean
            Dim limit As DateTime = If(msTimeout < 0, DateTime.MaxValue, DateTime.Now.AddMilliseconds(msTimeout))
            SyncLock queue
                Do While busy OrElse queue.Count > 0
                    Dim left As Double = (limit - DateTime.Now).TotalMilliseconds
                    If left <= 0 Then Return False
                    Monitor.Wait(queue, CInt(Math.Min(left, 1000)))
                Loop
            End SyncLock
            Return True
        End Function

        Public Sub Pause()
            paused = True
        End Sub

        Public Sub [Resume]()
            paused = False
        End Sub

        Private Sub SpeakLoop()
            Do
                Dim xml As String
                Dim purge As Integer
                SyncLock queue
                    busy = False
                    Monitor.PulseAll(queue)
                    Do While queue.Count = 0
                        Monitor.Wait(queue)
                    Loop
                    xml = queue.Dequeue()
                    busy = True
                    purge = purges
                End SyncLock
                Try
                    ' <Silence msec="n"/> is n ms of silence; any other tag is dropped.
                    For Each part As String In Regex.Split(xml, "(<silence\s+msec\s*=\s*""\d+""\s*/>)", RegexOptions.IgnoreCase)
                        Dim silence As Match = Regex.Match(part, "msec\s*=\s*""(\d+)""", RegexOptions.IgnoreCase)
                        If part.StartsWith("<") AndAlso silence.Success Then
                            Play(CInt(silence.Groups(1).Value) / 1000.0, purge, Nothing)
                        Else
                            Dim text As String = Net.WebUtility.HtmlDecode(Regex.Replace(part, "<[^>]*>", " ")).Trim()
                            If text <> "" Then SpeakPart(text, purge)
                        End If
                    Next
                Catch ex As Exception
                    Console.Error.WriteLine("[speech] error: " & ex.Message)
                End Try
            Loop
        End Sub

        Private Sub SpeakPart(ByVal text As String, ByVal purge As Integer)
            ' SAPI's Rate runs from -10 to 10. Here it scales espeak-ng's 175 words per minute by
            ' 3^(Rate/10) and clamps the result to 80..450: Rate 0 gives 175, Rate 5 about 303,
            ' and Rate 10 gives 525, cut to 450.
            Dim speed As Integer = CInt(Math.Max(80, Math.Min(450, 175 * Math.Pow(3, Rate / 10.0))))
            Dim target As String = If(AudioOutputStream IsNot Nothing, AudioOutputStream.FileName, Path.GetTempFileName())
            ' Volume goes to espeak-ng as an amplitude clamped to 0..200, not SAPI's 0..100 scale.
            ' With AudioOutputStream set, -w rewrites that file for each utterance, so only the
            ' last one is left, whereas SAPI appends every utterance to the open stream.
            Run(String.Format("-v {0} -s {1} -a {2} -w ""{3}"" --stdin", Voice.Id, speed, Math.Max(0, Math.Min(200, Volume)), target), text)
            If AudioOutputStream IsNot Nothing Then
                Console.Error.WriteLine("[speech] " & Voice.GetDescription() & " into " & target & ": " & text)
                Return
            End If
            Play(WaveSeconds(target), purge, text)
            File.Delete(target)
        End Sub

        ''' <summary>Holds the output device for seconds; pausing stops the clock, a purge ends it.</summary>
        Private Sub Play(ByVal seconds As Double, ByVal purge As Integer, ByVal text As String)
            If text IsNot Nothing Then Console.Error.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "[speech] {0} on {1} ({2:0.00} s): {3}", Voice.GetDescription(), OutputDeviceName, seconds, text))
            Dim left As Double = seconds * 1000
            Do While left > 0 AndAlso purge = purges
                Thread.Sleep(20)
                If Not paused Then left -= 20
            Loop
        End Sub

        ''' <summary>The length of a WAV file from its header.</summary>
        Public Shared Function WaveSeconds(ByVal fileName As String) As Double
            Using r As New BinaryReader(File.OpenRead(fileName))
                r.ReadBytes(12)
                Dim byteRate As Integer
                Do While r.BaseStream.Position + 8 <= r.BaseStream.Length
                    Dim id As String = Text.Encoding.ASCII.GetString(r.ReadBytes(4))
                    Dim size As Integer = r.ReadInt32()
                    If id = "fmt " Then
                        r.ReadBytes(8)
                        byteRate = r.ReadInt32()
                        r.BaseStream.Seek(size - 12, SeekOrigin.Current)
                    ElseIf id = "data" Then
                        If size <= 0 OrElse size > r.BaseStream.Length Then size = CInt(r.BaseStream.Length - r.BaseStream.Position)
                        Return If(byteRate > 0, size / byteRate, 0)
                    Else
                        r.BaseStream.Seek(size, SeekOrigin.Current)
                    End If
                Loop
            End Using
            Return 0
        End Function

        Private Shared Function Run(ByVal args As String, ByVal input As String) As String
            Dim p As New Process()
            p.StartInfo = New ProcessStartInfo("espeak-ng", args) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            p.Start()
            If input IsNot Nothing Then p.StandardInput.Write(input)
            p.StandardInput.Close()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Function
    End Class

    Public Interface ISpeechRecognizerStatus
        ReadOnly Property SupportedLanguages As Object
    End Interface

    Public Interface ISpeechRecognizer
        Property AudioInput As SpObjectToken
        Property Profile As SpObjectToken
        Property State As SpeechRecognizerState
        ReadOnly Property Status As ISpeechRecognizerStatus
        Function CreateRecoContext() As SpInProcRecoContext
        Function GetProfiles(Optional ByVal RequiredAttributes As String = "", Optional ByVal OptionalAttributes As String = "") As ISpeechObjectTokens
    End Interface

    Public Class SpInprocRecognizer
        Implements ISpeechRecognizer, ISpeechRecognizerStatus
        Public Const ProfileName As String = "Default Speaker"
        Private ReadOnly profiles As New SpObjectTokens From {New SpObjectToken("Profiles\" & ProfileName, ProfileName)}

        ''' <summary>
        ''' Setting AudioInput changes nothing here, because every context hears standard input
        ''' whatever token is set.
        ''' </summary>
        Public Property AudioInput As SpObjectToken Implements ISpeechRecognizer.AudioInput
        Public Property Profile As SpObjectToken = CType(profiles(0), SpObjectToken) Implements ISpeechRecognizer.Profile
        Public Property State As SpeechRecognizerState = SpeechRecognizerState.SRSInactive Implements ISpeechRecognizer.State

        Public ReadOnly Property Status As ISpeechRecognizerStatus Implements ISpeechRecognizer.Status
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property SupportedLanguages As Object Implements ISpeechRecognizerStatus.SupportedLanguages
            Get
                ' This is a fixed one-entry array, whatever the recognizer or profile.
                Return New Integer() {1033}
            End Get
        End Property

        Public Function CreateRecoContext() As SpInProcRecoContext Implements ISpeechRecognizer.CreateRecoContext
            Return New SpInProcRecoContext(Me)
        End Function

        Public Function GetProfiles(Optional ByVal RequiredAttributes As String = "", Optional ByVal OptionalAttributes As String = "") As ISpeechObjectTokens Implements ISpeechRecognizer.GetProfiles
            Return profiles
        End Function
    End Class

    Public Interface ISpeechRecoGrammar
        Sub CmdLoadFromFile(ByVal FileName As String, Optional ByVal LoadOption As SpeechLoadOption = SpeechLoadOption.SLOStatic)
        Sub CmdSetRuleIdState(ByVal RuleId As Integer, ByVal State As SpeechRuleState)
    End Interface

    Public Interface ISpeechPhraseRule
        ReadOnly Property Id As Integer
    End Interface

    Public Interface ISpeechPhraseProperty
        ReadOnly Property Name As String
        ReadOnly Property Value As Object
        ReadOnly Property FirstElement As Integer
        ReadOnly Property NumberOfElements As Integer
    End Interface

    Public Interface ISpeechPhraseProperties
        ReadOnly Property Count As Integer
        Function Item(ByVal Index As Integer) As ISpeechPhraseProperty
    End Interface

    Public Interface ISpeechPhraseInfo
        ReadOnly Property Rule As ISpeechPhraseRule
        ReadOnly Property Properties As ISpeechPhraseProperties
        Function GetText(Optional ByVal StartElement As Integer = 0, Optional ByVal Elements As Integer = -1, Optional ByVal UseReplacements As Boolean = True) As String
    End Interface

    Public Interface ISpeechRecoResult
        ReadOnly Property PhraseInfo As ISpeechPhraseInfo
    End Interface

    ''' <summary>What was heard: its words and the rule they matched (0 for none).</summary>
    Friend Class RecoResult
        Implements ISpeechRecoResult, ISpeechPhraseInfo, ISpeechPhraseRule
        Private ReadOnly words As String
        Private ReadOnly ruleId As Integer

        Public Sub New(ByVal words As String, ByVal ruleId As Integer)
            Me.words = words
            Me.ruleId = ruleId
        End Sub

        Public ReadOnly Property PhraseInfo As ISpeechPhraseInfo Implements ISpeechRecoResult.PhraseInfo
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Rule As ISpeechPhraseRule Implements ISpeechPhraseInfo.Rule
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Properties As ISpeechPhraseProperties Implements ISpeechPhraseInfo.Properties
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Id As Integer Implements ISpeechPhraseRule.Id
            Get
                Return ruleId
            End Get
        End Property

        ''' <summary>
        ''' StartElement, Elements and UseReplacements are ignored, so the whole heard line is
        ''' always returned, lowercased and stripped of punctuation.
        ''' </summary>
        Public Function GetText(Optional ByVal StartElement As Integer = 0, Optional ByVal Elements As Integer = -1, Optional ByVal UseReplacements As Boolean = True) As String Implements ISpeechPhraseInfo.GetText
            Return words
        End Function
    End Class

    ''' <summary>A grammar file's top-level rules, each a pattern over the heard words, and their states.</summary>
    Friend Class RecoGrammar
        Implements ISpeechRecoGrammar
        Private ReadOnly rules As New List(Of KeyValuePair(Of Integer, Regex))
        Private ReadOnly active As New Dictionary(Of Integer, Boolean)

        ''' <summary>Reads &lt;RULE ID TOPLEVEL&gt; elements of &lt;P&gt; phrases, &lt;L&gt; alternatives and &lt;O&gt; optional parts; throws on a missing or bad file.</summary>
        Public Sub CmdLoadFromFile(ByVal FileName As String, Optional ByVal LoadOption As SpeechLoadOption = SpeechLoadOption.SLOStatic) Implements ISpeechRecoGrammar.CmdLoadFromFile
            ' LoadOption is ignored. Only RULE, P, L and O shape a rule's pattern, and any other
            ' element, such as a RULEREF, adds just the words of its own text, where SAPI would
            ' resolve the referenced rule.
            Dim doc As XDocument = XDocument.Load(FileName.Replace("\"c, Path.DirectorySeparatorChar))
            SyncLock rules
                rules.Clear()
                active.Clear()
                For Each rule As XElement In doc.Descendants().Where(Function(e) e.Name.LocalName.ToUpper() = "RULE" AndAlso e.Attribute("TOPLEVEL") IsNot Nothing)
                    Dim id As Integer = CInt(rule.Attribute("ID").Value)
                    rules.Add(New KeyValuePair(Of Integer, Regex)(id, New Regex("^ " & Pattern(rule) & "$")))
                    active(id) = rule.Attribute("TOPLEVEL").Value.ToUpper() = "ACTIVE"
                Next
            End SyncLock
        End Sub

        Private Shared Function Pattern(ByVal node As XNode) As String
            If TypeOf node Is XText Then
                Return String.Concat(Words(CType(node, XText).Value).Select(Function(w) Regex.Escape(w) & " "))
            End If
            Dim e As XElement = TryCast(node, XElement)
            If e Is Nothing Then Return ""
            Dim parts As IEnumerable(Of String) = e.Nodes().Select(AddressOf Pattern)
            Select Case e.Name.LocalName.ToUpper()
                Case "L"
                    Return "(?:" & String.Join("|", parts) & ")"
                Case "O"
                    Return "(?:" & String.Concat(parts) & ")?"
                Case Else
                    Return String.Concat(parts)
            End Select
        End Function

        Friend Shared Function Words(ByVal text As String) As String()
            Return Regex.Replace(text.ToLower(), "[^\w' ]", " ").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        ''' <summary>Rule id 0 sets every top-level rule.</summary>
        Public Sub CmdSetRuleIdState(ByVal RuleId As Integer, ByVal State As SpeechRuleState) Implements ISpeechRecoGrammar.CmdSetRuleIdState
            SyncLock rules
                For Each r As KeyValuePair(Of Integer, Regex) In rules
                    If RuleId = 0 OrElse r.Key = RuleId Then active(r.Key) = (State = SpeechRuleState.SGDSActive)
                Next
            End SyncLock
        End Sub

        ''' <summary>The id of the first active rule that the words match, or 0.</summary>
        Friend Function Match(ByVal heard As String) As Integer
            SyncLock rules
                For Each r As KeyValuePair(Of Integer, Regex) In rules
                    ' Matching compares the whole typed line, not sound. For example, the rule P
                    ' "lights" with O "please" becomes "^ lights (?:please )?$", which matches "
                    ' lights " and " lights please " but not " lights now ".
                    If active(r.Key) AndAlso r.Value.IsMatch(" " & heard & " ") Then Return r.Key
                Next
            End SyncLock
            Return 0
        End Function
    End Class

    ''' <summary>Hears each line of standard input while its recognizer is active, and raises its events on the thread that created it.</summary>
    Public Class SpInProcRecoContext
        Private Shared ReadOnly contexts As New List(Of SpInProcRecoContext)
        Private Shared microphone As Thread
        Private ReadOnly mRecognizer As SpInprocRecognizer
        Private ReadOnly grammars As New List(Of RecoGrammar)
        Private ReadOnly owner As SynchronizationContext
        Public EventInterests As SpeechRecoEvents = SpeechRecoEvents.SRERecognition Or SpeechRecoEvents.SREFalseRecognition
        Public Event Recognition(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal RecognitionType As SpeechRecognitionType, ByVal Result As ISpeechRecoResult)
        Public Event FalseRecognition(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal Result As ISpeechRecoResult)

        Friend Sub New(ByVal recognizer As SpInprocRecognizer)
            mRecognizer = recognizer
            owner = SynchronizationContext.Current
            SyncLock contexts
                contexts.Add(Me)
                If microphone Is Nothing Then
                    microphone = New Thread(AddressOf Listen)
                    microphone.IsBackground = True
                    microphone.Start()
                End If
            End SyncLock
        End Sub

        Public ReadOnly Property Recognizer As ISpeechRecognizer
            Get
                Return mRecognizer
            End Get
        End Property

        Public Function CreateGrammar(Optional ByVal GrammarId As Object = 0) As ISpeechRecoGrammar
            Dim g As New RecoGrammar
            grammars.Add(g)
            Return g
        End Function

        Private Shared Sub Listen()
            Do
                Dim line As String = Console.In.ReadLine()
                If line Is Nothing Then Return
                Dim heard As String = String.Join(" ", RecoGrammar.Words(line))
                If heard = "" Then Continue Do
                Console.Error.WriteLine("[microphone] " & heard)
                SyncLock contexts
                    For Each c As SpInProcRecoContext In contexts
                        If c.owner Is Nothing Then c.Hear(heard) Else c.owner.Post(Sub(h) c.Hear(CStr(h)), heard)
                    Next
                End SyncLock
            Loop
        End Sub

        Private Sub Hear(ByVal heard As String)
            If mRecognizer.State <> SpeechRecognizerState.SRSActive AndAlso mRecognizer.State <> SpeechRecognizerState.SRSActiveAlways Then Return
            Dim ruleId As Integer = 0
            For Each g As RecoGrammar In grammars
                ruleId = g.Match(heard)
                If ruleId <> 0 Then Exit For
            Next
            If ruleId <> 0 Then
                ' StreamNumber and StreamPosition are always 0 here. The result carries no phrase
                ' properties.
                If (EventInterests And SpeechRecoEvents.SRERecognition) <> 0 Then RaiseEvent Recognition(0, 0, SpeechRecognitionType.SRTStandard, New RecoResult(heard, ruleId))
            ElseIf (EventInterests And SpeechRecoEvents.SREFalseRecognition) <> 0 Then
                RaiseEvent FalseRecognition(0, 0, New RecoResult(heard, 0))
            End If
        End Sub
    End Class

End Namespace
