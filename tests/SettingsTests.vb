Imports System.Security.Cryptography
Imports System.Text
Imports Speaker

''' <summary>Start and exit through the settings code itself, and the rules they rest on.</summary>
Public Class SettingsTests

    ''' <summary>
    ''' This is the same ini file that Rig.Seed writes to.
    ''' </summary>
    Private Shared ReadOnly IniPath As String = Path.Combine(Rig.Folder, "Config", "Speaker.ini")

    Private Shared Function Stored(ByVal instance As String, ByVal key As String) As String
        ' Keys are read from the instance's lower-cased "-Settings" section, the same section name
        ' that Seed builds.
        Return New CiniFile With {.INIFile = IniPath}.GetFile(instance.ToLower & "-Settings", key)
    End Function

    <Fact>
    Public Sub RestoreInstanceWritesFirstStartDefaultsOnceAndRestoresSettings()
        ' The Guid suffix gives a section that no earlier run has written, so RestoreInstance
        ' meets it as a first start.
        Dim name As String = "First" & Guid.NewGuid.ToString("N")
        ' On an empty section, RestoreInstance writes the defaults into the ini and also loads
        ' them into the module's globals, as the next four asserts check.
        RestoreInstance(name)
        Assert.Equal("computer", Stored(name, "gAttentionPhrase"))
        Assert.Equal("computer", gAttentionPhrase)
        Assert.Equal("+no ?thank ?you", gNoPhrase)
        Assert.Equal("default", gConnectionPassword)

        ' Seeded text is converted to each global's type on the second RestoreInstance: "3"
        ' becomes 3, "False" becomes False and "120" becomes 120. No defaults are written over
        ' these values.
        Rig.Seed(name, "gAttentionPhrase", "jarvis", "gTTSSpeed", "3", "gAutoConnect", "False", "lMainLeft", "120")
        RestoreInstance(name)
        Assert.Equal("jarvis", gAttentionPhrase)
        Assert.Equal(3, gTTSSpeed)
        Assert.False(gAutoConnect)
        Assert.Equal(120, lMainLeft)
    End Sub

    <Fact>
    Public Sub SaveSettingsIsReadBackWithTheEncryptedPassword()
        Dim name As String = "Saved" & Guid.NewGuid.ToString("N")
        ' SaveSettings writes under the section named by gInstanceName.
        gInstanceName = name
        gWavePlayer = New clsMP
        gMediaPlayer = New clsMP
        gServer = "server.example"
        gCommandTimeout = 17
        gStartMinimized = True
        gLastListeningMode = sapi.listen_modes.MODE_COMMANDS
        gConnectionPassword = "s3cret pässword"
        lMainWidth = 640
        SaveSettings()
        ' Every saved global is reset, so the asserts after RestoreInstance can only pass with
        ' values read back from the file.
        gServer = "" : gCommandTimeout = 0 : gStartMinimized = False : gConnectionPassword = "" : lMainWidth = 0
        gLastListeningMode = sapi.listen_modes.MODE_NOT_LISTENING

        ' The password is stored hex-encoded. Decoded, it begins with "CLIENT" and does not hold
        ' the plain text.
        Dim kept As String = DecodeHex(Stored(name, "gConnectionPassword"))
        Assert.StartsWith("CLIENT", kept)
        Assert.DoesNotContain("s3cret", kept)
        RestoreInstance(name)
        Assert.Equal("server.example", gServer)
        Assert.Equal(17, gCommandTimeout)
        Assert.True(gStartMinimized)
        Assert.Equal(sapi.listen_modes.MODE_COMMANDS, gLastListeningMode)
        Assert.Equal("s3cret pässword", gConnectionPassword)
        Assert.Equal(640, lMainWidth)
    End Sub

    <Fact>
    Public Sub LegacyPasswordIsReadAndSavedAgainInTheClientForm()
        Dim name As String = "Legacy" & Guid.NewGuid.ToString("N")
        Dim legacy As String
        ' This builds a password in the older stored form: TripleDES in ECB mode, keyed with the
        ' MD5 hash of a fixed string, then Base64 and finally hex as the ini holds it.
        Using md5 As MD5 = MD5.Create(), des As TripleDES = TripleDES.Create()
            des.Key = md5.ComputeHash(Encoding.UTF8.GetBytes("LEGACY_KEY_PLACEHOLDER"))
            des.Mode = CipherMode.ECB
            Dim plain() As Byte = Encoding.UTF8.GetBytes("old password")
            legacy = Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length))
        End Using
        ' gFirstTime is False so that the section is not treated as new and the seeded password is
        ' read.
        Rig.Seed(name, "gFirstTime", "False", "gConnectionPassword", EncodeHexUTF8(legacy))
        RestoreInstance(name)
        Assert.Equal("old password", gConnectionPassword)
        ' Reading the older form rewrites it in the CLIENT form. The second RestoreInstance shows
        ' that the rewritten value decodes to the same password.
        Assert.StartsWith("CLIENT", DecodeHex(Stored(name, "gConnectionPassword")))
        RestoreInstance(name)
        Assert.Equal("old password", gConnectionPassword)
    End Sub

    <Fact>
    Public Sub HexEncodingRoundTripsAndDecodesTheWideAndDefaultForms()
        Dim hex As String = EncodeHexUTF8("a" & vbLf & "Grüße")
        ' EncodeHexUTF8 starts with the UTF-8 byte order mark EF BB BF, followed by the upper-case
        ' hex bytes, here 61 for "a" and 0A for the line feed.
        Assert.Equal("EFBBBF610A", hex.Substring(0, 10))
        Assert.Equal("a" & vbLf & "Grüße", DecodeHex(hex))
        Assert.Equal("", EncodeHexUTF8(""))
        ' Input without that mark is read in other forms: this one decodes to "AB", and the plain
        ' bytes on the next line go through Encoding.Default.
        Assert.Equal("AB", DecodeHex("FF00FF11FF22FFAA00410042"))
        Assert.Equal(Encoding.Default.GetString(New Byte() {&H41, &HC4}), DecodeHex("41C4"))
    End Sub

    <Fact>
    Public Sub GetWaveIDMatchesTheFirst23CharactersTrimmedInAnyCase()
        gWaveDevices = New Collection
        For Each d In {"Speakers (High Definition Audio)", "Speakers (High Definition Audio) 2", "USB Headset"}
            ' IDs are numbered from 5 by position, so the three devices get 5, 6 and 7.
            gWaveDevices.Add(New wave_info With {.DeviceID = gWaveDevices.Count + 5, .DeviceName = d})
        Next
        Assert.Equal(7, GetWaveID("  usb HEADSET "))
        ' The first 23 characters, "Speakers (High Definiti", are shared by both Speakers devices,
        ' so the first one in the collection, 5, wins. The same holds for the name on the next
        ' line, which differs only after character 23.
        Assert.Equal(5, GetWaveID("speakers (high definition audio) 2"))
        Assert.Equal(5, GetWaveID("Speakers (High Definitiox"))
        ' This name has only 22 characters, so it matches no device and gives 0, as the empty name
        ' does.
        Assert.Equal(0, GetWaveID("Speakers (High Definit"))
        Assert.Equal(0, GetWaveID(""))
    End Sub

    <Fact>
    Public Sub IniFileAddsReplacesAndMissesKeys()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Dim ini As New CiniFile With {.INIFile = folder & "\Config\Test.ini"}
        ' The folder does not exist yet. A missing section yields an empty string.
        Assert.Equal("", ini.GetFile("one", "a"))
        ini.WriteFile("one", "a", "1")
        ini.WriteFile("two", "a", "2")
        ini.WriteFile("one", "b", "x=y")
        ' Sections and keys are matched ignoring case. "A=3" replaces "a=1" in place under the
        ' original "[one]" header. A value is kept whole after the first "=", as "x=y" shows.
        ini.WriteFile("ONE", "A", "3")
        ' A new section is appended at the end of the file, and a new key at the end of its
        ' section.
        Assert.Equal({"[one]", "A=3", "b=x=y", "[two]", "a=2"}, File.ReadAllLines(Path.Combine(folder, "Config", "Test.ini")))
        Assert.Equal("3", ini.GetFile("one", "a"))
        Assert.Equal("x=y", ini.GetFile("One", "B"))
        Assert.Equal("", ini.GetFile("two", "b"))
        Assert.Equal("", ini.GetFile("three", "a"))
    End Sub

    <Fact>
    Public Sub SaveToFileReplacesLongerContent()
        Dim file As String = Path.GetTempFileName()
        SaveToFile(file, "a longer first content")
        ' The second content is shorter, so the file has to be truncated; otherwise the tail of
        ' the first content would remain.
        SaveToFile(file, "short")
        Assert.Equal("short", IO.File.ReadAllText(file))
    End Sub

End Class
