Imports Microsoft.Win32.SafeHandles

' The kernel32 declarations of FileIO. On a build outside Windows stubs/FileIOApi.vb is compiled
' instead of this file.

Partial Friend NotInheritable Class FileIO

    ''' <summary>
    ''' Cancels the I/O that the calling thread has pending on hFile.
    ''' </summary>
    Declare Function CancelIo Lib "kernel32.dll" _
        (ByVal hFile As SafeFileHandle) As Boolean

    ''' <summary>
    ''' Takes a raw IntPtr, as CreateEvent returns. A SafeFileHandle from CreateFile is closed
    ''' through the handle object instead.
    ''' </summary>
    Declare Function CloseHandle Lib "kernel32.dll" _
        (ByVal hObject As IntPtr) As Boolean

    ''' <summary>
    ''' Returns zero on failure. A Nothing lpName gives an unnamed event.
    ''' </summary>
    Declare Auto Function CreateEvent Lib "kernel32.dll" _
        (ByVal SecurityAttributes As IntPtr, _
         ByVal bManualReset As Boolean, _
         ByVal bInitialState As Boolean, _
         ByVal lpName As String) As IntPtr

    ''' <summary>
    ''' On failure the returned SafeFileHandle has IsInvalid set. FILE_FLAG_OVERLAPPED is needed
    ''' here for ReadFile to run overlapped.
    ''' </summary>
    Declare Auto Function CreateFile Lib "kernel32.dll" _
        (ByVal lpFileName As String, _
         ByVal dwDesiredAccess As Integer, _
         ByVal dwShareMode As Integer, _
         ByVal lpSecurityAttributes As IntPtr, _
         ByVal dwCreationDisposition As Integer, _
         ByVal dwFlagsAndAttributes As Integer, _
         ByVal hTemplateFile As Integer) As SafeFileHandle

    ''' <summary>
    ''' lpOverlapped points to an OVERLAPPED in unmanaged memory, as the one ReadFile was given.
    ''' </summary>
    Declare Function GetOverlappedResult Lib "kernel32.dll" _
        (ByVal hFile As SafeFileHandle, _
         ByVal lpOverlapped As IntPtr, _
         ByRef lpNumberOfBytesTransferred As Integer, _
         ByVal bWait As Boolean) As Boolean

    ''' <summary>
    ''' lpBuffer is unmanaged memory because an overlapped read keeps writing into it after the call
    ''' returns. It must stay allocated until GetOverlappedResult reports completion.
    ''' </summary>
    Declare Function ReadFile Lib "kernel32.dll" _
        (ByVal hFile As SafeFileHandle, _
         ByVal lpBuffer As IntPtr, _
         ByVal nNumberOfBytesToRead As Integer, _
         ByRef lpNumberOfBytesRead As Integer, _
         ByVal lpOverlapped As IntPtr) As Boolean

    ''' <summary>
    ''' Returns WAIT_TIMEOUT when dwMilliseconds pass before the handle is signalled, and 0 when it
    ''' is signalled.
    ''' </summary>
    Declare Function WaitForSingleObject Lib "kernel32.dll" _
        (ByVal hHandle As IntPtr, _
         ByVal dwMilliseconds As Integer) As Integer

    ''' <summary>
    ''' The managed byte array is marshalled only for the length of the call.
    ''' </summary>
    Declare Function WriteFile Lib "kernel32.dll" _
        (ByVal hFile As SafeFileHandle, _
         ByVal lpBuffer() As Byte, _
         ByVal nNumberOfBytesToWrite As Integer, _
         ByRef lpNumberOfBytesWritten As Integer, _
         ByVal lpOverlapped As IntPtr) As Boolean

End Class
