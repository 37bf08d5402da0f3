''' <summary>
''' One transport of the IXRARIX bus (serial, radio, USB bulk, USB HID), driven by clIXRARIX1400Bif.
''' Receive returns 0 on success and the error code otherwise.
''' </summary>
Public Interface I1400ComPort
    Function Open(ByVal Param1 As String, ByVal Param2 As String, ByRef errs As String) As Boolean
    Function Close(ByRef errs As String) As Boolean
    Function Send(ByVal str As String, ByRef errs As String) As Boolean
    Function Receive(ByRef RecChars As String) As Integer
End Interface
