' Each test runs the built App.exe as its users do, from an install folder of its own. The tool
' kills every process named "updater", so the tests stay in one class and never run in parallel.
Public Class AppTests
    Private Shared ReadOnly Runtime As String = Process.GetCurrentProcess().MainModule.FileName
    Private Shared ReadOnly Built As String = AppDomain.CurrentDomain.BaseDirectory

    ' A fresh install folder: the built tool, what the build put beside it, and the updater
    ' stand-in as updater.exe.
    Private Shared Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(dir, "theme"))
        For Each name In Directory.GetFiles(Built, "App.exe*").Concat(Directory.GetFiles(Built, "System.*.dll")).Concat({Path.Combine(Built, "updater.exe")})
            File.Copy(name, Path.Combine(dir, Path.GetFileName(name)))
        Next
        Return dir
    End Function

    Private Shared Sub RunApp(dir As String)
        Dim info As New ProcessStartInfo(Runtime, "App.exe") With {.WorkingDirectory = dir, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using app = Process.Start(info)
            Dim ended = app.WaitForExit(30000)
            If Not ended Then app.Kill()
            Assert.True(ended, "App.exe did not end by itself")
            Assert.Equal(0, app.ExitCode)
        End Using
    End Sub

    ' The process ids that the updater stand-in noted, once it has started `count` times.
    Private Shared Function WaitForStarts(dir As String, count As Integer) As Integer()
        Dim log = Path.Combine(dir, "updater.log")
        For i = 1 To 100
            Dim ids = If(File.Exists(log), File.ReadAllLines(log), {})
            If ids.Length >= count Then Return ids.Select(AddressOf Integer.Parse).ToArray()
            Threading.Thread.Sleep(100)
        Next
        Throw New Sdk.XunitException("the updater was not started " & count & " time(s)")
    End Function

    ' Runs the tool, then stops the updater that it started again.
    Private Shared Sub RunAppAndStopUpdater(dir As String)
        RunApp(dir)
        Process.GetProcessById(WaitForStarts(dir, 1).Last()).Kill()
    End Sub

    <Fact>
    Public Sub StartsAndClosesAndWithNothingNewStartsNothing()
        Dim dir = NewFolder()
        Dim before = Directory.GetFileSystemEntries(dir, "*", SearchOption.AllDirectories)
        RunApp(dir)
        Threading.Thread.Sleep(2000)
        Assert.Equal(before, Directory.GetFileSystemEntries(dir, "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub StopsTheRunningUpdaterAndStartsItAgain()
        Dim dir = NewFolder()
        Dim runtimeCopy = Path.Combine(dir, "updater")
        File.Copy(Runtime, runtimeCopy)
        File.WriteAllText(Path.Combine(dir, "newsystem.ini"), "new")
        Using running = Process.Start(New ProcessStartInfo(runtimeCopy, "updater.exe") With {.WorkingDirectory = dir, .UseShellExecute = False})
            Assert.Equal(running.Id, WaitForStarts(dir, 1)(0))
            RunApp(dir)
            Assert.True(running.WaitForExit(10000), "the running updater was not stopped")
        End Using
        Process.GetProcessById(WaitForStarts(dir, 2)(1)).Kill()
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub InstallsNewUpdaterAndSettings(hadOld As Boolean)
        Dim dir = NewFolder()
        Dim newUpdater = File.ReadAllBytes(Path.Combine(dir, "updater.exe")).Concat({CByte(1)}).ToArray()
        File.WriteAllBytes(Path.Combine(dir, "newupdater.exe"), newUpdater)
        File.WriteAllText(Path.Combine(dir, "newsystem.ini"), "new")
        If hadOld Then File.WriteAllText(Path.Combine(dir, "system.ini"), "old") Else File.Delete(Path.Combine(dir, "updater.exe"))
        RunAppAndStopUpdater(dir)
        Assert.Equal(newUpdater, File.ReadAllBytes(Path.Combine(dir, "updater.exe")))
        Assert.Equal("new", File.ReadAllText(Path.Combine(dir, "system.ini")))
        Assert.Empty(Directory.GetFiles(dir, "new*"))
    End Sub

    ' The two runs between them give every image a new file once and none once.
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    Public Sub InstallsOnlyTheThemeImagesThatHaveNewFiles(parity As Integer)
        Dim dir = NewFolder()
        Dim theme = Path.Combine(dir, "theme")
        Dim images = {"overall_bar", "patch_bar", "button_click", "button_hover", "button_normal", "button_updating", "updater_bg"}
        For i = 0 To images.Length - 1
            File.WriteAllText(Path.Combine(theme, images(i) & ".png"), "old")
            If i Mod 2 = parity Then File.WriteAllText(Path.Combine(theme, "new" & images(i) & ".png"), images(i))
        Next
        RunAppAndStopUpdater(dir)
        For i = 0 To images.Length - 1
            Assert.Equal(If(i Mod 2 = parity, images(i), "old"), File.ReadAllText(Path.Combine(theme, images(i) & ".png")))
        Next
        Assert.Empty(Directory.GetFiles(theme, "new*"))
    End Sub
End Class
