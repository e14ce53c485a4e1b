' The server stand-in: a plain stand-in for the home-automation server's speech service, which
' can't be had here. It serves HomeSeerAPI.ISpeechAPI to Speaker clients over the connection
' library stand-in, prints every call it gets on one line, and turns each line typed on its
' standard input into a call of a public method of the connected speakers (see the README).
Imports System.IO
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service

Public Class SpeechService
    Implements ISpeechAPI

    Public User As String = "default"
    Public Password As String = "default"
    ''' <summary>The voice commands; each gets rule id 1, 2, ... in the grammar.</summary>
    Public Commands As New List(Of String)
    ''' <summary>The logged-in speakers by "host:instance".</summary>
    Public ReadOnly Speakers As New Dictionary(Of String, Channel)(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub Print(ByVal line As String)
        SyncLock GetType(SpeechService)
            Console.WriteLine(line)
        End SyncLock
    End Sub

    Private Shared Sub Called(ByVal method As String, ByVal ParamArray args() As Object)
        Print("CALL " & method & "(" & String.Join(", ", args.Select(Function(a) If(TypeOf a Is String, """" & CStr(a) & """", Convert.ToString(a)))) & ")")
    End Sub

    Public Function version() As String Implements ISpeechAPI.version
        Called("version")
        Return "10"
    End Function

    Public Function Connect(ByVal host As String, ByVal instance As String, ByVal ip As String, ByVal user As String, ByVal password As String) As String Implements ISpeechAPI.Connect
        Called("Connect", host, instance, ip, user, New String("*"c, password.Length))
        If user <> Me.User OrElse password <> Me.Password Then Return "Invalid user name or password"
        SyncLock Speakers
            Dim ch As Channel = Channel.Current
            ch.Tag = host & ":" & instance
            Speakers(host & ":" & instance) = ch
        End SyncLock
        Return ""
    End Function

    Public Function GetTestNumber() As Integer Implements ISpeechAPI.GetTestNumber
        Called("GetTestNumber")
        Return 1971
    End Function

    Public Function IsHostConnected(ByVal host As String, ByVal instance As String) As Boolean Implements ISpeechAPI.IsHostConnected
        Called("IsHostConnected", host, instance)
        SyncLock Speakers
            Return Speakers.ContainsKey(host & ":" & instance)
        End SyncLock
    End Function

    Public Function GetFileDate(ByVal fname As String) As Date Implements ISpeechAPI.GetFileDate
        Called("GetFileDate", fname)
        Return File.GetLastWriteTime(fname)
    End Function

    Public Function GetFilePart(ByVal fname As String, ByVal start As Integer, ByVal length As Integer) As String Implements ISpeechAPI.GetFilePart
        Called("GetFilePart", fname, start, length)
        Using f As FileStream = File.OpenRead(fname)
            f.Position = start - 1
            Dim data(length - 1) As Byte
            Dim got As Integer = 0
            Do While got < length
                Dim n As Integer = f.Read(data, got, length - got)
                If n = 0 Then Exit Do
                got += n
            Loop
            Return Encoding.Default.GetString(data, 0, got)
        End Using
    End Function

    Public Sub WaveDone(ByVal host As String, ByVal instance As String) Implements ISpeechAPI.WaveDone
        Called("WaveDone", host, instance)
    End Sub

    Public Sub SpeakDone(ByVal host As String, ByVal instance As String) Implements ISpeechAPI.SpeakDone
        Called("SpeakDone", host, instance)
    End Sub

    ''' <summary>One phrase: '+' marks a required word, '?' an optional one, a bare word is required.</summary>
    Public Shared Function PhraseXml(ByVal phrase As String) As String
        Dim sb As New StringBuilder("<P>")
        For Each w As String In phrase.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim word As String = Security.SecurityElement.Escape(w.TrimStart("+"c, "?"c))
            If word = "" Then Continue For
            sb.Append(If(w.StartsWith("?"), "<O>" & word & "</O>", word & " "))
        Next
        Return sb.Append("</P>").ToString()
    End Function

    Private Shared Function RuleXml(ByVal id As Integer, ByVal phrase As String) As String
        Return "<RULE ID=""" & id & """ TOPLEVEL=""ACTIVE""><L>" & PhraseXml(phrase) & "</L></RULE>" & vbCrLf
    End Function

    Public Function CreateGrammar(ByVal host As String, ByVal instance As String, ByVal attention As String, ByVal yes As String, ByVal no As String, ByVal ignore As String) As String Implements ISpeechAPI.CreateGrammar
        Called("CreateGrammar", host, instance, attention, yes, no, ignore)
        Dim sb As New StringBuilder("<GRAMMAR LANGID=""409"">" & vbCrLf)
        sb.Append(RuleXml(94003, attention)).Append(RuleXml(94001, yes)).Append(RuleXml(94002, no)).Append(RuleXml(94000, ignore))
        SyncLock Commands
            For i As Integer = 0 To Commands.Count - 1
                sb.Append(RuleXml(i + 1, Commands(i)))
            Next
        End SyncLock
        Return sb.Append("</GRAMMAR>").ToString()
    End Function

    Public Sub SetAttentionPhrases(ByVal attention As String, ByVal attentionAck As String, ByVal ignore As String, ByVal ignoreAck As String, ByVal host As String, ByVal instance As String) Implements ISpeechAPI.SetAttentionPhrases
        Called("SetAttentionPhrases", attention, attentionAck, ignore, ignoreAck, host, instance)
    End Sub

    Public Function GetAttentionMenu(ByVal host As String, ByVal instance As String) As String Implements ISpeechAPI.GetAttentionMenu
        Called("GetAttentionMenu", host, instance)
        SyncLock Commands
            Return String.Join(", ", Commands)
        End SyncLock
    End Function

    Public Sub Reset_mDoIt(ByVal host As String, ByVal instance As String) Implements ISpeechAPI.Reset_mDoIt
        Called("Reset_mDoIt", host, instance)
    End Sub

    Public Sub SetLastVR(ByVal original As String, ByVal spoken As String, ByVal ruleId As Integer, ByVal host As String, ByVal instance As String) Implements ISpeechAPI.SetLastVR
        Called("SetLastVR", original, spoken, ruleId, host, instance)
    End Sub

    ''' <summary>Speaks the text on that speaker; the call returns at once, as the speaker may be waiting on it.</summary>
    Public Sub SpeakFromClient(ByVal text As String, ByVal hostInstance As String) Implements ISpeechAPI.SpeakFromClient
        Called("SpeakFromClient", text, hostInstance)
        Dim ch As Channel = Nothing
        SyncLock Speakers
            If Not Speakers.TryGetValue(hostInstance, ch) Then Return
        End SyncLock
        Dim t As New Thread(Sub() CallSpeaker(ch, "SpeakText", New Object() {text, False}))
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub Recognize(ByVal original As String, ByVal spoken As String, ByVal ruleId As Integer, ByVal host As String, ByVal instance As String) Implements ISpeechAPI.Recognize
        Called("Recognize", original, spoken, ruleId, host, instance)
    End Sub

    ''' <summary>Calls a public method of one speaker and prints its answer or error.</summary>
    Public Shared Sub CallSpeaker(ByVal ch As Channel, ByVal method As String, ByVal args() As Object)
        Dim who As String = If(ch.Tag, "(not logged in)").ToString()
        Try
            Dim answer As Object = ch.Invoke(method, args)
            Print("ANSWER " & who & " " & method & ": " & If(answer Is Nothing, "(nothing)", Convert.ToString(answer)))
        Catch ex As Exception
            Print("ERROR " & who & " " & method & ": " & ex.Message)
        End Try
    End Sub

End Class

Module Server

    ''' <summary>A typed line's words; double quotes keep spaces inside one argument.</summary>
    Function SplitLine(ByVal line As String) As List(Of String)
        Dim words As New List(Of String)
        For Each m As RegularExpressions.Match In RegularExpressions.Regex.Matches(line, """([^""]*)""|(\S+)")
            words.Add(If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value))
        Next
        Return words
    End Function

    Function Main(ByVal args() As String) As Integer
        Dim service As New SpeechService
        Dim address As String = "127.0.0.1"
        Dim port As Integer = 10401
        Dim i As Integer = 0
        Do While i < args.Length
            Select Case args(i)
                Case "--address" : i += 1 : address = args(i)
                Case "--port" : i += 1 : port = CInt(args(i))
                Case "--user" : i += 1 : service.User = args(i)
                Case "--password" : i += 1 : service.Password = args(i)
                Case Else : service.Commands.Add(args(i))
            End Select
            i += 1
        Loop
        Dim app As New ScsServiceApplication(New ScsTcpEndPoint(address, port), service)
        AddHandler app.ClientConnected, Sub(c) SpeechService.Print("CONNECTED a speaker")
        AddHandler app.ClientDisconnected, Sub(c)
                                               SpeechService.Print("DISCONNECTED " & If(c.Tag, "a speaker").ToString())
                                               SyncLock service.Speakers
                                                   If c.Tag IsNot Nothing AndAlso service.Speakers.ContainsKey(CStr(c.Tag)) AndAlso service.Speakers(CStr(c.Tag)) Is c Then service.Speakers.Remove(CStr(c.Tag))
                                               End SyncLock
                                           End Sub
        app.Start()
        SpeechService.Print("LISTENING on " & address & ":" & port & " with " & service.Commands.Count & " voice command(s)")
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then
                Thread.Sleep(Timeout.Infinite)
            End If
            Dim words As List(Of String) = SplitLine(line)
            If words.Count = 0 Then Continue Do
            Select Case words(0).ToLower()
                Case "quit"
                    Return 0
                Case "drop"
                    ' Forgets the logins, as a server that lost its record of the speakers.
                    SyncLock service.Speakers
                        service.Speakers.Clear()
                    End SyncLock
                    SpeechService.Print("DROPPED the speakers' records")
                Case "commands"
                    SyncLock service.Commands
                        service.Commands.Clear()
                        service.Commands.AddRange(words.Skip(1))
                    End SyncLock
                    SpeechService.Print("COMMANDS " & String.Join(", ", service.Commands))
                Case Else
                    Dim clients As List(Of Channel) = app.Clients
                    If clients.Count = 0 Then SpeechService.Print("ERROR no speaker is connected")
                    For Each ch As Channel In clients
                        SpeechService.CallSpeaker(ch, words(0), words.Skip(1).Cast(Of Object).ToArray())
                    Next
            End Select
        Loop
    End Function

End Module
