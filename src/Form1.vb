' Watches running processes for names listed in an INI game list. When one appears, it turns on
' Windows HDR through HDRController.dll and/or switches the display refresh rate, and it undoes
' both once that process is gone. Form1_Load reads the language, kills any older instance and
' fills three parallel arrays from the config file. checktimer polls for a listed process; on a
' match it stops itself, applies that entry's settings, stores the entry index in nowonnumber and
' starts offtimer. offtimer then polls for the matched name and, once it has vanished, restores
' HDR and the normal refresh rate and re-enables checktimer.
Imports System
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading

Public Class Form1
    Public Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Long, ByVal dwExtraInfo As Long)
    Public Declare Function GetForegroundWindow Lib "user32" () As System.IntPtr
    Public Declare Function GetWindowRect Lib "user32" (ByVal hwnd As IntPtr, ByRef lpRect As Rectangle) As Boolean
    Public Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Public Declare Function GetWindowTextLength Lib "user32" Alias "GetWindowTextLengthA" (ByVal hwnd As IntPtr) As Integer
    Public Declare Function IsWindowVisible Lib "user32" (ByVal hwnd As Long) As Long
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Public stepd As Boolean
    Public local_click_ok As String = "点击【确定】即可使新设置生效"
    Public gamepro As String
    Public tim As Integer
    ''' <summary>
    ''' Parallel arrays indexed from 1 to listmax, with slot 0 unused, holding each entry's process
    ''' name, HDR flag and refresh rate; "0" in either of the last two means that setting is left
    ''' alone.
    ''' </summary>
    Public gamelistpro(100) As String
    Public gamelisthdr(100) As Integer
    Public gamelistref(100) As Integer
    Public normalref As Integer
    ''' <summary>
    ''' nowonnumber holds the index of the entry checktimer matched, so offtimer undoes exactly that
    ''' entry's HDR and refresh changes.
    ''' </summary>
    Public listmax, checkfullscreen, normalcheckclock, nowonnumber As Integer
    Public installPath As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
    Public n As Integer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Whenever another process shares this program's name, the message is shown and that other
    ''' process is killed, so the newest launch replaces the older one; only the first such process
    ''' found is killed.
    ''' </summary>
    Public Sub checkalreadyrun()
        Dim myProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
        Dim processes() As System.Diagnostics.Process
        Dim process As System.Diagnostics.Process
        processes = System.Diagnostics.Process.GetProcessesByName(myProcess.ProcessName)
        For Each process In processes
            If process.Id <> myProcess.Id Then
                MsgBox(local_click_ok)
                process.Kill()
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks every Win32_Process through WMI and returns True as soon as a process Description,
    ''' upper-cased, occurs inside the upper-cased argument; any error jumps to L0 and returns
    ''' whatever was found so far, normally False.
    ''' </summary>
    Function CheckApplicationIsRun(ByVal szExeFileName As String) As Boolean
        On Error GoTo L0
        Dim bRetValue As Boolean = False
        Dim objWMIService, objItems, objItem

        objWMIService = GetObject("WinMgmts:")
        objItems = objWMIService.InstancesOf("Win32_Process")
        For Each objItem In objItems
            If InStr(UCase(szExeFileName), UCase(objItem.Description)) Then
                bRetValue = True
                If objItems IsNot Nothing Then objItems = Nothing
                If objWMIService IsNot Nothing Then objWMIService = Nothing
                Return bRetValue
            End If
        Next
        If objItems IsNot Nothing Then objItems = Nothing
        If objWMIService IsNot Nothing Then objWMIService = Nothing
        Return bRetValue
L0:
        If objItems IsNot Nothing Then objItems = Nothing
        If objWMIService IsNot Nothing Then objWMIService = Nothing
        Return bRetValue
    End Function

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Me.Hide()
            If (INI.GetStrFromINI("General", "Language", "Chinese", Application.StartupPath & "\Language.ini") = "English") Then
                local_click_ok = "Click 'OK' to apply the new settings."
            End If
            checkalreadyrun()
           tim = 0
           listmax = 100

            ' Timer interval in milliseconds for the idle scan, 400 when the key is absent; CInt
            ' throws if the stored value is not numeric.
            normalcheckclock = CInt(INI.GetStrFromINI("General", "DetectClock", "400", Application.StartupPath & "\HDRswitch_TypeA_Config.ini"))
            checktimer.Interval = normalcheckclock

            checkfullscreen = 1
            checkfullscreen = INI.GetStrFromINI("General", "CheckFullscreen", "1", Application.StartupPath & "\HDRswitch_TypeA_Config.ini")
            normalref = CInt(INI.GetStrFromINI("General", "NormalRefreshRate", "60", Application.StartupPath & "\HDRswitch_TypeA_Config.ini"))

            n = 1
            ' The long default string is a sentinel: the first missing gamepro key stops the scan
            ' and sets listmax to that key's number, e.g. gamepro1 and gamepro2 present and
            ' gamepro3 missing gives listmax 3; with all 100 keys present listmax stays 100.
            Do
                gamelistpro(n) = INI.GetStrFromINI("GameList", "gamepro" + CStr(n), "505zhanweifuhahahahehehe", Application.StartupPath & "\HDRswitch_TypeA_Config.ini")

                If gamelistpro(n) = "505zhanweifuhahahahehehe" Then
                    listmax = n
                    Exit Do
                End If
                n = n + 1
            Loop Until n > 100

            ' The RefList and HDRon loops read the same indexes as the name loop, so each entry's
            ' settings line up with its process name by number.
            For n = 1 To listmax
                gamelistref(n) = INI.GetStrFromINI("RefList", "proref" + CStr(n), "0", Application.StartupPath & "\HDRswitch_TypeA_Config.ini")
            Next

            For n = 1 To listmax
                gamelisthdr(n) = INI.GetStrFromINI("HDRon", "prohdr" + CStr(n), "1", Application.StartupPath & "\HDRswitch_TypeA_Config.ini")
            Next
    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.Hide()
    End Sub
    Private Sub sethdr()
        ' Sends three key presses in order and then releases them; dwFlags 0 is a key press and 2
        ' a key release, so the three keys are held down together as one shortcut.
        keybd_event(91, 0, 0, 0)
        keybd_event(18, 0, 0, 0)
        keybd_event(66, 0, 0, 0)

        keybd_event(91, 0, 2, 0)
        keybd_event(18, 0, 2, 0)
        keybd_event(66, 0, 2, 0)
    End Sub

    Private Sub offtimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles offtimer.Tick
        ' tim counts offtimer ticks since the game was matched; nothing is checked before the
        ' tenth tick, so the first nine ticks after a match never end the session, and after that
        ' every tick scans.
        tim = tim + 1
        Dim gameRunning As Boolean = False
        If tim >= 10 Then

            Dim myProcess As Process
            Dim proname As String
            For Each myProcess In Process.GetProcesses
                Try
                    proname = myProcess.ProcessName
                Catch ex As InvalidOperationException
                    ' The process ended after the list was taken (Mono reads each name late).
                    Continue For
                End Try
                If proname = gamepro Then
                    gameRunning = True
                End If
            Next

            ' The session ends only when no process name equals gamepro; HDR and refresh rate are
            ' restored just where this entry changed them, using the nowonnumber set by
            ' checktimer.
            If gameRunning = False Then
                offtimer.Enabled = False
                stepd = False
                If gamelisthdr(nowonnumber) <> "0" Then
                    Shell("rundll32 """ & installPath & "\HDRController.dll"",DisableGlobalHDRState", AppWinStyle.MinimizedNoFocus, False)
                End If
                If gamelistref(nowonnumber) <> "0" Then
                    ScreenResolution.ChangeScreenRefreshRate(normalref)
                End If
                ' Thread.Sleep blocks the form's thread for one second before checktimer resumes
                ' scanning.
                Thread.Sleep(1000)
                checktimer.Enabled = True
            End If
        End If
    End Sub
    Private Sub checktimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles checktimer.Tick
        If checkfullscreen = "1" Then

            Dim fullscreen As Boolean = False
            Dim hFore As IntPtr = GetForegroundWindow()
            Dim taskbar As IntPtr = FindWindow("Shell_TrayWnd", "")
            Dim title As String = Space(GetWindowTextLength(hFore) + 1)
            ' A foreground window counts as fullscreen when it spans the whole primary screen and
            ' is not titled Program Manager; e.g. on a 1920x1080 screen a window at left 0, top 0,
            ' right 1920, bottom 1080 gives 1920-0=1920 and matches, while one at left -8, right
            ' 1928 gives 1936 and does not. Fullscreen slows polling to 1000 ms, otherwise the
            ' configured interval is used.
            If hFore <> IntPtr.Zero And hFore <> taskbar Then
                Dim rect As New Rectangle()
                GetWindowRect(hFore, rect)
                GetWindowText(hFore, title, title.Length)

                ' GetWindowRect fills in left, top, right and bottom, so Width holds right and Height bottom.
                If rect.Width - rect.X = Screen.PrimaryScreen.Bounds.Width And rect.Height - rect.Y = Screen.PrimaryScreen.Bounds.Height And String.Compare(title, "Program Manager") <> 0 Then
                    fullscreen = True
                End If
            End If
            If fullscreen = True Then
                checktimer.Interval = 1000
            Else
                checktimer.Interval = normalcheckclock
            End If
        End If
        Dim myProcess As Process
        Dim proname As String
        ' The first running process whose name equals a list entry wins: checktimer is stopped
        ' before the HDR and rate calls, tim is reset so offtimer gets its full count of ticks,
        ' and Exit Sub ends the scan so only one entry is applied.
        For Each myProcess In Process.GetProcesses
            Try
                proname = myProcess.ProcessName
            Catch ex As InvalidOperationException
                ' The process ended after the list was taken (Mono reads each name late).
                Continue For
            End Try

            For n = 1 To listmax
                If proname = gamelistpro(n) Then
                    gamepro = gamelistpro(n)
                    checktimer.Enabled = False
                    If gamelisthdr(n) <> "0" Then
                        Shell("rundll32 """ & installPath & "\HDRController.dll"",EnableGlobalHDRState", AppWinStyle.MinimizedNoFocus, False)
                    End If
                    If gamelistref(n) <> "0" Then
                        ScreenResolution.ChangeScreenRefreshRate(gamelistref(n))
                    End If
                    nowonnumber = n
                    tim = 0
                    offtimer.Enabled = True
                    Exit Sub
                End If
            Next
        Next
    End Sub
End Class
