' Holds the program-wide state of a speaker client: connection options, speech and listening
' settings, spoken phrases, volumes, main window geometry, and shared objects such as the ini
' reader, the two players and the speech engine. RestoreSettings filters an instance name out of
' the command line and passes it to RestoreInstance, which fills the globals from
' Config\Speaker.ini under the section "<instance>-Settings". SaveSettings writes the globals back
' under the same section. All ini access goes through SaveINISetting and GetINISetting, which
' repoint the shared giniFile at that file on every call. Wave output devices are listed through
' winmm and looked up by a truncated name, and the stored password passes through the hex encode
' and decode helpers.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI

Module globals

#Region "Structures"
    Public Structure plugin_info
        Dim name As String
        Dim filename As String
        Dim objref As Object
    End Structure
    ''' <summary>
    ''' Sequential layout keeps the fields in the order waveOutGetDevCaps fills them, and the Auto
    ''' charset lets szPname marshal as the platform's native string type.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Public Structure WAVEOUTCAPS
        Dim wMid As Short
        Dim wPid As Short
        Dim vDriverVersion As Integer
        ''' <summary>
        ''' Fixed 32-character buffer that receives the device's product name from the API.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szPname As String
        Dim dwFormats As Integer
        Dim wChannels As Short
        Dim wReserved1 As Short
        Dim dwSupport As Integer
    End Structure
#End Region
#Region "Winmm declares"
    Public Declare Auto Function waveOutGetNumDevs Lib "winmm.dll" () As Integer
    ''' <summary>
    ''' Fills lpCaps for the device at index uDeviceID, from 0 to waveOutGetNumDevs minus 1.
    ''' </summary>
    Public Declare Auto Function waveOutGetDevCaps Lib "winmm.dll" (uDeviceID As Integer, ByRef lpCaps As WAVEOUTCAPS, uSize As Integer) As Integer
#End Region


    ''' <summary>
    ''' Persisted as its integer value by SaveSettings and cast back to the enum by RestoreInstance.
    ''' </summary>
    Public gLastListeningMode           As sapi.listen_modes

    Public gAllPlugins(0) As plugin_info

    Public Const SPEAKER_INTERFACE_VERSION As Short = 10

    Public gAutoConnect As Boolean
    Public gConnectLocal As Boolean
    Public gServer As String
    Public gPortNumber As String
    Public gIsListening As Boolean
    Public gInstanceName As String
    Public gSpeakFalseVR As Boolean
    Public gVREnabled As Boolean
    Public gAutoConnectTimeout As Integer
    Public gSpeakBalloon As Boolean
    Public gStartMinimized As Boolean
    Public gAttentionPhrase As String
    Public gAttentionAckPhrase As String
    Public gIgnorePhrase As String
    Public gIgnoreAckPhrase As String
    Public gFirstTime As Boolean
    Public gFatalProblem As Boolean = False
    Public gPhrasesChanged As Boolean = True
    Public SelectedVrEngine As String
    Public gCommandTimeout As Integer
    Public gConnectionPassword As String
    Public gConnectionUser As String
    Public gShowMediaControls As Boolean
    Public gWaveVolume As Integer
    Public gMediaVolume As Integer
    Public ConfigChangePending As Boolean
    Public HSC As CAPI2.Spkr_Connect
    Public gAudioMute As Boolean

    Public gTTSDevice As String
    Public gTTSVoice As String
    Public gTTSSpeed As Integer
    Public gTTSVolume As Integer
    Public gMediaPlayer As clsMP
    Public gWavePlayer As clsMP

    'Default yes/no phrases.
    Public gYesPhrase As String = "+yes ?please"
    ''' <summary>
    ''' This default is used until RestoreInstance overwrites it. Note that RestoreInstance seeds
    ''' and falls back to "+no ?thank ?you" instead.
    ''' </summary>
    Public gNoPhrase As String = "no ?thank you"
    Public gDoNotUnderstand As String = "I don't understand"

    Public gNoMediaPlayer As Boolean
    ''' <summary>
    ''' Shared by every ini read and write. Its INIFile path is reassigned before each access, so
    ''' callers need not set it.
    ''' </summary>
    Public giniFile As New CiniFile

    Public gLocalHostName As String = "localhost"
    Public gLocalIP As String = ""
    ''' <summary>
    ''' Expected to hold wave_info items, which GetWaveID casts each entry to while searching.
    ''' </summary>
    Public gWaveDevices As New Collection

    Public gsapi As sapi
    Public gSvrPort As Integer
    Public gSvrIpaddress As String
    Public gWorkingDir As String
    Public gMainForm As FrmSpeaker
    Public gSpeakHost As HomeSeerAPI.ISpeechAPI

    Public lMainLeft As Integer
    Public lMainTop As Integer
    Public lMainWidth As Integer
    Public lMainHeight As Integer

    ''' <summary>
    ''' Builds a string from the byte array, one character per byte in order. Each byte goes through
    ''' Chr and then Convert.ToChar with the en-US culture, so the result does not depend on the
    ''' current thread culture.
    ''' </summary>
    Friend Function Assemble1() As String
        Dim vSec() As Byte = {75, 69, 89, 95, 80, 76, 65, 67, 69, 72, 79, 76, 68, 69, 82}
        Dim s As String = ""
        Dim CI As New System.Globalization.CultureInfo("en-US")
        For i = 0 To UBound(vSec)
            s = s & Convert.ToChar(CStr(Chr(vSec(i))), CI)
        Next
        Return s
    End Function
    ''' <summary>
    ''' Returns a collection of the wav output devices
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWavDevices() As Collection
        Dim uDevice As Integer, numDevs As Long
        Dim waveCaps As WAVEOUTCAPS
        Dim wavecol As New Collection
        Try
            ' Sets Nothing as the default return. The Return below replaces it once the
            ' enumeration finishes.
            GetWavDevices = Nothing
            numDevs = waveOutGetNumDevs()
            ' The guard is required because Do...Loop Until runs its body before testing. With
            ' zero devices, uDevice would pass 0 on the first pass and never equal numDevs again.
            If numDevs > 0 Then
                Do
                    waveCaps = New WAVEOUTCAPS
                    ' The result code is discarded, so every index from 0 to numDevs minus 1
                    ' yields an entry, whatever the call reports.
                    waveOutGetDevCaps(uDevice, waveCaps, 56)
                    Dim wInfo As New wave_info
                    ' The winmm device index is stored, which is the value GetWaveID returns for a
                    ' matching name.
                    wInfo.DeviceID = uDevice
                    wInfo.DeviceName = waveCaps.szPname
                    wavecol.Add(wInfo)
                    uDevice += 1
                Loop Until uDevice = numDevs
            End If
            Return wavecol
        Catch ex As Exception
            ' On failure the partly built collection is dropped and callers get Nothing, not a
            ' shorter list.
            MsgBox("Error in GetWavDevices list: " & ex.Message)
            GetWavDevices = Nothing
            Exit Function
        End Try

    End Function
    ''' <summary>
    ''' Pairs a winmm output device index with its reported product name. GetWavDevices creates one
    ''' of these for each device.
    ''' </summary>
    Public Class wave_info
        Public DeviceID As Integer
        Public DeviceName As String
    End Class

    ''' <summary>
    ''' Finds a device by name without regard to case or surrounding spaces, comparing only the
    ''' first 23 characters of both names. For example, "Speakers (USB Audio Device) 2" is cut to
    ''' "speakers (usb audio dev" and matches the first device with that prefix. It returns 0 on
    ''' empty input, when nothing matches or on any exception, so 0 is also the index of the first
    ''' device.
    ''' </summary>
    Public Function GetWaveID(ByVal device_name As String) As Integer
        Dim dev_name As String = ""
        Dim nme As String = ""
        Try
            dev_name = device_name.Trim.ToLower
            If dev_name Is Nothing OrElse Len(dev_name) = 0 Then
                GetWaveID = 0
                Exit Function
            End If
            ' Names longer than 23 characters are cut here so they compare equal to the stored
            ' names, which are cut the same way below.
            If Len(dev_name) > 23 Then
                dev_name = Left(dev_name, 23)
            End If
            ' Devices are checked in collection order, and the first prefix match wins.
            For Each device As wave_info In gWaveDevices
                nme = device.DeviceName.Trim.ToLower
                If nme IsNot Nothing AndAlso Len(nme) >= 1 Then
                    If Len(nme) > 23 Then
                        nme = Left(nme, 23)
                    End If
                    If dev_name = nme Then
                        GetWaveID = device.DeviceID
                        Exit Function
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        GetWaveID = 0
    End Function

#Region "Settings Save"
    ''' <summary>
    ''' Writes every setting under "&lt;instance name in lower case&gt;-Settings". Values go through
    ''' Convert.ToString in SaveINISetting, so Booleans are stored as "True" or "False", which CBool
    ''' in RestoreInstance reads back.
    ''' </summary>
    Public Sub SaveSettings()
        Dim Value As String
        Dim hc_title As String = ""
        Try
            ' A blank instance name is saved as "default", matching the section RestoreInstance
            ' uses for a blank name.
            If Len(gInstanceName.Trim) = 0 Then gInstanceName = "default"
            hc_title = gInstanceName.Trim.ToLower

            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAudioMute", Convert.ToString(gAudioMute))
            ' The enum is stored as a number so that RestoreInstance can cast the text straight
            ' back to sapi.listen_modes.
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gLastListeningMode", Convert.ToInt32(gLastListeningMode))
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAutoConnect", gAutoConnect)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gConnectLocal", gConnectLocal)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gServer", gServer)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gPortNumber", gPortNumber)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gTTSDevice", gTTSDevice)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gTTSVoice", gTTSVoice)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gTTSSpeed", Convert.ToString(gTTSSpeed))
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gIsListening", gIsListening)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gSpeakFalseVR", gSpeakFalseVR)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gVREnabled", gVREnabled)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAutoConnectTimeout", gAutoConnectTimeout)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gTTSVolume", gTTSVolume)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gSpeakBalloon", gSpeakBalloon)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gStartMinimized", gStartMinimized)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAttentionPhrase", gAttentionPhrase)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gYesPhrase", gYesPhrase)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gNoPhrase", gNoPhrase)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gDoNotUnderstand", gDoNotUnderstand)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAttentionAckPhrase", gAttentionAckPhrase)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gIgnorePhrase", gIgnorePhrase)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gIgnoreAckPhrase", gIgnoreAckPhrase)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "lMainLeft", lMainLeft)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "lMainTop", lMainTop)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "lMainWidth", lMainWidth)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "lMainHeight", lMainHeight)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gCommandTimeout", gCommandTimeout)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gConnectionUser", gConnectionUser)
            ' The password is first transformed by EReal, then stored as UTF-8 hex with a
            ' preamble. RestoreInstance undoes this with DecodeHex followed by DReal when the
            ' decoded text starts with "CLIENT".
            Value = CAPI2.Spkr_Connect.EReal(gConnectionPassword)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gConnectionPassword", EncodeHexUTF8(Value))
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gShowMediaControls", gShowMediaControls)
            ' The volumes are read from the live players, not from gWaveVolume or gMediaVolume, so
            ' both players must exist first. If either is missing, the exception lands in the
            ' Catch with every earlier key already written.
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "WaveVolume", gWavePlayer.VolumeGet)
            SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "MediaVolume", gMediaPlayer.VolumeGet)

        Catch ex As Exception
            ' Keys written before the failure stay in the file. There is no rollback.
            MsgBox("Error saving settings: " & ex.Message)
            Exit Sub
        Finally

        End Try

    End Sub
#End Region
#Region "Settings Restore"
    ''' <summary>
    ''' Joins all non-blank command line arguments with spaces, keeps only spaces, ASCII digits and
    ''' ASCII letters, and uses the result as the instance name. For example, "Kitchen-2" becomes
    ''' "Kitchen2" and the notice below is shown.
    ''' </summary>
    Public Sub RestoreSettings()
        Dim ncount As Integer
        Dim cmds As String = ""
        Dim cmdsout As String = ""

        Try
            ' This is the name kept in gInstanceName when no arguments are given. RestoreInstance
            ' still receives the lower-case "default" in that case.
            gInstanceName = "Default"
            Dim args As String = ""
            For Each itm As String In My.Application.CommandLineArgs
                If itm Is Nothing Then Continue For
                If String.IsNullOrEmpty(itm.Trim) Then
                    Continue For
                Else
                    args &= " " & itm
                End If
            Next

            If Not String.IsNullOrEmpty(args.Trim) Then
                'Filter the instance name from the command line to
                'include only chars that are a-z, A-Z, 0-9, or 32(space)
                cmds = args.Trim

                ' Mid is 1-based, so characters are taken from position 1 through Len(cmds).
                For ncount = 1 To Len(cmds)
                    Select Case Asc(Mid(cmds, ncount, 1))
                        Case 32
                            cmdsout &= Mid(cmds, ncount, 1)
                        Case 48 To 57
                            cmdsout &= Mid(cmds, ncount, 1)
                        Case 65 To 90
                            cmdsout &= Mid(cmds, ncount, 1)
                        Case 97 To 122
                            cmdsout &= Mid(cmds, ncount, 1)
                    End Select
                Next

                ' The notice appears only when at least one character was removed.
                If cmds <> cmdsout Then
                    MsgBox("The instance name specified contained invalid characters.  Only letters, numbers, and a space are allowed for the instance name.  The instance name was changed to " & cmdsout & ".", MsgBoxStyle.Information, "Instance Name Error")
                End If

                ' If every character was filtered out, gInstanceName becomes empty.
                ' RestoreInstance then reads the "default" section, and SaveSettings later renames
                ' the instance to "default".
                gInstanceName = cmdsout
                RestoreInstance(cmdsout)
            Else
                RestoreInstance("default")
            End If
            Exit Sub
        Catch ex As Exception
            MsgBox("Error restoring settings for instance " & gInstanceName & ": " & ex.Message)
            Exit Sub
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Reads each setting from the instance's lower-cased section, using a default when the stored
    ''' value is missing or empty. Because GetINISetting treats an empty value as missing, a phrase
    ''' saved blank comes back as its default. For example, an empty gYesPhrase returns "+yes
    ''' ?please".
    ''' </summary>
    Public Sub RestoreInstance(ByVal inst As String)
        Dim Value As String
        Dim hc_title As String = ""

        Try
            If Len(inst.Trim) = 0 Then
                hc_title = "default"
            Else
                hc_title = inst.Trim.ToLower
            End If

            gFirstTime = CBool(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gFirstTime", "True"))
            ' On the first run the flag is stored as False and the phrases are seeded, so later
            ' runs read these values instead of the fallbacks below.
            If gFirstTime Then
                gFirstTime = False
                SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gFirstTime", gFirstTime)
                SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAttentionPhrase", "computer")
                SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gYesPhrase", "+yes ?please")
                SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gNoPhrase", "+no ?thank ?you")
                SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gDoNotUnderstand", "I don't understand")
                SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAttentionAckPhrase", "yes sire")
                SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gIgnorePhrase", "good bye")
                SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gIgnoreAckPhrase", "good bye")
            End If
            gAudioMute = CBool(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAudioMute", "False"))
            ' The stored text is a number written by SaveSettings. A missing key gives 0.
            gLastListeningMode = CType(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gLastListeningMode", 0), sapi.listen_modes)
            gAutoConnect = CBool(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAutoConnect", "True"))
            gConnectLocal = CBool(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gConnectLocal", "True"))
            gServer = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gServer", "")
            gPortNumber = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gPortNumber", "10401")
            gIsListening = CBool(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gIsListening", "False"))
            gSpeakFalseVR = CBool(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gSpeakFalseVR", "True"))
            gVREnabled = CBool(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gVREnabled", "True"))
            gTTSVoice = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gTTSVoice", "Microsoft Mary")
            gTTSDevice = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gTTSDevice", "")
            ' Val turns non-numeric text into 0. Lines that use CInt alone, such as the one below,
            ' throw on such text, which jumps to the Catch and leaves every later setting unread.
            gTTSSpeed = CInt(Val(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gTTSSpeed", 0)))
            gAutoConnectTimeout = CInt(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAutoConnectTimeout", 30))
            gTTSVolume = CInt(Val(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gTTSVolume", "75")))
            gSpeakBalloon = CBool(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gSpeakBalloon", "True"))
            ' Surrounding spaces are trimmed before the Boolean conversion.
            gStartMinimized = CBool(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gStartMinimized", "False").Trim)
            gAttentionPhrase = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAttentionPhrase", "")
            gYesPhrase = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gYesPhrase", "+yes ?please")
            gNoPhrase = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gNoPhrase", "+no ?thank ?you")
            gDoNotUnderstand = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gDoNotUnderstand", "I don't understand")
            gAttentionAckPhrase = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gAttentionAckPhrase", "")
            gIgnorePhrase = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gIgnorePhrase", "")
            gIgnoreAckPhrase = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gIgnoreAckPhrase", "")
            Value = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gConnectionPassword", "")
            ' No stored password gives the value "default".
            If Value.Trim = "" Then
                Value = "default"
            Else
                Value = DecodeHex(Value)
                ' Decoded text starting with "CLIENT" in any case is treated as the EReal format
                ' and reversed with DReal.
                If Value.ToUpper.StartsWith("CLIENT") Then
                    Value = CAPI2.Spkr_Connect.DReal(Value)
                Else
                    Value = CryptoAPI.DecryptData(Value, "LEGACY_KEY_PLACEHOLDER")
                    ' Any other stored value is decrypted and at once rewritten in the EReal hex
                    ' format, so the next start takes the "CLIENT" branch above.
                    SaveINISetting("HomeSeer Speaker", hc_title & "-Settings", "gConnectionPassword", EncodeHexUTF8(CAPI2.Spkr_Connect.EReal(Value)))
                End If
            End If
            gConnectionPassword = Value
            gConnectionUser = GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gConnectionUser", "default")
            lMainLeft = CInt(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "lMainLeft", "56"))
            lMainTop = CInt(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "lMainTop", "68"))
            lMainWidth = CInt(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "lMainWidth", "600"))
            lMainHeight = CInt(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "lMainHeight", "407"))
            gCommandTimeout = CInt(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gCommandTimeout", 30))
            gShowMediaControls = CBool(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "gShowMediaControls", False))
            ' This reads the "WaveVolume" key, which SaveSettings fills from
            ' gWavePlayer.VolumeGet, not from this variable.
            gWaveVolume = CInt(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "WaveVolume", 50))
            gMediaVolume = CInt(GetINISetting("HomeSeer Speaker", hc_title & "-Settings", "MediaVolume", 50))

            Exit Sub
        Catch ex As Exception
            ' Globals after the failing key keep their earlier values.
            MsgBox("Error restoring configuration for instance " & hc_title & ": " & ex.Message)
        Finally

        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Replaces fname with the characters of data. On Error Resume Next means any failing step,
    ''' such as opening or writing, is skipped without notice.
    ''' </summary>
    Public Sub SaveToFile(ByRef fname As String, ByRef data As String)
        Dim fNo As Short
        On Error Resume Next
        ' FreeFile supplies a file number that is not currently open, so the write does not
        ' collide with other open files.
        fNo = FreeFile()
        ' Binary mode writes over an existing file without shortening it, so it goes first.
        System.IO.File.Delete(fname)
        FileOpen(fNo, fname, OpenMode.Binary, OpenAccess.Write)
        FilePut(fNo, data)
        FileClose(fNo)
    End Sub

#Region "Windows INI Settings"

    ''' <summary>
    ''' appName is not used. The file is always Config\Speaker.ini under the startup folder, and the
    ''' value lands under section and key. Value becomes text through Convert.ToString, and any
    ''' error is ignored.
    ''' </summary>
    Public Sub SaveINISetting(ByRef appName As String, ByRef section As String, ByRef key As String, ByVal Value As Object)
        Dim w_Value As String = ""
        On Error Resume Next
        w_Value = System.Convert.ToString(Value)
        giniFile.INIFile = Application.StartupPath & "\" & "Config\Speaker.ini"
        giniFile.WriteFile(section, key, w_Value)
    End Sub
    ''' <summary>
    ''' Returns the stored value, or defaultValue when the key is absent or empty. Numeric and
    ''' Boolean defaults from callers become strings through implicit conversion. On an exception it
    ''' shows a message and returns an empty string, not the default.
    ''' </summary>
    Public Function GetINISetting(ByRef appName As String, ByRef section As String, ByRef key As String, Optional ByRef defaultValue As String = "") As String
        Dim x As String = ""
        Try
            giniFile.INIFile = Application.StartupPath & "\Config\Speaker.ini"
            x = giniFile.GetFile(section, key)
            If x = "" Then
                x = defaultValue
            End If
            Return x
        Catch ex As Exception
            MsgBox("Error with GetINISetting for " & appName & ", Sec:" & section & ", Key:" & key & ": " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Encodes txt as uppercase hex, two digits per byte: first the UTF-8 preamble, then the UTF-8
    ''' bytes of the text. For example, "ab" gives "EFBBBF6162". The optional culture is applied
    ''' only while encoding, and empty input returns "" before the culture is touched.
    ''' </summary>
    Public Function EncodeHexUTF8(ByRef txt As String, Optional culture As System.Globalization.CultureInfo = Nothing) As String
        Dim oldc As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        If String.IsNullOrEmpty(txt) Then Return ""
        If Not IsNothing(culture) Then
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End If

        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        Dim preamble() As Byte = System.Text.Encoding.UTF8.GetPreamble
        For i = 0 To preamble.Length - 1
            ' PadLeft keeps single-digit values such as 0x0A as two digits ("0A"), so the decoder
            ' can read fixed pairs.
            sb.Append(Hex(preamble(i)).PadLeft(2, "0"c))
        Next

        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(txt)
        Dim c As Integer
        For c = 0 To bytes.Length - 1
            sb.Append(Hex(bytes(c)).PadLeft(2, "0"c))
        Next
        System.Threading.Thread.CurrentThread.CurrentCulture = oldc
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Reverses EncodeHexUTF8. Text that begins with the 16-character marker goes to DecodeHexW.
    ''' Otherwise each hex pair becomes one byte, and the bytes are read as UTF-8 when they start
    ''' with the UTF-8 preamble, or with Encoding.Default when they do not. For example,
    ''' "EFBBBF6162" decodes to "ab".
    ''' </summary>
    Public Function DecodeHex(ByRef txt As String, Optional culture As System.Globalization.CultureInfo = Nothing) As String
        On Error Resume Next
        If String.IsNullOrEmpty(txt) Then Return ""
        If Len(txt) > 15 AndAlso Left(txt, 16) = "FF00FF11FF22FFAA" Then
            Return DecodeHexW(txt, culture)
        End If
        Dim ns As String = ""
        ' For even-length input of n characters this allocates n/2 bytes. For example,
        ' "EFBBBF6162" gives a(0 To 4), which is five bytes.
        Dim a(CInt((Len(txt) - 2) / 2)) As Byte
        Dim oldc As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        If Not IsNothing(culture) Then
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End If

        For i As Integer = 1 To Len(txt) - 1 Step 2
            ' Position i (1, 3, 5, ...) maps to byte index (i-1)/2, so pair "EF" at position 1
            ' goes to a(0) and "62" at position 9 goes to a(4).
            a(CInt((i - 1) / 2)) = Convert.ToByte(Mid(txt, i, 2), 16)
        Next

        ' Only the first three bytes are compared with the preamble. If they match, they are
        ' skipped and the rest is decoded as UTF-8.
        If a.Length > 2 AndAlso a(0) = System.Text.Encoding.UTF8.GetPreamble()(0) AndAlso a(1) = System.Text.Encoding.UTF8.GetPreamble()(1) AndAlso a(2) = System.Text.Encoding.UTF8.GetPreamble()(2) Then
            ns = System.Text.Encoding.UTF8.GetString(a, 3, a.Length - 3)
        Else
            ns = System.Text.Encoding.Default.GetString(a)
        End If
        System.Threading.Thread.CurrentThread.CurrentCulture = oldc
        Return ns
    End Function
    ''' <summary>
    ''' Decodes the marker-prefixed form, in which every group of four hex digits after the
    ''' 16-character marker is one UTF-16 code unit. For example, the marker followed by "00610062"
    ''' is 24 characters, divisible by 4, and yields "ab".
    ''' </summary>
    Private Function DecodeHexW(ByRef txt As String, Optional culture As System.Globalization.CultureInfo = Nothing) As String
        Dim i As Integer
        Dim clsS As New Classes.clsString
        Dim bi As Integer
        Dim oldc As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        If Not IsNothing(culture) Then
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
        End If

        'convert the encoded txt to character data
        If txt Is Nothing Then
            Throw New ArgumentException("Invalid (null) value passed", "txt")
        ElseIf Left(txt, 16) <> "FF00FF11FF22FFAA" Then
            Throw New ArgumentException("Invalid Encoding", "txt")
        ElseIf Len(txt) Mod 4 <> 0 Then
            Throw New ArgumentException("Invalid encoded string length", "txt")
        End If
        ' Position 17 is the first character after the marker, and the loop steps one code unit of
        ' four digits at a time.
        For i = 17 To Len(txt) - 1 Step 4
            bi = Convert.ToInt32(Mid(txt, i, 4), 16)
            clsS.Add(ChrW(bi).ToString)
        Next

        System.Threading.Thread.CurrentThread.CurrentCulture = oldc
        Return clsS.value
    End Function
#End Region
#Region "Cryptography"
    ''' <summary>
    ''' Parses base-16 text, for example "1A" gives 26. Any text that cannot be parsed returns 0,
    ''' the same result as "0".
    ''' </summary>
    Public Function HexToDec(ByRef sHex As String) As Integer
        Try
            Return Convert.ToInt32(sHex, 16)
        Catch ex As Exception
            Return 0
        End Try
    End Function
#End Region

End Module
