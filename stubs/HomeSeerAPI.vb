' Stand-in for HomeSeerAPI, the home-automation server's speech service API, which no package
' registry serves. It holds only the members that the Speaker client and the server stand-in use.
Namespace HomeSeerAPI

    ''' <summary>What the speech service offers its speaker clients.</summary>
    Public Interface ISpeechAPI
        Function version() As String
        ''' <summary>"" when the login is accepted, else the reason it was refused.</summary>
        Function Connect(ByVal host As String, ByVal instance As String, ByVal ip As String, ByVal user As String, ByVal password As String) As String
        Function GetTestNumber() As Integer
        Function IsHostConnected(ByVal host As String, ByVal instance As String) As Boolean
        Function GetFileDate(ByVal fname As String) As Date
        ''' <summary>length characters from the 1-based position start, one character per byte.</summary>
        Function GetFilePart(ByVal fname As String, ByVal start As Integer, ByVal length As Integer) As String
        Sub WaveDone(ByVal host As String, ByVal instance As String)
        Sub SpeakDone(ByVal host As String, ByVal instance As String)
        Function CreateGrammar(ByVal host As String, ByVal instance As String, ByVal attention As String, ByVal yes As String, ByVal no As String, ByVal ignore As String) As String
        Sub SetAttentionPhrases(ByVal attention As String, ByVal attentionAck As String, ByVal ignore As String, ByVal ignoreAck As String, ByVal host As String, ByVal instance As String)
        Function GetAttentionMenu(ByVal host As String, ByVal instance As String) As String
        Sub Reset_mDoIt(ByVal host As String, ByVal instance As String)
        Sub SetLastVR(ByVal original As String, ByVal spoken As String, ByVal ruleId As Integer, ByVal host As String, ByVal instance As String)
        Sub SpeakFromClient(ByVal text As String, ByVal hostInstance As String)
        Sub Recognize(ByVal original As String, ByVal spoken As String, ByVal ruleId As Integer, ByVal host As String, ByVal instance As String)
    End Interface

    ''' <summary>What a speaker client offers the service.</summary>
    Public Interface IFromSpeaker
        Sub PlayWaveFile(ByVal fname As String, ByVal fsize As Integer)
        Function MEDIAPlay(ByVal filename As String, ByVal fsize As Integer) As Integer
        Sub SpeakToFile(ByVal txt As String, ByVal fname As String, Optional ByVal voice As String = "")
        Sub WriteLog(ByVal txt As String)
        Sub StopSpeaking()
        Function SetListenMode(ByVal mode As Integer) As Integer
        Function GetListenMode() As Integer
        Sub SetVRState(ByVal state As String)
        Sub SetSpeaker(ByVal speaker_name As String)
        Sub AudioPlayDone()
    End Interface

    Public Enum media_operation_values
        MEDIA_PLAY = 1
        MEDIA_STOP = 2
        MEDIA_UNPAUSE = 3
        MEDIA_MUTE = 4
        MEDIA_UNMUTE = 5
        MEDIA_VOLUME_GET = 6
        MEDIA_VOLUME_SET = 7
        MEDIA_STATUS_GET = 8
        MEDIA_FILENAME_GET = 9
        MEDIA_FILENAME_SET = 10
    End Enum

End Namespace
