''' <summary>
''' Runs Form1 in this process, and HDRswitch as its own process under the user32 and rundll32
''' stand-ins (stubs/), reading what they log. Needs an X display and xdotool.
''' </summary>
Public Class Form1Tests
    Implements IDisposable
    ''' <summary>
    ''' The program and its config file are both read from the test output folder. Tests write the
    ''' config here, and Dispose deletes it.
    ''' </summary>
    Private ReadOnly folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly config As String = Path.Combine(folder, "HDRswitch_TypeA_Config.ini")
    ''' <summary>
    ''' Each test instance gets a fresh temporary log. Lines counts matching entries in it.
    ''' </summary>
    Private ReadOnly log As String = Path.GetTempFileName()
    ''' <summary>
    ''' Every process started here is kept so that Dispose can end any that are still running.
    ''' </summary>
    Private ReadOnly started As New List(Of Process)

    ' Starts HDRswitch from the test folder with the README's start command.
    Private Function StartProgram(Optional log As String = Nothing) As Process
        ' The path climbs four levels from the output folder to the stubs start script and passes
        ' the folder to it. UseShellExecute must be False so that the environment variables below
        ' can be set.
        Dim info As New ProcessStartInfo("sh", Path.Combine(folder, "../../../../stubs/start") & " " & folder) With {.UseShellExecute = False}
        ' A separate log lets a second copy's polls be counted apart from the first copy's.
        info.EnvironmentVariables("HDRSWITCH_STUB_LOG") = If(log, Me.log)
        ' The HDR state file sits beside this instance's log, so both copies in one test share it.
        info.EnvironmentVariables("HDRSWITCH_HDR_STATE") = Me.log & ".hdr"
        started.Add(Process.Start(info))
        Return started.Last()
    End Function

    ' Starts a copy of sleep under a game's name.
    Private Function StartGame(name As String) As Process
        Dim game As String = Path.Combine(Path.GetTempPath(), name)
        ' The copy is made only once, and later starts reuse it. The process then runs under the
        ' game's name, and sleep 60 keeps it alive for up to a minute.
        If Not File.Exists(game) Then Process.Start("cp", "/bin/sleep " & game).WaitForExit()
        started.Add(Process.Start(game, "60"))
        Return started.Last()
    End Function

    ''' <summary>
    ''' This returns 0 until the log exists, so a wait can start before the program writes anything.
    ''' </summary>
    Private Function Lines(text As String, Optional log As String = Nothing) As Integer
        Dim file As String = If(log, Me.log)
        Return If(IO.File.Exists(file), IO.File.ReadAllLines(file).Count(Function(line) line.Contains(text)), 0)
    End Function

    ' Waits up to the given seconds, pumping this process's window messages, until the condition holds.
    Private Shared Function WaitFor(seconds As Double, condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        ' Because the condition is checked before the deadline, a condition that holds returns
        ' True even when time has run out. DoEvents lets the in-process Form1 timer tick while the
        ' test waits.
        Do Until condition()
            If Date.Now > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    Private Shared Function ShownForm1() As HDRswitch.Form1
        Dim form As New HDRswitch.Form1()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ' A borderless window of these bounds that holds the X input focus.
    Private Shared Function FocusedWindow(bounds As Rectangle, Optional title As String = "game") As Form
        Dim window As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual, .Bounds = bounds, .Text = title}
        window.Show()
        Application.DoEvents()
        ' The --sync option makes xdotool wait until the focus has actually moved, and the handle
        ' is passed as the decimal window id.
        Process.Start("xdotool", "windowfocus --sync " & window.Handle.ToString()).WaitForExit()
        Return window
    End Function

    <Fact>
    Public Sub StartsHiddenOnTheDefaultsWithoutSettingsFiles()
        Using form As HDRswitch.Form1 = ShownForm1()
            ' The form is hidden even right after Show.
            Assert.False(form.Visible)
            Assert.True(form.checktimer.Enabled)
            Assert.Equal(400, form.checktimer.Interval)
            Assert.Equal(60, form.normalref)
            Assert.Equal("点击【确定】即可使新设置生效", form.local_click_ok)
        End Using
    End Sub

    <Fact>
    Public Sub StartedProgramPollsEveryDetectClockMilliseconds()
        File.WriteAllLines(config, {"[General]", "DetectClock=100"})
        Dim program As Process = StartProgram()
        ' Waiting for the first poll covers the program's startup time, so startup is not counted
        ' in the measurement below.
        Assert.True(WaitFor(20, Function() Lines("GetForegroundWindow") > 0))
        Dim before As Integer = Lines("GetForegroundWindow")
        Threading.Thread.Sleep(3000)
        Assert.False(program.HasExited)
        ' With DetectClock at 100 ms, 3 s should give about 30 polls, and the range from 12 to 40
        ' allows for timing slack.
        Assert.InRange(Lines("GetForegroundWindow") - before, 12, 40)
    End Sub

    <Fact>
    Public Sub SecondStartEndsTheOlderCopyAfterThePrompt()
        Dim older As Process = StartProgram()
        Assert.True(WaitFor(20, Function() Lines("GetForegroundWindow") > 0))
        Dim newer As Process = StartProgram(log & ".newer")
        ' The prompt is the only visible window titled exactly HDRswitch. Pressing Return accepts
        ' it, after which the older copy must exit and the newer one keeps polling.
        Process.Start("xdotool", "search --sync --onlyvisible --name ^HDRswitch$ windowfocus --sync key Return").WaitForExit(20000)
        Assert.True(older.WaitForExit(10000))
        Assert.True(WaitFor(5, Function() Lines("GetForegroundWindow", log & ".newer") > 0))
        Assert.False(newer.HasExited)
    End Sub

    <Fact>
    Public Sub PollsOnceASecondWhileAFullScreenWindowHasTheFocus()
        Using form As HDRswitch.Form1 = ShownForm1(), window As Form = FocusedWindow(Screen.PrimaryScreen.Bounds)
            ' A focused window the size of the screen slows the timer to 1000 ms. Shrinking it to
            ' 640x480 must bring the interval back to 400.
            Assert.True(WaitFor(3, Function() form.checktimer.Interval = 1000))
            window.Bounds = New Rectangle(0, 0, 640, 480)
            Assert.True(WaitFor(3, Function() form.checktimer.Interval = 400))
        End Using
    End Sub

    <Fact>
    Public Sub WindowsThatDoNotFillTheScreenTheDesktopOrCheckFullscreen0KeepTheNormalClock()
        Dim screen As Rectangle = Windows.Forms.Screen.PrimaryScreen.Bounds
        Using form As HDRswitch.Form1 = ShownForm1()
            ' This window stops 100 pixels short of the screen in each direction, so it does not
            ' fill the screen.
            Using FocusedWindow(New Rectangle(100, 100, screen.Width - 100, screen.Height - 100))
                Assert.False(WaitFor(1.5, Function() form.checktimer.Interval = 1000))
            End Using
            ' A window with the full screen's bounds that is titled Program Manager is treated as
            ' the desktop.
            Using FocusedWindow(screen, "Program Manager")
                Assert.False(WaitFor(1.5, Function() form.checktimer.Interval = 1000))
            End Using
            ' Setting the field directly on the form turns off the full-screen check.
            form.checkfullscreen = 0
            Using FocusedWindow(screen)
                Assert.False(WaitFor(1.5, Function() form.checktimer.Interval = 1000))
            End Using
        End Using
    End Sub

    ' Starts the program with games hdrgame1 (HDR on, 144 Hz) and hdrgame2, hdrgame3 with the given
    ' entries, NormalRefreshRate 50, and waits until it polls.
    Private Sub StartWithGames(Optional hdr2 As String = "1", Optional ref2 As String = "120", Optional hdr3 As String = "1", Optional ref3 As String = "120")
        ' NormalRefreshRate 50 is the rate that a game's end restores. Each game has its own
        ' numbered gamepro, proref and prohdr entries.
        File.WriteAllLines(config, {"[General]", "NormalRefreshRate=50", "[GameList]", "gamepro1=hdrgame1", "gamepro2=hdrgame2", "gamepro3=hdrgame3",
                                    "[RefList]", "proref1=144", "proref2=" & ref2, "proref3=" & ref3, "[HDRon]", "prohdr2=" & hdr2, "prohdr3=" & hdr3})
        StartProgram()
        Assert.True(WaitFor(20, Function() Lines("GetForegroundWindow") > 0))
    End Sub

    <Fact>
    Public Sub ListedGameSwitchesHDROnAndItsRefreshRateAndStopsTheScan()
        StartWithGames()
        StartGame("hdrgame1")
        ' Each count must be exactly 1, so a repeated switch would fail the test.
        Assert.True(WaitFor(5, Function() Lines("EnableGlobalHDRState: HDR on") = 1 And Lines("ChangeDisplaySettingsA refresh rate 144 Hz") = 1))
        Dim polls As Integer = Lines("GetForegroundWindow")
        ' No new polls over 1.5 s shows that scanning stops while the game runs.
        Threading.Thread.Sleep(1500)
        Assert.Equal(polls, Lines("GetForegroundWindow"))
    End Sub

    <Fact>
    Public Sub EndedGameSwitchesBackAndTheScanResumes()
        StartWithGames()
        Dim game As Process = StartGame("hdrgame1")
        Assert.True(WaitFor(5, Function() Lines("HDR on") = 1))
        game.Kill()
        Assert.True(WaitFor(15, Function() Lines("DisableGlobalHDRState: HDR off") = 1 And Lines("ChangeDisplaySettingsA refresh rate 50 Hz") = 1))
        StartGame("hdrgame1")
        ' A second HDR on shows that scanning resumed and found the same game again.
        Assert.True(WaitFor(5, Function() Lines("HDR on") = 2))
    End Sub

    <Fact>
    Public Sub Prohdr0LeavesHDRAloneAndProref0TheRefreshRate()
        StartWithGames(hdr2:="0", ref3:="0")
        Dim game As Process = StartGame("hdrgame2")
        Assert.True(WaitFor(5, Function() Lines("ChangeDisplaySettingsA refresh rate 120 Hz") = 1))
        game.Kill()
        Assert.True(WaitFor(15, Function() Lines("ChangeDisplaySettingsA refresh rate 50 Hz") = 1))
        ' The absence of rundll32 lines shows that prohdr2=0 left HDR untouched.
        Assert.Equal(0, Lines("rundll32"))
        game = StartGame("hdrgame3")
        Assert.True(WaitFor(5, Function() Lines("HDR on") = 1))
        game.Kill()
        Assert.True(WaitFor(15, Function() Lines("HDR off") = 1))
        ' Only the 120 Hz and 50 Hz changes for hdrgame2 appear, so proref3=0 changed no refresh
        ' rate.
        Assert.Equal(2, Lines("ChangeDisplaySettingsA"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each process As Process In started
            If Not process.HasExited Then process.Kill()
            ' Waiting for each process to exit ensures that none is still reading the config when
            ' it is deleted.
            process.WaitForExit()
        Next
        File.Delete(config)
    End Sub
End Class
