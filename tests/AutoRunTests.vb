Imports System.IO
Imports Microsoft.Win32
Imports Xunit

Public Class AutoRunTests
    Implements IDisposable
    ''' <summary>
    ''' Path of the machine-wide Run key, which is the key SetAutoRun.exe is expected to write to.
    ''' </summary>
    Private Const Run = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "auto run")
    ''' <summary>
    ''' Opened writable when the instance is built so that tests can seed values; Start swaps it for
    ''' a read-only handle.
    ''' </summary>
    Private Key As RegistryKey = Registry.LocalMachine.CreateSubKey(Run)

    ''' <summary>
    ''' Each test starts with an empty App.exe and a.txt in Dir, and with no EvdaDor value.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Dir)
        File.WriteAllText(Path.Combine(Dir, "App.exe"), "")
        File.WriteAllText(Path.Combine(Dir, "a.txt"), "")
        Key.DeleteValue("EvdaDor", False)
    End Sub

    ' Runs SetAutoRun.exe in Dir and reads the key back. Mono's Environment.Exit at times deadlocks
    ' with its registry's flush timer: such a run is killed and started once more.
    Private Sub Start(args As String)
        ' Closes the writable handle before the child process runs.
        Dispose()
        Dim info As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SetAutoRun.exe"), args) With {.UseShellExecute = False, .WorkingDirectory = Dir}
        Dim p = Process.Start(info)
        ' Only one retry is made, so a second hang fails the assertion below.
        If Not p.WaitForExit(10000) Then p.Kill() : p = Process.Start(info)
        Assert.True(p.WaitForExit(10000))
        Assert.Equal(0, p.ExitCode)
        ' Reopened only after the process exits, so the reads below see what the child wrote.
        Key = Registry.LocalMachine.OpenSubKey(Run)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Key.Close()
    End Sub

    <Fact>
    Public Sub OnStoresQuotedFullPathAndDropsMyDesktop()
        Key.SetValue("MyDesktop", "old")
        Start("App.exe True")
        ' The space in "auto run" is the reason for the quotes, giving "<temp>\auto run\App.exe"
        ' -autorun.
        Assert.Equal("""" & Path.Combine(Dir, "App.exe") & """ -autorun", Key.GetValue("EvdaDor"))
        Assert.Null(Key.GetValue("MyDesktop"))
    End Sub

    <Fact>
    Public Sub OffRemovesBothValues()
        Key.SetValue("EvdaDor", "old")
        Key.SetValue("MyDesktop", "old")
        Start("App.exe False")
        Assert.Null(Key.GetValue("EvdaDor"))
        Assert.Null(Key.GetValue("MyDesktop"))
    End Sub

    ''' <summary>
    ''' These cases cover a non-exe file, a missing file, a flag other than True or False, and no
    ''' flag, and each must leave both seeded values as "old".
    ''' </summary>
    <Theory>
    <InlineData("a.txt True")>
    <InlineData("missing.exe True")>
    <InlineData("App.exe yes")>
    <InlineData("App.exe")>
    Public Sub BadArgumentsChangeNothing(args As String)
        Key.SetValue("EvdaDor", "old")
        Key.SetValue("MyDesktop", "old")
        Start(args)
        Assert.Equal("old", Key.GetValue("EvdaDor"))
        Assert.Equal("old", Key.GetValue("MyDesktop"))
    End Sub
End Class
