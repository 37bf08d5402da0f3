''' <summary>
''' Runs request/answer exchanges with a device over a transport chosen by name in Open: serial
''' ports, two USB variants, or a serial radio link that first needs a channel opened, all used
''' through I1400ComPort. A blocking query (QueryString) sends, then polls ReceiveAnswer until an
''' answer line arrives or the timeout passes. A non-blocking query (BeginQuery) sends and leaves
''' the polling to PollTimer ticks, which report progress to a user callback. Both paths share
''' IsPending, CurrentQuery, ReceivedBusChars and QueryStringAnswer, so only one query can be active
''' at a time. On COM1/COM2 each query first runs a battery check, and a low reading raises
''' AkkuLowDetected once the query ends.
''' </summary>
Public Class clIXRARIX1400Bif
    ''' <summary>
    ''' ReceiveAnswer returns success, pending or failed, and the same values are passed to the
    ''' BeginQuery callback.
    ''' </summary>
    Public Enum eBifStatus
        success
        pending
        failed
        abort
    End Enum
    ''' <summary>
    ''' NONE means closed. Open refuses to run unless the value is NONE.
    ''' </summary>
    Private Enum tComPorts
        NONE
        COM1
        COM2
        USB
        WLU4
        HID
    End Enum

    Public Event AkkuLowDetected()
    ''' <summary>
    ''' Drives BeginQuery polling. Each tick disables the timer first and re-enables it only while
    ''' the query is still going.
    ''' </summary>
    Private WithEvents PollTimer As New Timer
    ''' <summary>
    ''' Fires 5 s after the last battery check to clear AssumeAkkuInterfaceIsOn, so the next serial
    ''' query checks again.
    ''' </summary>
    Private WithEvents AkkuTimer As New Timer
    Private ComPort As I1400ComPort

    Public Log As mlog
    Private UserCallback As DlgQueryProgress
    ''' <summary>
    ''' Not measured time: each tick adds PollTimer.Interval, so this counts ticks multiplied by the
    ''' interval.
    ''' </summary>
    Private TimeSinceQuerySended As Integer
    ''' <summary>
    ''' Raw characters collected for the current query, including the device's echo of the query.
    ''' </summary>
    Private ReceivedBusChars As String
    Private QueryStringAnswer As String
    Private CurrentQuery As String
    Private IsPending As Boolean
    Private AssumeAkkuInterfaceIsOn As Boolean = False
    Private mIsAkkuLow As Boolean = False
    ''' <summary>
    ''' Set by the battery check and cleared when AkkuLowDetected is raised, so each low reading
    ''' raises the event once.
    ''' </summary>
    Private FlagRaiseAkkuLowEvent As Boolean
    ''' <summary>
    ''' Number of resends left for a non-blocking query. AutoRetryTimeout is the elapsed-time
    ''' threshold for the next resend, and it doubles after each resend.
    ''' </summary>
    Private AutoRetryCounter As Integer = 0
    Private AutoRetryTimeout As Integer
    Private CurrentComPort As tComPorts = tComPorts.NONE
    ''' <summary>
    ''' Holds the value returned by the last ComPort.Receive made in ReceiveAnswer, where 0 means
    ''' success.
    ''' </summary>
    Public LastWin32ErrorCode As Integer = 0
    Public Delegate Sub mlog(ByVal s As String)
    Public Delegate Sub DlgQueryProgress(ByVal Status As eBifStatus, ByVal ReturnString As String, ByVal TimeSinceQuerySended As Integer, ByRef DoAbort As Boolean)
    Public ReadOnly Property IsAkkuLow() As Boolean
        Get
            Return mIsAkkuLow
        End Get
    End Property

    Public Sub New()
        CurrentComPort = tComPorts.NONE
        AutoRetryCounter = 0
    End Sub

    Public Sub Open(ByVal ComPortName As String)
        Dim InitAnswer As String
        Dim errs As String = ""

        ' A second Open without Close throws here, before any new port object is created.
        If CurrentComPort <> tComPorts.NONE Then
            Throw New CommPortException("[OPN01] IO port is already open")
        End If

        IsPending = False
        AssumeAkkuInterfaceIsOn = False
        '
        If (ComPortName = "COM1") Then
            ComPort = New clRS232()
            If Not ComPort.Open("COM1", "", errs) Then
                Throw New CommPortException(errs)
            End If
            CurrentComPort = tComPorts.COM1
        ElseIf (ComPortName = "COM2") Then
            ComPort = New clRS232()
            If Not ComPort.Open("COM2", "", errs) Then
                Throw New CommPortException(errs)
            End If
            CurrentComPort = tComPorts.COM2
        ElseIf (ComPortName = "USB") Then
            ComPort = New clSiBulkUsb()
            If Not ComPort.Open("1538", "0001", errs) Then ' VID/PID USBach HIDeasy
                Throw New CommPortException(errs)
            End If
            ' This query has a 500 ms limit and no retry, so a missing answer makes Open throw
            ' TimeoutException. The port is marked open first, so Close still releases it then.
            CurrentComPort = tComPorts.USB
            QueryString("#Ai", InitAnswer, 500, False)
        ElseIf (ComPortName = "HID") Then
            ComPort = New clHidUsb()
            If Not ComPort.Open("1538", "0016", errs) Then ' VID/PID USBach HIDeasy
                Throw New CommPortException(errs)
            End If
            CurrentComPort = tComPorts.HID
            QueryString("#Ai", InitAnswer, 500, False)

        ElseIf (ComPortName = "WLU4") Then
            ComPort = New clRS232()
            If Not ComPort.Open("COM4", "", errs) Then
                Throw New CommPortException(errs)
            End If
            ' Sends the channel-open command, then polls every 50 ms for up to 4 s until the
            ' collected reply contains OPEN. No error is raised here if OPEN never arrives; only
            ' the following query can fail.
            Call ComPort.Send("AT+OPCHAN:000D6F0000164418" & vbCr, errs)
            Dim IsFinished As Boolean = False
            Dim StartTime As DateTime = DateAndTime.Now
            Dim newbyte As String = ""
            Dim respString As String = ""
            ' StartTime becomes the deadline that the loop condition compares against.
            StartTime = StartTime.AddMilliseconds(4000)
            Do
                Threading.Thread.Sleep(50) ' Minimal - Zeitscheibe; Alternative: DoEvents
                Call ComPort.Receive(newbyte)
                respString += newbyte
                If respString.Contains("OPEN") Then
                    IsFinished = True
                End If
            Loop While (DateAndTime.Now <= StartTime) And Not IsFinished

            ' As for USB and HID, the port is marked open before the first query.
            CurrentComPort = tComPorts.WLU4
            QueryString("#1i", InitAnswer, 500, False)
        Else
            CurrentComPort = tComPorts.NONE
            Throw New CommPortException("[OPN02] IO port not supported")
        End If

    End Sub


    ''' <summary>
    ''' The stop query runs with all errors ignored. If ComPort.Close fails, the exception skips the
    ''' reset below and the object still counts as open.
    ''' </summary>
    Public Sub Close()
        Dim r As String, errs As String

        If CurrentComPort <> tComPorts.NONE Then

            Try
                QueryString("#Ax", r, 200, False) ' Stop komm Ak interface
            Catch ex As Exception
                ' Ignore errors while closing!!!
            End Try

            If Not ComPort.Close(errs) Then
                Throw New CommPortException(errs)
            End If

        End If
        CurrentComPort = tComPorts.NONE
    End Sub

    '
    ' Blocking query, SoTF16 is not powered off
    ' During a transfer, no other queries should be allowed
    Public Sub Query(ByVal Query As String, ByRef Answer As String)
        ' The battery check runs only for the serial ports.
        If CurrentComPort = tComPorts.COM1 Or CurrentComPort = tComPorts.COM2 Then
            AkkuInterfaceEnsureOn()
        End If

        ' 2000 ms with AutoRetry means at most two send attempts, so the call can block for about
        ' 4 s.
        QueryString(Query, Answer, 2000, True)

        ' The event is raised only after QueryString returns normally. If it throws, the flag
        ' stays set and fires after a later query.
        If FlagRaiseAkkuLowEvent Then
            FlagRaiseAkkuLowEvent = False
            RaiseEvent AkkuLowDetected()
        End If

    End Sub


    Public Sub Query(ByVal Query As String, ByRef Answer As String, ByVal TimeoutMs As Integer)
        If CurrentComPort = tComPorts.COM1 Or CurrentComPort = tComPorts.COM2 Then
            AkkuInterfaceEnsureOn()
        End If

        QueryString(Query, Answer, TimeoutMs, False)


        If FlagRaiseAkkuLowEvent Then
            FlagRaiseAkkuLowEvent = False
            RaiseEvent AkkuLowDetected()
        End If

    End Sub

    Public Sub Query(ByVal Query As String, ByRef Answer As String, ByVal TimeoutMs As Integer, ByVal AutoRetry As Boolean)
        If CurrentComPort = tComPorts.COM1 Or CurrentComPort = tComPorts.COM2 Then
            AkkuInterfaceEnsureOn()
        End If

        QueryString(Query, Answer, TimeoutMs, AutoRetry)


        If FlagRaiseAkkuLowEvent Then
            FlagRaiseAkkuLowEvent = False
            RaiseEvent AkkuLowDetected()
        End If

    End Sub

    ''' <summary>
    ''' Each attempt clears the buffer, discards pending input, sends, then polls ReceiveAnswer
    ''' about every 1 ms until an answer or timeout. A failed read or send throws CommPortException
    ''' immediately without retrying. Only a timeout leads to a retry.
    ''' </summary>
    Private Sub QueryString(ByVal Query As String, ByRef Answer As String, ByVal TimeoutMs As Integer, ByVal AutoRetry As Boolean)
        Dim r As String = "", errs As String

        If IsPending Then
            Throw New CommPortException("[PND01] Another query is pending")
        End If

        Dim retryCounter As Integer
        If AutoRetry Then
            ' Counts attempts rather than extra retries: 2 with AutoRetry, otherwise 1.
            retryCounter = 2
        Else
            retryCounter = 1
        End If

        Dim IsFinished As Boolean
        Do
            ' IsPending is cleared at the end of every attempt and before every throw, so a failed
            ' query does not block later ones.
            IsPending = True
            ReceivedBusChars = ""
            CurrentQuery = Query
            retryCounter -= 1

            ' dummy read
            If ComPort.Receive(r) <> 0 Then
                IsPending = False
                Throw New CommPortException("[DRD01] Dummy read failed.")
            End If

            If Not Log Is Nothing Then
                Log("S: " + CurrentQuery)
            End If
            If Not ComPort.Send(CurrentQuery, errs) Then
                IsPending = False
                Throw New CommPortException("[SND01] Send failed: " + errs)
            End If
            Dim tstart As DateTime = Now
            Dim lastReturn As eBifStatus
            Dim elapsed As TimeSpan
            IsFinished = False
            ' elapsed is updated only in the pending branch. For example, with TimeoutMs 500 the
            ' loop keeps polling until more than 500 ms have passed since the send.
            Do
                Debug.Write(".") ' for debugging
                lastReturn = ReceiveAnswer()
                Select Case lastReturn
                    Case eBifStatus.success
                        Answer = QueryStringAnswer
                        IsFinished = True
                    Case eBifStatus.pending
                        Threading.Thread.Sleep(1)
                        elapsed = Now.Subtract(tstart)
                    Case eBifStatus.failed
                        IsPending = False
                        Throw New CommPortException("[RCV01] Receive error: " + LastWin32ErrorCode.ToString)
                End Select
            Loop While (elapsed.TotalMilliseconds <= TimeoutMs) And Not IsFinished

            IsPending = False
        Loop While (retryCounter > 0) And Not IsFinished

        ' The message carries the partial characters received, which helps tell silence apart from
        ' a malformed reply.
        If Not IsFinished Then
            Throw New TimeoutException("[TMO01] Timeout: " + ReceivedBusChars)
        End If

        If Not Log Is Nothing Then
            Log("R: " + Answer)
        End If
        Debug.WriteLine("R: " & Answer)
    End Sub

    '
    ' Non - blocking query, SoTF16 is not powered off
    '
    Public Sub BeginQuery(ByVal Query As String, ByVal Callback As DlgQueryProgress)
        AutoRetryCounter = 0 ' disabled
        ' Uses a 100 ms poll interval with no retries.
        BeginQuery(Query, 100, 0, 0, Callback)
    End Sub
    Public Sub BeginQuery(ByVal Query As String, ByVal PollIntervall As Integer, ByVal Callback As DlgQueryProgress)
        BeginQuery(Query, PollIntervall, 0, 0, Callback)
    End Sub

    ''' <summary>
    ''' Does the same setup as one QueryString attempt and then returns. PollTimer_Tick continues
    ''' the query and reports to Callback. The battery check runs before the pending check.
    ''' </summary>
    Public Sub BeginQuery(ByVal Query As String, ByVal PollIntervall As Integer, ByVal RetryTimeoutMs As Integer, ByVal AutoRetryCount As Integer, ByVal Callback As DlgQueryProgress)
        Dim r As String = ""
        Dim errs As String = ""

        ' Retries are enabled only for a count above zero. RetryTimeoutMs is the first resend
        ' threshold.
        If AutoRetryCount > 0 Then
            AutoRetryCounter = AutoRetryCount
            AutoRetryTimeout = RetryTimeoutMs
        Else
            AutoRetryCounter = 0 ' disabled
        End If

        If CurrentComPort = tComPorts.COM1 Or CurrentComPort = tComPorts.COM2 Then
            AkkuInterfaceEnsureOn()
        End If

        If IsPending Then
            Throw New CommPortException("[PND01] Another query is pending")
        End If
        IsPending = True
        ReceivedBusChars = ""
        CurrentQuery = Query
        UserCallback = Callback

        ' dummy read
        If ComPort.Receive(r) <> 0 Then
            IsPending = False
            Throw New CommPortException("[DRD01] Dummy read failed.")
        End If

        If Not Log Is Nothing Then
            Log("S: " + CurrentQuery)
        End If

        If Not ComPort.Send(CurrentQuery, errs) Then
            IsPending = False
            Throw New CommPortException("[SND01] Send failed: " + errs)
        End If

        ' Reset here because each tick adds the interval to this value.
        TimeSinceQuerySended = 0

        PollTimer.Interval = PollIntervall
        PollTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' A tick that runs afterwards finds UserCallback empty and exits without re-enabling the
    ''' timer.
    ''' </summary>
    Public Sub AbortQuery()
        PollTimer.Enabled = False
        UserCallback = Nothing
        IsPending = False
    End Sub

    Private Sub PollTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PollTimer.Tick
        Dim Dummy As String
        Dim RetString As String
        Dim errs As String

        Dim flagDoAbort As Boolean = False

        ' Disabling the timer first keeps another tick from starting during the receive, the
        ' callback or a resend.
        PollTimer.Enabled = False
        ' For example, with a 100 ms interval this reads 500 after five ticks, however long they
        ' really took.
        TimeSinceQuerySended += PollTimer.Interval

        If UserCallback Is Nothing Then
            Exit Sub
        End If

        Dim lastReturn As eBifStatus
        lastReturn = ReceiveAnswer() ' Nur alle PollIntervall Millisekunden ein Zeichen lesen (abhängig von Bustakt)

        If lastReturn = eBifStatus.success Then
            RetString = QueryStringAnswer ' ein Kommando zu Ende
            If Not Log Is Nothing Then
                Log("R: " + RetString)
            End If
        ElseIf lastReturn = eBifStatus.failed Then
            RetString = ReceivedBusChars            ' ERROR EXIT one char read again (and again)
        Else 'lastReturn = eBifStatus.pending
            RetString = ReceivedBusChars
            ' With a 100 ms interval this cap is passed on the 201st tick (20100 ms).
            If TimeSinceQuerySended > 20000 Then
                lastReturn = eBifStatus.failed ' 20 S timeout exit
            End If
        End If

        ' The callback can set flagDoAbort to stop the query. Any status other than pending ends
        ' it regardless.
        UserCallback(lastReturn, RetString, TimeSinceQuerySended, flagDoAbort)
        If lastReturn <> eBifStatus.pending Then
            flagDoAbort = True
        End If

        If Not flagDoAbort Then
            ' For example, RetryTimeoutMs 1000 with count 2 resends once past 1000 ms and again
            ' past 2000 ms, because TimeSinceQuerySended is never reset by a resend.
            If AutoRetryCounter > 0 And TimeSinceQuerySended > AutoRetryTimeout Then
                AutoRetryCounter -= 1
                AutoRetryTimeout = AutoRetryTimeout + AutoRetryTimeout
                ReceivedBusChars = ""

                Try
                    ' dummy read
                    If ComPort.Receive(Dummy) <> 0 Then
                        Throw New CommPortException("[DRD02] Dummy read failed.")
                    End If
                    Debug.WriteLine("Retry Query")
                    If Not ComPort.Send(CurrentQuery, errs) Then
                        Throw New CommPortException("[SND02] Send failed: " + errs)
                    End If
                Catch ex As CommPortException
                    ' A resend that fails ends the query: the callback gets it as failed.
                    UserCallback(eBifStatus.failed, ReceivedBusChars, TimeSinceQuerySended, flagDoAbort)
                    AbortQuery()
                    Exit Sub
                End Try
            End If
            PollTimer.Enabled = True
        Else ' Ende USER CALLBACK ERROR , SUCCESS , ABORT
            ' Ends the query so that a new one can start, then delivers any pending battery-low
            ' event.
            UserCallback = Nothing
            IsPending = False
            If FlagRaiseAkkuLowEvent Then
                FlagRaiseAkkuLowEvent = False
                RaiseEvent AkkuLowDetected()
            End If

        End If
    End Sub

    ''' <summary>
    ''' An answer is the echoed query followed by a reply ending in LF. For example, with query #Ai,
    ''' chunks "#Ai" then "12" plus LF give "12".
    ''' </summary>
    Private Function ReceiveAnswer() As eBifStatus
        Dim NewReceivedChars As String = ""

        LastWin32ErrorCode = ComPort.Receive(NewReceivedChars)
        Debug.WriteLine("New: " & NewReceivedChars)
        If LastWin32ErrorCode = 0 Then
            Dim idx As Integer = NewReceivedChars.IndexOf(vbLf)
            If (idx >= 0) Then ' A complete string has been received
                ' If the query itself ends in LF, the echo contains one LF, so the answer is
                ' complete only when the buffer holds two different LFs.
                If CurrentQuery.EndsWith(vbLf) Then ' With complete last string in buffer
                    ReceivedBusChars += NewReceivedChars
                    If ReceivedBusChars.IndexOf(vbLf) <> ReceivedBusChars.LastIndexOf(vbLf) Then
                        ' For example, with query "Q" plus LF and buffer "Q", LF, "R", LF,
                        ' trimming gives "Q", LF, "R", and echo removal leaves "R".
                        QueryStringAnswer = ReceivedBusChars.TrimEnd(vbLf)
                        RemoveBusEcho(QueryStringAnswer)
                        Return eBifStatus.success
                    Else
                        Return eBifStatus.pending
                    End If
                Else ' With complete string
                    ' Characters after the first LF in this chunk are dropped, and this chunk is
                    ' not added to ReceivedBusChars.
                    QueryStringAnswer = ReceivedBusChars + NewReceivedChars.Substring(0, idx)
                    RemoveBusEcho(QueryStringAnswer)
                    Return eBifStatus.success
                End If
            Else ' No complete string - keep on reading
                ReceivedBusChars += NewReceivedChars
                Return eBifStatus.pending
            End If
        Else ' LastWin32ErrorCode <> 0 then
            ' The nonzero code stays in LastWin32ErrorCode, and the RCV01 message reports it.
            Return eBifStatus.failed
        End If
    End Function


    ''' <summary>
    ''' Removes as many leading characters as CurrentQuery has. An answer shorter than the query
    ''' makes Substring throw ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub RemoveBusEcho(ByRef s As String)
        s = s.Substring(CurrentQuery.Length)
    End Sub
    '
    ' for silicon labs serial to usb only
    '
    Private Sub AkkuInterfaceEnsureOn()
        Dim s As String

        If Not AssumeAkkuInterfaceIsOn Then
            ' application started,
            ' or last action is longer than 5 s ago, disconnect
            Try
                QueryString(" #Ab", s, 200, False)
                Debug.WriteLine(s)
                If s.EndsWith("64") Then ' ONLY okay, since the USB connector can detect low voltage from the battery compartment of the tester
                    mIsAkkuLow = False
                ElseIf s.EndsWith("0A") Then ' ONLY error, since the USB connector can detect low voltage from the battery compartment of the tester
                    mIsAkkuLow = True
                    FlagRaiseAkkuLowEvent = True
                End If
            Catch ex As Exception
                ' Ignore errors
            End Try
        End If
        ' The 5 s window restarts on every call, even when the check failed, so queries less than
        ' 5 s apart skip the check.
        AkkuTimer.Enabled = False
        AssumeAkkuInterfaceIsOn = True
        AkkuTimer.Interval = 5000
        AkkuTimer.Enabled = True
    End Sub

    Private Sub AkkuAutoOffTimerTick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AkkuTimer.Tick
        AssumeAkkuInterfaceIsOn = False
        AkkuTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' Busy-waits in 1 ms sleeps until the elapsed time exceeds the given span.
    ''' </summary>
    Private Sub WasteTime(ByVal MilliSeconds As Integer)
        Dim durationTimeSpan As TimeSpan = TimeSpan.FromMilliseconds(MilliSeconds)
        Dim startTime As DateTime = DateAndTime.Now
        Dim timeout As Boolean = False
        Do
            Dim jetzt As DateTime = DateAndTime.Now
            If jetzt.Subtract(startTime) > durationTimeSpan Then
                timeout = True
            Else
                System.Threading.Thread.Sleep(1)
            End If
        Loop While Not timeout
    End Sub

End Class

''' <summary>
''' Inherits Exception directly, so a handler that catches System.TimeoutException does not catch
''' this type. QueryString throws it with a [TMO01] message.
''' </summary>
Public Class TimeoutException : Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
''' <summary>
''' Thrown for open, send, receive and pending-query errors, each with a bracketed code such as
''' [SND01] at the start of its message.
''' </summary>
Public Class CommPortException : Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
