Imports System.IO

Public Class clsMP

    'This clsMP is used with Windows Media Player.  It is used for connecting with and sending commands to Windows Media Player.  This sets playback volume and mute and unmute state.
    'It also locates and records the selected soundcard number for passing to the WMP clsMP.
    'This uses Windows Media Player, but it is also possible to switch it to use VLC as a loose guide on how to do it is here: http://forum.videolan.org/viewtopic.php?t=21044
    'Some private and friend (shared) variables used by this class.
    Public SoundCardName As String
    Public DefaultSoundCard As String
    Private Const MAXPNAMELEN As Integer = 32

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Structure WAVEOUTCAPS
        Public wMid As Short
        Public wPid As Short
        Public vDriverVersion As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=MAXPNAMELEN)> _
        Public szPname As String
        Public dwFormats As Integer
        Public wChannels As Short
        Public wReserved1 As Short
        Public dwSupport As Integer
    End Structure
    Public Enum PlayerToUser
        MEDIA_PLAYER = 1
        WAVE_PLAYER = 2

    End Enum
    <System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError:=True, ExactSpelling:=True)> Public Shared Function waveOutMessage(ByVal hWaveOut As Integer, ByVal msg As Integer, ByVal dw1 As Integer, ByVal dw2 As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError:=True, ExactSpelling:=True)> Public Shared Function waveOutGetNumDevs() As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("winmm.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> Public Shared Function waveOutGetDevCaps(ByVal uDeviceID As Integer, ByRef lpCaps As WAVEOUTCAPS, ByVal uSize As Integer) As Integer
    End Function

    Private WithEvents mp1 As AxWMPLib.AxWindowsMediaPlayer

#Region "Sound Card Connection and Disconnection"


    Private Sub SetSoundCard(ByVal SoundCard As String)

        Dim NumbersOut As Integer
        Dim SoundCardLen As Integer

        ' Devices are numbered from 0 to count minus 1; with no devices the loop never runs and
        ' both fields keep their old values.
        For NumbersOut = 0 To waveOutGetNumDevs() - 1
            Dim SoundCardOut As New WAVEOUTCAPS

            SoundCardOut.vDriverVersion = 0
            SoundCardOut.wChannels = 0
            SoundCardOut.wMid = 0
            SoundCardOut.wPid = 0
            SoundCardOut.wReserved1 = 0

            SoundCardLen = Len(SoundCardOut)
            ' Only exceptions such as a failed winmm.dll load reach the Catch; a nonzero result
            ' code from the call does not throw.
            Try
                waveOutGetDevCaps(NumbersOut, SoundCardOut, SoundCardLen + 48)
            Catch ex As Exception
                gMainForm.WriteLog("Error get information about wave devices: " & ex.Message)
                Exit For
            End Try

            ' The match is exact and case-sensitive; szPname holds at most 31 characters plus the
            ' terminator, so a longer configured name never matches.
            If SoundCard = SoundCardOut.szPname Then
                ' The old default is read before switching so RestoreSoundCard can write it back;
                ' only the first matching device is used.
                Try
                    'Save current sound card
                    'Most reliable place for default sound card is the registry
                    'Note that this value may not exist in certain OS versions. Way outside the scope of this control but time to enhance in the future.
                    DefaultSoundCard = My.Computer.Registry.GetValue("HKEY_CURRENT_USER" & "\Software\Microsoft\Multimedia\Sound Mapper", "Playback", Nothing)

                    'Set the sound card
                    waveOutMessage(-1, &H2016, NumbersOut, 0)
                Catch ex As Exception
                    gMainForm.WriteLog("Error setting the soundcard to " & SoundCard & " :" & ex.Message)
                    ' On failure the search stops and SoundCardName is left unchanged.
                    Exit For
                End Try

                'Set the friendly name so we can restore it
                SoundCardName = SoundCard
                'End the search
                Exit For
            End If

        Next


    End Sub

    ''' <summary>
    ''' In VB a Nothing string compares equal to "", so a missing registry value writes nothing;
    ''' errors are discarded.
    ''' </summary>
    Private Sub RestoreSoundCard()
        Try
            If DefaultSoundCard <> "" Then
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER" & "\Software\Microsoft\Multimedia\Sound Mapper", "Playback", DefaultSoundCard)
            End If
        Catch ex As Exception
            'No need to notify for an error while restoring the sound card.  Is it connected right now for sure? No.
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The order matters: switch the card, pick the player, play the start sound on it, then
    ''' restore the previous default.
    ''' </summary>
    Public Sub Init(ByVal SoundCard As String, ByVal player As PlayerToUser)
        Try
            'Set our soundcard to the Soundcard the user defined.
            SetSoundCard(SoundCard)
            'mp1 is the primary player used by the application
            'Here we match the players to the window selection and Init those players.
            'If player is MEDIA_PLAYER then set the players to this clsMP
            If player = PlayerToUser.MEDIA_PLAYER Then
                mp1 = gMainForm.AxWindowsMediaPlayer3
            ElseIf player = PlayerToUser.WAVE_PLAYER Then
                mp1 = gMainForm.AxWindowsMediaPlayer4
            Else
                ' Returns without calling RestoreSoundCard, so the card set above stays in place.
                gMainForm.WriteLog("Error, unsupported player passed to init")
                Return
            End If
            ' A missing start file shows a blocking message box and skips playback, but the card
            ' is still restored.
            If File.Exists(gWorkingDir & "\Speaker\speaker_start.wav") = False Then
                MsgBox("File speaker_start.wav was not found in the speaker directory, audio was not initialized properly. Try re-installing the Speaker application.", vbCritical, "Error initializing audio")
            Else
                mp1.URL = gWorkingDir & "\Speaker\speaker_start.wav"
                mp1.Ctlcontrols.play()

                Dim i As Integer
                ' DoEvents lets the ActiveX player advance while waiting in 10 ms steps, up to 500
                ' passes (5000 ms counted, more in real time). The player is still transitioning
                ' while it opens the file, and IsPlaying counts that as playing.
                Do
                    Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(10)
                    i += 10
                Loop While (IsPlaying() And i < 5000)
            End If
            'Restore default sound card
            RestoreSoundCard()
        Catch ex As Exception
            gMainForm.WriteLog("Error initializing Windows Media Player: " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' mp1 is Nothing until Init assigns it, so this and the other members fail before Init; here
    ''' the error is not caught.
    ''' </summary>
    Property mute() As Boolean
        Get
            Return Me.mp1.settings.mute
        End Get
        Set(ByVal Value As Boolean)
            Me.mp1.settings.mute = Value
        End Set
    End Property

    Public Sub FilenameSet(ByVal file As String)
        'Sets a file for playing.  Used by speaker with new AN commands
        mp1.URL = file
    End Sub

    ''' <summary>
    ''' On error the function returns Nothing.
    ''' </summary>
    Public Function FilenameGet() As String
        'returns the filepath of the media being played.
        On Error Resume Next
        FilenameGet = mp1.URL
    End Function

    Public Sub Play()
        'simply plays current media
        Try
            mp1.Ctlcontrols.play()
        Catch ex As Exception
            gMainForm.WriteLog("Error playing media with Media Player: " & ex.Message)
            gMainForm.WriteLog("File was set to " & mp1.URL)
        End Try
    End Sub

    Public Sub PlayStop()
        'Simply stops current media
        On Error Resume Next
        mp1.Ctlcontrols.stop()
    End Sub

    Public Sub PlayPause()
        'simply pauses current media
        On Error Resume Next
        mp1.Ctlcontrols.pause()
    End Sub

    Public Sub PlayUnPause()
        'plays current media after being paused, since play does this already, this is simply play.
        On Error Resume Next
        mp1.Ctlcontrols.play()
    End Sub

    ''' <summary>
    ''' The player's volume scale is 0 to 100; errors are silently discarded.
    ''' </summary>
    Public Sub VolumeSet(ByVal volume As Integer)
        'sets the volume.
        On Error Resume Next
        mp1.settings.volume = volume
    End Sub

    Public Function VolumeGet() As Integer
        'gets the playback volume of the current player mp1. Returns as a %
        On Error Resume Next
        ' Returns 0 if the call fails.
        VolumeGet = mp1.settings.volume
    End Function

    ''' <summary>
    ''' Transitioning counts as playing so an item that was just started reports busy; any error
    ''' returns False.
    ''' </summary>
    Public Function IsPlaying() As Boolean
        On Error Resume Next
        Select Case mp1.playState
            Case WMPLib.WMPPlayState.wmppsPlaying, WMPLib.WMPPlayState.wmppsTransitioning
                IsPlaying = True
            Case Else
                IsPlaying = False
        End Select

    End Function

End Class
