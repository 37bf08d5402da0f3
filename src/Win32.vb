
Imports System.Runtime.InteropServices

' Windows API declarations for the serial port (clRS232), the USB bulk driver (clSiBulkUsb,
' clPlugAndPlay) and Sleep (clIXRARIX1400Core). Only the members those callers use are here.
' The structure sizes the callers put into the SetupDi records (28 and 5/6) are the 32-bit
' ones, so the program runs as a 32-bit process.
' On a build outside Windows stubs/Win32.vb is compiled instead of this file; constants and
' structures are in Win32Types.vb.

Partial Friend NotInheritable Class Win32

    ' =======================
    '  kernel32
    ' =======================

    Declare Auto Function CreateFile Lib "kernel32.dll" _
        (ByVal lpFileName As String, _
         ByVal dwDesiredAccess As Integer, _
         ByVal dwShareMode As UInt32, _
         ByVal lpSecurityAttributes As IntPtr, _
         ByVal dwCreationDisposition As UInt32, _
         ByVal dwFlagsAndAttributes As UInt32, _
         ByVal hTemplateFile As IntPtr) As IntPtr

    Declare Function CloseHandle Lib "kernel32.dll" _
        (ByVal hObject As IntPtr) As Integer

    Declare Function CancelIo Lib "kernel32.dll" _
        (ByVal hFile As IntPtr) As Integer

    Declare Auto Function CreateEvent Lib "kernel32.dll" _
        (ByVal lpEventAttributes As IntPtr, _
         ByVal bManualReset As UInt32, _
         ByVal bInitialState As UInt32, _
         ByVal lpName As String) As IntPtr

    ''' <summary>
    ''' lpOverlapped is passed by reference; a caller without one passes Nothing, which hands
    ''' over an all-zero structure.
    ''' </summary>
    Declare Function ReadFile Lib "kernel32.dll" _
        (ByVal hFile As IntPtr, _
         ByVal lpBuffer() As Byte, _
         ByVal nNumberOfBytesToRead As Integer, _
         ByRef lpNumberOfBytesRead As Integer, _
         ByRef lpOverlapped As tOVERLAPPED) As Boolean

    Declare Function WriteFile Lib "kernel32.dll" _
        (ByVal hFile As IntPtr, _
         ByVal lpBuffer() As Byte, _
         ByVal nNumberOfBytesToWrite As Integer, _
         ByRef lpNumberOfBytesWritten As Integer, _
         ByVal lpOverlapped As IntPtr) As Boolean

    Declare Function GetOverlappedResult Lib "kernel32.dll" _
        (ByVal hFile As IntPtr, _
         ByRef lpOverlapped As tOVERLAPPED, _
         ByRef lpNumberOfBytesTransferred As Integer, _
         ByVal bWait As Integer) As Boolean

    Declare Function FlushFileBuffers Lib "kernel32.dll" _
        (ByVal hFile As IntPtr) As Integer

    Declare Function GetCommState Lib "kernel32.dll" _
        (ByVal hFile As IntPtr, _
         ByRef lpDCB As tDCB) As Integer

    Declare Function SetCommState Lib "kernel32.dll" _
        (ByVal hFile As IntPtr, _
         ByRef lpDCB As tDCB) As Integer

    Declare Function SetCommTimeouts Lib "kernel32.dll" _
        (ByVal hFile As IntPtr, _
         ByRef lpCommTimeouts As tCOMMTIMEOUTS) As Integer

    Declare Function ClearCommError Lib "kernel32.dll" _
        (ByVal hFile As IntPtr, _
         ByRef lpErrors As Integer, _
         ByRef lpStat As tCOMSTATUS) As Integer

    Declare Function QueryPerformanceCounter Lib "kernel32.dll" _
        (ByRef lpPerformanceCount As Long) As Integer

    Declare Function QueryPerformanceFrequency Lib "kernel32.dll" _
        (ByRef lpFrequency As Long) As Integer

    Declare Sub Sleep Lib "kernel32.dll" _
        (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' The error code of the last call above. Declare records it right after each call, so it
    ''' is read from there rather than from kernel32 again.
    ''' </summary>
    Friend Shared Function GetLastError() As Integer
        Return Marshal.GetLastWin32Error()
    End Function

    ' =======================
    '  setupapi
    ' =======================

    ''' <summary>
    ''' ClassGuid is the 16 bytes of Guid.ToByteArray. The device information set is held in an
    ''' Integer, as clPlugAndPlay keeps it.
    ''' </summary>
    Declare Function SetupDiGetClassDevs Lib "setupapi.dll" Alias "SetupDiGetClassDevsW" _
        (ByVal ClassGuid() As Byte, _
         ByVal Enumerator As Integer, _
         ByVal hwndParent As Integer, _
         ByVal Flags As Integer) As Integer

    ''' <summary>
    ''' DeviceInterfaceData is the 28 bytes of SP_DEVICE_INTERFACE_DATA, its size field set.
    ''' </summary>
    Declare Function SetupDiEnumDeviceInterfaces Lib "setupapi.dll" _
        (ByVal DeviceInfoSet As Integer, _
         ByVal DeviceInfoData As Integer, _
         ByVal InterfaceClassGuid() As Byte, _
         ByVal MemberIndex As Integer, _
         ByVal DeviceInterfaceData() As Byte) As Integer

    ''' <summary>
    ''' DeviceInterfaceDetailData is SP_DEVICE_INTERFACE_DETAIL_DATA_W (size field, then the
    ''' path in two-byte characters) or Nothing to ask for RequiredSize only.
    ''' </summary>
    Declare Function SetupDiGetDeviceInterfaceDetail Lib "setupapi.dll" Alias "SetupDiGetDeviceInterfaceDetailW" _
        (ByVal DeviceInfoSet As Integer, _
         ByVal DeviceInterfaceData() As Byte, _
         ByVal DeviceInterfaceDetailData() As Byte, _
         ByVal DeviceInterfaceDetailDataSize As Integer, _
         ByRef RequiredSize As Integer, _
         ByVal DeviceInfoData As IntPtr) As Integer

    Declare Function SetupDiDestroyDeviceInfoList Lib "setupapi.dll" _
        (ByVal DeviceInfoSet As Integer) As Integer

End Class
