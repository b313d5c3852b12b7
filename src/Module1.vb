' Uninstalls a touch driver after the user confirms. It first deactivates the matching active
' drivers, then deletes the driver's files and folders, then removes its registry keys, with fixed
' pauses between the steps. It then offers a reboot through ResetPocketPC. Each step catches its
' own exceptions and shows the message, so a failure in one step does not stop the next. All
' registry work goes through CReg under HKLM.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Reflection

Module Module1
    Public Sub main()
        ' Answering No ends the program without any change.
        Dim Mresult As DialogResult = MessageBox.Show("Are you uninstalling this drivers?", "Uninstall Drivers", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If Mresult = DialogResult.Yes Then
            DeActiveDevice()
            System.Threading.Thread.Sleep(2500)
            DeleteFiles()
            System.Threading.Thread.Sleep(1500)
            removeReg()

            ' The reboot happens only on Yes; answering No leaves the device running.
            Dim Mresult1 As DialogResult = MessageBox.Show("The Driver is uninstalled , please reboot the system", "Uninstall Drivers", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If Mresult1 = DialogResult.Yes Then
                ResetPocketPC()
            End If
        ElseIf Mresult = DialogResult.No Then


        End If

    End Sub

    Public Sub DeActiveDevice()
        Dim iNumkey, i As Integer
        Dim strKeysource As String = "Drivers\Active"
        ' strName(50) has 51 slots, enough for the at most 50 names that EnumKey returns.
        Dim strName(50) As String
        Dim descrip As String


        Try
            iNumkey = CReg.EnumKey(CReg.HKLM, strKeysource, strName)

            If iNumkey = 0 Then
                Exit Sub
            Else
                ' EnumKey fills indexes 0 to iNumkey - 1, hence the i - 1.
                For i = 1 To iNumkey
                    ' Reset on each pass so that a failed GetStringValue, whose code is not
                    ' checked, leaves an empty string instead of the previous key's name, and the
                    ' "ELO" test then fails.
                    descrip = String.Empty
                    CReg.GetStringValue(CReg.HKLM, strKeysource & "\" & strName(i - 1), "Name", descrip)

                    ' A case-sensitive match anywhere in the key's "Name" value.
                    If descrip.IndexOf("ELO") >= 0 Then
                        CReg.UnLoadDriver(strKeysource & "\" & strName(i - 1))
                    End If
                    System.Threading.Thread.Sleep(200)
                Next

            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Public Sub DeleteFiles()
        Dim MyFile As String
        Dim strDriversDir = "\System_Disk\Drivers"
        Dim strTouchDir = "\System_Disk\Drivers\Serial_TOUCH"
        Dim strELODir = "\System_Disk\Drivers\Serial_TOUCH\ELO"


        Dim ProgPath As String = "\Windows\Programs\Serial_TOUCH\ELO"
        ' The same program folder under two localized folder names.
        Dim TraditionalProgPath As String = "\Windows\程式集\Serial_TOUCH\ELO"
        Dim SimplifiedProgPath As String = "\Windows\程序\Serial_TOUCH\ELO"


        Dim icpPath As String = "\System_Disk\LANNOTRA\System"


        Try
            ' The Exists checks skip missing items; an exception on any delete skips every later
            ' deletion in this method.
            MyFile = icpPath + "\" + "EloTouch.dll"
            If File.Exists(MyFile) Then
                File.Delete(MyFile)
            End If

            MyFile = icpPath + "\" + "TchMdd.dll"
            If File.Exists(MyFile) Then
                File.Delete(MyFile)
            End If

            ' Deletes the innermost folder first. Each parent is removed only when nothing is
            ' left in it.
            If Directory.Exists(strELODir) Then
                Directory.Delete(strELODir, True)
            End If
            If Directory.Exists(strTouchDir) Then
                If Directory.GetFileSystemEntries(strTouchDir).Length = 0 Then
                    Directory.Delete(strTouchDir)
                End If
            End If
            If Directory.Exists(strDriversDir) Then
                If Directory.GetFileSystemEntries(strDriversDir).Length = 0 Then
                    Directory.Delete(strDriversDir)
                End If
            End If

            If Directory.Exists(ProgPath) Then
                Directory.Delete(ProgPath, True)
            End If

            If Directory.Exists(TraditionalProgPath) Then
                Directory.Delete(TraditionalProgPath, True)
            End If

            If Directory.Exists(SimplifiedProgPath) Then
                Directory.Delete(SimplifiedProgPath, True)
            End If


        Catch Exc As Exception
            MessageBox.Show(Exc.Message)
        End Try
    End Sub

    Public Sub removeReg()

        Try
            Dim strKeyName As String

            ' DeleteKey reports failure only through its return code, which is ignored here, so a
            ' missing key does not stop the later deletions.
            strKeyName = "\HARDWARE\DEVICEMAP\TOUCH"
            CReg.DeleteKey(CReg.HKLM, strKeyName)

            strKeyName = "Drivers\BuiltOut\EloTouch"
            CReg.DeleteKey(CReg.HKLM, strKeyName)

            strKeyName = "SOFTWARE\Apps\LANNOTRA Serial ELO"
            CReg.DeleteKey(CReg.HKLM, strKeyName)

            System.Threading.Thread.Sleep(1000)
            ' Flushes the deletions under HKLM to storage before the reboot prompt.
            CReg.RegFlushKey(CReg.HKLM)
        Catch Exc As Exception
            MessageBox.Show(Exc.Message)
        End Try

    End Sub

End Module
