Imports System.Threading
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Text
Imports Microsoft.Win32.SafeHandles
Imports System

''' <summary>
''' This class inherits Control so it owns a window handle that receives WM_DEVICECHANGE
''' notifications for the opened device.
''' </summary>
Public Class UsbRemoteCmd
    Inherits Control
    Implements IxrarixRemoteInterface


    Private DevicePathName As String
    Private HidHandle As SafeFileHandle
    Private WriteHandle As SafeFileHandle
    Private ReadHandle As SafeFileHandle

    Private Const OutReportBufLen As Integer = 60
    Private Const InReportBufLen As Integer = 60


    Private DeviceAttributes As Hid.HIDD_ATTRIBUTES
    Private DeviceManager As DeviceManagement = New DeviceManagement()

    ''' <summary>
    ''' This is set by RegisterForDeviceNotifications and passed back in Close to stop the
    ''' notifications.
    ''' </summary>
    Private DeviceNotificationHandle As IntPtr

    ' This method receives WM_DEVICECHANGE messages.
    ' It also receives window messages that Windows sends to all top-level windows
    ' on the system.  

    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_DEVICECHANGE As Integer = &H219
        Const DBT_DEVICEARRIVAL As Integer = &H8000
        Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004

        If m.Msg = WM_DEVICECHANGE Then
            ' WM_DEVICECHANGE can have several meanings, depending on the WParam value...
            Select Case m.WParam.ToInt32
                Case DBT_DEVICEARRIVAL
                    ' A device has been attached to the system..
                    Debug.WriteLine("A device has been attached.")
                    If DeviceManager.DeviceNameMatch(m, DevicePathName) Then
                        Debug.WriteLine("My device attached.")
                    End If

                Case DBT_DEVICEREMOVECOMPLETE
                    ' A device has been removed from the system.
                    Debug.WriteLine("A device has been removed.")


                    If DeviceManager.DeviceNameMatch(m, DevicePathName) Then
                        Debug.WriteLine("My device removed.")


                        ' Handles and the notification registration are released before
                        ' DeviceRemoved is raised, so handlers already see the device closed and
                        ' Send returns WHDNV.
                        Dim errs As String = ""
                        Me.Close(errs)
                        RaiseEvent DeviceRemoved()
                        Exit Select
                    End If
            End Select
        End If

        ' Let the base form process the message.
        MyBase.WndProc(m)
    End Sub


    Public Sub Open(ByVal Param1 As String, ByVal Param2 As String, ByRef errs As String) Implements IxrarixRemoteInterface.Open
        Dim Vid, Pid As Integer

        Try
            ' AllowHexSpecifier takes bare hex digits without "0x" or "&H". For example, "1A2B"
            ' gives 6699.
            Vid = Integer.Parse(Param1, System.Globalization.NumberStyles.AllowHexSpecifier) ' convert hexstring to int
            Pid = Integer.Parse(Param2, System.Globalization.NumberStyles.AllowHexSpecifier) ' same
        Catch ex As Exception
            errs = "VPINV Parameter VID/PID invalid"
            Exit Sub
        End Try

        ' errs is written only on failure, so the caller must pass it empty to tell success from
        ' failure.
        FindTheHid(Vid, Pid, errs)

    End Sub

    Public Sub Close(ByRef errs As String) Implements IxrarixRemoteInterface.Close

        If WriteHandle IsNot Nothing AndAlso Not (WriteHandle.IsInvalid) Then
            ' The write handle is valid and open
            WriteHandle.Close()
        End If

        If ReadHandle IsNot Nothing AndAlso Not (ReadHandle.IsInvalid) Then
            ' The read handle is valid and open
            ReadHandle.Close()
        End If

        If HidHandle IsNot Nothing AndAlso Not (HidHandle.IsInvalid) Then
            DeviceManager.StopReceivingDeviceNotifications( _
                DeviceNotificationHandle)

            System.Diagnostics.Debug.WriteLine("Notifications stopped")

            HidHandle.Close()
        End If

    End Sub

    Public Sub RemoteCmd(ByVal Query As String, ByRef Answer As String, ByRef errs As String) Implements IxrarixRemoteInterface.RemoteCmd
        Dim status As RemoteCmdStatus
        Send(Query, errs)

        If Not errs = "" Then
        Else
            ' This overload waits up to 3000 ms per report and discards the status, so errs alone
            ' tells the outcome.
            UsbHidReadAnswer(Answer, errs, 3000, status)
        End If

    End Sub


    Public Sub RemoteCmd(ByVal Query As String, ByRef Answer As String, ByRef errs As String, ByVal Timeout As Integer, ByRef Status As RemoteCmdStatus) Implements IxrarixRemoteInterface.RemoteCmd
        Send(Query, errs)

        If Not errs = "" Then
            Status = RemoteCmdStatus.Failed
        Else
            UsbHidReadAnswer(Answer, errs, Timeout, Status)
        End If

    End Sub


    Public Event DeviceRemoved() Implements IxrarixRemoteInterface.DeviceRemoved
    Public Event ReceiveProgress() Implements IxrarixRemoteInterface.ReceiveProgress

    Private Sub FindTheHid(ByVal Vid As Integer, ByVal Pid As Integer, ByRef errs As String)
        Dim devicePathNames(127) As String
        Dim hidGuid As Guid
        Dim deviceFound As Boolean
        Dim myDeviceDetected As Boolean = False

        Hid.HidD_GetHidGuid(hidGuid)

        deviceFound = _
            DeviceManager.FindDeviceFromGuid(hidGuid, devicePathNames)

        If deviceFound Then
            Dim MemberIndex As Integer = 0

            ' The first device whose VID and PID both match is kept with HidHandle left open;
            ' every other handle is closed before moving on.
            Do
                ' Open a handle to the device.
                ' To enable retrieving information about a system mouse or keyboard,
                ' don't request Read or Write access for this handle.

                HidHandle = FileIO.CreateFile(devicePathNames(MemberIndex), _
                    0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, _
                    IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)


                If Not (HidHandle.IsInvalid) Then


                    DeviceAttributes.Size = Marshal.SizeOf(DeviceAttributes)

                    Dim Result As Boolean
                    Result = Hid.HidD_GetAttributes(HidHandle, DeviceAttributes)
                    If (Result) Then
                        If (DeviceAttributes.VendorID = Vid _
                            And DeviceAttributes.ProductID = Pid) Then

                            myDeviceDetected = True

                            ' Save the DevicePathName for WndProc.

                            DevicePathName = devicePathNames(MemberIndex)

                            System.Diagnostics.Debug.WriteLine("DevicePath: " & DevicePathName)

                        Else
                            'The device is not the one we're looking for,
                            ' so close the device's handle.
                            myDeviceDetected = False
                            HidHandle.Close()
                        End If
                    Else
                        ' There was a problem in retrieving the information.
                        System.Diagnostics.Debug.WriteLine("  Error in filling HIDD_ATTRIBUTES structure.")
                        myDeviceDetected = False
                        HidHandle.Close()
                    End If
                End If

                ' Keep looking until we either find the device or run out of device paths.

                MemberIndex = MemberIndex + 1

            Loop Until (myDeviceDetected Or MemberIndex = devicePathNames.Length)
        End If

        If (myDeviceDetected) Then


            Dim Result As Boolean

            ' The callback does not include notifications when the process is
            ' suspended with Ctrl+C or by the debugger.

            Result = DeviceManager.RegisterForDeviceNotifications(DevicePathName, _
                Me.Handle, _
                hidGuid, _
                DeviceNotificationHandle)
            System.Diagnostics.Debug.WriteLine("RegisterForDeviceNotifications = " & Result.ToString)


            ' If registration fails, no read or write handle is opened and errs reports it.
            If (Result) Then

                ' Get a handle to the device for the overlapped ReadFile() to the device.


                ReadHandle = FileIO.CreateFile( _
                DevicePathName, _
                FileIO.GENERIC_READ, _
                FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, _
                IntPtr.Zero, _
                FileIO.OPEN_EXISTING, _
                FileIO.FILE_FLAG_OVERLAPPED, _
                0)

                System.Diagnostics.Debug.WriteLine("Returned handle: " & ReadHandle.ToString)
                ' The handle was opened with FILE_FLAG_OVERLAPPED because UsbHidReadReport issues
                ' overlapped reads it can cancel on timeout.
                If (ReadHandle.IsInvalid) Then
                    errs = "RHINV Read handle is invalid"
                    Exit Sub
                End If

                ' Get a handle for writing output reports.
                WriteHandle = _
                   FileIO.CreateFile(DevicePathName, _
                   FileIO.GENERIC_WRITE, _
                   FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, _
                   IntPtr.Zero, _
                   FileIO.OPEN_EXISTING, _
                   0, _
                   0)

                ' Flush any waiting reports in the input buffer. (optional)

                Hid.HidD_FlushQueue(ReadHandle)

                ' On failure here the read handle and the notification registration stay open
                ' until Close.
                If (WriteHandle.IsInvalid) Then
                    errs = "WHINV Write handle is invalid"
                    Exit Sub
                End If

            Else
                errs = "DNREG Registering for device notifications failed"
            End If

            System.Diagnostics.Debug.WriteLine("Handles ok")
        Else
            errs = "NODEV Device not found"
        End If


    End Sub


    ' Procedures to Send and Receive the data via USB Interrupt Out/In 
    ' set of endpoints

    Private Sub Send(ByVal Cmd As String, ByRef errs As String) Implements IxrarixRemoteInterface.Send
        Dim s As String
        ' Indexes 0 to 60 give 61 bytes: the ID, the length, and up to 58 characters; index 60 is
        ' never written.
        Dim OutputReportBuffer(60) As Byte
        Dim bytesWritten As Integer = 0

        If (WriteHandle Is Nothing) OrElse ((WriteHandle.IsInvalid) Or (WriteHandle.IsClosed)) Then
            ' The write handle is no longer valid.
            errs = "WHDNV Hid write handle not valid"
            Exit Sub

        End If
        ' An empty command sends nothing and leaves errs untouched, so RemoteCmd still waits for
        ' an answer.
        If Cmd = "" Then Exit Sub

        Do
            ' Byte 0 holds report ID 2 and byte 1 the chunk length, which leaves 58 payload bytes.
            ' For example, a 130-character command goes out as 58, 58 and 14 characters in three
            ' reports.
            If Cmd.Length <= 58 Then
                s = Cmd
                Cmd = ""
            Else
                s = Cmd.Substring(0, 58)
                Cmd = Cmd.Substring(58)
            End If
            OutputReportBuffer(0) = &H2  ' First byte is report ID.
            ' Encoding.ASCII turns any non-ASCII character into '?', one byte per character, so
            ' b.Length equals s.Length.
            Dim b() As Byte = Encoding.ASCII.GetBytes(s)
            ' The buffer is reused, so the bytes after a short chunk still hold the previous
            ' chunk; only the length in byte 1 marks the valid text.
            Array.Copy(b, 0, OutputReportBuffer, 2, s.Length)
            OutputReportBuffer(1) = CType(s.Length, Byte)

            ' WriteFile writes an output report to a control endpoint
            ' via the HID class driver.
            Dim Result As Boolean

            ' All 61 bytes are written each time, so this size has to match the device's output
            ' report length, ID byte included.
            Result = FileIO.WriteFile(WriteHandle, _
                OutputReportBuffer, _
                OutputReportBuffer.Length, _
                bytesWritten, _
                IntPtr.Zero)

            If (Result) Then
                ' errs is cleared only by a successful write, so one failed chunk stops the loop
                ' with the rest of Cmd unsent.
                errs = ""
            Else
                ' An error occurred.  

                If Not (WriteHandle.IsInvalid) Then
                    ' After a failed write the handle is closed, so every later Send returns WHDNV
                    ' until Open runs again.
                    WriteHandle.Close()
                End If
                errs = "WORFL Write output report failed"
                Exit Do

            End If
        Loop Until Cmd.Length = 0

    End Sub

    Public Sub Receive(ByRef RecChars As String, ByRef Status As RemoteCmdStatus) Implements IxrarixRemoteInterface.Receive
        Dim InputReportBuffer(60) As Byte

        ' The HID class driver requests input reports from the device, which NAKs
        ' the requests until it has data (reports)
        ' On the device side it usually buffers a report to be returned in response

        Status = UsbHidReadReport(InputReportBuffer, 50)

        ' Receive polls a single report with a 50 ms wait and does not look for LF. RecChars is
        ' appended to, not replaced.
        If Status = RemoteCmdStatus.Completed Then
            ' add the answer chars onto the string
            RecChars = RecChars & Encoding.ASCII.GetString(InputReportBuffer, 2, InputReportBuffer(1))
        End If


    End Sub


    ''' <summary>
    ''' Each report gets its own TimeoutIntervalMs wait, so a long answer can take several timeouts
    ''' in total. The loop ends at the first LF, a failure or a timeout, and on the last two Answer
    ''' keeps any partial text.
    ''' </summary>
    Private Sub UsbHidReadAnswer(ByRef Answer As String, ByRef errs As String, ByVal TimeoutIntervalMs As Integer, ByRef Status As RemoteCmdStatus)
        Dim InputReportBuffer(60) As Byte
        Dim Stat As RemoteCmdStatus
        Answer = ""
        Do
            ' Retrieve the input reports until status is not Completed

            Stat = UsbHidReadReport(InputReportBuffer, TimeoutIntervalMs)

            If (Stat = RemoteCmdStatus.Completed) Then
                ' Byte 1 is the payload length and the text starts at byte 2. A length above 59
                ' would run past the 61-byte buffer and throw.
                Answer = Answer & Encoding.ASCII.GetString(InputReportBuffer, 2, InputReportBuffer(1))
                RaiseEvent ReceiveProgress()
            End If

        Loop Until Stat = RemoteCmdStatus.Failed Or Stat = RemoteCmdStatus.Timeout Or Answer.Contains(vbLf)

        Status = Stat

        If Stat = RemoteCmdStatus.Failed Then
            errs = "RFAIL read failed"
        End If

        If Stat = RemoteCmdStatus.Timeout Then
            errs = "TMOUT read timeout"
        End If

        If Answer.Contains(vbLf) Then
            ' Text after the first LF is dropped and a CR before it stays. For example, the
            ' reports "OK 1" and then "2", CR, LF, "X" leave Answer as "OK 12" plus the CR.
            Answer = Answer.Substring(0, Answer.IndexOf(vbLf))
        End If



    End Sub

    Private Function UsbHidReadReport(ByRef InputReportBuffer() As Byte, ByVal TimeoutIntervalMs As Integer) As RemoteCmdStatus

        ' ***
        ' API function: CreateEvent

        ' Purpose: Creates an event object that the ReadFile function uses
        '          with overlapped I/O.

        ' Accepts:
        '   A security attributes structure or IntPtr.Zero (null)
        '   Manual reset; true for a manual reset event object.
        '     false for an auto-reset event object.
        '   Initial state; true if signaled.
        '   Event object name (optional)

        ' Returns:
        '   Valid handle if successful.
        ' ***

        ' ***
        ' API function: WaitForSingleObject

        ' Purpose: Returns when one of the following occurs:
        '          The specified object is in the signaled state.
        '          The time-out interval elapses.

        ' Accepts:
        '   A handle to the event object.
        '   A time-out interval in milliseconds.

        ' returns: One of four values indicating the event that caused the
        '          function to return.
        ' ***

        ' ***
        ' API function: ReadFile

        ' Purpose: Returns input reports via a control endpoint or an 
        ' interrupt IN endpoint, depending on how the device declares
        ' its endpoints.  The HID class driver provides the USB request
        ' and submits it to the USB driver.

        ' Accepts:
        '   A device handle returned by CreateFile
        '     (for overlapped I/O, CreateFile must be called with
        '      FILE_FLAG_OVERLAPPED),
        '   A pointer to a buffer for input data,
        '   The number of bytes to read,
        '   A pointer to a variable to hold the number of bytes read, and
        '   An overlapped structure which is used only for overlapped I/O.

        ' Returns:
        '   True on success, False on failure.

        ' If overlapped, the ReadFile function returns immediately, even if 
        ' the read operation is not yet completed.  Should read return false, 
        ' use WaitForSingleObject or a similar API.  The event argument 
        ' will be set to "signaled"
        ' when the read is complete and data is available.

        ' ***

        Dim overlapped As NativeOverlapped = Nothing
        Dim eventObject As IntPtr = FileIO.CreateEvent( _
            IntPtr.Zero, _
            False, _
            False, _
            String.Empty)

        ' Set the members of the overlapped structure.

        overlapped.OffsetLow = 0
        overlapped.OffsetHigh = 0
        overlapped.EventHandle = eventObject

        ' The buffer and the overlapped structure live in unmanaged memory so the garbage
        ' collector cannot move them while the driver fills them after ReadFile returns.
        Dim InputBuffer As IntPtr = Marshal.AllocHGlobal(InputReportBuffer.Length)
        Dim UnmanagedOverlapped As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(overlapped))

        ' Copy the overlapped structure to unmanaged memory.

        Marshal.StructureToPtr(overlapped, UnmanagedOverlapped, False)

        Dim BytesRead As Integer

        ' Initiate the ReadFile request.

        Dim Result As Boolean = FileIO.ReadFile( _
                    ReadHandle, _
                    InputBuffer, _
                    InputReportBuffer.Length, _
                    BytesRead, _
                    UnmanagedOverlapped)

        Dim CmdStatus As RemoteCmdStatus

        If Not (Result) Then
            ' ReadFile usually returns false because it's working asynchronously.  
            Dim WaitResult As Integer = FileIO.WaitForSingleObject( _
                    eventObject, _
                    TimeoutIntervalMs)

            Select Case WaitResult
                ' 0 is WAIT_OBJECT_0, meaning the read finished, and GetOverlappedResult supplies
                ' BytesRead without waiting again.
                Case 0
                    ' The event is signaled, so complete the overlapped 
                    ' read and acquire the BytesRead:
                    Result = FileIO.GetOverlappedResult(ReadHandle, _
                        UnmanagedOverlapped, _
                        BytesRead, _
                        False)
                    If Not (Result) Then CmdStatus = RemoteCmdStatus.Failed

                Case FileIO.WAIT_TIMEOUT
                    ' The delay elapsed without any data being input.
                    ' The cancelled read is waited for, as the driver writes into the buffers
                    ' until it ends.
                    FileIO.CancelIo(ReadHandle)
                    FileIO.GetOverlappedResult(ReadHandle, UnmanagedOverlapped, BytesRead, True)
                    Result = False
                    CmdStatus = RemoteCmdStatus.Timeout

                Case Else
                    FileIO.CancelIo(ReadHandle)
                    FileIO.GetOverlappedResult(ReadHandle, UnmanagedOverlapped, BytesRead, True)
                    System.Diagnostics.Debug.WriteLine("Readfile undefined error")
                    Result = False
                    CmdStatus = RemoteCmdStatus.Failed
            End Select

        End If
        If (Result) Then
            ' Read successful.
            ' Copy the unmanaged InputBuffer to the managed InputReportBuffer.
            Marshal.Copy(InputBuffer, InputReportBuffer, 0, BytesRead)
            CmdStatus = RemoteCmdStatus.Completed
        End If

        ' Free allocated memory and close the event.
        FileIO.CloseHandle(eventObject)
        If Not (UnmanagedOverlapped = IntPtr.Zero) Then
            Marshal.FreeHGlobal(UnmanagedOverlapped)
        End If
        If Not (InputBuffer = IntPtr.Zero) Then
            Marshal.FreeHGlobal(InputBuffer)
        End If

        Return CmdStatus

    End Function


End Class
