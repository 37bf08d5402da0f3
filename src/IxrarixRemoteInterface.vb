Public Enum RemoteCmdStatus
    Completed
    Timeout
    Failed
End Enum

''' <summary>
''' A remote link to the IXRARIX bus interface (UsbRemoteCmd over USB HID). Errors come back in errs,
''' which stays empty on success.
''' </summary>
Public Interface IxrarixRemoteInterface
    Sub Open(ByVal Param1 As String, ByVal Param2 As String, ByRef errs As String)
    Sub Close(ByRef errs As String)
    Sub Send(ByVal Cmd As String, ByRef errs As String)
    Sub Receive(ByRef RecChars As String, ByRef Status As RemoteCmdStatus)
    Sub RemoteCmd(ByVal Query As String, ByRef Answer As String, ByRef errs As String)
    Sub RemoteCmd(ByVal Query As String, ByRef Answer As String, ByRef errs As String, ByVal Timeout As Integer, ByRef Status As RemoteCmdStatus)
    Event DeviceRemoved()
    Event ReceiveProgress()
End Interface
