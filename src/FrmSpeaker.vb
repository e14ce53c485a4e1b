Imports System.Threading
Imports HomeSeerAPI
Imports System.Runtime.InteropServices
Imports SpeechLib
Imports System.Text
Imports System.IO
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.Scs.Communication.EndPoints
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.Scs.Communication
Imports System.ComponentModel

''' <summary>
''' Main window of a speech client that connects over TCP to a server through an ISpeechAPI service
''' proxy and carries out the server's calls to speak text, play wave and media files, change volume
''' and voice, and switch voice-recognition listening modes. Load reads settings, starts the
''' text-to-speech engine, the media players, the tray icon and a notification thread, creates the
''' service client and arms timers; TimerConnect then runs ConnectLocalProc on a worker thread,
''' which checks the interface version and registers this host and instance. Calls from other
''' threads reach the UI thread through a public method that invokes a matching Local method through
''' a delegate. Timers poll the speech engine and the wave player and report completion back to the
''' server. Files named by the server are pulled in chunks into a local wave_files cache before
''' playing, and state is shared through module globals such as gsapi, gSpeakHost and gAudioMute.
''' </summary>
<Serializable()> _
Public Class FrmSpeaker
    Inherits System.Windows.Forms.Form
    Implements IFromSpeaker


    ''' <summary>
    ''' Thread-safe wrapper, because SendMessage and SpeakTextLocal enqueue NotifyItem objects on
    ''' calling threads while NotifyThreadProc dequeues them on its own thread.
    ''' </summary>
    Private NotifyQ As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' Background consumer of NotifyQ; it is started once at the end of Load and loops for the life
    ''' of the process.
    ''' </summary>
    Private NotifyThread As Thread
    ''' <summary>
    ''' Manual-reset event, so it stays signalled until NotifyThreadProc resets it; one Set can wake
    ''' the consumer for several queued items.
    ''' </summary>
    Public Shared MREV_Notify As New ManualResetEvent(False)    'used to signal a new notification

    ''' <summary>
    ''' Largest number of characters asked for in one GetFilePart call; files longer than this are
    ''' fetched in consecutive slices of this size.
    ''' </summary>
    Private Const CHANNEL_BUFFER_SIZE As Integer = 100000
    ''' <summary>
    ''' Set in Load so that code running off the form, such as the error paths of ConnectLocalProc
    ''' and GetFileFromServer, can reach WriteLog on this instance.
    ''' </summary>
    Public Shared ThisForm As FrmSpeaker

    ''' <summary>
    ''' Name last given to MEDIAPlay or set through MEDIA_FILENAME_SET; MEDIA_FILENAME_GET returns
    ''' it as given, not the local cache path.
    ''' </summary>
    Private MediaFilename As String

    Private contextMenu1 As System.Windows.Forms.ContextMenu


    ''' <summary>
    ''' Balloon timings in milliseconds, passed to taskbarNotifier1.Show. Load replaces these
    ''' defaults with INI values, so they stay in effect only if reading the settings throws.
    ''' </summary>
    Private NTimeToShow As Integer = 300
    Private NTimeToStay As Integer = 5000
    Private NTimeToHide As Integer = 500
    Private NTitleFontName As String = "Tahoma"
    Private NTitleFontSize As String = 12
    Private NContentFontName As String = "Tahoma"
    Private NContentFontSize As String = 12

    ''' <summary>
    ''' Polls every 200 ms after each speak request and tells the server SpeakDone once the engine
    ''' is idle or audio is muted.
    ''' </summary>
    Private WithEvents TmrCheckSpeaking As New System.Windows.Forms.Timer()

    ''' <summary>
    ''' One-shot timer that fires 500 ms after Load so the form can be hidden again when it is set
    ''' to start minimized.
    ''' </summary>
    Public WithEvents gStartupTimer As New System.Windows.Forms.Timer()
    ''' <summary>
    ''' Polls every 200 ms while a wave file plays and reports completion to the server when
    ''' playback stops.
    ''' </summary>
    Private WithEvents gWavePlayerTimer As New System.Windows.Forms.Timer()

    ''' <summary>
    ''' Triggers the connect attempt: first 1 second after Load, then gAutoConnectTimeout seconds
    ''' after each switch to "Not Connected". While it is enabled, UpdateStatus ignores its text.
    ''' </summary>
    Private WithEvents TimerConnect As New System.Windows.Forms.Timer()

    ''' <summary>
    ''' Checks once a second for ConfigChangePending, which VRChanged sets, so that several changes
    ''' in a row lead to one grammar reset.
    ''' </summary>
    Private WithEvents ConfigChangeTimer As New System.Windows.Forms.Timer()

    Public Delegate Sub ShowNotificationDelegate(ByVal sTitle As String, ByVal sMsg As String)
    Private Token As SpeechLib.ISpeechObjectToken
    ''' <summary>
    ''' The pieces spTemp, spFile and spVoice are a separate speech engine, file stream and voice
    ''' used only by SpeakToFile, so writing to a file does not redirect the output of gsapi.
    ''' </summary>
    Private spTemp As sapi
    Private spFile As SpFileStream
    Private spVoice As SpVoice

    Public Enum connection_modes As Integer
        MODE_NOT_CONNECTED = 0
        MODE_CONNECTED = 1
    End Enum
    ''' <summary>
    ''' Set only by UpdateStatusLocal; ConfigChangeTimer and gValidConnectionTimer act only while it
    ''' is MODE_CONNECTED.
    ''' </summary>
    Public ConnectionStatus As connection_modes

    Friend WithEvents NotifyMenuExit As System.Windows.Forms.MenuItem
    Friend WithEvents NotifyMenuRestore As System.Windows.Forms.MenuItem
    Friend WithEvents notifyIcon1 As NotifyIcon
    ''' <summary>
    ''' Pop-up balloon created in Load; ShowNotificationLocal sets its title colour before each
    ''' Show.
    ''' </summary>
    Private WithEvents taskbarNotifier1 As TaskBarNotifierPhone

    ''' <summary>
    ''' Wave device object whose Volume is what GetVolume and SetVolume read and write; InitAudio
    ''' rebuilds it for the TTS output device.
    ''' </summary>
    Public gWaveFileVolume As WaveFile
    ''' <summary>
    ''' Server address chosen in Load: the loopback address when connecting locally, otherwise
    ''' gServer trimmed. ConnectLocalProc also checks it to decide which client address to send.
    ''' </summary>
    Private svr As String = ""

    ''' <summary>
    ''' One queued balloon: a title and a message body, consumed in order by NotifyThreadProc.
    ''' </summary>
    Private Class NotifyItem
        Public title As String
        Public message As String
    End Class

    Public gHSPI As New ClsHSPI

    ''' <summary>
    ''' Images are loaded from resources on first use and then reused, so each embedded image is
    ''' read at most once per field.
    ''' </summary>
    Dim ConnectImageRed As Image
    Dim ConnectImageGreen As Image

    ''' <summary>
    ''' Returning Nothing gives this object an unlimited remoting lease, so the runtime never
    ''' expires it while the server holds a reference.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets both the tray icon and the window icon to the disconnected variant; IconNormal restores
    ''' the connected variant.
    ''' </summary>
    Friend Sub IconRed()
        notifyIcon1.Icon = GetEmbeddedIcon("Speaker.W95MBX04R.ICO")
        Icon = GetEmbeddedIcon("Speaker.W95MBX04R.ICO")
    End Sub

    Friend Sub IconNormal()
        notifyIcon1.Icon = GetEmbeddedIcon("Speaker.W95MBX04.ICO")
        Icon = GetEmbeddedIcon("Speaker.W95MBX04.ICO")
    End Sub

    ''' <summary>
    ''' Entry point used by the notification thread; when off the UI thread it blocks on Invoke
    ''' until the balloon has been shown. Exceptions are swallowed so a failing balloon cannot end
    ''' the notification loop.
    ''' </summary>
    Private Sub ShowNotification(ByVal sTitle As String, ByVal sMsg As String)
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New ShowNotificationDelegate(AddressOf ShowNotificationLocal), New Object() {sTitle, sMsg})
            Else
                ShowNotificationLocal(sTitle, sMsg)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Title colour is chosen by a case-insensitive substring test: a title containing "error"
    ''' shows red, else "warning" shows orange, and any other title shows green.
    ''' </summary>
    Private Sub ShowNotificationLocal(ByVal sTitle As String, ByVal sMsg As String)
        Try
            If InStr(sTitle.ToLower, "error") Then
                taskbarNotifier1.NormalTitleColor = Color.Red
            ElseIf InStr(sTitle.ToLower, "warning") Then
                taskbarNotifier1.NormalTitleColor = Color.Orange
            Else
                taskbarNotifier1.NormalTitleColor = Color.Green
            End If
            taskbarNotifier1.Show(sTitle, sMsg, NTimeToShow, NTimeToStay, NTimeToHide)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Closing the window by any route ends the whole process through TerminateApp.
    ''' </summary>
    Private Sub FrmSpeaker_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        TerminateApp()
    End Sub

    ''' <summary>
    ''' Registered in Load for exceptions no handler catches in the application domain; it shows the
    ''' message and stack trace in a modal FrmError.
    ''' </summary>
    Private Sub MYExceptionHandler(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        Dim ex As Exception
        ex = e.ExceptionObject
        Dim FrmE As New FrmError
        FrmE.TxtMessage.Text = ex.Message & vbCrLf & ex.StackTrace
        FrmE.ShowDialog()
    End Sub

    ''' <summary>
    ''' Registered for exceptions raised on the Windows Forms UI thread; it uses the same modal
    ''' error form as MYExceptionHandler.
    ''' </summary>
    Private Sub MYThreadHandler(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        Dim ex As Exception
        ex = e.Exception

        Dim FrmE As New FrmError
        FrmE.TxtMessage.Text = ex.Message & vbCrLf & ex.StackTrace
        FrmE.ShowDialog()
    End Sub

    ''' <summary>
    ''' Startup sequence. Each stage has its own Try so one failure, such as a missing speech engine
    ''' or media player, does not stop the stages after it, and the outer Try catches anything left.
    ''' </summary>
    Private Sub FrmSpeaker_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ipath As String
        Dim pos As Integer
        Try
            ' Engine objects used only by SpeakToFile; if creation fails they stay Nothing and
            ' SpeakToFile logs its error later.
            spTemp = New sapi
            spFile = New SpFileStream
            spVoice = New SpVoice()
        Catch ex As Exception
            WriteLog("Error initializing voice recognition, maybe not installed?: " & ex.Message)
        End Try

        Try
            HSC = New CAPI2.Spkr_Connect
        Catch ex As Exception

        End Try

        Try

            ' Trim the executable path to its folder, e.g. "C:\App\Speaker.exe" gives the last
            ' separator position 7 and leaves "C:\App"; the bitmap paths below are built from it.
            ipath = Application.ExecutablePath

            pos = InStrRev(ipath, System.IO.Path.DirectorySeparatorChar)
            ipath = Mid(ipath, 1, pos - 1)

            Thread.CurrentThread.Name = "Speaker Main"

            Try
                ' Installs the two handlers before the remaining setup, so later unhandled
                ' failures show the error form instead of ending the process.
                AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MYExceptionHandler
                AddHandler Application.ThreadException, AddressOf MYThreadHandler
            Catch ex As Exception

            End Try

            Try
                ' A Speaker.ini found beside the executable is moved into the Config subfolder;
                ' any failure, for instance when the target already exists, is ignored.
                If System.IO.File.Exists(Application.StartupPath & "\Speaker.ini") = True Then
                    System.IO.File.Move(Application.StartupPath & "\Speaker.ini", Application.StartupPath & "\Config\Speaker.ini")
                End If
            Catch ex As Exception

            End Try


            ' The balloon skin bitmaps are optional: a missing file is only logged, and the
            ' balloon still works without that bitmap.
            taskbarNotifier1 = New TaskBarNotifierPhone()
            Try
                If My.Computer.FileSystem.FileExists(ipath & "\Speaker\NotifySkinPhone.bmp") Then
                    taskbarNotifier1.SetBackgroundBitmap(New Bitmap(ipath & "\Speaker\NotifySkinPhone.bmp"), Color.FromArgb(255, 0, 255))
                Else
                    WriteLog("Error setting background bitmaps for speaker app tray balloons - check your installation: " & ipath & "\Speaker\NotifySkinPhone.bmp does not exist")
                End If
                If My.Computer.FileSystem.FileExists(ipath & "\Speaker\NotifyClose.bmp") Then
                    taskbarNotifier1.SetCloseBitmap(New Bitmap(ipath & "\Speaker\NotifyClose.bmp"), Color.FromArgb(255, 0, 255), New Point(205, 5))
                Else
                    WriteLog("Error setting background bitmaps for speaker app tray balloons - check your installation: " & ipath & "\Speaker\NotifyClose.bmp does not exist")
                End If
            Catch ex As Exception
                WriteLog("Error setting background bitmaps for speaker app tray balloons - check your installation: " & ex.Message)
            End Try
            Try
                ' Pixel areas inside the skin where the title and body text are drawn; clicks on
                ' text are turned off.
                taskbarNotifier1.TitleRectangle = New Rectangle(50, -1, 160, 25)
                taskbarNotifier1.TextRectangle = New Rectangle(5, 24, 220, 40)
                taskbarNotifier1.TextClickEnabled = False
                taskbarNotifier1.TitleClickEnabled = False
            Catch ex As Exception

            End Try
            ' Starts with the disconnected icon; UpdateStatusLocal switches to the normal icon on
            ' a successful connect.
            Icon = GetEmbeddedIcon("Speaker.W95MBX04R.ICO")
            gWorkingDir = Application.StartupPath

            Try
                ' RestoreSettings loads the globals first. The balloon values are read next; Val
                ' of a non-numeric string gives 0, and the fonts are built in pixel units.
                RestoreSettings()                                'load up app.ini
                NTimeToShow = Val(GetINISetting("HomeSeer Speaker", "Default-Settings", "NTimeToShow", "300").Trim)
                NTimeToStay = Val(GetINISetting("HomeSeer Speaker", "Default-Settings", "NTimeToStay", "6000").Trim)
                NTimeToHide = Val(GetINISetting("HomeSeer Speaker", "Default-Settings", "NTimeToHide", "1000").Trim)
                NTitleFontName = GetINISetting("HomeSeer Speaker", "Default-Settings", "NTitleFontName", "Tahoma").Trim
                NTitleFontSize = Val(GetINISetting("HomeSeer Speaker", "Default-Settings", "NTitleFontSize", "12").Trim)
                NContentFontName = GetINISetting("HomeSeer Speaker", "Default-Settings", "NContentFontName", "Tahoma").Trim
                NContentFontSize = Val(GetINISetting("HomeSeer Speaker", "Default-Settings", "NContentFontSize", "12").Trim)

                taskbarNotifier1.NormalTitleFont = New Font(NTitleFontName, NTitleFontSize, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Pixel)
                taskbarNotifier1.NormalContentFont = New Font(NContentFontName, NContentFontSize, FontStyle.Regular, GraphicsUnit.Pixel)
            Catch ex As Exception
                MsgBox("Load Error getting settings: " & ex.Message)
            End Try
            Try
                ' Looks up this machine's DNS entry to get the host name that is sent to the
                ' server and shown in the title bar.
                Dim sHostName As String = System.Net.Dns.GetHostName()
                Dim ipHostInfo As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(sHostName)

                gLocalHostName = sHostName
                If gConnectLocal Then
                    gLocalIP = "127.0.0.1"
                Else
                    gLocalIP = gServer
                End If
                ' Whatever the branch above chose, gLocalIP ends as the first IPv4 address of the
                ' host, or the first address of any family if none is IPv4; it is the client
                ' address sent on non-loopback connects.
                gLocalIP = GetIPv4_6(ipHostInfo, System.Net.Sockets.AddressFamily.InterNetwork).ToString()
            Catch ex As Exception
                MsgBox("Error getting local machine information: " & ex.Message)
            End Try
            Try
                ' Clears and recreates the wave cache before anything is played, so every server
                ' file is fetched fresh on its first use in a run.
                CheckFilePaths()
                'Initialize the status bars on the main form
                status1.Visible = True
                Me.Text = "HomeSeer Speaker - Host: " & gLocalHostName & ":" & gInstanceName
                UpdateStatus("Idle")
                InitToolTips()

                ' Both shared references must be set before any other thread calls into this form
                ' through ThisForm or gMainForm.
                ThisForm = Me
                gMainForm = Me
                ' With auto-connect the button starts disabled; it is enabled only when the status
                ' becomes "Not Connected".
                If gAutoConnect Then ButConnect.Enabled = False
                Me.Left = lMainLeft
                Me.Top = lMainTop
                Me.Width = lMainWidth
                Me.Height = lMainHeight

                Me.Refresh()
            Catch ex As Exception
                MsgBox("Error setting main window settings: " & ex.Message)
            End Try
            Try
                ' The shared engine gsapi is created before the voice, device, speed and volume
                ' steps below, which all call into it. Listening stays unavailable until a connect
                ' succeeds.
                gsapi = New sapi
                StartListeningToolStripMenuItem.Enabled = False
                gsapi.InitTTS()
                gsapi.InitVR()
            Catch ex As Exception
                MsgBox("Error initializing TTS and ASR: " & ex.Message)
            End Try
            Try

                ' With no saved device name, the engine's current output device is used, so
                ' InitMediaPlayers and InitAudio receive a name.
                If gTTSDevice = "" Then
                    gTTSDevice = gsapi.GetCurrentAudioDevice
                End If
            Catch ex As Exception
                MsgBox("Error getting TTS device name: " & ex.Message)
            End Try

            Try
                ' Case-insensitive, trimmed match of each voice description against the saved
                ' name; if none matches, the engine keeps its default voice.
                For Each Token In gsapi.GetVoiceList
                    If Token.GetDescription(0).Trim.ToLower = gTTSVoice.Trim.ToLower Then
                        gsapi.SetVoice(Token.GetDescription(0))
                        Exit For
                    End If
                Next
            Catch ex As Exception
                MsgBox("Error setting voice name " & gTTSVoice & ": " & ex.Message)
            End Try
            Try
                ' Same matching for the output device; the device name also selects the wave and
                ' media player outputs later.
                For Each Token In gsapi.GetDeviceList
                    If Token.GetDescription(0).Trim.ToLower = gTTSDevice.Trim.ToLower Then
                        gsapi.SetOutput(Token.GetDescription(0))
                        Exit For
                    End If
                Next
            Catch ex As Exception
                MsgBox("Error setting output device " & gTTSDevice & ": " & ex.Message)
            End Try
            Try

                gsapi.SetSpeed(gTTSSpeed)
                gsapi.SetVolume(gTTSVolume)

            Catch ex As Exception
                MsgBox("Error setting voice volume: " & ex.Message)
            End Try
            Try

                ' Media players are created after gTTSDevice is settled, because both are opened
                ' on that device.
                InitMediaPlayers()
            Catch ex As Exception
                MsgBox("Error starting media players: " & ex.Message)
            End Try
            Try
                ' When mute was saved as on, it is reapplied after the players exist so they start
                ' silent.
                InitAudio()
                If gAudioMute Then
                    MuteAudioLocal()
                End If
            Catch ex As Exception
                MsgBox("Error starting audio: " & ex.Message)
            End Try
            Try

                ' The connect timer's first tick comes 1 second after Load and calls Connect only
                ' if gAutoConnect is set.
                gStartupTimer.Interval = 500
                gStartupTimer.Enabled = True
                TimerConnect.Interval = 1000
                TimerConnect.Enabled = True
                If ConnectImageRed Is Nothing Then
                    ConnectImageRed = GetEmbeddedImage("Speaker.red.gif")
                End If
                PicConnect.Image = ConnectImageRed
                If gNoMediaPlayer = True Then

                End If

                InitSystemTrayIcon()

                UpdateMuteStatus()
            Catch ex As Exception
                MsgBox("Error setting startup timer or initializing system tray: " & ex.Message)
            End Try
            Try
                ' The notification consumer is started only after the tray and balloon are ready,
                ' because it calls ShowNotification.
                NotifyThread = New Thread(AddressOf NotifyThreadProc)
                NotifyThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Notification"
                NotifyThread.Start()
            Catch ex As Exception
                MsgBox("Error starting notification process thread: " & ex.Message)
            End Try

            SyncListenMenu()
            If gShowMediaControls Then GroupMediaPlayer.Visible = True Else GroupMediaPlayer.Visible = False

            ' Hiding here is undone when the form is first shown after Load, which is why
            ' gStartupTimer hides it again 500 ms later.
            If gStartMinimized Then

                WindowState = FormWindowState.Minimized
                Me.Hide()
            End If

            If gConnectLocal = True Then 'local connection
                svr = "127.0.0.1"
            Else
                svr = gServer.Trim
            End If

            Try
                ' Builds the service client with this form as the callback object, so server calls
                ' land on the IFromSpeaker methods here; the TCP connection is opened later by
                ' ConnectLocalProc.
                client = ScsServiceClientBuilder.CreateClient(Of ISpeechAPI)(New ScsTcpEndPoint(svr, gPortNumber), Me)
            Catch ex As Exception
                MsgBox("Error creating connection setup: " & ex.Message)
            End Try

            ' Starts the once-a-second check for pending voice-recognition changes.
            ConfigChangeTimer.Interval = 1000
            ConfigChangeTimer.Enabled = True

            ' Every 60 seconds, while connected, the server is asked whether it still knows this
            ' host and instance.
            gValidConnectionTimer.Interval = 60000
            gValidConnectionTimer.Enabled = True

        Catch ex As Exception
            MsgBox("Error loading main form: " & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the wave device list and the volume-control object for the current TTS device.
    ''' Failures are ignored, which leaves gWaveFileVolume Nothing, so GetVolume and SetVolume then
    ''' fail or log.
    ''' </summary>
    Public Sub InitAudio()
        'start wave devices
        Try

            gWaveDevices = GetWavDevices()

        Catch ex As Exception

        End Try

        Try
            gWaveFileVolume = Nothing
            gWaveFileVolume = New WaveFile(gWorkingDir & "\" & "speaker_start.wav")
            ' The device ID comes from matching gTTSDevice against the wave device names.
            gWaveFileVolume.gDeviceID = GetWaveID(gTTSDevice)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Creates two players on the same output device, one for media files and one for wave files,
    ''' each with its own stored volume, so the two volumes stay separate.
    ''' </summary>
    Public Sub InitMediaPlayers()

        Try
            gMediaPlayer = New clsMP
            gMediaPlayer.Init(gTTSDevice, clsMP.PlayerToUser.MEDIA_PLAYER)
            gMediaPlayer.VolumeSet(gMediaVolume)
        Catch ex As Exception
            MsgBox("Error initializing Windows Media services - is Windows Media Player installed?: " & ex.Message)
        End Try

        Try
            gWavePlayer = New clsMP
            gWavePlayer.Init(gTTSDevice, clsMP.PlayerToUser.WAVE_PLAYER)
            gWavePlayer.VolumeSet(gWaveVolume)
        Catch ex As Exception
            MsgBox("Error initializing Windows Media services - is Windows Media Player installed?: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Consumer loop: it shows one queued balloon, then sleeps 2 seconds so balloons appear one
    ''' after another; when the queue is empty it blocks until SendMessage or SpeakTextLocal
    ''' signals.
    ''' </summary>
    Private Sub NotifyThreadProc()
        Dim item As NotifyItem

        Try


            Do While True

                If NotifyQ.Count > 0 Then
                    item = NotifyQ.Dequeue
                    ShowNotification(item.title, item.message)
                    Thread.Sleep(2000)
                Else
                    'wait here until a new notification is queued
                    MREV_Notify.WaitOne()
                    ' Resetting after the wait re-arms the event; items queued between Dequeue and
                    ' Reset are still found, because the loop checks Count again before waiting.
                    MREV_Notify.Reset()
                End If

            Loop

        Catch ex As Exception
            MsgBox("The notification thread process has terminated in an error state: " & ex.Message)
        End Try

    End Sub

    Public Delegate Sub UpdateMuteStatusDelegate()

    ''' <summary>
    ''' Marshals to the UI thread, since MuteAudioLocal and UnMuteAudioLocal can run on the server's
    ''' calling thread.
    ''' </summary>
    Private Sub UpdateMuteStatus()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New UpdateMuteStatusDelegate(AddressOf UpdateMuteStatusLocal), New Object() {})
            Else
                UpdateMuteStatusLocal()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Dim PicMuteRed As Image
    Dim PicMuteGreen As Image

    ''' <summary>
    ''' Shows the mute state: the red image with "Audio Muted" and an "UnMute" button when muted,
    ''' otherwise the green image with "Audio Active" and a "Mute" button.
    ''' </summary>
    Private Sub UpdateMuteStatusLocal()

        Try


            If gAudioMute Then

                If PicMuteRed Is Nothing Then
                    PicMuteRed = GetEmbeddedImage("Speaker.red.gif")
                    PicMute.Image = PicMuteRed
                Else
                    PicMute.Image = PicMuteRed
                End If
                LblMuteStatus.Text = "Audio Muted"
                ButMute.Text = "UnMute"
            Else
                If PicMuteGreen Is Nothing Then
                    PicMuteGreen = GetEmbeddedImage("Speaker.green.gif")
                    PicMute.Image = PicMuteGreen
                Else
                    PicMute.Image = PicMuteGreen
                End If
                LblMuteStatus.Text = "Audio Active"
                ButMute.Text = "Mute"
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the tray icon and its menu in a new component container, so the icon is disposed with
    ''' that container; TerminateApp hides and disposes it on exit.
    ''' </summary>
    Private Sub InitSystemTrayIcon()
        Try

            Components = New System.ComponentModel.Container
            contextMenu1 = New System.Windows.Forms.ContextMenu
            NotifyMenuExit = New System.Windows.Forms.MenuItem
            NotifyMenuRestore = New System.Windows.Forms.MenuItem
            contextMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.NotifyMenuExit, Me.NotifyMenuRestore})
            NotifyMenuExit.Index = 0
            NotifyMenuExit.Text = "E&xit"
            NotifyMenuRestore.Index = 0
            NotifyMenuRestore.Text = "&Restore"
            notifyIcon1 = New NotifyIcon(Me.Components)
            notifyIcon1.Icon = GetEmbeddedIcon("Speaker.W95MBX04R.ICO")
            notifyIcon1.ContextMenu = Me.contextMenu1
            notifyIcon1.Text = "HomeSeer Speaker"
            notifyIcon1.Visible = True
        Catch ex As Exception
            MsgBox("InitSystemTrayIcon error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Double-clicking the tray icon brings back a window that FrmSpeaker_Resize hid on minimize.
    ''' </summary>
    Private Sub notifyIcon1_DoubleClick(ByVal Sender As Object, ByVal e As EventArgs) Handles notifyIcon1.DoubleClick
        Try
            Me.Visible = True
            Me.WindowState = FormWindowState.Normal
            Me.Refresh()
            Me.Activate()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Exit from the tray menu ends the process directly, like closing the form.
    ''' </summary>
    Private Sub NotifyMenuExit_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles NotifyMenuExit.Click
        TerminateApp()
    End Sub

    Private Sub NotifyMenuRestore_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles NotifyMenuRestore.Click
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.Refresh()
        Me.Activate()
    End Sub

    ''' <summary>
    ''' Reads a manifest resource by its full name, such as "Speaker.red.gif". An unknown name, or
    ''' any failure while reading, returns Nothing.
    ''' </summary>
    Function GetEmbeddedImage(ByVal strName As String) As Image
        Try
            Dim s As Stream
            s = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(strName)
            Dim temp As System.Drawing.Image
            temp = System.Drawing.Image.FromStream(s)
            s.Close()
            Return temp
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Makes sure wave_files exists and empties it of files, then writes a readme warning that
    ''' anything in it will be deleted.
    ''' </summary>
    Public Sub CheckFilePaths()
        Try
            ' Dir$ returns an empty string when no directory by that name exists.
            If Dir$(gWorkingDir & "\" & "wave_files", FileAttribute.Directory) = "" Then
                MkDir(gWorkingDir & "\" & "wave_files")
            Else
                For Each foundFile As String In My.Computer.FileSystem.GetFiles(gWorkingDir & "\" & "wave_files")
                    My.Computer.FileSystem.DeleteFile(foundFile)
                Next
            End If
            My.Computer.FileSystem.WriteAllText(gWorkingDir & "\" & "wave_files" & "\" & "readme.txt", "This is cache directory for the speaker client. Do not save any files to this directory, they will get deleted!", False, System.Text.Encoding.Default)
        Catch ex As Exception
            WriteLog("Error creating required directories or files: " & ex.Message)
        End Try
    End Sub

    Public Sub InitToolTips()

    End Sub

    ''' <summary>
    ''' Like GetEmbeddedImage but returns an Icon; a missing resource gives Nothing.
    ''' </summary>
    Function GetEmbeddedIcon(ByVal strName As String) As Icon
        Try
            Dim s = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(strName)
            Return New System.Drawing.Icon(s)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function GetListOfEmbeddedResources() As Array
        Return System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames
    End Function


    '
    'update status with connection status
    ' 
    Public Delegate Sub UpdateStatusBarDelegate(ByVal msg As String)

    ''' <summary>
    ''' Status text is dropped while TimerConnect is armed, so "Connecting..." or a second "Not
    ''' Connected" cannot overwrite the state shown during the reconnect wait. ConnectLocalProc
    ''' disables the timer before it reports progress.
    ''' </summary>
    Public Sub UpdateStatus(ByVal txt As String)
        Try

            If TimerConnect.Enabled Then Exit Sub
            If Me.InvokeRequired Then
                Me.Invoke(New UpdateStatusBarDelegate(AddressOf UpdateStatusLocal), New Object() {txt})
            Else
                UpdateStatusLocal(txt)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Declared WithEvents so the library's Disconnected event reaches client_Disconnected.
    ''' </summary>
    Private WithEvents client As IScsServiceClient(Of ISpeechAPI)


    ''' <summary>
    ''' Only the exact strings "Connected" and "Not Connected" change state and indicators; any
    ''' other text only updates the status bar.
    ''' </summary>
    Private Sub UpdateStatusLocal(ByVal txt As String)
        Try

            status1.Text = txt
            ' Connected: green image, Connect button disabled, normal icon, and the listening menu
            ' becomes usable.
            If txt = "Connected" Then
                If ConnectImageGreen Is Nothing Then
                    ConnectImageGreen = GetEmbeddedImage("Speaker.green.gif")
                End If
                PicConnect.Image = ConnectImageGreen
                LblConnectionStatus.Text = txt
                ButConnect.Enabled = False
                ConnectionStatus = connection_modes.MODE_CONNECTED
                WriteLog("Connected")
                IconNormal()
                StartListeningToolStripMenuItem.Enabled = True
            ElseIf txt = "Not Connected" Then
                LblConnectionStatus.Text = txt
                If ConnectImageRed Is Nothing Then
                    ConnectImageRed = GetEmbeddedImage("Speaker.red.gif")
                End If
                PicConnect.Image = ConnectImageRed
                ButConnect.Enabled = True
                ConnectionStatus = connection_modes.MODE_NOT_CONNECTED
                IconRed()
                ' Losing the connection re-arms the connect timer with gAutoConnectTimeout
                ' seconds, e.g. 30 gives a 30000 ms interval, so auto-connect retries after that
                ' delay.
                TimerConnect.Interval = gAutoConnectTimeout * 1000
                TimerConnect.Enabled = True
                StartListeningToolStripMenuItem.Enabled = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Delegate Sub UpdateStatusVRDelegate(ByVal txt As String)

    ''' <summary>
    ''' Status text from voice recognition skips the TimerConnect check that UpdateStatus applies
    ''' and always updates the status bar.
    ''' </summary>
    Public Sub UpdateStatusVR(ByVal txt As String)
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New UpdateStatusVRDelegate(AddressOf UpdateStatusVRLocal), New Object() {txt})
            Else
                UpdateStatusVRLocal(txt)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UpdateStatusVRLocal(ByVal txt As String)
        status1.Text = txt
    End Sub

    ''' <summary>
    ''' Raised by the communication library, possibly off the UI thread; UpdateStatus marshals the
    ''' change.
    ''' </summary>
    Private Sub client_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles client.Disconnected
        UpdateStatus("Not Connected")
    End Sub

    ''' <summary>
    ''' Starts the connect attempt on a new thread so the UI stays responsive while the TCP connect
    ''' and server calls block; the flag skips the start while an attempt is running.
    ''' </summary>
    Private Sub ConnectLocal()
        If Not ConnectRunning Then
            Dim thrConnect As New Thread(AddressOf ConnectLocalProc)
            thrConnect.Start()
        End If
    End Sub


    Public Delegate Sub ButConnectEnabledDelegate(ByVal bVal As Boolean)

    Public Delegate Sub ConnectDelegate()

    Private Sub ButConnectEnabledReal(ByVal bVal As Boolean)
        ButConnect.Enabled = bVal
    End Sub

    Private ConnectRunning As Boolean

    ''' <summary>
    ''' Connect handshake: open the TCP link, check the interface version, register this host and
    ''' instance, then check the test number. Each failure path clears ConnectRunning before
    ''' leaving, so a later attempt can start.
    ''' </summary>
    Public Sub ConnectLocalProc()
        If Not ConnectRunning Then
            ConnectRunning = True
            Try
                ' Disabling the reconnect timer first also lets UpdateStatus show the progress
                ' text below.
                TimerConnect.Enabled = False
                UpdateStatus("Connecting to server ...")
                Try
                    client.Connect()
                    gSpeakHost = client.ServiceProxy
                    Dim TestNumber As Integer
                    Dim res As String = ""

                    Try
                        ' A failing version call means the link opened but the service did not
                        ' answer, so the client is disconnected, which re-arms the reconnect
                        ' timer.
                        res = gSpeakHost.version()
                    Catch ex As Exception
                        WriteLog("Error attempting to connect to server, please check your connection options:" & vbCrLf & ex.Message)
                        DisconnectNow()
                        ConnectRunning = False
                        Exit Sub
                    End Try

                    ' The version string is converted with CDbl; non-numeric text throws into the
                    ' catch below. A mismatch shows a critical message and End stops the whole
                    ' process, so no retry follows.
                    If CDbl(res) <> SPEAKER_INTERFACE_VERSION Then
                        MsgBox("This application is the incorrect version and needs to be upgraded before it will communicate with the server", MsgBoxStyle.Critical, "HomeSeer Speaker communication error")
                        End
                    End If

                    Dim res_string As String
                    ' For a loopback server the client registers with the loopback address,
                    ' otherwise with gLocalIP; the server returns an empty string on success and
                    ' an error text otherwise.
                    If (svr.ToLower = "localhost") Or (svr = "127.0.0.1") Then 'Local

                        res_string = gSpeakHost.Connect(gLocalHostName, gInstanceName, System.Net.IPAddress.Loopback.ToString, gConnectionUser, gConnectionPassword)
                    Else
                        res_string = gSpeakHost.Connect(gLocalHostName, gInstanceName, gLocalIP, gConnectionUser, gConnectionPassword)
                    End If

                    If res_string <> "" Then
                        WriteLog("Error, Unable to connect: " & res_string)
                        DisconnectNow()
                        ConnectRunning = False
                        Exit Sub
                    End If
                    ' The connection is kept only if the server returns 1971; an exception counts
                    ' as 0, so it also leads to a disconnect.
                    TestNumber = 0
                    Try
                        TestNumber = gSpeakHost.GetTestNumber
                    Catch ex As Exception
                        TestNumber = 0
                    End Try
                    If TestNumber <> 1971 Then
                        DisconnectNow()
                        ConnectRunning = False
                        Exit Sub
                    End If
                Catch ex As Exception
                    WriteLog("Error attempting to connect to server, please check your connection options:" & vbCrLf & ex.Message)
                    UpdateStatus("Not Connected")
                    ConnectRunning = False
                    Exit Sub
                End Try

                ' After a successful connect the engine is initialised and the listening mode used
                ' before is restored.
                UpdateStatus("Connected")
                gsapi.Init()
                gsapi.SetListenMode(gLastListeningMode)
                ConnectRunning = False
            Catch ex As Exception
                ThisForm.WriteLog("Connection general error, " & ex.Message)
                ConnectRunning = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets "Not Connected" first, which re-arms TimerConnect, then closes the client. The second
    ''' status update is then ignored by UpdateStatus while the timer is armed.
    ''' </summary>
    Private Sub DisconnectNow()
        Try
            UpdateStatus("Not Connected")
            If Not client Is Nothing Then
                client.Disconnect()
            End If
        Catch ex As Exception

        End Try


        UpdateStatus("Not Connected")

    End Sub

    ''' <summary>
    ''' Called when the server ends the session; it logs and runs the same disconnect as a failed
    ''' handshake, so auto-connect retries later.
    ''' </summary>
    Public Function Disconnect() As Boolean
        Try
            WriteLog("Server forced a disconnect")
            DisconnectNow()
        Catch ex As Exception

        End Try
    End Function


    Public Delegate Sub MuteAudioDelegate()

    ''' <summary>
    ''' Marshals to MuteAudioLocal on the UI thread and swallows any error.
    ''' </summary>
    Public Sub MuteAudio()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New MuteAudioDelegate(AddressOf MuteAudioLocal), New Object() {})
            Else
                MuteAudioLocal()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Mutes both players, stops any speech in progress and updates the mute indicators; the flag
    ''' is set first so speak and wave calls arriving meanwhile see it.
    ''' </summary>
    Public Sub MuteAudioLocal()
        Try
            gAudioMute = True
            If Not gMediaPlayer Is Nothing Then
                gMediaPlayer.mute = True
            End If
            If Not gWavePlayer Is Nothing Then
                gWavePlayer.mute = True
            End If
            gsapi.StopSpeaking()
            UpdateMuteStatus()
        Catch ex As Exception

        End Try
    End Sub

    Public Delegate Sub UnMuteAudioDelegate()

    ''' <summary>
    ''' Marshals to UnMuteAudioLocal on the UI thread.
    ''' </summary>
    Public Sub UnMuteAudio()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New UnMuteAudioDelegate(AddressOf UnMuteAudioLocal), New Object() {})
            Else
                UnMuteAudioLocal()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clears the mute flag and unmutes both players; speech stopped while muted does not resume.
    ''' </summary>
    Public Sub UnMuteAudioLocal()
        Try
            gAudioMute = False
            If Not gMediaPlayer Is Nothing Then
                gMediaPlayer.mute = False
            End If
            If Not gWavePlayer Is Nothing Then
                gWavePlayer.mute = False
            End If
            UpdateMuteStatus()
        Catch ex As Exception

        End Try
    End Sub

    Public Function GetMuteStatus() As Boolean
        Return gAudioMute
    End Function

    Public Delegate Function GetVolumeDelegate() As Integer

    ''' <summary>
    ''' Returns the result of GetVolumeLocal from the UI thread; errors give 0, the default return
    ''' value.
    ''' </summary>
    Public Function GetVolume() As Integer
        Try
            If Me.InvokeRequired Then
                Return CInt(Me.Invoke(New GetVolumeDelegate(AddressOf GetVolumeLocal), New Object() {}))
            Else
                Return GetVolumeLocal()
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Converts the device volume to 0-100 by dividing by 655 and rounding, e.g. 32750 gives 50.
    ''' With gWavePlayer Nothing the result is 0.
    ''' </summary>
    Public Function GetVolumeLocal() As Integer
        If gWavePlayer Is Nothing = False Then
            Try
                GetVolumeLocal = gWaveFileVolume.Volume
                GetVolumeLocal = Math.Round(GetVolumeLocal / 655, 0)
            Catch ex As Exception
                WriteLog("Error initializing wave device: " & ex.Message)
            End Try
        End If
    End Function

    Public Delegate Sub SetVolumeDelegate(ByVal vol As Integer)

    ''' <summary>
    ''' Marshals to SetVolumeLocal on the UI thread.
    ''' </summary>
    Public Sub SetVolume(ByVal vol As Integer)
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New SetVolumeDelegate(AddressOf SetVolumeLocal), New Object() {vol})
            Else
                SetVolumeLocal(vol)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Scales a 0-100 volume by 655 onto the device range, e.g. 100 becomes 65500 and 50 becomes
    ''' 32750. Values outside 0-100 are logged and ignored.
    ''' </summary>
    Private Sub SetVolumeLocal(ByVal vol As Integer)
        Dim lvol As Integer
        Try

            If (vol < 0) Or vol > 100 Then
                WriteLog("Bad volume parameter of " & vol.ToString & " passed to this speaker app instance.")
                Exit Sub
            End If

            lvol = Math.Round(vol * 655, 0)

            gWaveFileVolume.Volume = lvol

        Catch ex As Exception

            WriteLog("Error setting volume to " & vol.ToString & ", " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Bit flags: &amp;H4 when a speech engine exists, plus &amp;H8 while it is speaking. So it
    ''' returns 12 while speaking, 4 when idle, and 0 without an engine.
    ''' </summary>
    Public Function GetPauseStatus() As Short
        GetPauseStatus = 0
        Try

            If Not gsapi Is Nothing Then
                GetPauseStatus = GetPauseStatus Or &H4 'enum is pausable
                If gsapi.IsSpeaking Then
                    GetPauseStatus = GetPauseStatus Or &H8 'enum pausable is on
                Else
                    GetPauseStatus = GetPauseStatus And Not &H8
                End If
            Else
                GetPauseStatus = GetPauseStatus And Not &H4
            End If

        Catch ex As Exception
            WriteLog("Error in GetPauseStatus: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Pauses the media player and, only if speech is in progress, the speech engine.
    ''' </summary>
    Public Sub PauseAudio()

        Try
            If Not gMediaPlayer Is Nothing Then
                gMediaPlayer.PlayPause()
            End If
            If Not gsapi Is Nothing Then
                If gsapi.IsSpeaking Then
                    gsapi.Pause()
                End If
            End If

        Catch ex As Exception
            WriteLog("Error in PauseAudio: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resumes the media player and the speech engine; UnPause is called even if nothing was
    ''' paused.
    ''' </summary>
    Public Sub UnPauseAudio()
        Try
            If Not gMediaPlayer Is Nothing Then
                gMediaPlayer.PlayUnPause()
            End If
            If Not gsapi Is Nothing Then
                gsapi.UnPause()
            End If
        Catch ex As Exception
            WriteLog("Error in UnPauseAudio: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Always logs the message; the balloon is queued only when ShowBalloon is True and is shown
    ''' later by NotifyThreadProc.
    ''' </summary>
    Public Function SendMessage(ByVal message As String, ByVal ShowBalloon As Boolean) As Integer
        Try
            If ShowBalloon Then
                Dim item As New NotifyItem
                item.title = "HomeSeer Message"
                item.message = message

                NotifyQ.Enqueue(item)
                MREV_Notify.Set()
            End If

            WriteLog("Message: " & message)
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Returns a local cache path for a server file, downloading it when the copy is missing, empty
    ''' or older than the server's. It returns "" when a download fails.
    ''' </summary>
    Private Function GetFileFromServer(ByVal fname As String, ByVal fsize As Integer) As String
        Dim b As String = ""
        Dim g As Integer
        Dim fn2 As String = ""
        Dim do_delete As Boolean = False
        Dim start_pos As Integer
        Dim to_go As Integer

        Dim fb As New StringBuilder

        Try

            ' Paths containing ":\" or "\\" keep the text after the last backslash, e.g.
            ' "C:\sounds\door.wav" gives "door.wav"; other names go through Path.GetFileName.
            If InStr(fname, ":\") Or InStr(fname, "\\") Then
                g = InStrRev(fname, "\")
                fn2 = gWorkingDir & "\wave_files\" & Mid(fname, g + 1)
            Else
                fn2 = gWorkingDir & "\wave_files\" & System.IO.Path.GetFileName(fname)
            End If
            'if the file is not there grab it
            If Dir(fn2, FileAttribute.Normal) <> "" Then
                ' An existing copy is refetched when the server's file date is newer or the local
                ' file has zero length.
                Dim file_date_local As Date
                file_date_local = FileDateTime(fn2)
                If gSpeakHost.GetFileDate(fname) > file_date_local Then 'the server has a newer file
                    do_delete = True
                End If
                If My.Computer.FileSystem.GetFileInfo(fn2).Length = 0 Then
                    do_delete = True
                End If
            Else 'file doesn't exist locally. get it
                do_delete = True
            End If

            If do_delete Then
                ' Chunked download, e.g. fsize 250000 asks for start 1 length 100000, start 100001
                ' length 100000, then start 200001 length 50000. A size of exactly 100000 takes
                ' the single-call branch.
                If fsize > CHANNEL_BUFFER_SIZE Then
                    start_pos = 1
                    to_go = fsize

                    Do
                        If to_go > CHANNEL_BUFFER_SIZE Then
                            Try
                                fb.Append(gSpeakHost.GetFilePart(fname, start_pos, CHANNEL_BUFFER_SIZE))
                            Catch ex As Exception
                                'this should not happen, but it does
                                WriteLog("Error getting wave from host: " & ex.Message)
                                Return ""
                            End Try
                            ' Start positions are 1-based and advance by a full slice; the last
                            ' slice asks only for the remainder.
                            start_pos = start_pos + CHANNEL_BUFFER_SIZE
                            to_go = to_go - CHANNEL_BUFFER_SIZE
                        Else
                            If to_go > 0 Then
                                fb.Append(gSpeakHost.GetFilePart(fname, start_pos, to_go))
                            End If
                            to_go = 0
                        End If
                    Loop While to_go <> 0
                    b = fb.ToString
                Else 'we can to this quickly since it is less than the channel buffer size
                    Try

                        ' A file no larger than one slice is fetched in one call.
                        b = gSpeakHost.GetFilePart(fname, 1, fsize)
                    Catch ex As Exception
                        WriteLog("Error playing wave file: " & ex.Message)
                        Return ""
                    End Try
                End If

                Try
                    ' The text is turned back into bytes with the system default encoding before
                    ' it is written.
                    System.IO.File.WriteAllBytes(fn2, System.Text.Encoding.Default.GetBytes(b))
                Catch ex As Exception
                    Try
                        ' If the cached file cannot be overwritten, e.g. while it is in use, a "1"
                        ' goes before the extension so "chime.wav" becomes "chime1.wav". A name
                        ' with no dot throws here and is only logged.
                        fn2 = fn2.Insert(InStrRev(fn2, ".") - 1, "1")
                        System.IO.File.WriteAllBytes(fn2, System.Text.Encoding.Default.GetBytes(b))
                    Catch ex2 As Exception
                        'this should not happen, but it does
                        ThisForm.WriteLog("Error playing wave file: " & ex2.Message)
                    End Try
                End Try

            End If
            ' The path is returned even if writing failed, so the player may receive a file that
            ' does not exist.
            Return fn2

        Catch ex As Exception 'this should not happen, but it does
            ThisForm.WriteLog("Get File Error: " & ex.Message)
            Return ""
        End Try

    End Function

    Public Delegate Sub PlayWaveDelegate(ByVal fname As String, ByVal fsize As Integer)


    '
    ' Play a wave file
    '
    Public Sub PlayWaveFile(ByVal fname As String, ByVal fsize As Integer) Implements IFromSpeaker.PlayWaveFile
        ' Marshals to PlayWaveLocal on the UI thread because it starts a Forms timer.
        If Me.InvokeRequired Then
            Me.Invoke(New PlayWaveDelegate(AddressOf PlayWaveLocal), New Object() {fname, fsize})
        Else
            PlayWaveLocal(fname, fsize)
        End If
    End Sub

    ''' <summary>
    ''' Fetches the wave file, starts playback and arms gWavePlayerTimer, which reports completion;
    ''' the server is always answered through either that timer or WaveDone.
    ''' </summary>
    Private Sub PlayWaveLocal(ByVal fname As String, ByVal fsize As Integer)
        Dim local_path As String = ""

        ' While muted nothing is fetched or played; the server is told at once that the wave is
        ' done.
        If gAudioMute Then
            gSpeakHost.WaveDone(gLocalHostName, gInstanceName)
            WriteLog("Wave file (muted): " & fname)
            Exit Sub
        End If

        local_path = GetFileFromServer(fname, fsize)

        WriteLog("Wave file: " & local_path)

        Try

            gWavePlayer.FilenameSet(local_path)
            gWavePlayer.Play()
            gWavePlayerTimer.Interval = 200
            gWavePlayerTimer.Enabled = True

        Catch ex As Exception

            ' If playback cannot start, WaveDone is sent immediately so the server is not left
            ' waiting for the timer.
            gSpeakHost.WaveDone(gLocalHostName, gInstanceName)
        End Try

    End Sub

#Region "Speak"
    Public Delegate Sub SpeakTextDelegate(ByVal txt As String, ByVal wait As Boolean)
    ''' <summary>
    ''' Marshals to SpeakTextLocal on the UI thread.
    ''' </summary>
    Public Sub SpeakText(ByVal message As String, ByVal wait As Boolean)
        If Me.InvokeRequired Then
            Me.Invoke(New SpeakTextDelegate(AddressOf SpeakTextLocal), New Object() {message, False})
        Else
            SpeakTextLocal(message, False)
        End If
    End Sub

    Public Delegate Sub StopListenDelegate()
    ''' <summary>
    ''' Off the UI thread it goes through StopListenLocal, which switches to the not-listening mode;
    ''' on the UI thread it calls StopListening directly.
    ''' </summary>
    Public Sub StopListen()
        If Me.InvokeRequired Then
            Me.Invoke(New StopListenDelegate(AddressOf StopListenLocal), New Object() {})
        Else
            gsapi.StopListening()
        End If
    End Sub


    ''' <summary>
    ''' Queues an optional balloon, speaks unless muted, then arms TmrCheckSpeaking, which sends
    ''' SpeakDone even for muted requests.
    ''' </summary>
    Public Sub SpeakTextLocal(ByVal message As String, ByVal wait As Boolean)
        Try
            If gSpeakBalloon Then
                Dim item As New NotifyItem
                item.title = "HomeSeer Speaks"
                item.message = message

                NotifyQ.Enqueue(item)
                MREV_Notify.Set()
            End If
            If gAudioMute = True Then
                WriteLog("Speak (muted): " & message)
            Else
                WriteLog("Speak: " & message)
                ' The engine call is made with False, so it returns while speech continues and
                ' completion is detected by polling.
                gsapi.Speak(message, False)
            End If
            TmrCheckSpeaking.Interval = 200
            TmrCheckSpeaking.Enabled = True
        Catch ex As Exception
            WriteLog("Error in SpeakText: " & ex.Message)
        End Try
    End Sub

    Public Delegate Sub SpeakDelegate(ByVal message As String, ByVal wait As Boolean)

    ''' <summary>
    ''' Stops itself and sends SpeakDone once, either on the first tick while muted or on the first
    ''' tick where the engine is no longer speaking.
    ''' </summary>
    Private Sub TmrCheckSpeaking_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrCheckSpeaking.Tick
        Try
            If gAudioMute Then
                TmrCheckSpeaking.Enabled = False
                gSpeakHost.SpeakDone(gLocalHostName, gInstanceName)
            Else
                If gsapi.IsSpeaking = False Then
                    TmrCheckSpeaking.Enabled = False
                    gSpeakHost.SpeakDone(gLocalHostName, gInstanceName)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Media"

    Public Delegate Function MEDIAPlayDelegate(ByVal filename As String, ByVal fsize As Integer) As Integer

    ''' <summary>
    ''' Marshals to MEDIAPlayLocal; the return value is not set, so callers receive 0.
    ''' </summary>
    Public Function MEDIAPlay(ByVal filename As String, ByVal fsize As Integer) As Integer Implements IFromSpeaker.MEDIAPlay
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New MEDIAPlayDelegate(AddressOf MEDIAPlayLocal), New Object() {filename, fsize})
            Else
                MEDIAPlayLocal(filename, fsize)
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Records the requested name, pulls the file into the cache and starts the media player; only
    ''' the file name part is logged.
    ''' </summary>
    Public Function MEDIAPlayLocal(ByVal filename As String, ByVal fsize As Integer) As Integer
        'need to ensure that this file can be played and if necessary grab it from the server.
        Dim filename2 As String = ""
        Dim i As Integer

        Try

            MediaFilename = filename

            filename2 = GetFileFromServer(filename, fsize)
            ' InStrRev returning 0 when there is no backslash makes Mid start at 1, so the full
            ' string is logged.
            i = InStrRev(filename2, "\")
            WriteLog("Playing media file: " & Mid(filename2, i + 1))

            gMediaPlayer.FilenameSet(filename2)
            gMediaPlayer.Play()

        Catch ex As Exception

        End Try

    End Function

    '
    ' Execute a media function with an input string (which will be ignored for some operations)
    '
    Public Delegate Function MediaFunctionDelegate(ByVal operation As media_operation_values, ByVal p As String) As String

    ''' <summary>
    ''' Runs one media operation on the UI thread; errors give an empty string.
    ''' </summary>
    Public Function MEDIAFunction(ByVal operation As HomeSeerAPI.media_operation_values, ByVal p As String) As String
        Try

            If Me.InvokeRequired Then
                Return CStr(Me.Invoke(New MediaFunctionDelegate(AddressOf MEDIAFunctionLocal), New Object() {operation, p}))
            Else
                Return MEDIAFunctionLocal(operation, p)
            End If
        Catch ex As Exception

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Get operations return text such as the volume or playing state; set and control operations
    ''' return "". MEDIA_FILENAME_SET changes only the stored name and does not start playback.
    ''' </summary>
    Public Function MEDIAFunctionLocal(ByVal operation As HomeSeerAPI.media_operation_values, ByVal p As String) As String
        MEDIAFunctionLocal = ""
        Try
            Select Case operation
                Case media_operation_values.MEDIA_VOLUME_GET
                    MEDIAFunctionLocal = CStr(gMediaPlayer.VolumeGet)
                Case media_operation_values.MEDIA_STATUS_GET
                    MEDIAFunctionLocal = CStr(gMediaPlayer.IsPlaying)
                Case media_operation_values.MEDIA_MUTE
                    gMediaPlayer.mute = True
                Case media_operation_values.MEDIA_PLAY
                    gMediaPlayer.PlayPause()
                Case media_operation_values.MEDIA_UNPAUSE
                    gMediaPlayer.PlayUnPause()
                Case media_operation_values.MEDIA_VOLUME_SET
                    gMediaPlayer.VolumeSet(Convert.ToInt32(p))
                Case media_operation_values.MEDIA_STOP
                    gMediaPlayer.PlayStop()
                Case media_operation_values.MEDIA_FILENAME_GET
                    MEDIAFunctionLocal = MediaFilename
                Case media_operation_values.MEDIA_FILENAME_SET
                    MediaFilename = p
                Case media_operation_values.MEDIA_UNMUTE
                    gMediaPlayer.mute = False
            End Select
        Catch ex As Exception
            WriteLog("Error in MediaFunction: " & ex.Message)
        End Try
    End Function

#End Region


#Region "Voice"

    Public Delegate Function SetVoiceDelegate(ByVal voice As String) As Short

    ''' <summary>
    ''' Returns 1 when a matching voice was selected, 0 otherwise, including on error.
    ''' </summary>
    Public Function SetVoice(ByVal voice As String) As Short
        Try

            If Me.InvokeRequired Then
                Return CShort(Me.Invoke(New SetVoiceDelegate(AddressOf SetVoiceLocal), New Object() {voice}))
            Else
                Return SetVoiceLocal(voice)
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Compares voice descriptions with the requested name case-insensitively and uses the first
    ''' match.
    ''' </summary>
    Public Function SetVoiceLocal(ByVal voice As String) As Short
        SetVoiceLocal = 0
        Try
            For Each Token In gsapi.GetVoiceList
                If UCase(Token.GetDescription(0)) = voice.ToUpper Then
                    gsapi.SetVoice(Token.GetDescription(0))
                    SetVoiceLocal = 1
                    Exit Function
                End If
            Next
        Catch ex As Exception
            WriteLog("Error in SetVoice, " & ex.Message)
        End Try

    End Function

    Public Delegate Function SetSpeakingSpeedDelegate(ByVal speed As Integer) As Integer

    ''' <summary>
    ''' Marshals to SetSpeakingSpeedLocal and returns its result.
    ''' </summary>
    Public Function SetSpeakingSpeed(ByVal speed As Integer) As Integer
        Try
            If Me.InvokeRequired Then
                Return CInt(Me.Invoke(New SetSpeakingSpeedDelegate(AddressOf SetSpeakingSpeedLocal), New Object() {speed}))
            Else
                Return SetSpeakingSpeedLocal(speed)
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Reads the current rate before setting the new one, so callers get the previous rate back,
    ''' e.g. to restore it later.
    ''' </summary>
    Public Function SetSpeakingSpeedLocal(ByVal speed As Integer) As Integer
        Try
            Dim osp As Integer = gsapi.GetSpeed
            gsapi.SetSpeed(speed)
            SetSpeakingSpeedLocal = osp
        Catch ex As Exception
            WriteLog("Error in SetSpeakingSpeed, " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Any error makes this return Nothing instead of throwing.
    ''' </summary>
    Public Function GetVoiceName() As String
        On Error Resume Next
        Return gsapi.GetVoiceName
    End Function

    ''' <summary>
    ''' Renders text to a wave file with the separate spVoice engine: pick a voice, point its output
    ''' at the file, speak, wait until done, then close the file. The call blocks until the file is
    ''' finished.
    ''' </summary>
    Public Sub SpeakToFile(ByVal txt As String, ByVal fname As String, Optional ByVal voice As String = "") Implements HomeSeerAPI.IFromSpeaker.SpeakToFile

        Try
            ' The helper engine is initialised on first use only.
            If Not spTemp.TTSInitialized Then
                spTemp.InitTTS()
            End If
            ' Voice match is case-insensitive; with no match the voice from an earlier call, or
            ' the engine default, is used. The chosen voice stays set for later calls.
            For Each Token In spTemp.GetVoiceList
                If UCase(Token.GetDescription(0)) = voice.ToUpper Then
                    spVoice.Voice = Token
                    WriteLog("Voice was set to " & Token.GetDescription(0))
                    Exit For
                End If
            Next

            spFile.Open(fname, SpeechStreamFileMode.SSFMCreateForWrite, False)
            WriteLog("File " & fname & " was opened for audio streaming.")
            spVoice.AudioOutputStream = spFile
            WriteLog("The audio output has been directed to the file stream.")
            ' The text is parsed as XML markup, and the flags make the call return at once; the
            ' wait loop below keeps the file open until rendering ends.
            spVoice.Speak(txt, SpeechVoiceSpeakFlags.SVSFlagsAsync Or SpeechVoiceSpeakFlags.SVSFIsXML)
            WriteLog("Speaking: " & txt & " to file: " & fname)
            ' WaitUntilDone waits up to 1 second per call and returns True when rendering has
            ' finished; the loop has no overall time limit.
            Do Until spVoice.WaitUntilDone(1000) = True
            Loop
            spFile.Close()
            WriteLog("The file has been closed.")

        Catch ex As Exception
            WriteLog("Error speaking to file: " & ex.Message)
            ' The file stream is closed on failure too, so the next call can open a file again.
            Try
                spFile.Close()
            Catch
            End Try
        End Try

    End Sub

    Public Delegate Function IsBusyDelegate() As Boolean

    ''' <summary>
    ''' Marshals to IsBusyLocal; an error gives False.
    ''' </summary>
    Public Function IsBusy() As Boolean
        Try
            If Me.InvokeRequired Then
                Return CBool(Me.Invoke(New IsBusyDelegate(AddressOf IsBusyLocal), New Object() {}))
            Else
                Return IsBusyLocal()
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Busy while a wave file plays or the engine speaks; an exception returns the default False.
    ''' </summary>
    Public Function IsBusyLocal() As Boolean

        Try

            If gWavePlayer.IsPlaying Then Return True

            If gsapi.IsSpeaking Then Return True

            Return False
        Catch ex As Exception
        End Try

    End Function

    Public Delegate Sub VRChangedDelegate()

    ''' <summary>
    ''' Always goes through Invoke and only sets a flag, so the real work happens later on
    ''' ConfigChangeTimer's tick.
    ''' </summary>
    Public Sub VRChanged()
        Try
            Me.Invoke(New VRChangedDelegate(AddressOf VRChangedLocal), New Object() {})
        Catch ex As Exception

        End Try
    End Sub

    Private Sub VRChangedLocal()
        Try
            ConfigChangePending = True
        Catch ex As Exception

        End Try
    End Sub

#End Region

    Private Sub MenuEditOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionsToolStripMenuItem.Click
        Dim FrmO As New FrmOptions

        FrmO.ShowDialog()
    End Sub

    Private Sub MenuFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves window geometry only while the form is taller than 100 pixels; otherwise the stored
    ''' values are kept. End then stops the process without the usual shutdown.
    ''' </summary>
    Private Sub TerminateApp()
        If Me.Height > 100 Then
            lMainLeft = Me.Left
            lMainTop = Me.Top
            lMainWidth = Me.Width
            lMainHeight = Me.Height
            SaveSettings()
        End If
        Try
            ' The tray icon is hidden and disposed first so it does not stay in the notification
            ' area after the process ends.
            notifyIcon1.Visible = False
            notifyIcon1.Dispose()
        Catch ex As Exception

        End Try
        End
    End Sub

    Private Sub MenuHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim FrmA As New FrmAbout

        FrmA.ShowDialog()
    End Sub

    ''' <summary>
    ''' Manual connect goes through the same thread start and guard as auto-connect.
    ''' </summary>
    Private Sub ButConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButConnect.Click
        Connect()
    End Sub

    Public Sub Connect()
        'Connect to the server
        ConnectLocal()

    End Sub


    ''' <summary>
    ''' Shows an exit message, waits 2 seconds, saves geometry under the same height rule as
    ''' TerminateApp and drops the server proxy.
    ''' </summary>
    Private Sub closeall()
        TxtSpeak.Text = ""
        TxtSpeak.Text = "Speaker is now exiting..."

        System.Threading.Thread.Sleep(2000)
        If Me.Height > 100 Then
            lMainLeft = Me.Left
            lMainTop = Me.Top
            lMainWidth = Me.Width
            lMainHeight = Me.Height
            SaveSettings()
        End If

        If gConnectLocal = False Then
            If gSvrIpaddress <> "" Then

            End If
        End If
        gSpeakHost = Nothing

    End Sub

    Private Sub FrmSpeaker_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        closeall()
    End Sub

    Public Delegate Sub SyncListenMenuDelegate()

    ''' <summary>
    ''' Marshals to SyncListenMenuLocal so the listening indicators can be refreshed from any
    ''' thread.
    ''' </summary>
    Public Sub SyncListenMenu()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New SyncListenMenuDelegate(AddressOf SyncListenMenuLocal), New Object() {})
            Else
                SyncListenMenuLocal()
            End If
        Catch ex As Exception

        End Try
    End Sub


    Dim ListenImageRed As Image
    Dim ListenImageGreen As Image

    ''' <summary>
    ''' Mirrors gIsListening in the menu check mark, the Listen button caption, the image and the
    ''' label.
    ''' </summary>
    Public Sub SyncListenMenuLocal()
        Try
            If gIsListening = True Then
                StartListeningToolStripMenuItem.Checked = True
                Listen.Text = "Stop Listening"
                If ListenImageGreen Is Nothing Then
                    ListenImageGreen = GetEmbeddedImage("Speaker.green.gif")
                End If
                PicListen.Image = ListenImageGreen
                LblListen.Text = "Listening"
            Else
                StartListeningToolStripMenuItem.Checked = False
                Listen.Text = "Start Listening"
                If ListenImageRed Is Nothing Then
                    ListenImageRed = GetEmbeddedImage("Speaker.red.gif")
                End If
                PicListen.Image = ListenImageRed
                LblListen.Text = "Not Listening"
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetListenStatus() As Boolean
        Return gIsListening
    End Function

    Public Delegate Function StartListenDelegate() As Object

    ''' <summary>
    ''' Marshals through Invoke to StartListenLocal and swallows errors.
    ''' </summary>
    Public Sub StartListen()

        Try
            Me.Invoke(New StartListenDelegate(AddressOf StartListenLocal), New Object() {})
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns to the engine's last stored listening mode instead of a fixed mode.
    ''' </summary>
    Public Function StartListenLocal()
        gsapi.SetListenMode(gsapi.LastListenMode)
    End Function

    Private Sub StopListenLocal()
        Try
            gsapi.SetListenMode(sapi.listen_modes.MODE_NOT_LISTENING)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Toggles between not listening and attention mode based on the menu check mark, then saves
    ''' settings; nothing happens while voice recognition is disabled.
    ''' </summary>
    Private Sub StartListeningToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartListeningToolStripMenuItem.Click
        Try
            If gVREnabled = False Then
                MsgBox("Voice recognition is disabled, please enable in the options")
            Else
                If StartListeningToolStripMenuItem.Checked Then
                    gsapi.SetListenMode(sapi.listen_modes.MODE_NOT_LISTENING)
                Else
                    gsapi.SetListenMode(sapi.listen_modes.MODE_ATTENTION)
                End If
                SaveSettings()
            End If
        Catch ex As Exception
            WriteLog("Error changing listening status, " & ex.Message)
        End Try

    End Sub

    Public Delegate Sub WriteLogDelegate(ByVal msg As String)

    ''' <summary>
    ''' Always goes through Invoke, because it is called from worker threads such as
    ''' ConnectLocalProc; on the UI thread Invoke runs the method directly.
    ''' </summary>
    Public Sub WriteLog(ByVal txt As String) Implements HomeSeerAPI.IFromSpeaker.WriteLog
        Me.Invoke(New WriteLogDelegate(AddressOf WriteLogLocal), New Object() {txt})
    End Sub

    Private Sub WriteLogLocal(ByVal txt As String)
        Try


            ' Prefixes each entry with the current date and time and adds it on a new line.
            txt = Now & ":" & txt
            ' When the log passes 32000 characters, all of it is cleared before appending, so only
            ' the newest entries remain.
            If TxtSpeak.Text.Length > 32000 Then TxtSpeak.Text = ""
            TxtSpeak.Text = TxtSpeak.Text & vbCrLf & txt
            TxtSpeak.SelectionLength = 0

            ' Moves the caret to the last character and scrolls there so the newest entry is
            ' visible.
            If Len(TxtSpeak.Text) > 0 Then TxtSpeak.SelectionStart = Len(TxtSpeak.Text) - 1

            If TxtSpeak.SelectionStart < 0 Then TxtSpeak.SelectionStart = 0
            TxtSpeak.ScrollToCaret()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Toggles the shared mute flag and applies it to both players directly; any failure, such as a
    ''' player being Nothing, is logged.
    ''' </summary>
    Private Sub ButMute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButMute.Click
        Try
            gAudioMute = Not gAudioMute
            gMediaPlayer.mute = gAudioMute
            gWavePlayer.mute = gAudioMute
            UpdateMuteStatus()
        Catch ex As Exception
            WriteLog("Error changing mute status, " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clears gFatalProblem and deletes this instance's final grammar file, named from host and
    ''' instance, before switching modes. The mode is recorded in gLastListeningMode, which
    ''' ConnectLocalProc restores after a reconnect.
    ''' </summary>
    Private Sub Listen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Listen.Click
        Try
            If gVREnabled = False Then
                MsgBox("Voice recognition is disabled, please enable in the options")
            Else
                gFatalProblem = False
                Dim fname As String = gWorkingDir & "\Grammar\" & "Grammar_" & gLocalHostName.Trim & "#" & gInstanceName.Trim & "_Final.xml"
                If System.IO.File.Exists(fname) Then
                    Try
                        System.IO.File.Delete(fname)
                    Catch ex As Exception

                    End Try
                End If
                If StartListeningToolStripMenuItem.Checked Then
                    gsapi.SetListenMode(sapi.listen_modes.MODE_NOT_LISTENING)
                    gLastListeningMode = sapi.listen_modes.MODE_NOT_LISTENING

                Else
                    gsapi.SetListenMode(sapi.listen_modes.MODE_ATTENTION)
                    gLastListeningMode = sapi.listen_modes.MODE_ATTENTION
                End If
                SyncListenMenu()
                SaveSettings()
            End If
        Catch ex As Exception
            WriteLog("Error changing listening status: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Minimizing hides the form so it is reachable only from the tray icon.
    ''' </summary>
    Private Sub FrmSpeaker_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If WindowState = FormWindowState.Minimized Then
            Me.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Stops speech only; wave and media playback keep going.
    ''' </summary>
    Public Sub StopSpeaking() Implements IFromSpeaker.StopSpeaking
        Try
            If Not gsapi Is Nothing Then gsapi.StopSpeaking()
        Catch ex As Exception

        End Try
    End Sub
    '
    '
    ' Implementation of API calls
    '
    Public Function SetListenMode(ByVal mode As Integer) As Integer Implements IFromSpeaker.SetListenMode
        ' The integer is cast straight to the engine's listen_modes enumeration and nothing is
        ' returned, so callers get 0.
        Try
            If Not gsapi Is Nothing Then
                gsapi.SetListenMode(CType(mode, sapi.listen_modes))
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the engine's mode as an integer, or 0 when there is no engine or the call fails.
    ''' </summary>
    Public Function GetListenMode() As Integer Implements IFromSpeaker.GetListenMode
        Try
            If Not gsapi Is Nothing Then
                GetListenMode = CInt(gsapi.ListenMode)
            End If
        Catch ex As Exception

        End Try
    End Function

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        TerminateApp()
    End Sub

    Public Delegate Sub SetVRStateDelegate(ByVal state As String)

    ''' <summary>
    ''' Passes the state text to gsapi on the UI thread through a delegate bound to the engine's own
    ''' method.
    ''' </summary>
    Public Sub SetVRState(ByVal state As String) Implements IFromSpeaker.SetVRState
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New SetVRStateDelegate(AddressOf gsapi.SetVRState), New Object() {state})
            Else
                gsapi.SetVRState(state)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Delegate Sub SetSpeakerDelegate(ByVal speaker_name As String)

    ''' <summary>
    ''' Same marshalling as SetVRState, for the speaker name.
    ''' </summary>
    Public Sub SetSpeaker(ByVal speaker_name As String) Implements IFromSpeaker.SetSpeaker
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New SetSpeakerDelegate(AddressOf gsapi.SetSpeaker), New Object() {speaker_name})
            Else
                gsapi.SetSpeaker(speaker_name)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Callback for finished audio: logs it and tells the server the wave is done.
    ''' </summary>
    Public Sub AudioPlayDone() Implements IFromSpeaker.AudioPlayDone

        Try
            WriteLog("Play Finished")

            gSpeakHost.WaveDone(gLocalHostName, gInstanceName)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the first address of the requested family, or the first address in the list when
    ''' none matches; an empty list throws at the first line.
    ''' </summary>
    Private Function GetIPv4_6(ByVal ipHostInfo As System.Net.IPHostEntry, ByVal AddrFamily As System.Net.Sockets.AddressFamily) As System.Net.IPAddress
        Dim ipAddress As System.Net.IPAddress = ipHostInfo.AddressList(0)
        Dim ad As Integer

        For ad = 0 To UBound(ipHostInfo.AddressList)
            If ipHostInfo.AddressList(ad).AddressFamily = AddrFamily Then
                ipAddress = ipHostInfo.AddressList(ad)
                Exit For
            End If
        Next

        Return ipAddress
    End Function

    ''' <summary>
    ''' ORs one more class-style bit into the base creation parameters and keeps the other bits.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ClassStyle = cp.ClassStyle Or &H200
            Return cp
        End Get
    End Property

#Region "Timers"
    ''' <summary>
    ''' Fires once and hides the form again for start-minimized, after the display that follows
    ''' Load.
    ''' </summary>
    Private Sub gStartupTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles gStartupTimer.Tick
        gStartupTimer.Enabled = False
        If gStartMinimized Then
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' One-shot per arming; with auto-connect off it only disables itself, and the Connect button
    ''' is left for manual use.
    ''' </summary>
    Private Sub TimerConnect_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerConnect.Tick
        TimerConnect.Enabled = False
        If gAutoConnect Then Connect()
    End Sub

    ''' <summary>
    ''' Stops itself and sends SpeakDone, not WaveDone, once the wave player stops or audio is
    ''' muted.
    ''' </summary>
    Private Sub gWavePlayerTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles gWavePlayerTimer.Tick
        Try
            If gAudioMute Then
                gWavePlayerTimer.Enabled = False
                gSpeakHost.SpeakDone(gLocalHostName, gInstanceName)
            Else
                If gWavePlayer.IsPlaying = False Then
                    gWavePlayerTimer.Enabled = False
                    gSpeakHost.SpeakDone(gLocalHostName, gInstanceName)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles changes signalled by VRChanged: it deletes the cached final grammar file and, only
    ''' when connected, reinitialises the speech engine. The flag is cleared first so a change made
    ''' during this work is handled on the next tick.
    ''' </summary>
    Private Sub ConfigChangeTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ConfigChangeTimer.Tick
        If ConfigChangePending Then
            ConfigChangePending = False
            Dim oFile As String = gWorkingDir & "\Grammar\" & "Grammar_" & gLocalHostName.Trim & "#" & gInstanceName.Trim & "_Final.xml"
            If System.IO.File.Exists(oFile) Then
                Try
                    System.IO.File.Delete(oFile)
                Catch ex As Exception

                End Try
            End If
            If ConnectionStatus = connection_modes.MODE_CONNECTED Then gsapi.Init()
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Designer controls are created here, before Load runs and uses them.
    ''' </summary>
    Public Sub New()


        Me.InitializeComponent()

    End Sub

    Private WithEvents gValidConnectionTimer As New System.Windows.Forms.Timer()

    ''' <summary>
    ''' If the server no longer lists this host and instance, the client disconnects, which re-arms
    ''' the reconnect timer; a failing check is ignored and left to the next tick.
    ''' </summary>
    Private Sub gValidConnectionTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles gValidConnectionTimer.Tick
        If ConnectionStatus = connection_modes.MODE_CONNECTED Then
            Try
                If Not gSpeakHost.IsHostConnected(gLocalHostName, gInstanceName) Then
                    WriteLog("We think we are connected but HomeSeer has no record of us, so we will now re-connect")
                    DisconnectNow()
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub
End Class
