Imports System.Diagnostics
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the server stand-in and Speaker.exe as their own processes, as a user does, and collects
''' what each prints: the stand-in its calls and answers, Speaker the speech and players' lines.
''' </summary>
Public Class Rig
    Implements IDisposable

    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly ServerLines As New List(Of String)
    Public ReadOnly SpeakerLines As New List(Of String)
    Private server As Process
    Private speaker As Process

    ''' <summary>Writes settings (key, value, key, value...) into the instance's section of Config\Speaker.ini.</summary>
    Public Shared Sub Seed(ByVal instance As String, ByVal ParamArray pairs() As String)
        Dim ini As New CiniFile With {.INIFile = Path.Combine(Folder, "Config", "Speaker.ini")}
        For i As Integer = 0 To pairs.Length - 1 Step 2
            ini.WriteFile(instance.ToLower & "-Settings", pairs(i), pairs(i + 1))
        Next
    End Sub

    Private Shared Function Start(ByVal exe As String, ByVal args As String, ByVal lines As List(Of String)) As Process
        Dim p As New Process
        p.StartInfo = New ProcessStartInfo("mono", exe & " " & args) With {.WorkingDirectory = Folder, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Dim add As DataReceivedEventHandler = Sub(s, e)
                                                  If e.Data Is Nothing Then Return
                                                  SyncLock lines
                                                      lines.Add(e.Data)
                                                  End SyncLock
                                              End Sub
        AddHandler p.OutputDataReceived, add
        AddHandler p.ErrorDataReceived, add
        p.Start()
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    Public Sub StartServer(Optional ByVal args As String = "")
        server = Start("SpeakerServer.exe", args, ServerLines)
        WaitFor(ServerLines, "LISTENING")
    End Sub

    Public Sub StopServer()
        server.Kill()
        server.WaitForExit()
    End Sub

    ''' <summary>Starts Speaker.exe with its grammar file of an earlier run removed.</summary>
    Public Sub StartSpeaker(ByVal instance As String)
        File.Delete(Path.Combine(Folder, "Grammar", "Grammar_" & Net.Dns.GetHostName() & "#" & instance & "_Final.xml"))
        speaker = Start("Speaker.exe", instance, SpeakerLines)
    End Sub

    ''' <summary>Starts Speaker.exe and waits until it has logged in and set up its recognition.</summary>
    Public Sub StartConnected(ByVal instance As String)
        StartSpeaker(instance)
        WaitFor(ServerLines, "CALL SetAttentionPhrases(")
        Thread.Sleep(2000)
    End Sub

    Public Function SpeakerExited() As Boolean
        Return speaker.HasExited
    End Function

    ''' <summary>Says a line into Speaker's microphone stand-in (its standard input).</summary>
    Public Sub Say(ByVal words As String)
        speaker.StandardInput.WriteLine(words)
    End Sub

    ''' <summary>Types a line on the stand-in.</summary>
    Public Sub Send(ByVal line As String)
        server.StandardInput.WriteLine(line)
    End Sub

    ''' <summary>Types a call on the stand-in and returns its answer.</summary>
    Public Function Type(ByVal line As String) As String
        Dim from As Integer = Count(ServerLines)
        Send(line)
        Dim method As String = " " & line.Split(" "c)(0) & ": "
        Dim i As Integer = WaitFor(ServerLines, method, from, Function(l) l.StartsWith("ANSWER") OrElse l.StartsWith("ERROR"))
        Return ServerLines(i).Substring(ServerLines(i).IndexOf(method) + method.Length)
    End Function

    ''' <summary>Runs a tool (xdotool, ImageMagick's import) on the display and returns what it prints.</summary>
    Public Shared Function Tool(ByVal exe As String, ByVal args As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output.Trim()
    End Function

    ''' <summary>Clicks the screen at x, y; a window seeded at 0, 0 has its client area there.</summary>
    Public Shared Sub Click(ByVal x As Integer, ByVal y As Integer)
        Tool("xdotool", "mousemove " & x & " " & y & " click 1")
        Thread.Sleep(500)
    End Sub

    ''' <summary>Whether the balloon shows: its light yellow at the screen's bottom right.</summary>
    Public Shared Function BalloonShown() As Boolean
        Return Tool("import", "-window root -crop 1x1+1000+740 txt:-").Contains("LightYellow")
    End Function

    Public Shared Function Count(ByVal lines As List(Of String)) As Integer
        SyncLock lines
            Return lines.Count
        End SyncLock
    End Function

    ''' <summary>The index of the first line from 'from' on that holds text (and passes test); fails after seconds.</summary>
    Public Shared Function WaitFor(ByVal lines As List(Of String), ByVal text As String, Optional ByVal from As Integer = 0,
                                   Optional ByVal test As Func(Of String, Boolean) = Nothing, Optional ByVal seconds As Integer = 20) As Integer
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        Do
            SyncLock lines
                For i As Integer = from To lines.Count - 1
                    If lines(i).Contains(text) AndAlso (test Is Nothing OrElse test(lines(i))) Then Return i
                Next
            End SyncLock
            If DateTime.Now > limit Then
                SyncLock lines
                    Throw New Xunit.Sdk.XunitException("No line with """ & text & """ in:" & vbLf & String.Join(vbLf, lines.Skip(from)))
                End SyncLock
            End If
            Thread.Sleep(100)
        Loop
    End Function

    Public Shared Sub Until(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > limit Then Throw New Xunit.Sdk.XunitException("Waited " & seconds & " s in vain.")
            Thread.Sleep(200)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In {speaker, server}
            Try
                If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
                If p IsNot Nothing Then p.WaitForExit()
            Catch ex As Exception
            End Try
        Next
    End Sub

End Class
