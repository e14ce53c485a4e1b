' Stand-in for the Windows Media Player control (WMPLib, AxWMPLib), which is not to be had here.
' There is no sound device: a play holds wmppsPlaying for the file's length (from its WAV header,
' or sox's soxi for other formats), then wmppsStopped, with one line per play on standard error.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace WMPLib

    ''' <summary>Microsoft's documented play states.</summary>
    Public Enum WMPPlayState
        wmppsUndefined = 0
        wmppsStopped = 1
        wmppsPaused = 2
        wmppsPlaying = 3
        wmppsScanForward = 4
        wmppsScanReverse = 5
        wmppsBuffering = 6
        wmppsWaiting = 7
        wmppsMediaEnded = 8
        wmppsTransitioning = 9
        wmppsReady = 10
        wmppsReconnecting = 11
    End Enum

    Public Class WindowsMediaPlayer
    End Class

    Public Class IWMPSettings
        ''' <summary>
        ''' Volume and mute only show up in the log line, since nothing is played. The real settings
        ''' set the output level on a 0 to 100 scale.
        ''' </summary>
        Public volume As Integer = 50
        Public mute As Boolean
    End Class

    Public Class IWMPControls
        Private ReadOnly player As AxWMPLib.AxWindowsMediaPlayer

        Friend Sub New(ByVal player As AxWMPLib.AxWindowsMediaPlayer)
            Me.player = player
        End Sub

        Public Sub play()
            player.Play()
        End Sub

        Public Sub pause()
            player.Pause()
        End Sub

        Public Sub [stop]()
            player.StopPlaying()
        End Sub
    End Class

End Namespace

Namespace AxWMPLib

    Public Class AxWindowsMediaPlayer
        Inherits Control
        Implements ISupportInitialize
        Private mUrl As String = ""
        Private length As TimeSpan
        Private played As TimeSpan
        Private startedAt As DateTime
        Private state As WMPLib.WMPPlayState = WMPLib.WMPPlayState.wmppsUndefined
        Public OcxState As AxHost.State
        Public ReadOnly settings As New WMPLib.IWMPSettings
        Public ReadOnly Ctlcontrols As WMPLib.IWMPControls

        Public Sub New()
            Ctlcontrols = New WMPLib.IWMPControls(Me)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Property URL As String
            Get
                Return mUrl
            End Get
            Set(ByVal value As String)
                ' Here, setting URL only stops playback and resets the position. The real control,
                ' with autoStart on by default, starts playing the new URL at once.
                StopPlaying()
                mUrl = value
                played = TimeSpan.Zero
            End Set
        End Property

        Public ReadOnly Property playState As WMPLib.WMPPlayState
            Get
                SyncLock Me
                    ' The end of playback is noticed only when playState is read, and the state
                    ' goes straight to wmppsStopped with no event. The real control passes through
                    ' wmppsMediaEnded and raises PlayStateChange.
                    If state = WMPLib.WMPPlayState.wmppsPlaying AndAlso played + (DateTime.Now - startedAt) >= length Then
                        state = WMPLib.WMPPlayState.wmppsStopped
                        played = TimeSpan.Zero
                    End If
                    Return state
                End SyncLock
            End Get
        End Property

        Friend Sub Play()
            SyncLock Me
                If playState = WMPLib.WMPPlayState.wmppsPlaying Then Return
                If state <> WMPLib.WMPPlayState.wmppsPaused Then
                    length = TimeSpan.FromSeconds(Seconds(mUrl.Replace("\"c, IO.Path.DirectorySeparatorChar)))
                    played = TimeSpan.Zero
                End If
                Console.Error.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "[{0}] playing {1} ({2:0.00} s, volume {3}{4})", Name, mUrl, length.TotalSeconds, settings.volume, If(settings.mute, ", muted", "")))
                startedAt = DateTime.Now
                state = WMPLib.WMPPlayState.wmppsPlaying
            End SyncLock
        End Sub

        Friend Sub Pause()
            SyncLock Me
                If playState <> WMPLib.WMPPlayState.wmppsPlaying Then Return
                played += DateTime.Now - startedAt
                state = WMPLib.WMPPlayState.wmppsPaused
            End SyncLock
        End Sub

        Friend Sub StopPlaying()
            SyncLock Me
                If state = WMPLib.WMPPlayState.wmppsPlaying OrElse state = WMPLib.WMPPlayState.wmppsPaused Then state = WMPLib.WMPPlayState.wmppsStopped
                played = TimeSpan.Zero
            End SyncLock
        End Sub

        ''' <summary>A media file's length: a WAV's from its header, another's from soxi; 0 when unknown.</summary>
        Private Shared Function Seconds(ByVal fileName As String) As Double
            Try
                If fileName.EndsWith(".wav", StringComparison.OrdinalIgnoreCase) Then Return SpeechLib.SpVoice.WaveSeconds(fileName)
                Dim p As Process = Process.Start(New ProcessStartInfo("soxi", "-D """ & fileName & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
                Dim output As String = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Return Double.Parse(output.Trim(), Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return 0
            End Try
        End Function
    End Class

End Namespace
