Imports Uninstall_Serial_ELO
Imports Xunit

Public Class CRegTests
    Inherits DeviceTest

    <Fact>
    Public Sub RootKeysHoldThePredefinedHandles()
        ' HKCR, HKCU and HKU are checked against the Win32 predefined root handle values, while
        ' HKLM is checked against CReg's own HKEY_LOCAL_MACHINE constant, so its number is
        ' whatever that constant holds.
        Assert.Equal(&H80000000, CReg.HKCR.ToInt32())
        Assert.Equal(&H80000001, CReg.HKCU.ToInt32())
        Assert.Equal(CReg.HKEY_LOCAL_MACHINE, CReg.HKLM.ToInt32())
        Assert.Equal(&H80000003, CReg.HKU.ToInt32())
        ' intPtrkeyName matches the abbreviation case-sensitively: "HKLM" yields the HKLM handle,
        ' while "hklm" yields IntPtr.Zero rather than an error.
        Assert.Equal(CReg.HKLM, CReg.intPtrkeyName("HKLM"))
        Assert.Equal(IntPtr.Zero, CReg.intPtrkeyName("hklm"))
    End Sub

    <Fact>
    Public Sub ValuesAreWrittenAndReadBack()
        ' Every CReg call returns a Win32-style status, with 0 for success; the key must exist
        ' before values are written, since a write into a missing key returns 2 (see the delete
        ' test).
        Assert.Equal(0, CReg.CreateKey(CReg.HKLM, "Test\Key"))
        Assert.Equal(0, CReg.CreateValueString(CReg.HKLM, "Test\Key", "Text", "ELO touch"))
        Assert.Equal(0, CReg.CreateValueDWORD(CReg.HKLM, "Test\Key", "Number", 1234))
        Dim text As String = Nothing, number As Integer
        Assert.Equal(0, CReg.GetStringValue(CReg.HKLM, "Test\Key", "Text", text))
        Assert.Equal(0, CReg.GetDWORDValue(CReg.HKLM, "Test\Key", "Number", number))
        Assert.Equal("ELO touch", text)
        Assert.Equal(1234, number)

        ' These sentinels show that a read of a missing value returns 2 and leaves the ByRef
        ' argument as it was, rather than clearing it.
        text = "kept"
        number = 7
        Assert.Equal(2, CReg.GetStringValue(CReg.HKLM, "Test\Key", "Missing", text))
        Assert.Equal(2, CReg.GetDWORDValue(CReg.HKLM, "Test\Key", "Missing", number))
        Assert.Equal("kept", text)
        Assert.Equal(7, number)
    End Sub

    <Fact>
    Public Sub ValuesAndKeysAreDeleted()
        Assert.Equal(0, CReg.CreateKey(CReg.HKLM, "Test\Key\Sub"))
        Assert.Equal(0, CReg.CreateValueDWORD(CReg.HKLM, "Test\Key", "Number", 1))
        Dim number As Integer
        Assert.Equal(0, CReg.DeleteValue(CReg.HKLM, "Test\Key", "Number"))
        Assert.Equal(2, CReg.GetDWORDValue(CReg.HKLM, "Test\Key", "Number", number))

        ' Test\Key still has the subkey Sub, so deleting it succeeds recursively; afterwards a
        ' write into it returns 2, and so does a second delete.
        Assert.Equal(0, CReg.DeleteKey(CReg.HKLM, "Test\Key"))
        Assert.Equal(2, CReg.CreateValueDWORD(CReg.HKLM, "Test\Key", "Number", 1))
        Assert.Equal(2, CReg.DeleteKey(CReg.HKLM, "Test\Key"))
        Assert.Equal(0, CReg.RegFlushKey(CReg.HKLM))
    End Sub

    <Fact>
    Public Sub EnumKeyGivesTheExactSubkeyNames()
        CReg.CreateKey(CReg.HKLM, "Test\LongerName")
        CReg.CreateKey(CReg.HKLM, "Test\01")
        ' A 150-character subkey name checks that EnumKey returns long names whole.
        Dim longName As New String("X"c, 150)
        CReg.CreateKey(CReg.HKLM, "Test\" & longName)
        Dim names(50) As String
        ' EnumKey fills names from index 0 and returns the count. The keys were created as
        ' LongerName, 01, then the X name, but they come back as "01", "LongerName", "XXX…", which
        ' is sorted order.
        Assert.Equal(3, CReg.EnumKey(CReg.HKLM, "Test", names))
        Assert.Equal("01", names(0))
        Assert.Equal("LongerName", names(1))
        Assert.Equal(longName, names(2))
        ' A missing parent key gives a count of 0, not an error code.
        Assert.Equal(0, CReg.EnumKey(CReg.HKLM, "Missing", names))
    End Sub

    <Fact>
    Public Sub DriversAreLoadedAndUnloaded()
        ' Loading adds one entry under Drivers\Active; its name is not known in advance, so it is
        ' found by enumeration.
        Dim handle = LoadTestDriver("Drivers\BuiltOut\Test", "TST")
        Dim names(50) As String, name As String = Nothing
        Assert.Equal(1, CReg.EnumKey(CReg.HKLM, "Drivers\Active", names))
        Dim entry = "Drivers\Active\" & names(0)
        Assert.Equal(0, CReg.GetStringValue(CReg.HKLM, entry, "Name", name))
        ' Only the start of Name is checked against the Prefix value "TST".
        Assert.StartsWith("TST", name)
        ' The entry's Hnd value is the handle that LoadDriver returned.
        Assert.Equal({handle}, ActiveHandles())

        ' UnLoadDriver takes the Drivers\Active entry path, not the BuiltOut key that was loaded.
        CReg.UnLoadDriver(entry)
        Assert.Empty(ActiveHandles())
    End Sub
End Class
