' Stand-in for the Windows API (kernel32, setupapi) on Linux: the functions of src/Win32.vb with their signatures, acting on the simulated bus of SensorBus.vb.

Imports System.Runtime.InteropServices

' What it does:
' - CreateFile opens "COMn" and the one USB bulk device the SetupDi functions list (the device
'   itself, "\PIPE00" for reading, "\PIPE01" for writing) on the simulated bus, while the bus
'   file named by TV_SENSORBUS exists. So does the one HID device (HID_DEVICE_PATH), whose
'   reports stubs/FileIOApi.vb and stubs/Hid.vb handle. Anything else fails as a missing port
'   does. A COM port opens once at a time (share mode 0).
' - All handles open at the same time share one bus; the first open loads it from the file.
' - Sleep and the performance counter are real.

Partial Friend NotInheritable Class Win32

    ' =======================
    '  Constants
    ' =======================

    Private Const SerialChunk As Integer = 256

    Private Const ERROR_FILE_NOT_FOUND As Integer = 2
    Private Const ERROR_ACCESS_DENIED As Integer = 5
    Private Const ERROR_INVALID_HANDLE As Integer = 6
    Friend Const ERROR_INVALID_PARAMETER As Integer = 87
    Private Const ERROR_INSUFFICIENT_BUFFER As Integer = 122
    Private Const ERROR_INVALID_USER_BUFFER As Integer = 1784

    ' =======================
    '  Stand-in state
    ' =======================

    ''' <summary>
    ''' The device interface listed for the bulk GUID, as the real driver names it.
    ''' </summary>
    Friend Const USB_DEVICE_PATH As String = "\\?\usb#vid_1538&pid_0001#sensorbus#{37538c66-9584-42d3-9632-ebad0a230d13}"
    Private Shared ReadOnly BulkGuid As New Guid("{37538C66-9584-42d3-9632-EBAD0A230D13}")
    ''' <summary>
    ''' The device interface listed for the HID class GUID, the bus interface's HID receiver.
    ''' </summary>
    Friend Const HID_DEVICE_PATH As String = "\\?\hid#vid_1538&pid_0016#sensorbus#{4d1e55b2-f16f-11cf-88cb-001111000030}"
    Friend Shared ReadOnly HidGuid As New Guid("{4D1E55B2-F16F-11CF-88CB-001111000030}")

    Friend Enum eHandleKind
        Port
        UsbDevice
        UsbRead
        UsbWrite
        Hid
        Events
        DevInfo
        Notification
    End Enum

    Friend Class tHandle
        Friend Kind As eHandleKind
        Friend Name As String
        Friend Access As Integer
        Friend IsOverlapped As Boolean
        Friend Dcb As tDCB
        Friend Timeouts As tCOMMTIMEOUTS
        ' An overlapped read left pending: the buffer it fills and the bytes asked for.
        Friend PendingBuffer() As Byte
        Friend PendingCount As Integer
        ' An overlapped HID read left pending: its unmanaged buffer and the event of its OVERLAPPED.
        Friend PendingPointer As IntPtr
        Friend PendingEvent As IntPtr
        ' The SafeFileHandle that FileIO handed out for this handle; once it is closed, so is this.
        Friend Wrapper As SafeHandle
        ' SetupDi: the class GUID asked for.
        Friend ClassGuid As Guid
    End Class

    Friend Shared ReadOnly BusLock As New Object
    Friend Shared HandleTable As New Dictionary(Of Integer, tHandle)
    Private Shared NextHandle As Integer = &H100
    Friend Shared Bus As SensorBus
    Private Shared BusUsers As Integer = 0
    Private Shared LastError As Integer = 0

    Friend Shared Function NewHandle(ByVal h As tHandle) As Integer
        NextHandle += 4
        HandleTable(NextHandle) = h
        Return NextHandle
    End Function

    Friend Shared Function Fail(ByVal ErrorCode As Integer) As Integer
        LastError = ErrorCode
        Return 0
    End Function

    ''' <summary>
    ''' The handle's entry, or Nothing (last error ERROR_INVALID_HANDLE).
    ''' </summary>
    Friend Shared Function GetHandle(ByVal hFile As IntPtr) As tHandle
        Dim h As tHandle = Nothing
        If Not HandleTable.TryGetValue(hFile.ToInt32, h) Then
            LastError = ERROR_INVALID_HANDLE
            Return Nothing
        End If
        Return h
    End Function

    ''' <summary>
    ''' The entry of the HID device handle hFile opened with at least the access Access, or
    ''' Nothing (last error set).
    ''' </summary>
    Friend Shared Function GetHidHandle(ByVal hFile As SafeHandle, ByVal Access As Integer) As tHandle
        Dim h As tHandle = GetHandle(hFile.DangerousGetHandle)
        If h IsNot Nothing AndAlso (h.Kind <> eHandleKind.Hid Or (h.Access And Access) <> Access) Then
            LastError = ERROR_ACCESS_DENIED
            Return Nothing
        End If
        Return h
    End Function

    ''' <summary>
    ''' The path of the one device interface listed for ClassGuid, or Nothing.
    ''' </summary>
    Friend Shared Function InterfacePath(ByVal ClassGuid As Guid) As String
        If ClassGuid = BulkGuid Then Return USB_DEVICE_PATH
        If ClassGuid = HidGuid Then Return HID_DEVICE_PATH
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the bytes ready on the bus into buffer, at most count. Returns how many.
    ''' </summary>
    Private Shared Function TakeBytes(ByVal buffer() As Byte, ByVal count As Integer) As Integer
        If buffer Is Nothing Then Return 0
        If count > buffer.Length Then count = buffer.Length
        Return Bus.Read(buffer, count)
    End Function

    ' =======================
    '  kernel32
    ' =======================

    Friend Shared Function CreateFile(ByVal lpFileName As String, _
                                      ByVal dwDesiredAccess As Integer, _
                                      ByVal dwShareMode As UInt32, _
                                      ByVal lpSecurityAttributes As IntPtr, _
                                      ByVal dwCreationDisposition As UInt32, _
                                      ByVal dwFlagsAndAttributes As UInt32, _
                                      ByVal hTemplateFile As IntPtr) As IntPtr
        SyncLock BusLock
            ' A handle that FileIO wrapped is closed through its SafeFileHandle alone; it goes here.
            For Each k As Integer In New List(Of Integer)(HandleTable.Keys)
                If HandleTable(k).Wrapper IsNot Nothing AndAlso HandleTable(k).Wrapper.IsClosed Then CloseHandle(New IntPtr(k))
            Next
            Dim name As String = ("" & lpFileName).TrimEnd(vbNullChar(0))
            Dim h As New tHandle
            h.Name = name.ToUpperInvariant
            h.IsOverlapped = (CInt(dwFlagsAndAttributes) And FILE_FLAG_OVERLAPPED) <> 0

            If h.Name Like "COM#" Or h.Name Like "COM##" Then
                h.Kind = eHandleKind.Port
                For Each other As tHandle In HandleTable.Values
                    If other.Kind = eHandleKind.Port And other.Name = h.Name Then
                        LastError = ERROR_ACCESS_DENIED
                        Return New IntPtr(-1)
                    End If
                Next
            ElseIf h.Name = USB_DEVICE_PATH.ToUpperInvariant Then
                h.Kind = eHandleKind.UsbDevice
            ElseIf h.Name = USB_DEVICE_PATH.ToUpperInvariant & "\PIPE00" Then
                h.Kind = eHandleKind.UsbRead
            ElseIf h.Name = USB_DEVICE_PATH.ToUpperInvariant & "\PIPE01" Then
                h.Kind = eHandleKind.UsbWrite
            ElseIf h.Name = HID_DEVICE_PATH.ToUpperInvariant Then
                h.Kind = eHandleKind.Hid
                h.Access = dwDesiredAccess
            Else
                LastError = ERROR_FILE_NOT_FOUND
                Return New IntPtr(-1)
            End If

            If BusUsers = 0 Then
                Bus = SensorBus.Load(h.Name)
                If Bus Is Nothing Then
                    LastError = ERROR_FILE_NOT_FOUND
                    Return New IntPtr(-1)
                End If
            End If
            BusUsers += 1
            h.Dcb.DCBlength = Marshal.SizeOf(GetType(tDCB))
            h.Dcb.BaudRate = 9600
            h.Dcb.ByteSize = 8
            LastError = 0
            Return New IntPtr(NewHandle(h))
        End SyncLock
    End Function

    Friend Shared Function CloseHandle(ByVal hObject As IntPtr) As Integer
        SyncLock BusLock
            Dim h As tHandle = GetHandle(hObject)
            If h Is Nothing Then Return 0
            HandleTable.Remove(hObject.ToInt32)
            If h.Kind <> eHandleKind.Events And h.Kind <> eHandleKind.DevInfo And h.Kind <> eHandleKind.Notification Then
                BusUsers -= 1
                If BusUsers = 0 Then Bus = Nothing
            End If
            Return 1
        End SyncLock
    End Function

    Friend Shared Function CancelIo(ByVal hFile As IntPtr) As Integer
        SyncLock BusLock
            Dim h As tHandle = GetHandle(hFile)
            If h Is Nothing Then Return 0
            h.PendingBuffer = Nothing
            h.PendingCount = 0
            h.PendingPointer = IntPtr.Zero
            Return 1
        End SyncLock
    End Function

    ''' <summary>
    ''' Events are only handed out: a name already given returns the same handle.
    ''' </summary>
    Friend Shared Function CreateEvent(ByVal lpEventAttributes As IntPtr, _
                                       ByVal bManualReset As UInt32, _
                                       ByVal bInitialState As UInt32, _
                                       ByVal lpName As String) As IntPtr
        SyncLock BusLock
            If lpName <> "" Then
                For Each kv As KeyValuePair(Of Integer, tHandle) In HandleTable
                    If kv.Value.Kind = eHandleKind.Events And kv.Value.Name = lpName Then Return New IntPtr(kv.Key)
                Next
            End If
            Dim h As New tHandle
            h.Kind = eHandleKind.Events
            h.Name = lpName
            Return New IntPtr(NewHandle(h))
        End SyncLock
    End Function

    ''' <summary>
    ''' Copies the bytes ready, at most nNumberOfBytesToRead; a read never waits. On an
    ''' overlapped handle with nothing ready the read is left pending (ERROR_IO_PENDING) and
    ''' GetOverlappedResult completes it into the same buffer.
    ''' </summary>
    Friend Shared Function ReadFile(ByVal hFile As IntPtr, _
                                    ByVal lpBuffer() As Byte, _
                                    ByVal nNumberOfBytesToRead As Integer, _
                                    ByRef lpNumberOfBytesRead As Integer, _
                                    ByRef lpOverlapped As tOVERLAPPED) As Boolean
        SyncLock BusLock
            lpNumberOfBytesRead = 0
            Dim h As tHandle = GetHandle(hFile)
            If h Is Nothing Then Return False
            If h.Kind <> eHandleKind.Port And h.Kind <> eHandleKind.UsbRead Then
                LastError = ERROR_ACCESS_DENIED
                Return False
            End If
            If h.IsOverlapped And nNumberOfBytesToRead > 0 And Bus.BytesReady = 0 Then
                h.PendingBuffer = lpBuffer
                h.PendingCount = nNumberOfBytesToRead
                LastError = ERROR_IO_PENDING
                Return False
            End If
            lpNumberOfBytesRead = TakeBytes(lpBuffer, nNumberOfBytesToRead)
            LastError = 0
            Return True
        End SyncLock
    End Function

    Friend Shared Function WriteFile(ByVal hFile As IntPtr, _
                                     ByVal lpBuffer() As Byte, _
                                     ByVal nNumberOfBytesToWrite As Integer, _
                                     ByRef lpNumberOfBytesWritten As Integer, _
                                     ByVal lpOverlapped As IntPtr) As Boolean
        SyncLock BusLock
            lpNumberOfBytesWritten = 0
            Dim h As tHandle = GetHandle(hFile)
            If h Is Nothing Then Return False
            If h.Kind <> eHandleKind.Port And h.Kind <> eHandleKind.UsbWrite Then
                LastError = ERROR_ACCESS_DENIED
                Return False
            End If
            If lpBuffer Is Nothing OrElse nNumberOfBytesToWrite > lpBuffer.Length Then
                LastError = ERROR_INVALID_PARAMETER
                Return False
            End If
            Bus.Write(lpBuffer, nNumberOfBytesToWrite)
            lpNumberOfBytesWritten = nNumberOfBytesToWrite
            LastError = 0
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Completes a pending read once bytes are ready; until then False with
    ''' ERROR_IO_INCOMPLETE. bWait is not honoured: it never blocks.
    ''' </summary>
    Friend Shared Function GetOverlappedResult(ByVal hFile As IntPtr, _
                                               ByRef lpOverlapped As tOVERLAPPED, _
                                               ByRef lpNumberOfBytesTransferred As Integer, _
                                               ByVal bWait As Integer) As Boolean
        SyncLock BusLock
            Dim h As tHandle = GetHandle(hFile)
            If h Is Nothing Then Return False
            If h.PendingBuffer Is Nothing Then
                LastError = ERROR_INVALID_PARAMETER
                Return False
            End If
            If Bus.BytesReady = 0 Then
                LastError = ERROR_IO_INCOMPLETE
                Return False
            End If
            lpNumberOfBytesTransferred = TakeBytes(h.PendingBuffer, h.PendingCount)
            h.PendingBuffer = Nothing
            h.PendingCount = 0
            LastError = 0
            Return True
        End SyncLock
    End Function

    Friend Shared Function FlushFileBuffers(ByVal hFile As IntPtr) As Integer
        SyncLock BusLock
            If GetHandle(hFile) Is Nothing Then Return 0
            Return 1
        End SyncLock
    End Function

    Friend Shared Function GetCommState(ByVal hFile As IntPtr, ByRef lpDCB As tDCB) As Integer
        SyncLock BusLock
            Dim h As tHandle = GetHandle(hFile)
            If h Is Nothing Then Return 0
            lpDCB = h.Dcb
            Return 1
        End SyncLock
    End Function

    Friend Shared Function SetCommState(ByVal hFile As IntPtr, ByRef lpDCB As tDCB) As Integer
        SyncLock BusLock
            Dim h As tHandle = GetHandle(hFile)
            If h Is Nothing Then Return 0
            h.Dcb = lpDCB
            Return 1
        End SyncLock
    End Function

    Friend Shared Function SetCommTimeouts(ByVal hFile As IntPtr, ByRef lpCommTimeouts As tCOMMTIMEOUTS) As Integer
        SyncLock BusLock
            Dim h As tHandle = GetHandle(hFile)
            If h Is Nothing Then Return 0
            h.Timeouts = lpCommTimeouts
            Return 1
        End SyncLock
    End Function

    ''' <summary>
    ''' No line errors here; lpStat.cbInQue is the count of bytes ready. Like a serial line, where
    ''' a long answer arrives over time, one call reports at most SerialChunk of them.
    ''' </summary>
    Friend Shared Function ClearCommError(ByVal hFile As IntPtr, ByRef lpErrors As Integer, ByRef lpStat As tCOMSTATUS) As Integer
        SyncLock BusLock
            Dim h As tHandle = GetHandle(hFile)
            If h Is Nothing Then Return 0
            lpErrors = 0
            lpStat = New tCOMSTATUS
            lpStat.cbInQue = Math.Min(Bus.BytesReady, SerialChunk)
            Return 1
        End SyncLock
    End Function

    Friend Shared Function QueryPerformanceCounter(ByRef lpPerformanceCount As Long) As Integer
        lpPerformanceCount = Stopwatch.GetTimestamp()
        Return 1
    End Function

    Friend Shared Function QueryPerformanceFrequency(ByRef lpFrequency As Long) As Integer
        lpFrequency = Stopwatch.Frequency
        Return 1
    End Function

    Friend Shared Sub Sleep(ByVal dwMilliseconds As Integer)
        System.Threading.Thread.Sleep(dwMilliseconds)
    End Sub

    Friend Shared Function GetLastError() As Integer
        Return LastError
    End Function

    ' =======================
    '  setupapi
    ' =======================

    Friend Shared Function SetupDiGetClassDevs(ByVal ClassGuid() As Byte, _
                                               ByVal Enumerator As Integer, _
                                               ByVal hwndParent As Integer, _
                                               ByVal Flags As Integer) As Integer
        SyncLock BusLock
            If ClassGuid Is Nothing OrElse ClassGuid.Length < 16 Then
                LastError = ERROR_INVALID_PARAMETER
                Return -1
            End If
            Dim h As New tHandle
            h.Kind = eHandleKind.DevInfo
            h.ClassGuid = New Guid(ClassGuid)
            LastError = 0
            Return NewHandle(h)
        End SyncLock
    End Function

    ''' <summary>
    ''' Member 0 of the bulk or the HID GUID is its one device; everything else is ERROR_NO_MORE_ITEMS.
    ''' DeviceInterfaceData gets the 28-byte record: size, class GUID, flags (active), reserved.
    ''' </summary>
    Friend Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As Integer, _
                                                       ByVal DeviceInfoData As Integer, _
                                                       ByVal InterfaceClassGuid() As Byte, _
                                                       ByVal MemberIndex As Integer, _
                                                       ByVal DeviceInterfaceData() As Byte) As Integer
        SyncLock BusLock
            Dim h As tHandle = GetHandle(New IntPtr(DeviceInfoSet))
            If h Is Nothing Then Return 0
            If DeviceInterfaceData Is Nothing OrElse DeviceInterfaceData.Length < 28 _
                    OrElse BitConverter.ToInt32(DeviceInterfaceData, 0) <> 28 Then
                Return Fail(ERROR_INVALID_USER_BUFFER)
            End If
            If MemberIndex <> 0 Or InterfacePath(h.ClassGuid) Is Nothing Then Return Fail(ERROR_NO_MORE_ITEMS)
            Array.Copy(h.ClassGuid.ToByteArray, 0, DeviceInterfaceData, 4, 16)
            Array.Copy(BitConverter.GetBytes(1), 0, DeviceInterfaceData, 20, 4)
            Array.Copy(BitConverter.GetBytes(0), 0, DeviceInterfaceData, 24, 4)
            LastError = 0
            Return 1
        End SyncLock
    End Function

    ''' <summary>
    ''' SP_DEVICE_INTERFACE_DETAIL_DATA_W: size field (6), then the path in two-byte characters
    ''' and a two-byte terminator. Without a large enough buffer only RequiredSize is set.
    ''' </summary>
    Friend Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As Integer, _
                                                           ByVal DeviceInterfaceData() As Byte, _
                                                           ByVal DeviceInterfaceDetailData() As Byte, _
                                                           ByVal DeviceInterfaceDetailDataSize As Integer, _
                                                           ByRef RequiredSize As Integer, _
                                                           ByVal DeviceInfoData As IntPtr) As Integer
        SyncLock BusLock
            Dim h As tHandle = GetHandle(New IntPtr(DeviceInfoSet))
            If h Is Nothing Then Return 0
            Dim path() As Byte = System.Text.Encoding.Unicode.GetBytes(InterfacePath(h.ClassGuid) & vbNullChar)
            RequiredSize = 4 + path.Length
            If DeviceInterfaceDetailData Is Nothing OrElse DeviceInterfaceDetailDataSize < RequiredSize _
                    OrElse DeviceInterfaceDetailData.Length < RequiredSize Then
                Return Fail(ERROR_INSUFFICIENT_BUFFER)
            End If
            If BitConverter.ToInt32(DeviceInterfaceDetailData, 0) <> 6 Then Return Fail(ERROR_INVALID_USER_BUFFER)
            Array.Copy(path, 0, DeviceInterfaceDetailData, 4, path.Length)
            LastError = 0
            Return 1
        End SyncLock
    End Function

    Friend Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As Integer) As Integer
        SyncLock BusLock
            Dim h As tHandle = GetHandle(New IntPtr(DeviceInfoSet))
            If h Is Nothing OrElse h.Kind <> eHandleKind.DevInfo Then Return 0
            HandleTable.Remove(DeviceInfoSet)
            Return 1
        End SyncLock
    End Function

End Class
