''' <summary>
''' Wraps an IxrarixRemoteInterface link. Every call except Open expects Open to have succeeded, because
''' HidLink is created only there.
''' </summary>
Public Class clHidUsb
Implements I1400ComPort
    ''' <summary>
    ''' WithEvents is what lets HidLink_DeviceRemoved receive the link's DeviceRemoved event. Open
    ''' creates HidLink and Close sets it back to Nothing.
    ''' </summary>
    Private WithEvents HidLink As IxrarixRemoteInterface
    ''' <summary>
    ''' Open sets this to True only when errs comes back empty, and Close clears it.
    ''' </summary>
    Private IsOpen As Boolean = False
    Private AscEncoder As New System.Text.ASCIIEncoding

    ''' <summary>
    ''' Success is judged only by errs still being empty after HidLink.Open. On failure the function
    ''' returns False through its own name, and HidLink stays assigned.
    ''' </summary>
    Public Function Open(ByVal Vid As String, ByVal Pid As String, ByRef errs As String) As Boolean Implements I1400ComPort.Open
        HidLink = New UsbRemoteCmd()
        errs = ""
        HidLink.Open(Vid, Pid, errs)
        If errs = "" Then
            IsOpen = True
            Return True
        Else
            Open = False
            IsOpen = False
        End If
    End Function

    Public Function Close(ByRef errs As String) As Boolean Implements I1400ComPort.Close
        Dim res As Boolean = False

        errs = ""
        ' HidLink and IsOpen are reset even when Close reports an error, so another Open is needed
        ' before Send or Receive.
        HidLink.Close(errs)
        HidLink = Nothing
        IsOpen = False

        If errs = "" Then  ' Rückgabewert in string errs
            res = True
        End If

        Return res
    End Function


    ' Try to catch unplugging of receiver
    Private Sub HidLink_DeviceRemoved() Handles HidLink.DeviceRemoved
        ' This only shows a message box. The link and IsOpen are left as they are.
        MsgBox("Surprise removal - Interface wurde entfernt!", MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' The send counts as successful only if the link leaves errs empty.
    ''' </summary>
    Public Function Send(ByVal str As String, ByRef errs As String) As Boolean Implements I1400ComPort.Send
        Dim res As Boolean = False
        errs = ""

        Call HidLink.Send(str, errs)

        If errs = "" Then  ' Rückgabewert in string errs
            res = True
        End If

        Return res
    End Function

    ''' <summary>
    ''' Busy-waits in 1 ms sleeps until the elapsed time exceeds the span, so a value of 10 returns
    ''' a little after 10 ms.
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

    ''' <summary>
    ''' Maps the link status to the integer convention the port interface uses: 0 for any status
    ''' other than Failed, and -1 for Failed.
    ''' </summary>
    Public Function Receive(ByRef RecChars As String) As Integer Implements I1400ComPort.Receive
        Dim lastReturn As RemoteCmdStatus = RemoteCmdStatus.Failed
        HidLink.Receive(RecChars, lastReturn)

        If lastReturn <> RemoteCmdStatus.Failed Then
            Return 0
        Else
            Return -1
        End If
    End Function

End Class
