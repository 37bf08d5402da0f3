
Imports System.Runtime.InteropServices

' Constants and structures of the Windows API that the serial port (clRS232) and the USB bulk
' driver (clSiBulkUsb, clPlugAndPlay) use; src/Win32.vb and the stand-in stubs/Win32.vb hold the
' functions.

Partial Friend NotInheritable Class Win32

    ' =======================
    '  Constants
    ' =======================

    Friend Const GENERIC_READ As Integer = &H80000000
    Friend Const GENERIC_WRITE As Integer = &H40000000
    Friend Const FILE_SHARE_READ As Integer = &H1
    Friend Const FILE_SHARE_WRITE As Integer = &H2
    Friend Const OPEN_EXISTING As Integer = 3
    Friend Const FILE_FLAG_OVERLAPPED As Integer = &H40000000

    Friend Const ERROR_NO_MORE_ITEMS As Integer = 259
    Friend Const ERROR_IO_INCOMPLETE As Integer = 996
    Friend Const ERROR_IO_PENDING As Integer = 997

    Friend Const DIGCF_PRESENT As Integer = &H2
    Friend Const DIGCF_DEVICEINTERFACE As Integer = &H10

    ' =======================
    '  Structures
    ' =======================

    ''' <summary>
    ''' DCB of the serial port. The bit fields of the native structure are the one word flags.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Friend Structure tDCB
        Friend Enum cPARITY As Byte
            NOPARITY = 0
            ODDPARITY = 1
            EVENPARITY = 2
            MARKPARITY = 3
            SPACEPARITY = 4
        End Enum
        Friend Enum cSTOPBITS As Byte
            ONESTOPBIT = 0
            ONE5STOPBITS = 1
            TWOSTOPBITS = 2
        End Enum
        <Flags()> Friend Enum cFLAGS As Integer
            fBinary = &H1
            fParity = &H2
            fOutxCtsFlow = &H4
            fOutxDsrFlow = &H8
        End Enum
        Friend DCBlength As Integer
        Friend BaudRate As Integer
        Friend flags As cFLAGS
        Friend wReserved As Short
        Friend XonLim As Short
        Friend XoffLim As Short
        Friend ByteSize As Byte
        Friend Parity As cPARITY
        Friend StopBits As cSTOPBITS
        Friend XonChar As Byte
        Friend XoffChar As Byte
        Friend ErrorChar As Byte
        Friend EofChar As Byte
        Friend EvtChar As Byte
        Friend wReserved1 As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)> Friend Structure tCOMMTIMEOUTS
        Friend ReadIntervalTimeout As Integer
        Friend ReadTotalTimeoutMultiplier As Integer
        Friend ReadTotalTimeoutConstant As Integer
        Friend WriteTotalTimeoutMultiplier As Integer
        Friend WriteTotalTimeoutConstant As Integer
    End Structure

    ''' <summary>
    ''' COMSTAT; flags stands for the native bit fields.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Friend Structure tCOMSTATUS
        Friend flags As Integer
        Friend cbInQue As Integer
        Friend cbOutQue As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> Friend Structure tOVERLAPPED
        Friend pInternal As IntPtr
        Friend pInternalHigh As IntPtr
        Friend Offset As Integer
        Friend OffsetHigh As Integer
        Friend hEvent As IntPtr
    End Structure

End Class
