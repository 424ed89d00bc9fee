''' <summary>
''' Changes the refresh rate of the primary display through user32's display settings.
''' </summary>
Public Module ScreenResolution
    Public Declare Function EnumDisplaySettings Lib "user32" Alias "EnumDisplaySettingsA" (ByVal lpszDeviceName As IntPtr, ByVal iModeNum As Integer, ByRef lpDevMode As DEVMODE) As Boolean
    Public Declare Function ChangeDisplaySettings Lib "user32" Alias "ChangeDisplaySettingsA" (ByRef lpDevMode As DEVMODE, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' Passed as the mode number, this asks EnumDisplaySettings for the mode the display is using
    ''' now rather than an entry from its list of modes.
    ''' </summary>
    Const ENUM_CURRENT_SETTINGS As Integer = -1
    Const DM_DISPLAYFREQUENCY As Integer = &H400000

    ''' <summary>
    ''' Ansi matches the "A" aliases of both calls, so the two 32-character names marshal as fixed
    ''' single-byte fields, and Sequential keeps the field order as declared.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Public Structure DEVMODE
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public dmDeviceName As String
        Public dmSpecVersion As Short
        Public dmDriverVersion As Short
        Public dmSize As Short
        Public dmDriverExtra As Short
        Public dmFields As Integer
        Public dmPositionX As Integer
        Public dmPositionY As Integer
        Public dmDisplayOrientation As Integer
        Public dmDisplayFixedOutput As Integer
        Public dmColor As Short
        Public dmDuplex As Short
        Public dmYResolution As Short
        Public dmTTOption As Short
        Public dmCollate As Short
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public dmFormName As String
        Public dmLogPixels As Short
        Public dmBitsPerPel As Integer
        Public dmPelsWidth As Integer
        Public dmPelsHeight As Integer
        Public dmDisplayFlags As Integer
        Public dmDisplayFrequency As Integer
        Public dmICMMethod As Integer
        Public dmICMIntent As Integer
        Public dmMediaType As Integer
        Public dmDitherType As Integer
        Public dmReserved1 As Integer
        Public dmReserved2 As Integer
        Public dmPanningWidth As Integer
        Public dmPanningHeight As Integer
    End Structure

    ''' <summary>
    ''' Reads the primary display's current mode and applies it again with the given refresh rate.
    ''' </summary>
    Public Sub ChangeScreenRefreshRate(ByVal rate As Integer)
        ' With rate 144, the current mode is read, its frequency is replaced by 144, and the same
        ' mode is applied again.
        Dim dm As New DEVMODE
        ' dmSize must hold the marshalled size of the structure before EnumDisplaySettings fills
        ' it.
        dm.dmSize = CShort(Marshal.SizeOf(dm))
        ' IntPtr.Zero as the device name selects the current display device. Nothing is changed
        ' when reading the mode fails.
        If EnumDisplaySettings(IntPtr.Zero, ENUM_CURRENT_SETTINGS, dm) Then
            dm.dmDisplayFrequency = rate
            ' Only the frequency bit is set, so the change asks for the refresh rate alone, and
            ' the other fields keep the values just read.
            dm.dmFields = DM_DISPLAYFREQUENCY
            ChangeDisplaySettings(dm, 0)
        End If
    End Sub
End Module
