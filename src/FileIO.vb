' Constants of the HID reads and writes of UsbRemoteCmd (kernel32); the API declarations are in
' FileIOApi.vb.

Partial Friend NotInheritable Class FileIO

    Friend Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    Friend Const FILE_SHARE_READ As Integer = &H1
    Friend Const FILE_SHARE_WRITE As Integer = &H2
    Friend Const GENERIC_READ As Integer = &H80000000
    Friend Const GENERIC_WRITE As Integer = &H40000000
    Friend Const OPEN_EXISTING As Integer = 3
    Friend Const WAIT_TIMEOUT As Integer = &H102

End Class
