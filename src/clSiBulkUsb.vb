''' <summary>
''' Finds a USB bulk device through its device-interface GUID and a path that contains the given vid
''' and pid, then opens the device, a synchronous write pipe and an overlapped read pipe. Send
''' writes the text in chunks of 60 characters with pauses between them. Receive drives a state
''' machine over one overlapped read at a time into a pinned buffer. ReadStatus persists between
''' calls, so a read left pending by one call is picked up by the next. Open must succeed before
''' Send or Receive is used; Close cancels the read, closes the handles and unpins the memory.
''' </summary>
Public Class clSiBulkUsb
    Implements I1400ComPort

    Private Const GUID_INTERFACE_CYGNAL_BULK As String = "{37538C66-9584-42d3-9632-EBAD0A230D13}"
    Private Const WRITEPIPE As String = "PIPE01"
    Private Const READPIPE As String = "PIPE00"
    Private hUSBRead As IntPtr
    Private hUSBWrite As IntPtr
    Private hUSBDevice As IntPtr
    ''' <summary>
    ''' Set only at the end of a successful Open and cleared by Close; it makes a second Open fail.
    ''' </summary>
    Private IsOpen As Boolean = False
    Private AscEncoder As New System.Text.ASCIIEncoding

    ''' <summary>
    ''' Open resets this to initial, and Close sets it to closed.
    ''' </summary>
    Private ReadStatus As eReadStatus = eReadStatus.initial
    Private Enum eReadStatus            'states of finite state machine for Receive() function
        unknown = 0
        initial = 1                     'start here
        beginpending
        pending                         'if status = io pending
        failed                          'Win32 ReadFile call failed
        completed                       'Win32 ReadFile call done before timeout
        closed                          'port is closed
    End Enum


    Private Const BUFLEN As Integer = 63
    ''' <summary>
    ''' BUFLEN 63 gives 64 elements, indices 0 to 63; BeginRead requests only 62 bytes.
    ''' </summary>
    Private Buffer(BUFLEN) As Byte
    Private BytesSucceed As Integer
    ''' <summary>
    ''' One element in an array, so the pinned handle holds the OVERLAPPED the reads use in place.
    ''' </summary>
    Private OVERLAPPED(0) As Win32.tOVERLAPPED
    ''' <summary>
    ''' These handles are allocated in Open and freed in Close, or in a failed Open, so the read
    ''' target stays at a fixed address while a read is outstanding.
    ''' </summary>
    Private GCoverlapped As System.Runtime.InteropServices.GCHandle
    Private GCBuffer As System.Runtime.InteropServices.GCHandle
    Private GCBytesSucceed As System.Runtime.InteropServices.GCHandle

    Public Function Open(ByVal Vid As String, ByVal Pid As String, ByRef errs As String) As Boolean Implements I1400ComPort.Open
        Dim PnpList As New clPlugAndPlay
        ' FindPnpDevices resizes this array to NumFound + 1 elements.
        Dim PnpNames(16) As String
        Dim NumFound As Integer
        Dim bOk As Boolean = False
        Dim i As Integer
        Dim UsbName As String
        If IsOpen Then
            errs = "[OPN03] is already open"
            GoTo cleanup
        End If
        If Not PnpList.FindPnpDevices(GUID_INTERFACE_CYGNAL_BULK, NumFound, PnpNames, errs) Then
            GoTo cleanup
        End If
        Dim DevicesFound As Integer = 0

        Dim Index As Integer = -1
        For i = 0 To NumFound - 1
            System.Diagnostics.Debug.WriteLine(PnpNames(i))
            ' IndexOf > 0 requires each tag to appear after the first character. For example, Vid
            ' "10c4" needs "vid_10c4" somewhere in the path, and the pid must match too.
            If (PnpNames(i).IndexOf("vid_" & Vid) > 0) And (PnpNames(i).IndexOf("pid_" & Pid) > 0) Then
                DevicesFound = DevicesFound + 1
                If Index = -1 Then
                    Index = i
                End If
            End If
        Next

        ' Exactly one matching device is required. Zero matches and two or more both fail, and the
        ' count is reported.
        If DevicesFound <> 1 Then
            errs = "[OPN01] no, or more than one sensor present, " & DevicesFound.ToString
            GoTo cleanup
        End If

        UsbName = PnpNames(Index)

        ' The memory is pinned before any handle is opened, so every later failure reaches the
        ' cleanup branch with IsAllocated true.
        GCoverlapped = System.Runtime.InteropServices.GCHandle.Alloc(OVERLAPPED, System.Runtime.InteropServices.GCHandleType.Pinned)
        GCBuffer = System.Runtime.InteropServices.GCHandle.Alloc(Buffer, System.Runtime.InteropServices.GCHandleType.Pinned)
        GCBytesSucceed = System.Runtime.InteropServices.GCHandle.Alloc(BytesSucceed, System.Runtime.InteropServices.GCHandleType.Pinned)

        hUSBDevice = Win32.CreateFile _
                    (UsbName & vbNullChar, _
                      Win32.GENERIC_READ Or Win32.GENERIC_WRITE, _
                      Win32.FILE_SHARE_READ Or Win32.FILE_SHARE_WRITE, _
                      0, _
                      Win32.OPEN_EXISTING, 0, 0)

        If hUSBDevice.ToInt32 = -1 Then
            errs = "[OPN02] device handle is invalid"
            GoTo cleanup
        End If

        ' The write pipe path is the device path followed by "\PIPE01". It is opened without the
        ' overlapped flag, so WriteFile blocks until it finishes.
        hUSBWrite = Win32.CreateFile _
                    (UsbName & "\" & WRITEPIPE & vbNullChar, _
                      Win32.GENERIC_READ Or Win32.GENERIC_WRITE, _
                      Win32.FILE_SHARE_READ Or Win32.FILE_SHARE_WRITE, _
                      0, _
                      Win32.OPEN_EXISTING, 0, 0)

        If hUSBWrite.ToInt32 = -1 Then
            errs = "[OPN04] write handle is invalid"
            GoTo cleanup
        End If


        ' FILE_FLAG_OVERLAPPED lets ReadFile return before data arrives, so Receive can poll
        ' instead of blocking.
        hUSBRead = Win32.CreateFile _
                    (UsbName & "\" & READPIPE & vbNullChar, _
                      Win32.GENERIC_READ Or Win32.GENERIC_WRITE, _
                      Win32.FILE_SHARE_READ Or Win32.FILE_SHARE_WRITE, _
                      0, _
                      Win32.OPEN_EXISTING, _
                      Win32.FILE_FLAG_OVERLAPPED, 0)

        If hUSBRead.ToInt32 = -1 Then
            errs = "[OPN05] read handle is invalid"
            GoTo cleanup
        End If

        ReadStatus = eReadStatus.initial
        BytesSucceed = 0
        IsOpen = True
        bOk = True
cleanup:
        ' A failed open frees what it took, but never the handles of a port already open.
        If Not bOk And Not IsOpen And GCoverlapped.IsAllocated Then
            GCoverlapped.Free()
            GCBuffer.Free()
            GCBytesSucceed.Free()
            Win32.CloseHandle(hUSBWrite)
            Win32.CloseHandle(hUSBDevice)
            hUSBWrite = IntPtr.Zero : hUSBDevice = IntPtr.Zero
        End If
        Open = bOk
    End Function
    Public Function Close(ByRef errs As String) As Boolean Implements I1400ComPort.Close
        Dim bOk As Boolean = False
        errs = ""
        ' Only the write and device closes add to errs; the result of closing the read pipe is not
        ' checked.
        If Win32.CloseHandle(hUSBWrite) = 0 Then
            errs = errs & "[CLO03] CloseHandle fails: " & Str(Win32.GetLastError())
        End If
        ' The pending read is cancelled before its buffers are unpinned below.
        Win32.CancelIo(hUSBRead)
        Win32.CloseHandle(hUSBRead)

        If Win32.CloseHandle(hUSBDevice) = 0 Then
            errs = errs & "[CLO05] CloseHandle fails: " & Str(Win32.GetLastError())
        End If
        hUSBRead = IntPtr.Zero
        hUSBWrite = IntPtr.Zero
        hUSBDevice = IntPtr.Zero
        Win32.CloseHandle(OVERLAPPED(0).hEvent)
        ' The event handle is zeroed so that BeginRead, after a reopen, does not close it a second
        ' time.
        OVERLAPPED(0).hEvent = IntPtr.Zero
        ReadStatus = eReadStatus.closed
        GCoverlapped.Free()
        GCBuffer.Free()
        GCBytesSucceed.Free()
        IsOpen = False
        If errs = "" Then bOk = True
        Close = bOk
    End Function
    Public Function Send(ByVal str As String, ByRef errs As String) As Boolean Implements I1400ComPort.Send
        Dim bOk As Boolean = False
        Dim BuffToSend(Len(str)) As Byte
        Dim BytesWritten As Integer
        Dim chunkstr As String
        Dim iBytes As Integer
        Dim bBreak As Boolean
        Dim bError As Boolean
        errs = ""
        bBreak = False

        iBytes = 0
        ' A 130-character string is sent as 60, 60, then 10 characters, with a 25 ms pause after
        ' each of the first two. A string of exactly 60 characters goes out in one write with no
        ' pause.
        Do
            chunkstr = str.Substring(iBytes)
            If chunkstr.Length() > 60 Then
                chunkstr = chunkstr.Substring(0, 60)
                bBreak = True
                iBytes += 60
            Else
                bBreak = False
            End If

            ' The ASCII encoder gives one byte per character, so Len(chunkstr) matches the byte
            ' count.
            BuffToSend = AscEncoder.GetBytes(chunkstr)
            Dim iBytesToSend As Integer = Len(chunkstr)

            ' A write that reports fewer bytes than requested also counts as a failure.
            bError = Not (Win32.WriteFile(hUSBWrite, BuffToSend, iBytesToSend, BytesWritten, Nothing)) Or (BytesWritten < iBytesToSend)
            If bError = True Then
                errs = "[SND01] writefile fails"
                GoTo cleanup
            End If
            If bBreak = True Then
                WasteTime(25)
            End If
        Loop Until bBreak = False

        bOk = True
cleanup:
        Send = bOk
    End Function
    ''' <summary>
    ''' Waits on the wall clock, sleeping 1 ms per pass, until the elapsed time exceeds the
    ''' interval.
    ''' </summary>
    Private Sub WasteTime(ByVal MilliSeconds As Integer)
        Dim Interval As TimeSpan = TimeSpan.FromMilliseconds(MilliSeconds)
        Dim StartTime As Date = Now
        Dim Timeout As Boolean = False
        Do
            If Now.Subtract(StartTime) > Interval Then
                Timeout = True
            Else
                System.Threading.Thread.Sleep(1)
            End If
        Loop Until Timeout = True
    End Sub
    ''' <summary>
    ''' The loop keeps going through completed reads and returns once a read is pending (0), has
    ''' failed (the Win32 code) or is unknown (-1). Example: a read left pending finishes with 5
    ''' bytes; the next pass appends 5 characters and starts a new read, and that read then polls as
    ''' pending, so the call returns 0 with those 5 characters.
    ''' </summary>
    Public Function Receive(ByRef RecChars As String) As Integer Implements I1400ComPort.Receive
        Dim NextState As eReadStatus
        Dim Win32ErrCode As Integer
        Dim str As String = ""
        Dim bOk As Boolean = False
        Dim Result As Integer

        Do
            Select Case ReadStatus
                ' A failed or unknown read has already been reported once, so the next call simply
                ' starts a fresh read.
                Case eReadStatus.initial, eReadStatus.failed, eReadStatus.unknown : NextState = BeginRead(Win32ErrCode)
                    Win32.Sleep(10)
                Case eReadStatus.completed : str = str & New String(AscEncoder.GetChars(Buffer, 0, BytesSucceed))
                    NextState = BeginRead(Win32ErrCode)
                    Win32.Sleep(2)
                Case eReadStatus.beginpending : NextState = CheckRead(Win32ErrCode)
                Case eReadStatus.pending : NextState = CheckRead(Win32ErrCode)
            End Select
            Select Case NextState
                Case eReadStatus.pending : bOk = True : Result = 0
                Case eReadStatus.failed : bOk = True : Result = Win32ErrCode
                Case eReadStatus.unknown : bOk = True : Result = -1
                Case eReadStatus.completed
                ' Completed and beginpending stay in the loop, so data already received is
                ' collected within this call.
                Case eReadStatus.beginpending
            End Select
            ReadStatus = NextState
        Loop Until bOk = True
        RecChars = str
        Receive = Result
    End Function

    Private Function BeginRead(ByRef Win32ErrCode As Integer) As eReadStatus
        Dim LastError As Integer
        OVERLAPPED(0).pInternal = 0
        OVERLAPPED(0).pInternalHigh = 0
        OVERLAPPED(0).Offset = 0
        OVERLAPPED(0).OffsetHigh = 0
        ' The event is manual-reset and starts unsignaled. Because it is named, each call
        ' opens the same event object; the handle of the read before is closed first.
        If OVERLAPPED(0).hEvent <> IntPtr.Zero Then Win32.CloseHandle(OVERLAPPED(0).hEvent)
        OVERLAPPED(0).hEvent = Win32.CreateEvent _
            (IntPtr.Zero, 1, 0, "EVREAD")
        '
        ' reduce the number of bytes to include the trailing zero
        '
        If (Win32.ReadFile(hUSBRead, Buffer, 62, BytesSucceed, OVERLAPPED(0))) Then
            ' The read finished at once, and BytesSucceed already holds the byte count.
            Win32ErrCode = Win32.GetLastError()
            Return eReadStatus.completed
        Else
            '
            ' ReadFile returned False: the read is pending, or it failed and is cancelled
            ' so that no bytes are counted
            '
            Win32ErrCode = Win32.GetLastError()
            LastError = Win32ErrCode
            If (LastError = Win32.ERROR_IO_PENDING) Then
                Return eReadStatus.beginpending
            ElseIf (LastError = 0) Then
                ' ReadFile returned False but no error code was set, so Receive reports -1.
                Return eReadStatus.unknown
            Else
                ' The count is zeroed so that no stale bytes are appended on a later pass.
                BytesSucceed = 0
                Win32.CancelIo(hUSBRead)
                Return eReadStatus.failed
            End If
        End If
    End Function

    Private Function CheckRead(ByRef Win32ErrCode As Integer) As eReadStatus
        Dim LastError As Integer
        ' A bWait of 0 makes this a non-blocking poll. On success, BytesSucceed receives the
        ' number of bytes read.
        If (Win32.GetOverlappedResult(hUSBRead, OVERLAPPED(0), BytesSucceed, 0)) Then
            Win32ErrCode = Win32.GetLastError()
            Return eReadStatus.completed
        Else
            Win32ErrCode = Win32.GetLastError()
            LastError = Win32ErrCode
            ' The read is still in progress; Receive returns and polls it again on its next call.
            If (LastError = Win32.ERROR_IO_INCOMPLETE) Then
                Return eReadStatus.pending
            ElseIf (LastError = 0) Then
                Return eReadStatus.unknown
            Else
                BytesSucceed = 0
                Win32.CancelIo(hUSBRead)
                Return eReadStatus.failed
            End If
        End If
    End Function
End Class
