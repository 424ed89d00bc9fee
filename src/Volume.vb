' Reads and sets the master volume of the default playback device, converting between its 0 to 1
' scalar and 0 to 100; the device is looked up once at module start.
Imports NAudio.CoreAudioApi

Public Module Volume
    Dim devEnum As New MMDeviceEnumerator
    Dim device As MMDevice = devEnum.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)

    ''' <summary>
    ''' retrieving the current volume
    ''' </summary>
    ''' <returns>0~100</returns>

    Public Function GetVolume() As Integer
        ' CInt rounds half to even, so a scalar of 0.505 gives 50.
        Return CInt(device.AudioEndpointVolume.MasterVolumeLevelScalar * 100)
    End Function

    ''' <summary>
    ''' configuration of volume
    ''' </summary>
    ''' <param name="volume">0~100</param>

    Public Sub SetVolume(ByVal volume As Integer)
        ' Only acts when Form1.usevolsetting is 1; otherwise the call does nothing.
        If Form1.usevolsetting = 1 Then
            If volume < 0 Then volume = 0
            If volume > 100 Then volume = 100
            device.AudioEndpointVolume.MasterVolumeLevelScalar = volume / 100.0F
        End If
    End Sub
End Module
