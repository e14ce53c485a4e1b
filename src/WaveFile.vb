''' <summary>
''' A wave file and the output device it plays on; Volume is that device's volume, 0 to 65535,
''' read and set through winmm (both channels set, the left one read).
''' </summary>
Public Class WaveFile

    Private Declare Function waveOutGetVolume Lib "winmm.dll" (ByVal uDeviceID As Integer, ByRef lpdwVolume As Integer) As Integer
    Private Declare Function waveOutSetVolume Lib "winmm.dll" (ByVal uDeviceID As Integer, ByVal dwVolume As Integer) As Integer

    Public FileName As String
    Public gDeviceID As Integer

    Public Sub New(ByVal fileName As String)
        Me.FileName = fileName
    End Sub

    Public Property Volume() As Integer
        Get
            Dim v As Integer
            If waveOutGetVolume(gDeviceID, v) <> 0 Then Throw New InvalidOperationException("No volume for wave device " & gDeviceID)
            Return v And &HFFFF
        End Get
        Set(ByVal value As Integer)
            Dim level As Integer = Math.Max(0, Math.Min(65535, value))
            If waveOutSetVolume(gDeviceID, (level << 16) Or level) <> 0 Then Throw New InvalidOperationException("No volume for wave device " & gDeviceID)
        End Set
    End Property

End Class
