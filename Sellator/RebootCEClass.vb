Imports System.Runtime.InteropServices
Public Class RebootCEClass

    'defines that are required for the KernelIoControl API call
    Private Const FILE_DEVICE_HAL As Integer = &H101
    Private Const METHOD_BUFFERED As Integer = 0
    Private Const FILE_ANY_ACCESS As Integer = 0

    'this is the windows API call that is declared below used to reboot the CE device
    Private Declare Function KernelIoControl Lib "CoreDll.dll" _
            (ByVal dwIoControlCode As Integer, ByVal lpInBuf As IntPtr, _
             ByVal nInBufSize As Integer, ByVal lpOutBuf As IntPtr, _
             ByVal nOutBufSize As Integer, ByRef lpBytesReturned As Integer) As Integer

    Private Function CTL_CODE(ByVal DeviceType As Integer, ByVal Func As Integer, ByVal Method As Integer, ByVal Access As Integer) As Integer
        ' Bits 16 and up hold the device type, bits 14-15 the access, bits 2-13 the function and
        ' bits 0-1 the method. For (&H101, 15, 0, 0) this gives &H1010000 Or &H3C = &H101003C.
        Return (DeviceType << 16) Or (Access << 14) Or (Func << 2) Or Method
    End Function

    Public Function ResetPocketPC() As Integer
        Dim BytesReturned As Integer = 0

        'reboot the CE device by making the kernel restart
        Return KernelIoControl(CTL_CODE(FILE_DEVICE_HAL, 15, METHOD_BUFFERED, FILE_ANY_ACCESS), IntPtr.Zero, 0, IntPtr.Zero, 0, BytesReturned)
    End Function


End Class
