' Stand-in for the setupapi and user32 declarations of DeviceManagement (src/DeviceManagementApi.vb) on Linux, on the handle table of stubs/Win32.vb.

Imports System.Runtime.InteropServices

' What it does: the SetupDi functions list the interface Win32 lists for the class (the HID
' device for the HID GUID), the path in the characters of an Auto declaration here; a device
' notification registration is a handle that nothing signals.

Partial Friend NotInheritable Class DeviceManagement

    Private Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, _
                                                       ByVal NotificationFilter As IntPtr, _
                                                       ByVal Flags As Integer) As IntPtr
        SyncLock Win32.BusLock
            Dim h As New Win32.tHandle
            h.Kind = Win32.eHandleKind.Notification
            Return New IntPtr(Win32.NewHandle(h))
        End SyncLock
    End Function

    Private Shared Function UnregisterDeviceNotification(ByVal Handle As IntPtr) As Boolean
        SyncLock Win32.BusLock
            Dim h As Win32.tHandle = Win32.GetHandle(Handle)
            If h Is Nothing OrElse h.Kind <> Win32.eHandleKind.Notification Then Return False
            Return Win32.CloseHandle(Handle) <> 0
        End SyncLock
    End Function

    Private Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, _
                                                ByVal Enumerator As IntPtr, _
                                                ByVal hwndParent As IntPtr, _
                                                ByVal Flags As Integer) As IntPtr
        Return New IntPtr(Win32.SetupDiGetClassDevs(ClassGuid.ToByteArray, Enumerator.ToInt32, hwndParent.ToInt32, Flags))
    End Function

    ''' <summary>
    ''' Win32's listing, through the 28-byte record it fills.
    ''' </summary>
    Private Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, _
                                                        ByVal DeviceInfoData As IntPtr, _
                                                        ByRef InterfaceClassGuid As Guid, _
                                                        ByVal MemberIndex As Integer, _
                                                        ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
        Dim Record(27) As Byte
        Record(0) = 28
        If Win32.SetupDiEnumDeviceInterfaces(DeviceInfoSet.ToInt32, DeviceInfoData.ToInt32, _
                InterfaceClassGuid.ToByteArray, MemberIndex, Record) = 0 Then Return False
        DeviceInterfaceData.InterfaceClassGuid = InterfaceClassGuid
        DeviceInterfaceData.Flags = BitConverter.ToInt32(Record, 20)
        Return True
    End Function

    ''' <summary>
    ''' SP_DEVICE_INTERFACE_DETAIL_DATA: size field, then the path in the characters of an Auto
    ''' declaration (Marshal.SystemDefaultCharSize) and a terminator. Without a large enough
    ''' buffer only RequiredSize is set.
    ''' </summary>
    Private Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, _
                                                            ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, _
                                                            ByVal DeviceInterfaceDetailData As IntPtr, _
                                                            ByVal DeviceInterfaceDetailDataSize As Integer, _
                                                            ByRef RequiredSize As Integer, _
                                                            ByVal DeviceInfoData As IntPtr) As Boolean
        SyncLock Win32.BusLock
            If Win32.GetHandle(DeviceInfoSet) Is Nothing Then Return False
            Dim Chars As System.Text.Encoding = IIf(Marshal.SystemDefaultCharSize = 2, System.Text.Encoding.Unicode, System.Text.Encoding.Default)
            Dim Path() As Byte = Chars.GetBytes(Win32.InterfacePath(DeviceInterfaceData.InterfaceClassGuid) & vbNullChar)
            RequiredSize = 4 + Path.Length
            If DeviceInterfaceDetailData = IntPtr.Zero Or DeviceInterfaceDetailDataSize < RequiredSize Then Return False
            Marshal.Copy(Path, 0, New IntPtr(DeviceInterfaceDetailData.ToInt64 + 4), Path.Length)
            Return True
        End SyncLock
    End Function

    Private Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
        Return Win32.SetupDiDestroyDeviceInfoList(DeviceInfoSet.ToInt32) <> 0
    End Function

End Class
