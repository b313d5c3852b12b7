Imports System.Diagnostics
Imports System.IO
Imports Uninstall_Serial_ELO
Imports Xunit

Public Class Module1Tests
    Inherits DeviceTest

    <Fact>
    Public Sub DeActiveDeviceUnloadsOnlyTheEloDrivers()
        ' Three drivers are loaded, with prefixes ELO, COM and none. Only the ELO one may be
        ' unloaded, leaving the COM and unprefixed handles in enumeration order.
        LoadTestDriver("Drivers\BuiltOut\EloTouch", "ELO")
        Dim com = LoadTestDriver("Drivers\BuiltOut\Serial", "COM")
        Dim unnamed = LoadTestDriver("Drivers\BuiltOut\Plain", "")

        Module1.DeActiveDevice()
        Assert.Equal({com, unnamed}, ActiveHandles())
    End Sub

    <Fact>
    Public Sub DeleteFilesRemovesTheDriversFilesAndFolders()
        SeedFiles()
        ' Running on a background thread makes an error dialog fail the test after 20 seconds
        ' instead of hanging it.
        RunWithin(AddressOf Module1.DeleteFiles)
        Assert.All(DriverFiles, Sub(name) Assert.False(File.Exists(name), name))
        ' Emptied folders must go as well, up to /System_Disk/Drivers. OtherFile shares a folder
        ' with the driver DLLs and must survive.
        Assert.All(ProgramFolders.Append("/System_Disk/Drivers"), Sub(name) Assert.False(Directory.Exists(name), name))
        Assert.True(File.Exists(OtherFile))
    End Sub

    <Fact>
    Public Sub DeleteFilesKeepsAParentThatHoldsAFile()
        SeedFiles()
        ' The extra file keeps Serial_TOUCH non-empty, so only its ELO folder may be removed.
        File.WriteAllText("/System_Disk/Drivers/Serial_TOUCH/readme.txt", "")
        RunWithin(AddressOf Module1.DeleteFiles)
        Assert.False(Directory.Exists("/System_Disk/Drivers/Serial_TOUCH/ELO"))
        Assert.True(File.Exists("/System_Disk/Drivers/Serial_TOUCH/readme.txt"))
        Assert.All(ProgramFolders, Sub(name) Assert.False(Directory.Exists(name), name))
    End Sub

    <Fact>
    Public Sub RemoveRegDeletesTheDriversKeysAndNoOther()
        ' Settings is a subkey under EloTouch, so it only disappears if removal is recursive.
        ' Serial sits under the same BuiltOut parent and must stay.
        SeedKey("Drivers\BuiltOut\EloTouch\Settings")
        SeedKey("SOFTWARE\Apps\LANNOTRA Serial ELO")
        SeedKey("Drivers\BuiltOut\Serial")
        RunWithin(AddressOf Module1.removeReg)
        ' HARDWARE\DEVICEMAP\TOUCH was never seeded, so removeReg must also get past an absent key
        ' without stalling.
        Assert.All(DriverKeys, Sub(key) Assert.False(KeyExists(key), key))
        Assert.False(KeyExists("Drivers\BuiltOut\EloTouch\Settings"))
        Assert.True(KeyExists("Drivers\BuiltOut\Serial"))
    End Sub

    <Fact>
    Public Sub ResetPocketPCAsksForAReboot()
        ' The test expects a nonzero return from the reboot request.
        Assert.NotEqual(0, ResetPocketPC())
    End Sub

    <Fact>
    Public Sub MainAnsweredYesUninstallsTheDriverAndAsksForAReboot()
        SeedDevice()
        ' The program runs as a separate mono process with its output redirected, and its dialogs
        ' are answered through xdotool.
        Dim program = StartProgram()
        ' Return presses the default button. A second window with the same title appears after the
        ' first closes, and it is dismissed the same way.
        Answer("Return")
        Answer("Return")
        Assert.True(program.WaitForExit(30000), "the program did not end")
        ' Output is read only after exit, and it must mention the reboot request.
        Assert.Contains("reboot requested", program.StandardOutput.ReadToEnd())
        Assert.Empty(ActiveHandles())
        Assert.All(DriverFiles, Sub(name) Assert.False(File.Exists(name), name))
        Assert.All(ProgramFolders, Sub(name) Assert.False(Directory.Exists(name), name))
        Assert.All(DriverKeys, Sub(key) Assert.False(KeyExists(key), key))
    End Sub

    <Fact>
    Public Sub MainAnsweredNoChangesNothing()
        Dim elo = SeedDevice()
        Dim program = StartProgram()
        ' Tab moves focus off the default button, so Return picks the other answer and only one
        ' dialog appears.
        Answer("Tab Return")
        Assert.True(program.WaitForExit(30000), "the program did not end")
        Assert.Equal({elo}, ActiveHandles())
        Assert.All(DriverFiles, Sub(name) Assert.True(File.Exists(name), name))
        Assert.All(ProgramFolders, Sub(name) Assert.True(Directory.Exists(name), name))
        Assert.All(DriverKeys, Sub(key) Assert.True(KeyExists(key), key))
    End Sub

    ''' <summary>The driver's files and keys, and the driver loaded; returns its handle.</summary>
    Private Shared Function SeedDevice() As Integer
        ' Each driver key gets a Settings subkey seeded before the key itself, so the Yes path
        ' also checks recursive deletion. DriverKeys(1), the EloTouch key, is loaded with prefix
        ' ELO.
        SeedFiles()
        For Each key In DriverKeys
            SeedKey(key & "\Settings")
            SeedKey(key)
        Next
        Return LoadTestDriver(DriverKeys(1), "ELO")
    End Function

    Private Shared Function StartProgram() As Process
        ' The assembly that holds CReg is the program under test; its path is quoted in case it
        ' contains spaces.
        Return Process.Start(New ProcessStartInfo("mono", """" & GetType(CReg).Assembly.Location & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
    End Function

    ''' <summary>Answers the "Uninstall Drivers" dialog with the keys, as a person would, and waits
    ''' until it is gone.</summary>
    Private Shared Sub Answer(keys As String)
        ' The --sync search waits for a visible window with that title, focuses it, then sends the
        ' keys; xdotool must exit with 0.
        Assert.Equal(0, Xdotool("search --sync --onlyvisible --name ""Uninstall Drivers"" windowfocus --sync key " & keys))
        ' The search is polled up to 100 times, 200 ms apart (about 20 seconds), until it exits
        ' non-zero, meaning no visible window has that title.
        For waited = 1 To 100
            If Xdotool("search --onlyvisible --name ""Uninstall Drivers""") <> 0 Then Return
            Threading.Thread.Sleep(200)
        Next
        Assert.Fail("the dialog stayed open")
    End Sub

    Private Shared Function Xdotool(arguments As String) As Integer
        ' The timeout command ends any xdotool run after 30 seconds, so a --sync search that never
        ' finds the window fails instead of hanging. Output is drained before WaitForExit so a
        ' full pipe cannot block the child.
        Using run = Process.Start(New ProcessStartInfo("timeout", "30 xdotool " & arguments) With {
                .UseShellExecute = False, .RedirectStandardOutput = True})
            run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Return run.ExitCode
        End Using
    End Function
End Class
