Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>The window's own jobs, clicked as a person does.</summary>
Public Class WindowTests

    ''' <summary>
    ''' Reads the Speaker.ini that the app writes under the test folder; each test reads its section
    ''' as the lower-cased seeded name plus "-Settings", e.g. "Opts" is read as "opts-Settings".
    ''' </summary>
    Private Shared ReadOnly Ini As New CiniFile With {.INIFile = Path.Combine(Rig.Folder, "Config", "Speaker.ini")}
    ''' <summary>
    ''' The title keeps its own double quotes so it can be pasted into an xdotool command line as a
    ''' single --name pattern.
    ''' </summary>
    Private Const Main As String = """HomeSeer Speaker - Host"""

    ''' <summary>
    ''' Polls until the presence of a visible window whose name matches title equals shown, so
    ''' passing False waits for the window to disappear; callers must quote title themselves.
    ''' </summary>
    Private Shared Sub Await(ByVal title As String, Optional ByVal shown As Boolean = True)
        Rig.Until(Function() (Rig.Tool("xdotool", "search --onlyvisible --name " & title) <> "") = shown)
    End Sub

    Private Shared Sub Retype(ByVal x As Integer, ByVal y As Integer, ByVal text As String)
        Pick(x, y)
        ' One xdotool key call sends End and then twenty BackSpace keystrokes, so only field
        ' contents of up to 20 characters are fully cleared before the new text is typed.
        Rig.Tool("xdotool", "key End" & String.Concat(Enumerable.Repeat(" BackSpace", 20)))
        Rig.Tool("xdotool", "type """ & text & """")
    End Sub

    ''' <summary>
    ''' Screen position of the Options dialog, set by OpenOptions; Pick and Retype add their offsets
    ''' to it, so OpenOptions must run before either of them.
    ''' </summary>
    Private Shared dialog As Drawing.Point

    ''' <summary>Opens Options and notes where it is; its controls are then clicked relative to that.</summary>
    Private Shared Sub OpenOptions()
        ' The main window is seeded at left and top 0, so this menu click is in screen
        ' coordinates.
        Rig.Click(91, 15)
        Await("""^Speaker Options$""")
        ' getwindowgeometry prints a line like "Position: 120,80 (screen: 0)"; that becomes
        ' "120,80 (screen:", then "120,80", then {"120","80"}.
        Dim where As String() = Rig.Tool("xdotool", "search --onlyvisible --name ""^Speaker Options$"" getwindowgeometry").Split(New String() {"Position: "}, StringSplitOptions.None)(1).Split(" "c)(0).Split(","c)
        dialog = New Drawing.Point(CInt(where(0)), CInt(where(1)))
    End Sub

    Private Shared Sub Pick(ByVal x As Integer, ByVal y As Integer)
        Rig.Click(dialog.X + x, dialog.Y + y)
    End Sub

    <Fact>
    Public Sub OptionsSavesAndAppliesKeepsANonNumericTimeoutCancelsAndSpeaksASample()
        Using r As New Rig
            Rig.Seed("Opts", "lMainLeft", "0", "lMainTop", "0", "gAutoConnectTimeout", "1", "gShowMediaControls", "False",
                     "gAttentionPhrase", "computer", "gPortNumber", "10401")
            r.StartServer()
            r.StartConnected("Opts")
            OpenOptions()
            ' "abc" goes into the timeout field; the check below expects gAutoConnectTimeout to
            ' keep its seeded "1".
            Retype(371, 127, "abc")
            ' The check below expects gShowMediaControls to go from the seeded False to True after
            ' this click.
            Pick(227, 282)
            Pick(299, 18)
            Retype(158, 120, "jarvis")
            ' Counting the server lines first lets WaitFor match only lines sent after the save
            ' click; older lines could not then pass the check.
            Dim from As Integer = Rig.Count(r.ServerLines)
            Pick(359, 427)
            Rig.WaitFor(r.ServerLines, "CALL SetAttentionPhrases(""jarvis""", from)
            ' The grammar call must carry the new phrase, not just appear after the save.
            Rig.WaitFor(r.ServerLines, "CALL CreateGrammar(", from, Function(l) l.Contains("""jarvis"""))
            Assert.Equal("jarvis", Ini.GetFile("opts-Settings", "gAttentionPhrase"))
            Assert.Equal("1", Ini.GetFile("opts-Settings", "gAutoConnectTimeout"))
            Assert.Equal("True", Ini.GetFile("opts-Settings", "gShowMediaControls"))

            OpenOptions()
            Pick(299, 18)
            Retype(158, 120, "friday")
            ' This closes with the other bottom button, so the "friday" edit must not reach the
            ' ini file.
            Pick(482, 427)
            Await("""^Speaker Options$""", False)
            Assert.Equal("jarvis", Ini.GetFile("opts-Settings", "gAttentionPhrase"))

            OpenOptions()
            Pick(156, 18)
            ' Same baseline idea as above, but for the speaker's own output, so only the sample
            ' spoken by the next click counts.
            Dim heard As Integer = Rig.Count(r.SpeakerLines)
            Pick(345, 263)
            Rig.WaitFor(r.SpeakerLines, "This is what I sound like", heard)
            Pick(39, 18)
            Retype(355, 87, "10402")
            Pick(359, 427)
            ' Saving a changed port brings up a window titled "Speaker", which Return dismisses
            ' before the ini file is checked.
            Await("""^Speaker$""")
            Rig.Tool("xdotool", "key Return")
            Assert.Equal("10402", Ini.GetFile("opts-Settings", "gPortNumber"))
        End Using
    End Sub

    <Fact>
    Public Sub HelpAboutOpensTheAboutBox()
        Using r As New Rig
            Rig.Seed("About", "lMainLeft", "0", "lMainTop", "0")
            r.StartSpeaker("About")
            Await(Main)
            Rig.Click(264, 15)
            Rig.Click(289, 39)
            Await("""^About$""")
            Rig.Tool("xdotool", "key Return")
            Await("""^About$""", False)
        End Using
    End Sub

    <Fact>
    Public Sub FileExitSavesTheSettingsAndEnds()
        Using r As New Rig
            ' MediaVolume is seeded empty, so "50" can only come from the app saving its settings
            ' on exit.
            Rig.Seed("Leave", "lMainLeft", "0", "lMainTop", "0", "MediaVolume", "")
            r.StartSpeaker("Leave")
            Await(Main)
            Rig.Click(30, 15)
            Rig.Click(61, 39)
            Rig.Until(Function() r.SpeakerExited)
            Assert.Equal("50", Ini.GetFile("leave-Settings", "MediaVolume"))
        End Using
    End Sub

    <Fact>
    Public Sub StartMinimizedStartsHidden()
        Using r As New Rig
            Rig.Seed("Hidden", "gStartMinimized", "True")
            r.StartSpeaker("Hidden")
            ' Without --onlyvisible this waits until the window exists at all. The sleep then
            ' gives it time to show, if it were going to, before the check that it is hidden.
            Rig.Until(Function() Rig.Tool("xdotool", "search --name " & Main) <> "")
            Thread.Sleep(3000)
            Assert.Equal("", Rig.Tool("xdotool", "search --onlyvisible --name " & Main))
        End Using
    End Sub

    ''' <summary>With a window manager and its system tray (tests/jwmrc): the tray icon at 11, 757.</summary>
    <Fact>
    Public Sub MinimizeHidesTheTrayRestoresAndExitsAndTheCloseBoxSaves()
        ' A window manager with a system tray is needed for minimizing and for the tray icon; it
        ' runs with the jwmrc kept in the test folder.
        Dim wm As Process = Process.Start("jwm", "-f """ & Path.Combine(Rig.Folder, "jwmrc") & """")
        Try
            Using r As New Rig
                Rig.Seed("Tray", "lMainLeft", "0", "lMainTop", "0")
                r.StartSpeaker("Tray")
                Await(Main)
                Rig.Tool("xdotool", "search --name " & Main & " windowminimize")
                Await(Main, False)
                ' A double click on the tray icon should bring the minimized window back.
                Rig.Tool("xdotool", "mousemove 11 757 click --repeat 2 --delay 100 1")
                Await(Main)
                Rig.Tool("xdotool", "search --name " & Main & " windowminimize")
                Await(Main, False)
                ' A right click opens the tray icon's menu, and the next click picks the item that
                ' restores the window.
                Rig.Tool("xdotool", "mousemove 11 757 click 3")
                Rig.Click(45, 745)
                Await(Main)
                ' Moving the window off the seeded 0,0 lets the check below prove that closing it
                ' saved its position.
                Rig.Tool("xdotool", "search --name " & Main & " windowmove 150 120")
                Thread.Sleep(1000)
                Rig.Tool("xdotool", "search --name " & Main & " windowactivate --sync key alt+F4")
                Rig.Until(Function() r.SpeakerExited)
                Assert.NotEqual("0", Ini.GetFile("tray-Settings", "lMainLeft"))
            End Using
            Using r As New Rig
                ' A second run with the same name but an empty MediaVolume tests the tray menu's
                ' exit item separately.
                Rig.Seed("Tray", "MediaVolume", "")
                r.StartSpeaker("Tray")
                Await(Main)
                Rig.Tool("xdotool", "mousemove 11 757 click 3")
                Rig.Click(40, 725)
                Rig.Until(Function() r.SpeakerExited)
                Assert.Equal("50", Ini.GetFile("tray-Settings", "MediaVolume"))
            End Using
        Finally
            ' The window manager is killed in Finally so it never outlives a failing test.
            wm.Kill()
            wm.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub AnUnhandledErrorShowsItsMessageAndStackInFrmError()
        Dim form As FrmSpeaker = FormHost.Form
        ' The handler is private, so it is fetched by reflection and invoked with a sender and
        ' ThreadExceptionEventArgs, like a thread exception event.
        Dim handler As MethodInfo = GetType(FrmSpeaker).GetMethod("MYThreadHandler", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim failure As Exception = Nothing
        ' Throwing and catching gives the exception a real stack trace, which must name this test
        ' method for the last check to pass.
        Try
            Throw New InvalidOperationException("the lights are out")
        Catch ex As Exception
            failure = ex
        End Try
        ' BeginInvoke runs the handler on the form's thread without holding the test thread, which
        ' then polls for the error form.
        form.BeginInvoke(Sub() handler.Invoke(form, New Object() {form, New ThreadExceptionEventArgs(failure)}))
        Dim shown As FrmError = Nothing
        Rig.Until(Function()
                      ' OpenForms is read through Invoke so the lookup happens on the form's own
                      ' thread.
                      shown = CType(form.Invoke(Function() Application.OpenForms.OfType(Of FrmError).FirstOrDefault()), FrmError)
                      Return shown IsNot Nothing
                  End Function)
        Dim text As String = CStr(form.Invoke(Function() shown.TxtMessage.Text))
        ' The error form is closed before the asserts, so it is closed even when a check fails.
        form.Invoke(Sub() shown.Close())
        ' The message must be the first line, followed by a CRLF.
        Assert.StartsWith("the lights are out" & vbCrLf, text)
        Assert.Contains("AnUnhandledErrorShowsItsMessageAndStackInFrmError", text)
    End Sub

End Class
