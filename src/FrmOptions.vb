' Options dialog that loads global settings into its controls when it opens and, on OK, writes
' them back to the same globals, saves them, and pushes the speech values to gsapi. Voice rate,
' volume and the test button apply control values to gsapi at once, before OK is pressed; Cancel
' only closes the form and does not restore them. On OK the loaded-grammar flag is cleared and the
' final grammar file for this host and instance is deleted, and gsapi is re-initialised when
' connected. A plug-in section fills a combo box from gAllPlugins, and the user builds a list from
' it with Add and Remove.
Option Strict Off
Option Explicit On
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Public Class FrmOptions
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Cleared at the end of load and set when the voice-recognition checkbox changes, so it
    ''' reflects only user edits made after the form opened.
    ''' </summary>
    Private gVRChanged As Boolean
    ''' <summary>
    ''' Loop variable shared by both the voice and the audio-device enumerations in the load
    ''' handler.
    ''' </summary>
    Private Token As SpeechLib.ISpeechObjectToken
    ''' <summary>
    ''' Audio device in effect when the form opened; OK compares against it to decide whether to ask
    ''' for a restart.
    ''' </summary>
    Private gLastAudioDevice As String

    ''' <summary>
    ''' Disables the server box while local connection is checked; it applies the same rule as the
    ''' handler at the end of the class.
    ''' </summary>
    Sub FixForm()
        If ChkConnectLocal.Checked = True Then
            TxtServer.Enabled = False
        Else
            TxtServer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Port number captured at load so OK can tell whether the connection settings changed.
    ''' </summary>
    Dim PrevPortNumber As Integer

    Private Sub FrmOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Any failing statement is skipped and loading continues. For example, a stored rate
        ' outside -10..10 makes the slider assignment fail, and the slider keeps its default.
        On Error Resume Next

        ' The name must match the manifest resource name exactly; when it doesn't, GetEmbeddedIcon
        ' returns Nothing.
        Icon = GetEmbeddedIcon("Speaker.W95MBX04R.ICO")

        ' Removes the fourth tab page (index 3) every time the form loads, before the first tab is
        ' selected below.
        Me.Tab1.TabPages.RemoveAt(3)

        'GeneraL TAB stuff
        'connections section
        If gAutoConnect = True Then Me.ChkAutoConnect.Checked = True
        If gConnectLocal = True Then
            Me.ChkConnectLocal.Checked = True
            TxtServer.Enabled = False
        End If
        Me.TxtAutoConnectTimeout.Text = Convert.ToString(gAutoConnectTimeout)
        Me.TxtServer.Text = gServer
        Me.TxtPortNumber.Text = gPortNumber

        'prev port#
        PrevPortNumber = gPortNumber

        'instance name
        Me.lblInstName.Text = gInstanceName

        'Host nsme
        Me.LblHostName.Text = gLocalHostName

        'audio output section 
        'volume section
        Me.RateSldr.Minimum = -10
        ' The range is set before Value because a TrackBar rejects a value outside its current
        ' Minimum..Maximum.
        Me.RateSldr.Maximum = 10

        Me.RateSldr.Value = gTTSSpeed

        Me.VolSlider.Minimum = 0
        Me.VolSlider.Maximum = 100

        Me.VolSlider.Value = gTTSVolume

        'fill voice select
        For Each Token In gsapi.GetVoiceList
            ' Each item is the token's description text, the same string later handed to
            ' gsapi.SetVoice.
            Me.VoiceCB.Items.Add(Token.GetDescription(0))
        Next

        Me.VoiceCB.SelectedItem = gTTSVoice

        'audio Device select
        For Each Token In gsapi.GetDeviceList
            Me.AudioOutputCB.Items.Add(Token.GetDescription(0))
        Next
        ' With no stored device, the current one is used, so the selection and the restart check
        ' both have a value.
        If gTTSDevice = "" Then gTTSDevice = gsapi.GetCurrentAudioDevice()
        Me.AudioOutputCB.SelectedItem = gTTSDevice

        'last audio device
        gLastAudioDevice = gTTSDevice

        'VR stuff
        Me.ChkSpeakFalseVR.Checked = gSpeakFalseVR
        Me.ChkVREnabled.Checked = gVREnabled
        Me.ChkSpeakBalloon.Checked = gSpeakBalloon
        Me.chkStartMinimized.Checked = gStartMinimized
        Me.TxtAttentionPhrase.Text = gAttentionPhrase
        Me.YesPhrase.Text = gYesPhrase
        Me.NoPhrase.Text = gNoPhrase
        Me.txtDoNotUnderstand.Text = gDoNotUnderstand
        Me.TxtAttentionAckPhrase.Text = gAttentionAckPhrase
        Me.TxtIgnorePhrase.Text = gIgnorePhrase
        Me.TxtIgnoreAckPhrase.Text = gIgnoreAckPhrase
        Me.TxtCommandTimeout.Text = Convert.ToString(gCommandTimeout)
        Me.TxtPassword.Text = gConnectionPassword
        Me.TxtUser.Text = gConnectionUser

        Me.ChkShowMediaControls.Checked = gShowMediaControls

        'set the current tab
        Me.Tab1.SelectedTab = Me.Tab1.TabPages(0)

        LoadPlugins()
        InitToolTips()
        gVRChanged = False

    End Sub

    Sub InitToolTips()

        Me.ToolTip1.SetToolTip(Me.ChkConnectLocal, "Connect to HomeSeer on this computer, HomeSeer must be running on this computer")
        Me.ToolTip1.SetToolTip(Me.ChkAutoConnect, "Automatically connect when started, or if diconnected")

    End Sub

    Private Sub ButOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButOK.Click

        ' Any exception skips the remaining steps. Globals assigned before the failure keep their
        ' new values, and the form still closes after the message.
        Try

            'save the settings
            gAutoConnect = Me.ChkAutoConnect.Checked
            ' Non-numeric text leaves the previous timeout unchanged; Val reads only the leading
            ' number, so "30s" gives 30.
            If IsNumeric(Me.TxtAutoConnectTimeout.Text) Then
                gAutoConnectTimeout = Val(Me.TxtAutoConnectTimeout.Text)
            End If

            ' Option Strict Off lets the text convert implicitly; non-numeric text throws and
            ' lands in the Catch below.
            gPortNumber = Me.TxtPortNumber.Text
            gTTSSpeed = Me.RateSldr.Value
            gTTSVoice = Me.VoiceCB.SelectedItem
            gTTSDevice = Me.AudioOutputCB.SelectedItem
            gTTSVolume = Me.VolSlider.Value
            gSpeakFalseVR = Me.ChkSpeakFalseVR.Checked
            gVREnabled = Me.ChkVREnabled.Checked
            gSpeakBalloon = Me.ChkSpeakBalloon.Checked
            gAttentionPhrase = Me.TxtAttentionPhrase.Text
            gYesPhrase = Me.YesPhrase.Text
            gNoPhrase = Me.NoPhrase.Text
            gDoNotUnderstand = Me.txtDoNotUnderstand.Text
            gAttentionAckPhrase = Me.TxtAttentionAckPhrase.Text
            gIgnorePhrase = Me.TxtIgnorePhrase.Text
            gIgnoreAckPhrase = Me.TxtIgnoreAckPhrase.Text
            If IsNumeric(Me.TxtCommandTimeout.Text) Then
                gCommandTimeout = Val(Me.TxtCommandTimeout.Text)
            End If

            gConnectionPassword = Me.TxtPassword.Text
            gConnectionUser = Me.TxtUser.Text

            gShowMediaControls = Me.ChkShowMediaControls.Checked
            gStartMinimized = Me.chkStartMinimized.Checked

            SaveSettings()

            'output stuff
            gsapi.SetVoice(gTTSVoice)
            gsapi.SetSpeed(gTTSSpeed)
            gsapi.SetVolume(gTTSVolume)
            gsapi.SetOutput(gTTSDevice)

            'need to re-init the phrases, so flag it
            gPhrasesChanged = True

            ' The final grammar file name joins the trimmed host and instance names with '#'. For
            ' host "PC1 " and instance "Main" it is Grammar_PC1#Main_Final.xml in the working
            ' directory's Grammar folder. A failed delete is ignored.
            gsapi.GrammarLoaded = False
            Dim oFile As String
            oFile = gWorkingDir & "\Grammar\" & "Grammar_" & gLocalHostName.Trim & "#" & gInstanceName.Trim & "_Final.xml"
            If System.IO.File.Exists(oFile) Then
                Try
                    System.IO.File.Delete(oFile)
                Catch ex As Exception

                End Try
            End If
            If gMainForm.ConnectionStatus = FrmSpeaker.connection_modes.MODE_CONNECTED Then gsapi.Init()
            If gShowMediaControls Then
                gMainForm.GroupMediaPlayer.Visible = True
            Else
                gMainForm.GroupMediaPlayer.Visible = False
            End If
            If gTTSDevice <> gLastAudioDevice Then
                MsgBox("You have changed the audio output device, please re-start the speaker application for the change to take affect.", MsgBoxStyle.OkOnly, "Restart Required")
            End If

            ' This compares new control values with the old globals, so gConnectLocal and gServer
            ' must be assigned only after this check. Assigning them first would hide a change.
            If gPortNumber <> PrevPortNumber Or _
            Me.ChkConnectLocal.Checked <> gConnectLocal Or _
            Me.TxtServer.Text <> gServer Then
                MsgBox("You have changed your connection options, please restart the application to re-connect to the server")
            End If

            gConnectLocal = Me.ChkConnectLocal.Checked
            gServer = Me.TxtServer.Text

        Catch ex As Exception
            MsgBox("Error saving settings, check your settings and make sure all values are valid.")
        End Try
        Me.Close()
    End Sub

    Private Sub ButCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButCancel.Click
        Me.Close()
    End Sub

    Private Sub ChkConnectLocal_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FixForm()
    End Sub

    Private Sub ChkVREnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The flag stays True even if the box is toggled back, because any change counts.
        gVRChanged = True
    End Sub

    Private Sub AudioOutputCB_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub VoiceCB_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub RateSldr_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Applies the rate to gsapi while dragging, before OK.
        gsapi.SetSpeed(Me.RateSldr.Value)
    End Sub


    ''' <summary>
    ''' Returns Nothing when the resource is missing or unreadable. A missing name gives a null
    ''' stream, and the Icon constructor then throws, which the Catch absorbs.
    ''' </summary>
    Function GetEmbeddedIcon(ByVal strName As String) As Icon

        Dim oIcon As Icon
        Dim oAsm As [Assembly] = System.Reflection.Assembly.GetExecutingAssembly
        Dim oStream As System.IO.Stream
        Try
            oStream = oAsm.GetManifestResourceStream(strName)
            oIcon = New Icon(oStream)
        Catch ex As Exception
        End Try
        GetEmbeddedIcon = oIcon
    End Function

    Function GetListOfEmbeddedResources() As Array
        ' Returns manifest resource names, which are usually namespace-qualified; this is the
        ' exact form GetEmbeddedIcon needs.
        Return System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceNames()
    End Function

    Private Sub VolSlider_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        gsapi.SetVolume(Me.VolSlider.Value)
    End Sub

    Private Sub btnTTSTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTTSTest.Click
        ' The button stays disabled while Speak runs. gsapi keeps the unsaved voice, rate and
        ' volume afterwards.
        btnTTSTest.Enabled = False
        gsapi.SetVoice(Me.VoiceCB.SelectedItem)
        gsapi.SetSpeed(Me.RateSldr.Value)
        gsapi.SetVolume(Me.VolSlider.Value)
        gsapi.Speak("This is what I sound like.  Testing 1, 2, 3", True)
        btnTTSTest.Enabled = True
    End Sub

    Private Sub LoadPlugins()

        Dim i As Integer
        ' Each entry with a non-empty name is checked against ListBoxPlugins before it goes into
        ' CmbPlugins. An exception for one entry is caught, and the loop moves on to the next.
        For i = 0 To UBound(gAllPlugins)
            Try
                With gAllPlugins(i)
                    If .name <> "" Then
                        Dim j As Integer
                        Dim bFound As Boolean
                        bFound = False

                        If (ListBoxPlugins.Items.Count > 0) Then
                            For j = 0 To ListBoxPlugins.Items.Count
                                If (.name = ListBoxPlugins.Items(j)) Then
                                    bFound = True
                                End If
                            Next
                        End If
                        If (bFound = False) Then
                            Me.CmbPlugins.Items.Add(.name)
                        End If
                    End If
                End With
            Catch ex As Exception
            End Try
        Next i

    End Sub

    Private Sub ButtonAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAdd.Click
        Try
            If CmbPlugins.Text <> "" Then
                ' FindStringExact ignores case and returns -1 when there is no match, so "Foo"
                ' blocks adding "foo".
                If (ListBoxPlugins.FindStringExact(Me.CmbPlugins.Text) = -1) Then
                    Me.ListBoxPlugins.Items.Add(Me.CmbPlugins.Text)
                Else
                    MsgBox("Plug-in already added. Duplicate plug-ins of the same type is not allowed.")
                End If
            Else
                MsgBox("Please select a plugin from drop down list before clicking Add")
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ButtonRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRemove.Click

        Try
            ' With nothing selected SelectedIndex is -1, RemoveAt throws, and the Catch makes the
            ' click do nothing.
            Me.ListBoxPlugins.Items.RemoveAt(Me.ListBoxPlugins.SelectedIndex)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ChkConnectLocal_CheckedChanged_1(sender As Object, e As EventArgs) Handles ChkConnectLocal.CheckedChanged
        ' Wired to CheckedChanged, so the server box follows the checkbox both when load sets it
        ' and when the user clicks it.
        If ChkConnectLocal.Checked = True Then
            TxtServer.Enabled = False
        Else
            TxtServer.Enabled = True
        End If
    End Sub
End Class
