''' <summary>
''' Serial-port implementation of I1400ComPort. Every call works on the handle hSio taken in
''' Open.
''' </summary>
Friend Class clRS232
    Implements I1400ComPort

    Private hSio As IntPtr = IntPtr.Zero
    Private DCB As Win32.tDCB
    '
    ' Open
    '
    ' Opens a SIO port and initializes it.
    '
    Public Function Open(ByVal port As String, ByVal dummy As String, ByRef err As String) As Boolean Implements I1400ComPort.Open
        Dim res As Boolean

        res = False

        err = ""

        ' Share mode 0 opens the port exclusively. A second open of the same port fails until
        ' this handle is closed.
        hSio = Win32.CreateFile(port & vbNullChar, _
                Win32.GENERIC_READ Or Win32.GENERIC_WRITE, _
                0, _
                0, _
                Win32.OPEN_EXISTING, _
                0, _
                0)
        If hSio.ToInt32 = -1 Then
            err = "[601] opening port " & port & " failed"
            GoTo cleanup
        End If

        '
        ' Setup the SIO port.
        '
        ' The GetCommState/SetCommState sequence initializes the
        '   structure with the current settings.
        '
        Win32.GetCommState(hSio, DCB)
        ' The line runs at 4800 baud with 8 data bits, no parity and two stop bits.
        DCB.BaudRate = 4800
        DCB.ByteSize = 8
        DCB.EofChar = &HFF
        DCB.ErrorChar = &HFF
        DCB.EvtChar = &HFF
        DCB.Parity = Win32.tDCB.cPARITY.NOPARITY
        DCB.StopBits = Win32.tDCB.cSTOPBITS.TWOSTOPBITS
        ' Assigning flags replaces the whole flag word. Every flag other than binary mode is
        ' cleared, including flow control.
        DCB.flags = Win32.tDCB.cFLAGS.fBinary

        If Win32.SetCommState(hSio, DCB) = 0 Then
            err = "[602] change settings for " & port & " failed: " & Str(Win32.GetLastError())
            GoTo cleanup
        End If
        '
        ' Timeouts.
        '
        Dim SioComTimeout As Win32.tCOMMTIMEOUTS
        '
        ' Setting all zero turns off timeouts.
        '
        SioComTimeout.ReadIntervalTimeout = 0
        SioComTimeout.ReadTotalTimeoutMultiplier = 0
        SioComTimeout.ReadTotalTimeoutConstant = 0
        SioComTimeout.WriteTotalTimeoutMultiplier = 0
        SioComTimeout.WriteTotalTimeoutConstant = 0
        ' With no timeouts, ReadFile waits until the full requested count has arrived. That is
        ' why every read here asks only for the bytes already queued.
        If Win32.SetCommTimeouts(hSio, SioComTimeout) = 0 Then
            err = "[605] setcommtimeouts fails: " & Str(Win32.GetLastError())
            GoTo cleanup
        End If

        Dim SioInBuffer(256) As Byte
        Dim comerr As Integer
        Dim Comstat As Win32.tCOMSTATUS
        If Win32.ClearCommError(hSio, comerr, Comstat) = 0 Then
            err = "[603] clearcommerror fails: " & Str(Win32.GetLastError())
        End If
        ' [603] and [604] can both end up in err before Open gives up.
        If comerr <> 0 Then
            err = err & "[604] comerr: Hex " & Format(comerr, "X")
        End If
        If err <> "" Then GoTo cleanup
        '
        ' Dump whatever might in the port's queue.
        '
        Dim BytesInBuffer As Integer
        Dim ByteCount As Integer
        ' Reading exactly cbInQue bytes returns without waiting. The bytes read are discarded.
        BytesInBuffer = Comstat.cbInQue
        If BytesInBuffer > SioInBuffer.Length Then ReDim SioInBuffer(BytesInBuffer - 1)
        Win32.ReadFile(hSio, SioInBuffer, BytesInBuffer, ByteCount, Nothing)
        res = True

cleanup:
        ' A port that opened but could not be set up is closed again, so it stays free.
        If Not res And hSio.ToInt32 <> -1 Then Win32.CloseHandle(hSio)
        Open = res
    End Function
    '
    ' SioSendString
    '
    ' Returns True for success, False for any failure.
    '
    ' If an error is returned from the OS, err is set to Str(GetLastError().
    '
    ' hSio contains the handle for the SIO port.
    '
    ' String to be sent is s.
    '
    Friend Function SioSendString(ByVal s As String, ByRef err As String) As Boolean
        ' Characters go out one at a time. Each is flushed and followed by at least 10 ms, so
        ' a 20-character string takes at least 200 ms. Each character needs a code from 0 to
        ' 255 to fit the byte buffer. An empty string returns True without writing.
        Dim res As Boolean
        Dim SioOutBuffer(256) As Byte
        Dim SioBytesWritten As Integer
        Dim BytesTransmitted As Integer

        res = False

        err = "" ' presume no error for starters.

        For BytesTransmitted = 0 To Len(s) - 1
            '
            ' Transmit character.
            '
            SioOutBuffer(0) = Asc(Mid(s, BytesTransmitted + 1, 1))

            If Win32.WriteFile(hSio, SioOutBuffer, 1, SioBytesWritten, 0) = 0 Then
                err = "[611] transmitting SIO chars failed: " & Str(Win32.GetLastError())
                GoTo cleanup
            End If
            '
            ' Verify that a byte was transmitted.
            '
            If SioBytesWritten <> 1 Then
                err = "[612] transmitting SIO chars failed"
                GoTo cleanup
            End If

            Win32.FlushFileBuffers(hSio)

            HiResWait(10)

        Next
        res = True

cleanup:
        SioSendString = res

    End Function

    Function _Send(ByVal s As String, ByRef err As String) As Boolean Implements I1400ComPort.Send
        Return Me.SioSendString(s, err)
    End Function


    '
    ' SioReceiveString
    '
    ' Polls the SIO port for received characters that have not been processed.
    '
    '
    ' Returns -1 or the error code from GetLastError if a Win32 API call
    '    is problematic.
    '
    ' hSio contains the handle for the SIO port.
    '
    Friend Function SioReceiveString(ByRef s As String) As Integer
        ' Returns 0 on success, including when nothing was queued and s is empty. -1 means
        ' fewer bytes were read than were queued. Any other value is a Win32 error code.
        Dim SioComstat As Win32.tCOMSTATUS
        Dim SioInBuffer(512) As Byte
        Dim i, SioBytesInBuffer, ByteCount, LastError, ComErr As Integer

        Dim ReturnVal As Integer
        ReturnVal = -1

        s = ""

        ComErr = 0
        If Win32.ClearCommError(hSio, ComErr, SioComstat) = 0 Then
            ReturnVal = Win32.GetLastError()
            GoTo cleanup
        End If

        SioBytesInBuffer = SioComstat.cbInQue
        If SioBytesInBuffer > 0 Then
            If SioBytesInBuffer > SioInBuffer.Length Then ReDim SioInBuffer(SioBytesInBuffer - 1)
            If Win32.ReadFile(hSio, SioInBuffer, SioBytesInBuffer, ByteCount, Nothing) = 0 Then
                LastError = Win32.GetLastError()
                '.....120 is unsupported instruction, go recover this byte w/o interrupt
                '....0 is success, everything OK
                If (LastError <> 0) And (LastError <> 120) Then
                    ReturnVal = LastError
                    GoTo cleanup
                End If
            End If
            ' This check also covers the tolerated error 120 path: data is handed on only when
            ' the byte count matches.
            If SioBytesInBuffer <> ByteCount Then
                ReturnVal = -1
                GoTo cleanup
            Else 'we got what was returned by the buffer
                If ComErr <> 0 Then
                    System.Diagnostics.Debug.WriteLine("[624] com port reception error 0x " & Format(ComErr, "X"))
                    ' hopefully won't abort since telegram will be rejected for
                    ' faulty checksum.
                End If

                For i = 0 To ByteCount - 1
                    s = s & Chr(SioInBuffer(i))
                Next i

                ReturnVal = 0
            End If
        Else
            ReturnVal = 0
        End If

cleanup:

        SioReceiveString = ReturnVal

    End Function
    Function _Receive(ByRef s As String) As Integer Implements I1400ComPort.Receive
        Return Me.SioReceiveString(s)
    End Function

    '
    ' SioDisconnect
    '
    ' Returns True for success, False for any failure.
    '
    ' If an error is returned from the OS, err is set to Str(GetLastError().
    ' hSio, the handle to the SIO device, is assumed to be open.
    '
    Friend Function SioDisconnect(ByRef err As String) As Boolean

        Dim res As Boolean
        res = False
        err = ""

        If Win32.CloseHandle(hSio) = 0 Then
            err = "[653] CloseHandle fails: " & Str(Win32.GetLastError())
        End If

        If err = "" Then res = True

        SioDisconnect = res

    End Function

    Function _Close(ByRef err As String) As Boolean Implements I1400ComPort.Close
        Return Me.SioDisconnect(err)
    End Function

    ''' <summary>
    ''' Sleeps in 1 ms steps until strictly more than MilliSeconds have passed on the
    ''' performance counter. Example: with Frequency 10,000,000, a 10 ms wait needs more than
    ''' 100,000 ticks. Sleep granularity can make it run longer.
    ''' </summary>
    Private Sub HiResWait(ByVal MilliSeconds As Integer)
        Dim Frequency As Long
        Win32.QueryPerformanceFrequency(Frequency)
        Dim StartTime As Long
        Win32.QueryPerformanceCounter(StartTime)
        Dim CurrentTime As Long

        Do
            System.Threading.Thread.Sleep(1)
            Win32.QueryPerformanceCounter(CurrentTime)
        Loop Until (CurrentTime - StartTime) * 1000 / Frequency > MilliSeconds
    End Sub
End Class
