' Reboots the device by building the HAL reboot control code with CTL_CODE and passing it to
' KernelIoControl with no input or output buffers.
Option Strict On
Imports System.Runtime.InteropServices

Module Reset

    Private Declare Ansi Function KernelIoControl Lib "coredll.dll" ( _
    ByVal dwIoControlCode As Int32, _
    ByVal lpInBuf As IntPtr, _
    ByVal nInBufSize As Int32, _
    ByVal lpOutBuf As IntPtr, _
    ByVal nOutBufSize As Int32, _
    ByRef lpBytesReturned As Int32) As Int32

    ''' <summary>
    ''' Packs the fields in the control-code layout: device type from bit 16 up, access at bit 14,
    ''' function from bit 2, and method in the low two bits.
    ''' </summary>
    Private Function CTL_CODE(ByVal DeviceType As Int32, _
        ByVal Func As Int32, ByVal Method As Int32, _
        ByVal Access As Int32) As Int32

        Return (DeviceType << 16) Or (Access << 14) Or _
           (Func << 2) Or Method

    End Function

    Public Function ResetPocketPC() As Int32

        Dim ioresult As Integer
        Dim lpBytesReturned As Int32 = 0

        ' (&H101 << 16) Or (&HF << 2) = &H01010000 Or &H3C = &H0101003C.
        Dim IOCTL_HAL_REBOOT As Int32 = _
            CTL_CODE(&H101, &HF, &H0, &H0)

        ioresult = KernelIoControl(IOCTL_HAL_REBOOT, _
            IntPtr.Zero, 0, _
            IntPtr.Zero, 0, _
            lpBytesReturned)

        ' Returns KernelIoControl's result unchanged.
        Return ioresult
    End Function

End Module
