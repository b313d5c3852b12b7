Imports System.IO
Imports Uninstall_Serial_ELO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The device the tests run on: the stand-in's registry in a folder of their own, and the
''' driver's files under /System_Disk and /Windows, where MONO_IOMAP=all puts the program's
''' backslash paths. Each test starts with neither and leaves neither behind.
''' </summary>
Public MustInherit Class DeviceTest
    Implements IDisposable

    Private Shared ReadOnly Registry As String = Path.Combine(Path.GetTempPath(), "coredll-tests")
    Protected Shared ReadOnly DriverFiles As String() = {"/System_Disk/LANNOTRA/System/EloTouch.dll",
        "/System_Disk/LANNOTRA/System/TchMdd.dll", "/System_Disk/Drivers/Serial_TOUCH/ELO/EloCal.exe"}
    Protected Shared ReadOnly ProgramFolders As String() = {"/Windows/Programs/Serial_TOUCH/ELO",
        "/Windows/程式集/Serial_TOUCH/ELO", "/Windows/程序/Serial_TOUCH/ELO"}
    Protected Shared ReadOnly DriverKeys As String() = {"HARDWARE\DEVICEMAP\TOUCH",
        "Drivers\BuiltOut\EloTouch", "SOFTWARE\Apps\LANNOTRA Serial ELO"}
    Protected Const OtherFile As String = "/System_Disk/LANNOTRA/System/Other.dll"

    Shared Sub New()
        Environment.SetEnvironmentVariable("COREDLL_REGISTRY", Registry)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each folder In {Registry, "/System_Disk", "/Windows"}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
    End Sub

    Protected Shared Sub SeedFiles()
        For Each name In DriverFiles.Append(OtherFile).Concat(ProgramFolders.Select(Function(d) d & "/Elo.lnk"))
            Directory.CreateDirectory(Path.GetDirectoryName(name))
            File.WriteAllText(name, "")
        Next
    End Sub

    ''' <summary>Makes the key with a value "Test", by which KeyExists knows it.</summary>
    Protected Shared Sub SeedKey(key As String)
        Assert.Equal(0, CReg.CreateKey(CReg.HKLM, key))
        Assert.Equal(0, CReg.CreateValueString(CReg.HKLM, key, "Test", "seeded"))
    End Sub

    Protected Shared Function KeyExists(key As String) As Boolean
        Dim text As String = Nothing
        Return CReg.GetStringValue(CReg.HKLM, key, "Test", text) = 0
    End Function

    ''' <summary>Makes a driver key, with a Prefix where one is given, and loads it.</summary>
    Protected Shared Function LoadTestDriver(key As String, prefix As String) As Integer
        SeedKey(key)
        If prefix <> "" Then CReg.CreateValueString(CReg.HKLM, key, "Prefix", prefix)
        Dim handle = CReg.LoadDriver(key)
        Assert.NotEqual(0, handle)
        Return handle
    End Function

    ''' <summary>The Hnd of each Drivers\Active entry.</summary>
    Protected Shared Function ActiveHandles() As List(Of Integer)
        Dim names(50) As String, active As New List(Of Integer)
        For i = 0 To CReg.EnumKey(CReg.HKLM, "Drivers\Active", names) - 1
            Dim hnd As Integer
            CReg.GetDWORDValue(CReg.HKLM, "Drivers\Active\" & names(i), "Hnd", hnd)
            active.Add(hnd)
        Next
        Return active
    End Function

    ''' <summary>Runs a step that shows a dialog on error, failing rather than waiting on it.</summary>
    Protected Shared Sub RunWithin(stepToRun As Threading.ThreadStart)
        Dim worker As New Threading.Thread(stepToRun) With {.IsBackground = True}
        worker.Start()
        Assert.True(worker.Join(20000), "the step showed a dialog or did not end")
    End Sub
End Class
