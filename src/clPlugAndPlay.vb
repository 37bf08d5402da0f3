Friend Class clPlugAndPlay

    ''' <summary>
    ''' Returns True only when at least one interface is found; otherwise err holds a [PNPxx]
    ''' code. On return PnpNameList has NumberFound + 1 slots with the last one left empty, so
    ''' callers should count with NumberFound, not with the array length.
    ''' </summary>
    Public Function FindPnpDevices _
        (ByVal strGuid As String, _
         ByRef NumberFound As Integer, _
         ByRef PnpNameList() As String, _
         ByRef err As String) As Boolean
        '
        ' This procedure shows how to use the handle returned from
        ' SetupDiGetClassDevs and how to use
        ' SetupDiEnumDeviceInterfaces to enumerate devices
        ' in a specified class.
        '
        ' Input is a string containing a GUID in standard 8-4-4-4-12
        ' character format. Example:
        ' "{CDC0AA40-78A1-11D2-8D81-444553540000}"
        '
        ' Output is an array of filenames
        ' of all the device instances for the supplied GUID.
        '
        Dim RequiredSize As Integer
        Dim j As Integer
        Dim i As Integer
        Dim s As Integer
        Dim strFileName As String
        Dim HardwareDeviceInfo As Integer
        Dim LastError As Integer
        Dim res As Boolean
        Dim byteAryGUID() As Byte
        Dim InterfaceData(27) As Byte
        Dim DetailData(511) As Byte
        Dim interfaceGuid As Guid
        ' No device information set yet.
        HardwareDeviceInfo = -1
        res = False
        NumberFound = 0 ' no devices found yet
        err = ""
        ' -----------------------------------------------------------
        ' Convert the GUID string in strGuid to a byte array named byteAryGUID.
        ' byteAryGUID will be the input parameter for SetupDiGetClassDevs.
        interfaceGuid = New Guid(strGuid)
        ' ToByteArray gives the 16 bytes in the in-memory GUID layout the setup API expects.
        byteAryGUID = interfaceGuid.ToByteArray
        ' -----------------------------------------------------------
        ' Use SetupDiGetClassDevs to get a handle to a
        ' DeviceInformationSet.
        HardwareDeviceInfo = Win32.SetupDiGetClassDevs _
            (byteAryGUID, 0, 0, _
            Win32.DIGCF_PRESENT Or Win32.DIGCF_DEVICEINTERFACE)
        ' -----------------------------------------------------------
        ' Beginning of do while loop that calls
        ' SetupDiEnumDeviceInterfaces.
        If HardwareDeviceInfo = -1 Then
            err = "[PNP04] no handle from SetupDiGetClassDevs"
            GoTo cleanup
        End If
        j = 0
        ' At most 128 interfaces (member indexes 0 to 127) are listed. ERROR_NO_MORE_ITEMS
        ' ends the loop earlier and is not treated as an error.
        Do While j <= 127
            ' The first four bytes are the record's size field, which the API checks on each
            ' call, so it is set again on every pass.
            InterfaceData(0) = 28
            InterfaceData(1) = 0
            InterfaceData(2) = 0
            InterfaceData(3) = 0
            If Win32.SetupDiEnumDeviceInterfaces _
                    (HardwareDeviceInfo, 0, byteAryGUID, j, InterfaceData) <> 0 Then
                ' -----------------------------------------------------------
                ' Call SetupDiGetDeviceInterfaceDetail twice.
                ' First call populates the RequiredSize value
                ' with the required size for the detail data.
                ' Second call populates the detail data
                ' with the correct information.
                ' -----------------------------------------------------------
                Win32.SetupDiGetDeviceInterfaceDetail _
                    (HardwareDeviceInfo, InterfaceData, Nothing, 0, RequiredSize, Nothing)
                ' The size field is picked by the same RequiredSize > 100 test that later
                ' decides whether the path is read as two-byte characters.
                DetailData(0) = CByte(IIf(RequiredSize > 100, 6, 5))
                DetailData(1) = 0
                DetailData(2) = 0
                DetailData(3) = 0
                i = RequiredSize
                If Win32.SetupDiGetDeviceInterfaceDetail _
                        (HardwareDeviceInfo, InterfaceData, DetailData, _
                        i, RequiredSize, Nothing) <> 0 Then
                    ' -----------------------------------------------------------
                    ' Skip the first four bytes because they are for the size parameter,
                    ' not part of the filename. Combine to make a string. Stop at the end
                    ' of the bytes returned.
                    ' -----------------------------------------------------------
                    strFileName = ""

                    If RequiredSize > 100 Then
                        ' Two-byte characters: only the low byte of each is kept and the
                        ' two-byte terminator is dropped. Example: RequiredSize 110 reads s =
                        ' 4, 6, ..., 106, giving 52 characters.
                        For s = 4 To RequiredSize - 3 Step 2
                            strFileName = strFileName & Chr(DetailData(s))
                        Next s
                    Else
                        ' One-byte characters: only the single trailing null is dropped.
                        ' Example: RequiredSize 60 reads bytes 4 to 58, giving 55 characters.
                        For s = 4 To RequiredSize - 2
                            strFileName = strFileName & Chr(DetailData(s))
                        Next s
                    End If
                    NumberFound = NumberFound + 1
                    ReDim Preserve PnpNameList(NumberFound)
                    PnpNameList(NumberFound - 1) = strFileName
                Else
                    err = "[PNP02] error at SetupDiGetDeviceInterfaceDetail:" & _
                          Str(Win32.GetLastError()) & "RS:" & Str(RequiredSize) & "+" & strFileName & "+"
                    GoTo cleanup
                End If

            Else
                LastError = Win32.GetLastError()
                If LastError = Win32.ERROR_NO_MORE_ITEMS Then
                    Exit Do
                Else
                    err = "[PNP03] error at SetupDiEnumDeviceInterfaces"
                    GoTo cleanup
                End If
            End If
            j = j + 1
        Loop
        ' ------------------------------------------------------------
        '
        ' Clean up the unmanaged code and close the handle to the device information set.
        ' ------------------------------------------------------------
        If NumberFound > 0 Then res = True Else err = "[PNP01] no USB devices present"

cleanup:
        If HardwareDeviceInfo <> -1 Then Win32.SetupDiDestroyDeviceInfoList(HardwareDeviceInfo)
        FindPnpDevices = res 'done
    End Function


End Class
