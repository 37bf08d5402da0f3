' Stand-in for the kernel32 declarations of FileIO (src/FileIOApi.vb) on Linux: the HID device of stubs/Win32.vb, on its handle table and its simulated bus.

Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32.SafeHandles

' What it does:
' - CreateFile is Win32.CreateFile. The SafeFileHandle it returns does not close the handle
'   itself: once it is closed, the next Win32.CreateFile closes the handle.
' - WriteFile takes one 61-byte output report (report ID, length, at most 58 characters) and
'   writes its text to the bus.
' - An overlapped ReadFile stays pending. WaitForSingleObject on its event answers at once while
'   the bus has bytes ready and WAIT_TIMEOUT after the interval otherwise; GetOverlappedResult
'   then fills the buffer with one input report of the same layout carrying up to 58 ready
'   bytes; CancelIo drops the read.

Partial Friend NotInheritable Class FileIO

    Private Const ReportLength As Integer = 61
    Private Const ReportId As Byte = 2
    Private Const ReportText As Integer = 58

    Friend Shared Function CancelIo(ByVal hFile As SafeFileHandle) As Boolean
        Return Win32.CancelIo(hFile.DangerousGetHandle) <> 0
    End Function

    Friend Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
        Return Win32.CloseHandle(hObject) <> 0
    End Function

    Friend Shared Function CreateEvent(ByVal SecurityAttributes As IntPtr, _
                                       ByVal bManualReset As Boolean, _
                                       ByVal bInitialState As Boolean, _
                                       ByVal lpName As String) As IntPtr
        Return Win32.CreateEvent(SecurityAttributes, If(bManualReset, 1UI, 0UI), If(bInitialState, 1UI, 0UI), lpName)
    End Function

    Friend Shared Function CreateFile(ByVal lpFileName As String, _
                                      ByVal dwDesiredAccess As Integer, _
                                      ByVal dwShareMode As Integer, _
                                      ByVal lpSecurityAttributes As IntPtr, _
                                      ByVal dwCreationDisposition As Integer, _
                                      ByVal dwFlagsAndAttributes As Integer, _
                                      ByVal hTemplateFile As Integer) As SafeFileHandle
        SyncLock Win32.BusLock
            Dim Handle As IntPtr = Win32.CreateFile(lpFileName, dwDesiredAccess, CUInt(dwShareMode), lpSecurityAttributes, _
                CUInt(dwCreationDisposition), CUInt(dwFlagsAndAttributes), New IntPtr(hTemplateFile))
            Dim Wrapper As New SafeFileHandle(Handle, False)
            If Not Wrapper.IsInvalid Then Win32.GetHandle(Handle).Wrapper = Wrapper
            Return Wrapper
        End SyncLock
    End Function

    ''' <summary>
    ''' Completes the pending read once the bus has bytes ready; until then False with
    ''' ERROR_IO_INCOMPLETE. bWait is not honoured: it never blocks.
    ''' </summary>
    Friend Shared Function GetOverlappedResult(ByVal hFile As SafeFileHandle, _
                                               ByVal lpOverlapped As IntPtr, _
                                               ByRef lpNumberOfBytesTransferred As Integer, _
                                               ByVal bWait As Boolean) As Boolean
        SyncLock Win32.BusLock
            Dim h As Win32.tHandle = Win32.GetHidHandle(hFile, GENERIC_READ)
            If h Is Nothing Then Return False
            If h.PendingPointer = IntPtr.Zero Then
                Win32.Fail(Win32.ERROR_INVALID_PARAMETER)
                Return False
            End If
            If Win32.Bus.BytesReady = 0 Then
                Win32.Fail(Win32.ERROR_IO_INCOMPLETE)
                Return False
            End If
            Dim Text(ReportText - 1) As Byte
            Dim Report(ReportLength - 1) As Byte
            Report(0) = ReportId
            Report(1) = CByte(Win32.Bus.Read(Text, ReportText))
            Array.Copy(Text, 0, Report, 2, Report(1))
            Marshal.Copy(Report, 0, h.PendingPointer, ReportLength)
            h.PendingPointer = IntPtr.Zero
            lpNumberOfBytesTransferred = ReportLength
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Leaves the read of one input report into lpBuffer pending on the event of lpOverlapped:
    ''' False with ERROR_IO_PENDING.
    ''' </summary>
    Friend Shared Function ReadFile(ByVal hFile As SafeFileHandle, _
                                    ByVal lpBuffer As IntPtr, _
                                    ByVal nNumberOfBytesToRead As Integer, _
                                    ByRef lpNumberOfBytesRead As Integer, _
                                    ByVal lpOverlapped As IntPtr) As Boolean
        SyncLock Win32.BusLock
            lpNumberOfBytesRead = 0
            Dim h As Win32.tHandle = Win32.GetHidHandle(hFile, GENERIC_READ)
            If h Is Nothing Then Return False
            If nNumberOfBytesToRead < ReportLength Or lpOverlapped = IntPtr.Zero Then
                Win32.Fail(Win32.ERROR_INVALID_PARAMETER)
                Return False
            End If
            h.PendingPointer = lpBuffer
            h.PendingEvent = CType(Marshal.PtrToStructure(lpOverlapped, GetType(NativeOverlapped)), NativeOverlapped).EventHandle
            Win32.Fail(Win32.ERROR_IO_PENDING)
            Return False
        End SyncLock
    End Function

    Friend Shared Function WaitForSingleObject(ByVal hHandle As IntPtr, _
                                               ByVal dwMilliseconds As Integer) As Integer
        SyncLock Win32.BusLock
            For Each h As Win32.tHandle In Win32.HandleTable.Values
                If h.PendingPointer <> IntPtr.Zero And h.PendingEvent = hHandle AndAlso Win32.Bus.BytesReady > 0 Then Return 0
            Next
        End SyncLock
        Thread.Sleep(dwMilliseconds)
        Return WAIT_TIMEOUT
    End Function

    Friend Shared Function WriteFile(ByVal hFile As SafeFileHandle, _
                                     ByVal lpBuffer() As Byte, _
                                     ByVal nNumberOfBytesToWrite As Integer, _
                                     ByRef lpNumberOfBytesWritten As Integer, _
                                     ByVal lpOverlapped As IntPtr) As Boolean
        SyncLock Win32.BusLock
            lpNumberOfBytesWritten = 0
            If Win32.GetHidHandle(hFile, GENERIC_WRITE) Is Nothing Then Return False
            If lpBuffer Is Nothing OrElse nNumberOfBytesToWrite <> ReportLength OrElse lpBuffer.Length < ReportLength _
                    OrElse lpBuffer(0) <> ReportId OrElse lpBuffer(1) > ReportText Then
                Win32.Fail(Win32.ERROR_INVALID_PARAMETER)
                Return False
            End If
            Dim Text(lpBuffer(1) - 1) As Byte
            Array.Copy(lpBuffer, 2, Text, 0, Text.Length)
            Win32.Bus.Write(Text, Text.Length)
            lpNumberOfBytesWritten = nNumberOfBytesToWrite
            Return True
        End SyncLock
    End Function

End Class
