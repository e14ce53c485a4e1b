Imports System.Threading
Imports System.Windows.Forms
Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.ScsServices.Service

''' <summary>Connecting, staying connected and the log: Speaker.exe beside the server stand-in, as a user runs them.</summary>
Public Class ConnectionTests

    <Fact>
    Public Sub LogsInAndRetriesWhileThePasswordIsWrong()
        Using r As New Rig
            Rig.Seed("Login", "gAutoConnectTimeout", "1")
            r.StartServer("--password other")
            r.StartSpeaker("Login")
            Dim first As Integer = Rig.WaitFor(r.ServerLines, "CALL Connect(")
            ' A second Connect after the first shows that the speaker tries again after a refusal.
            ' A refused login is never followed by GetTestNumber.
            Rig.WaitFor(r.ServerLines, "CALL Connect(", first + 1)
            Assert.DoesNotContain(r.ServerLines.ToArray, Function(l) l.Contains("GetTestNumber"))

            r.StopServer()
            ' The mark is taken before the restart, so the earlier refused Connect lines cannot
            ' satisfy the wait on the next line.
            Dim from As Integer = Rig.Count(r.ServerLines)
            r.StartServer()
            Dim login As Integer = Rig.WaitFor(r.ServerLines, "CALL Connect(", from)
            ' The accepted login passes the instance name, the local address and the password
            ' "default" as quoted arguments.
            Assert.Contains("""Login"", ""127.0.0.1"", ""default""", r.ServerLines(login))
            Rig.WaitFor(r.ServerLines, "CALL GetTestNumber()", login)
            Rig.WaitFor(r.ServerLines, "CALL SetAttentionPhrases(""computer"", ""yes sire""", login)
            Assert.Equal("HomeSeer Speaker - Host: " & Net.Dns.GetHostName() & ":Login", r.Type("get_Text"))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectsOnThePortSetInOptions()
        Using r As New Rig
            Rig.Seed("Port", "gPortNumber", "10402")
            r.StartServer("--port 10402")
            r.StartSpeaker("Port")
            Dim login As Integer = Rig.WaitFor(r.ServerLines, "CALL Connect(")
            Rig.WaitFor(r.ServerLines, "CALL SetAttentionPhrases(", login)
        End Using
    End Sub

    <Fact>
    Public Sub ReconnectsAfterADroppedConnectionAForcedDisconnectAndALostRecord()
        Using r As New Rig
            Rig.Seed("Reconnect", "gAutoConnectTimeout", "1")
            r.StartServer()
            r.StartSpeaker("Reconnect")
            Rig.WaitFor(r.ServerLines, "CALL SetAttentionPhrases(")

            r.StopServer()
            Dim from As Integer = Rig.Count(r.ServerLines)
            r.StartServer()
            Rig.WaitFor(r.ServerLines, "CALL SetAttentionPhrases(", from)

            from = Rig.Count(r.ServerLines)
            r.Type("Disconnect")
            Rig.WaitFor(r.ServerLines, "DISCONNECTED", from)
            Rig.WaitFor(r.ServerLines, "CALL SetAttentionPhrases(", from)

            from = Rig.Count(r.ServerLines)
            r.Send("drop")
            ' After "drop", the new login is seen only after an IsHostConnected call, so the wait
            ' is raised from the default 20 seconds to 75. The second wait starts at that call's
            ' line.
            Dim check As Integer = Rig.WaitFor(r.ServerLines, "CALL IsHostConnected(", from, seconds:=75)
            Rig.WaitFor(r.ServerLines, "CALL SetAttentionPhrases(", check)
        End Using
    End Sub

    <Fact>
    Public Sub WriteLogFromTheServerShowsInTheWindowsLog()
        ' This test runs in process. SpeechService listens on port 10412, and the form is passed
        ' as the client's callback object, so calls the server makes on the client reach
        ' FrmSpeaker.
        Dim service As New SpeakerServer.SpeechService
        Dim app As New ScsServiceApplication(New ScsTcpEndPoint("127.0.0.1", 10412), service)
        app.Start()
        Dim form As FrmSpeaker = FormHost.Form
        ScsServiceClientBuilder.CreateClient(Of ISpeechAPI)(New ScsTcpEndPoint("127.0.0.1", 10412), form).Connect()
        Dim limit As DateTime = DateTime.Now.AddSeconds(10)
        ' Connect can return before the server lists the client. Polling for up to 10 seconds
        ' makes Clients(0) exist before it is used.
        Do While app.Clients.Count = 0 AndAlso DateTime.Now < limit
            Thread.Sleep(50)
        Loop
        app.Clients(0).Invoke("WriteLog", New Object() {"the kitchen light is on"})
        ' The text box belongs to the form's own thread, so it is read through form.Invoke.
        Dim log As String = CStr(form.Invoke(Function() form.TxtSpeak.Text))
        ' EndsWith is used because the logged line carries a prefix before the colon.
        Assert.EndsWith(":the kitchen light is on", log)
    End Sub

End Class

''' <summary>A FrmSpeaker made on a thread of its own with a message loop; never shown, never closed.</summary>
Public Class FormHost
    ''' <summary>
    ''' Being a shared read-only field, the form is created once per test process, on first use of
    ''' FormHost.
    ''' </summary>
    Public Shared ReadOnly Form As FrmSpeaker = Create()

    Private Shared Function Create() As FrmSpeaker
        Dim made As New ManualResetEvent(False)
        Dim frm As FrmSpeaker = Nothing
        ' WinForms needs an STA thread with a message loop. Reading Handle forces the window to be
        ' created on this thread, so later Invoke calls have a thread to marshal to.
        Dim t As New Thread(Sub()
                                frm = New FrmSpeaker
                                Dim handle As IntPtr = frm.Handle
                                ' The event is set before Application.Run, because Run blocks for
                                ' the thread's whole life. WaitOne at 103 therefore returns once
                                ' the handle exists.
                                made.Set()
                                Application.Run()
                            End Sub)
        ' As a background thread, the endless message loop does not keep the test process alive.
        t.IsBackground = True
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        made.WaitOne()
        Return frm
    End Function
End Class
