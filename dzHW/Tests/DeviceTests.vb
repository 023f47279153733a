Imports System.Diagnostics

Public Class DeviceTests
    <Fact>
    Public Sub ClockSetThenReadInTheSameProcess()
        Dim t As New SysTime.SysTime()
        ' The order is month, day, year: 7, 3, 2031 reads back as 07.03.2031, which is the
        ' MM.dd.yyyy form also used on the last line.
        t.SetDate(7, 3, 2031)
        t.SetTime(9, 5, 3)
        Assert.Equal("07.03.2031", t.GetDate())
        ' Only the prefix is compared, because a second may pass between setting the time and
        ' reading it.
        Assert.StartsWith("09:05:0", t.GetTime())
        ' A negative hour is refused with OverflowException.
        Assert.Throws(Of OverflowException)(Sub() t.SetTime(-1, 0, 0))
        ' Setting the clock back to Now lets the rest of the process see the real date.
        t.SetDate(Now.Month, Now.Day, Now.Year)
        t.SetTime(Now.Hour, Now.Minute, Now.Second)
        Assert.Equal(Now.ToString("MM.dd.yyyy"), t.GetDate())
    End Sub

    <Fact>
    Public Sub PowerTicksBeepResetPanelAndModules()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(dir, "AC"))
        Directory.CreateDirectory(Path.Combine(dir, "BAT0"))
        ' Builds a power-supply folder: a Mains entry that is online and a Battery entry at
        ' capacity 42, each value ending in a line feed.
        File.WriteAllText(Path.Combine(dir, "AC", "type"), "Mains" & vbLf)
        File.WriteAllText(Path.Combine(dir, "AC", "online"), "1" & vbLf)
        File.WriteAllText(Path.Combine(dir, "BAT0", "type"), "Battery" & vbLf)
        File.WriteAllText(Path.Combine(dir, "BAT0", "capacity"), "42" & vbLf)
        Dim hw As New dzHW.dzHW()
        Try
            ' The environment variable points the power queries at this folder.
            Environment.SetEnvironmentVariable("COREDLL_POWER_SUPPLY", dir)
            Assert.Equal(1, hw.GetACLineStatus())
            Assert.Equal(42, hw.GetBatteryLifePercent())
            Directory.Delete(dir, True)
            ' Once the folder is gone, both queries answer 255.
            Assert.Equal(255, hw.GetACLineStatus())
            Assert.Equal(255, hw.GetBatteryLifePercent())
        Finally
            ' The variable is cleared in Finally so later tests never read the deleted folder.
            Environment.SetEnvironmentVariable("COREDLL_POWER_SUPPLY", Nothing)
        End Try
        Dim t0 As Integer = hw.GetTickCount()
        Threading.Thread.Sleep(50)
        ' A 50 ms sleep has to show between 40 and 5000 ticks, which allows for a coarse timer.
        Assert.InRange(hw.GetTickCount() - t0, 40, 5000)
        Assert.NotEqual(0, hw.MessageBeep(&H40))
        Assert.NotEqual(0, hw.SoftReset())
        Assert.False(hw.InputPanel)
        hw.InputPanel = True
        Assert.True(hw.InputPanel)
        ' "NULL" and a loaded library name each give a nonzero handle, while an unknown name gives
        ' 0.
        Assert.NotEqual(0, hw.GetModuleHandle("NULL"))
        Assert.NotEqual(0, hw.GetModuleHandle("libcoredll.so"))
        Assert.Equal(0, hw.GetModuleHandle("nothere.dll"))
        hw.Dispose()
    End Sub

    <Fact>
    Public Sub ProcessListedFoundAndKilled()
        ' Building the name from the process id keeps parallel runs apart, and Mod 100000 limits
        ' its length.
        Dim name As String = "dzt" & Process.GetCurrentProcess().Id Mod 100000
        Dim exe As String = Path.Combine(Path.GetTempPath(), name)
        ' A copy of sleep under that name gives the test a process it can look up by name.
        File.Copy("/bin/sleep", exe, True)
        Dim p As Process = Process.Start(New ProcessStartInfo(exe, "30") With {.UseShellExecute = False})
        Try
            ' The short wait gives the new process time to appear in the process list.
            Threading.Thread.Sleep(200)
            Dim hw As New dzHW.dzHW()
            Assert.Contains(name, hw.GetProcesses())
            ' The name with ".exe" added still finds the process and returns its id.
            Assert.Equal(p.Id, dzHW.dzHW.GetProcessHandle(name & ".exe"))
            Assert.Equal(0, dzHW.dzHW.GetProcessHandle("no-such-process-here"))
            Assert.True(hw.KillProcess(name))
            Assert.True(p.WaitForExit(5000))
            ' Once the process has exited, a second kill finds nothing and returns False.
            Assert.False(hw.KillProcess(name))
        Finally
            ' Finally cleans up even when an assertion failed before the kill.
            If Not p.HasExited Then p.Kill()
            File.Delete(exe)
        End Try
    End Sub
End Class
