
Imports System.Runtime.InteropServices

' Device listing and WM_DEVICECHANGE notifications for the HID device of UsbRemoteCmd
' (setupapi, user32). The API declarations are in DeviceManagementApi.vb.

Partial Friend NotInheritable Class DeviceManagement

    Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
    Private Const DEVICE_NOTIFY_WINDOW_HANDLE As Integer = 0
    Private Const DIGCF_PRESENT As Integer = &H2
    Private Const DIGCF_DEVICEINTERFACE As Integer = &H10
    Private Const INVALID_HANDLE_VALUE As Integer = -1

    <StructLayout(LayoutKind.Sequential)> Private Structure SP_DEVICE_INTERFACE_DATA
        Friend cbSize As Integer
        Friend InterfaceClassGuid As Guid
        Friend Flags As Integer
        Friend Reserved As IntPtr
    End Structure

    ''' <summary>
    ''' DEV_BROADCAST_DEVICEINTERFACE up to its name, which follows at offset 28.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure DEV_BROADCAST_DEVICEINTERFACE
        Friend dbcc_size As Integer
        Friend dbcc_devicetype As Integer
        Friend dbcc_reserved As Integer
        Friend dbcc_classguid As Guid
        Friend dbcc_name As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)> Private Structure DEV_BROADCAST_HDR
        Friend dbch_size As Integer
        Friend dbch_devicetype As Integer
        Friend dbch_reserved As Integer
    End Structure

    ''' <summary>
    ''' Fills devicePathName with the path of every present interface of the class myGuid; the
    ''' array ends up exactly as long as the number found. False when none is found.
    ''' </summary>
    Friend Function FindDeviceFromGuid(ByVal myGuid As Guid, ByRef devicePathName() As String) As Boolean
        Dim found As New List(Of String)
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, _
            DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        If deviceInfoSet.ToInt64 = INVALID_HANDLE_VALUE Then Return False

        Try
            Dim memberIndex As Integer = 0
            Do
                Dim interfaceData As New SP_DEVICE_INTERFACE_DATA
                interfaceData.cbSize = Marshal.SizeOf(interfaceData)
                If Not SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, myGuid, _
                        memberIndex, interfaceData) Then Exit Do

                Dim bufferSize As Integer = 0
                SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, IntPtr.Zero, 0, _
                    bufferSize, IntPtr.Zero)
                Dim detailBuffer As IntPtr = Marshal.AllocHGlobal(bufferSize)
                Try
                    ' The size field holds the size of the fixed part: 8 in a 64-bit process,
                    ' otherwise 4 plus one character.
                    Marshal.WriteInt32(detailBuffer, _
                        CInt(IIf(IntPtr.Size = 8, 8, 4 + Marshal.SystemDefaultCharSize)))
                    If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, detailBuffer, _
                            bufferSize, bufferSize, IntPtr.Zero) Then
                        found.Add(Marshal.PtrToStringAuto(New IntPtr(detailBuffer.ToInt64 + 4)))
                    End If
                Finally
                    Marshal.FreeHGlobal(detailBuffer)
                End Try
                memberIndex += 1
            Loop
        Finally
            SetupDiDestroyDeviceInfoList(deviceInfoSet)
        End Try

        devicePathName = found.ToArray()
        Return found.Count > 0
    End Function

    ''' <summary>
    ''' True when the WM_DEVICECHANGE message m is about the device interface at mydevicePathName.
    ''' </summary>
    Friend Function DeviceNameMatch(ByVal m As Message, ByVal mydevicePathName As String) As Boolean
        If m.LParam = IntPtr.Zero OrElse mydevicePathName Is Nothing Then Return False
        Dim header As DEV_BROADCAST_HDR = _
            CType(Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_HDR)), DEV_BROADCAST_HDR)
        If header.dbch_devicetype <> DBT_DEVTYP_DEVICEINTERFACE Then Return False

        Dim nameOffset As Integer = CInt(Marshal.OffsetOf(GetType(DEV_BROADCAST_DEVICEINTERFACE), "dbcc_name"))
        Dim nameChars As Integer = (header.dbch_size - nameOffset) \ 2
        If nameChars <= 0 Then Return False
        Dim name As String = Marshal.PtrToStringUni(New IntPtr(m.LParam.ToInt64 + nameOffset), nameChars)
        Dim nullIndex As Integer = name.IndexOf(vbNullChar)
        If nullIndex >= 0 Then name = name.Substring(0, nullIndex)
        Return String.Compare(name, mydevicePathName, True) = 0
    End Function

    ''' <summary>
    ''' Asks for WM_DEVICECHANGE messages about interfaces of the class myGuid, sent to the
    ''' window formHandle. deviceNotificationHandle receives the registration.
    ''' </summary>
    Friend Function RegisterForDeviceNotifications(ByVal devicePathName As String, _
            ByVal formHandle As IntPtr, ByVal classGuid As Guid, _
            ByRef deviceNotificationHandle As IntPtr) As Boolean
        Dim filter As New DEV_BROADCAST_DEVICEINTERFACE
        filter.dbcc_size = Marshal.SizeOf(filter)
        filter.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
        filter.dbcc_classguid = classGuid
        Dim filterBuffer As IntPtr = Marshal.AllocHGlobal(filter.dbcc_size)
        Try
            Marshal.StructureToPtr(filter, filterBuffer, False)
            deviceNotificationHandle = RegisterDeviceNotification(formHandle, filterBuffer, _
                DEVICE_NOTIFY_WINDOW_HANDLE)
        Finally
            Marshal.FreeHGlobal(filterBuffer)
        End Try
        Return deviceNotificationHandle <> IntPtr.Zero
    End Function

    Friend Sub StopReceivingDeviceNotifications(ByVal deviceNotificationHandle As IntPtr)
        UnregisterDeviceNotification(deviceNotificationHandle)
    End Sub

End Class
