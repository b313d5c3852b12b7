' Wraps the Windows CE registry functions and ActivateDevice/DeactivateDevice from coredll.dll in
' shared helpers. Each value helper opens a key below a root handle, does one read, write or
' delete, and closes the handle in a Finally block. Each helper returns the Win32 error code, with
' ERROR_SUCCESS (0) meaning success. The root handles come from shared fields filled by
' intPtrkeyName. EnumKey records a buffer length in intStep. UnLoadDriver uses GetDWORDValue to
' find the handle that DeactivateDevice needs.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Runtime.InteropServices


Public Class CReg

    ''' <summary>
    ''' The values are powers of two, so they can be combined with Or; every helper in this class
    ''' passes None.
    ''' </summary>
    Public Enum KeyAccess
        None = 0
        QueryValue = 1
        SetValue = 2
        CreateSubKey = 4
        EnumerateSubKeys = 8
        Notify = 16
        CreateLink = 32
    End Enum

    ''' <summary>
    ''' -2147483646 is &amp;H80000002 read as a signed 32-bit Integer. ERROR_SUCCESS is the code
    ''' every helper compares against and returns on success.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Integer = -2147483646
    Public Const ERROR_SUCCESS As Integer = 0

    ''' <summary>
    ''' These are the registry data-type codes given to RegSetValueEx and filled in by
    ''' RegQueryValueEx: StringKey is a null-terminated string and DwordKey a 32-bit number; NoKey
    ''' only serves as a starting value before a query.
    ''' </summary>
    Public Enum KeyType
        NoKey = 0
        StringKey = 1
        DwordKey = 4
    End Enum

    ' Load driver
    <DllImport("coredll.dll", EntryPoint:="ActivateDevice", SetLastError:=True)> _
    Public Shared Function ActivateDevice( _
    ByVal lpszDevKey As String, _
    ByVal dwClientInfo As Int32) _
    As IntPtr
    End Function

    ' UnLoad driver.
    <DllImport("coredll.dll", EntryPoint:="DeactivateDevice", SetLastError:=True)> _
    Private Shared Function DeactivateDevice( _
       ByVal hDevice As IntPtr) _
    As Boolean
    End Function

    ''' <summary>
    ''' The four root handles are built once, when the class is first used; intPtrkeyName reads only
    ''' a constant, so the order in which these fields are initialized does not matter.
    ''' </summary>
    Public Shared HKCR As IntPtr = intPtrkeyName("HKCR")

    Public Shared HKCU As IntPtr = intPtrkeyName("HKCU")

    Public Shared HKLM As IntPtr = intPtrkeyName("HKLM")


    Public Shared HKU As IntPtr = intPtrkeyName("HKU")

    ''' <summary>
    ''' phkResult receives an open handle that the caller must release with RegCloseKey;
    ''' lpdwDisposition reports whether the key was created or already existed.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="RegCreateKeyEx", SetLastError:=True)> _
    Private Shared Function RegCreateKeyEx _
        (ByVal hkey As IntPtr, _
        ByVal lpSubKey As String, _
        ByVal Reserved As Integer, _
        ByVal lpClass As StringBuilder, _
        ByVal dwOptions As Integer, _
        ByVal samDesired As KeyAccess, _
        ByVal lpSecurityAttributes As IntPtr, _
        ByRef phkResult As IntPtr, _
        ByRef lpdwDisposition As Integer) As Integer
    End Function

    <DllImport("coredll.dll", EntryPoint:="RegSetValueEx", SetLastError:=True)> _
    Private Shared Function RegSetValueEx _
        (ByVal hkey As IntPtr, _
        ByVal lpValueName As String, _
        ByVal Reserved As Integer, _
        ByVal dwType As KeyType, _
        ByVal lpData As Byte(), _
        ByVal cbData As Integer) As Integer
    End Function

    <DllImport("coredll.dll", EntryPoint:="RegOpenKeyEx", SetLastError:=True)> _
    Private Shared Function RegOpenKeyEx _
        (ByVal hkey As IntPtr, _
        ByVal lpSubKey As String, _
        ByVal ulOptions As Integer, _
        ByVal samDesired As KeyAccess, _
        ByRef phkResult As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' lpcbData is in-out: it carries the buffer size in bytes and comes back holding the data
    ''' size; passing Nothing for lpData makes the call report only size and type.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="RegQueryValueEx", SetLastError:=True)> _
    Private Shared Function RegQueryValueEx _
        (ByVal hkey As IntPtr, _
        ByVal lpValueName As String, _
        ByVal lpReserved As IntPtr, _
        ByRef lpType As KeyType, _
        ByVal lpData As Byte(), _
        ByRef lpcbData As Integer) As Integer
    End Function


    'get reg keyname
    Public Shared Function intPtrkeyName(ByVal strhkeyName As String) As IntPtr
        ' A name that matches no Case leaves the function at its default, IntPtr.Zero. Hex
        ' literals such as &H80000000 are negative Integer values in VB, so they keep the 32-bit
        ' patterns of the predefined roots.
        Select Case strhkeyName
            Case "HKCR"
                intPtrkeyName = New System.IntPtr(&H80000000)
            Case "HKCU"
                intPtrkeyName = New System.IntPtr(&H80000001)
            Case "HKLM"
                intPtrkeyName = New System.IntPtr(HKEY_LOCAL_MACHINE)
            Case "HKU"
                intPtrkeyName = New System.IntPtr(&H80000003)
        End Select
    End Function

    <DllImport("coredll.dll", EntryPoint:="RegDeleteKey", SetLastError:=True)> _
    Private Shared Function RegDeleteKey _
        (ByVal hkey As IntPtr, _
        ByVal subkeyName As String) As Integer
    End Function

    <DllImport("coredll.dll", EntryPoint:="RegDeleteValue", SetLastError:=True)> _
    Private Shared Function RegDeleteValue _
        (ByVal hkey As IntPtr, _
        ByVal valueName As String) As Integer
    End Function

    <DllImport("coredll.dll", EntryPoint:="RegCloseKey", SetLastError:=True)> _
    Private Shared Function RegCloseKey _
        (ByVal hkey As IntPtr) As Integer
    End Function


    ''' <summary>
    ''' lpcbName is in-out and counts characters, not bytes; EnumKey relies on this when it decodes
    ''' the name.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="RegEnumKeyEx", SetLastError:=True)> _
    Private Shared Function RegEnumKeyEx _
        (ByVal hkey As IntPtr, _
        ByVal dwIndex As Integer, _
        ByVal lpName As Byte(), _
        ByRef lpcbName As Integer, _
        ByVal lpReserved As Integer, _
        ByVal lpClass As String, _
        ByRef lpcbClass As Integer, _
        ByVal lpftLastWriteTime As Integer) As Integer
    End Function

    <DllImport("coredll.dll", EntryPoint:="RegEnumKey", SetLastError:=True)> _
    Private Shared Function RegEnumKey _
        (ByVal hKey As IntPtr, _
        ByVal dwIndex As Integer, _
        ByVal lpName As String, _
        ByVal cbName As Integer) As Integer
    End Function

    ''' <summary>
    ''' Only EnumKey writes this; after each name it reads, the field holds the name buffer's byte
    ''' length, 401.
    ''' </summary>
    Public Shared intStep As Integer



    ''' <summary>
    ''' Creates the key, or opens it if it already exists, then closes the handle at once; only the
    ''' error code is returned and the disposition is dropped.
    ''' </summary>
    Public Shared Function CreateKey( _
        ByVal RootKey As IntPtr, _
        ByVal keyName As String _
    ) As Integer
        Dim optionDisposition As Integer = 0
        Dim rslt As Integer = 0
        Dim hkeyResult As IntPtr = IntPtr.Zero

        Try
            rslt = RegCreateKeyEx(RootKey, keyName, 0, Nothing, 0, _
                        KeyAccess.None, IntPtr.Zero, hkeyResult, optionDisposition)
        Finally
            ' The handle is closed only if the call filled it in, so a failed call leaves nothing
            ' to close; Finally does this even if an exception is thrown.
            If IntPtr.Zero.ToInt32() <> hkeyResult.ToInt32() Then
                RegCloseKey(hkeyResult)
            End If
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' The key must already exist, because it is opened rather than created. The string is stored
    ''' as UTF-16 with a terminating null, so "AB" becomes 6 bytes: 2 per character plus 2 for the
    ''' null.
    ''' </summary>
    Public Shared Function CreateValueString( _
        ByVal RootKey As IntPtr, _
        ByVal keyName As String, _
        ByVal valueName As String, _
        ByVal stringData As String _
    ) As Integer
        Dim rslt As Integer = 0
        Dim hkeyResult As IntPtr = IntPtr.Zero

        Try
            rslt = RegOpenKeyEx(RootKey, _
                keyName, 0, KeyAccess.None, hkeyResult)
            ' On an open failure the method returns at once; the handle is still Zero, so Finally
            ' closes nothing.
            If (ERROR_SUCCESS <> rslt) Then
                Return rslt
            End If

            Dim dataBuf As Byte() = Encoding.Unicode. _
                        GetBytes(stringData & vbNullChar)
            rslt = RegSetValueEx(hkeyResult, valueName, 0, _
                        KeyType.StringKey, dataBuf, dataBuf.Length)
        Finally
            If (IntPtr.Zero.ToInt32 <> hkeyResult.ToInt32()) Then
                RegCloseKey(hkeyResult)
            End If
        End Try

        Return rslt
    End Function

    ''' <summary>
    ''' The key must already exist. BitConverter yields 4 bytes for an Integer, so cbData is 4.
    ''' </summary>
    Public Shared Function CreateValueDWORD( _
        ByVal RootKey As IntPtr, _
        ByVal keyName As String, _
        ByVal valueName As String, _
        ByVal dwordData As Integer _
    ) As Integer
        Dim rslt As Integer = 0
        Dim hkeyResult As IntPtr = IntPtr.Zero

        Try
            rslt = RegOpenKeyEx(RootKey, keyName, 0, KeyAccess.None, hkeyResult)

            If (ERROR_SUCCESS <> rslt) Then
                Return rslt
            End If

            Dim dataBuf As Byte() = BitConverter.GetBytes(dwordData)
            rslt = RegSetValueEx(hkeyResult, _
            valueName, 0, KeyType.DwordKey, dataBuf, dataBuf.Length)
        Finally
            If (IntPtr.Zero.ToInt32() <> hkeyResult.ToInt32()) Then
                RegCloseKey(hkeyResult)
            End If
        End Try

        Return rslt
    End Function
    ' <summary>
    ' Get the value of a string registry key.
    ' </summary>
    Public Shared Function GetStringValue(ByVal RootKey As IntPtr, ByVal keyName As String, ByVal valueName As String, _
        ByRef stringResult As String) As Integer

        Dim rslt As Integer = 0
        ' This size is only the input to the first query, which replaces it with the value's real
        ' size.
        Dim dataSize As Integer = 255
        Dim type As KeyType = KeyType.NoKey
        Dim dataBuf As Byte() = Nothing


        Dim hkeyResult As IntPtr = IntPtr.Zero

        Try
            'Open the key
            rslt = RegOpenKeyEx(RootKey, _
                 keyName, 0, KeyAccess.None, hkeyResult)
            If (ERROR_SUCCESS <> rslt) Then
                Return rslt
            End If

            'Read the value
            rslt = RegQueryValueEx(hkeyResult, _
                    valueName, IntPtr.Zero, type, Nothing, dataSize)
            ' The first query, made without a buffer, has put the value's size in bytes into
            ' dataSize.
            If (ERROR_SUCCESS <> rslt) Then
                Return rslt
            End If
            ' VB takes the upper bound here, so the array is one byte longer than the reported
            ' size; the second call is still given the reported size.
            dataBuf = New Byte(dataSize) {}
            rslt = RegQueryValueEx(hkeyResult, _
                valueName, IntPtr.Zero, type, dataBuf, dataSize)
            If (ERROR_SUCCESS <> rslt) Then
                Return rslt
            End If
            ' dataSize - 2 drops the 2-byte UTF-16 terminator: a 6-byte "AB" plus null decodes 4
            ' bytes to "AB". On any failure stringResult is left unchanged.
            stringResult = Encoding.Unicode.GetString(dataBuf, 0, dataSize - 2)

            Return ERROR_SUCCESS

        Finally
            If (IntPtr.Zero.ToInt32() <> hkeyResult.ToInt32()) Then
                RegCloseKey(hkeyResult)
            End If
        End Try
        Return rslt
    End Function

    ' <summary>
    ' Get the value of an DWORD registry key.
    ' </summary>
    ' <remarks>
    ' proper object sizes are assumed (e.g. DWORD = 4 bytes)
    ' </remarks>
    Public Shared Function GetDWORDValue( _
        ByVal RootKey As IntPtr, _
        ByVal keyName As String, _
        ByVal valueName As String, _
        ByRef dwordResult As Integer _
    ) As Integer
        Dim rslt As Integer = 0
        Dim hkeyResult As IntPtr = IntPtr.Zero

        Try
            rslt = RegOpenKeyEx(RootKey, _
                keyName, 0, KeyAccess.None, hkeyResult)

            If (ERROR_SUCCESS <> rslt) Then
                Return rslt
            End If

            ' Get data type and buffer size.
            Dim dataBuf As Byte() = Nothing
            Dim dataSize As Integer = 0
            Dim type As KeyType = KeyType.NoKey
            ' The result of this size query is overwritten by the next call, so a missing value
            ' shows up only after the second query.
            rslt = RegQueryValueEx(hkeyResult, _
                        valueName, IntPtr.Zero, type, Nothing, dataSize)

            ' Allocate data buffer.
            dataBuf = New Byte(Marshal.SizeOf(GetType(Integer))) {}
            ' The buffer is SizeOf(Integer) + 1 = 5 bytes because VB takes an upper bound, so
            ' dataSize becomes 5.
            dataSize = dataBuf.Length
            type = KeyType.NoKey
            rslt = RegQueryValueEx(hkeyResult, _
                    valueName, IntPtr.Zero, type, dataBuf, dataSize)

            ' Check for the failure - if it failed, then
            ' specified value wasn't found.
            If (ERROR_SUCCESS <> rslt) Then
                Return rslt
            End If

            ' Decodes the first four bytes in machine byte order, the same order CreateValueDWORD
            ' writes them in.
            dwordResult = BitConverter.ToInt32(dataBuf, 0)


            Return ERROR_SUCCESS
        Finally
            If (IntPtr.Zero.ToInt32() <> hkeyResult.ToInt32()) Then
                RegCloseKey(hkeyResult)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens the key and removes one named value; the key itself and its other values remain.
    ''' </summary>
    Public Shared Function DeleteValue(ByVal RootKey As IntPtr, _
        ByVal keyName As String, _
        ByVal valueName As String _
    ) As Integer

        Dim rslt As Integer = 0
        Dim hkeyResult As IntPtr = IntPtr.Zero

        Try
            rslt = RegOpenKeyEx(RootKey, keyName, 0, KeyAccess.None, hkeyResult)
            If (ERROR_SUCCESS <> rslt) Then
                Return rslt
            End If

            rslt = RegDeleteValue(hkeyResult, valueName)
        Finally
            If (IntPtr.Zero.ToInt32() <> hkeyResult.ToInt32()) Then
                RegCloseKey(hkeyResult)
            End If
        End Try

        Return rslt
    End Function

    ''' <summary>
    ''' Passes the root and path straight to RegDeleteKey without opening a key first, and returns
    ''' its error code.
    ''' </summary>
    Public Shared Function DeleteKey( _
        ByVal RootKey As IntPtr, _
        ByVal keyName As String _
    ) As Integer
        Return RegDeleteKey(RootKey, keyName)
    End Function

    ''' <summary>
    ''' Returns how many subkey names were stored in strName, and also returns 0 when the key cannot
    ''' be opened. At most 50 names are read, so the caller's array needs at least 50 elements. The
    ''' loop stops at the first non-success code, such as the end of the list.
    ''' </summary>
    Public Shared Function EnumKey( _
             ByVal RootKey As IntPtr, _
             ByVal keyName As String, _
             ByRef strName() As String _
             ) As Integer
        Dim hkeyResult As IntPtr = IntPtr.Zero
        Dim i As Integer = 0

        Try
            Dim hr As Integer
            hr = RegOpenKeyEx(RootKey, _
            keyName, 0, KeyAccess.None, hkeyResult)
            If (ERROR_SUCCESS <> hr) Then
                Return 0
            End If
            ' cbName is in-out: the call replaces it with the name length in characters, so only
            ' that many are decoded, and it is reset to 200 before the next index.
            Dim cbName As Integer = 200
            ' lpName(400) holds 401 bytes, room for 200 UTF-16 characters.
            Dim lpName(cbName * 2) As Byte
            While (i < 50)
                hr = RegEnumKeyEx(hkeyResult, i, lpName, cbName, 0, 0, 0, 0)
                If (hr = ERROR_SUCCESS) Then
                    ' cbName counts characters, so twice that many bytes are decoded.
                    strName(i) = Encoding.Unicode.GetString(lpName, 0, cbName * 2)
                    i = i + 1
                    intStep = lpName.Length
                    cbName = 200
                Else
                    Return i
                End If
            End While
            Return i
        Finally
            If (IntPtr.Zero.ToInt32() <> hkeyResult.ToInt32()) Then
                RegCloseKey(hkeyResult)
            End If
        End Try
    End Function


    ''' <summary>
    ''' Writes pending changes under the given key to storage; removeReg calls it after deleting
    ''' keys.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="RegFlushKey", SetLastError:=True)> _
    Public Shared Function RegFlushKey(ByVal hkey As IntPtr) As Int32
    End Function

#Region "Driver"
    ''' <summary>
    ''' Passes a registry key path to ActivateDevice and returns the device handle as an Integer; if
    ''' an exception is thrown, the function keeps its default return of 0.
    ''' </summary>
    Public Shared Function LoadDriver(ByVal strKeyPath As String) As Integer
        Try
            LoadDriver = ActivateDevice(strKeyPath, 0).ToInt32()
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Reads the "Hnd" DWORD from the given key under HKLM and turns that number back into an
    ''' IntPtr for DeactivateDevice. If the read fails, nothing is deactivated.
    ''' </summary>
    Public Shared Function UnLoadDriver(ByVal strKeyPath As String) As Integer
        Try
            Dim dwHnd As Integer
            Dim iResult As Integer = GetDWORDValue(HKLM, strKeyPath, "Hnd", dwHnd)

            If iResult = ERROR_SUCCESS Then
                Dim HandleToClose As IntPtr = CType(dwHnd, IntPtr)
                DeactivateDevice(HandleToClose)
            End If
        Catch ex As Exception

        End Try
    End Function
#End Region

End Class
