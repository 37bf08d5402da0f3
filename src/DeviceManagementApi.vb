' The setupapi and user32 declarations of DeviceManagement. On a build outside Windows
' stubs/DeviceManagementApi.vb is compiled instead of this file.

Partial Friend NotInheritable Class DeviceManagement

    ''' <summary>
    ''' Called by RegisterForDeviceNotifications with DEVICE_NOTIFY_WINDOW_HANDLE, so hRecipient is
    ''' a window handle. A zero result counts as failure there.
    ''' </summary>
    Private Declare Auto Function RegisterDeviceNotification Lib "user32.dll" _
        (ByVal hRecipient As IntPtr, _
         ByVal NotificationFilter As IntPtr, _
         ByVal Flags As Integer) As IntPtr

    Private Declare Function UnregisterDeviceNotification Lib "user32.dll" _
        (ByVal Handle As IntPtr) As Boolean

    ''' <summary>
    ''' ClassGuid is ByRef, so the native side gets a pointer to the Guid. FindDeviceFromGuid
    ''' compares the result with -1 and must always release it with SetupDiDestroyDeviceInfoList.
    ''' </summary>
    Private Declare Auto Function SetupDiGetClassDevs Lib "setupapi.dll" _
        (ByRef ClassGuid As Guid, _
         ByVal Enumerator As IntPtr, _
         ByVal hwndParent As IntPtr, _
         ByVal Flags As Integer) As IntPtr

    ''' <summary>
    ''' cbSize must be set before each call. A False result after the last interface ends the
    ''' enumeration loop.
    ''' </summary>
    Private Declare Function SetupDiEnumDeviceInterfaces Lib "setupapi.dll" _
        (ByVal DeviceInfoSet As IntPtr, _
         ByVal DeviceInfoData As IntPtr, _
         ByRef InterfaceClassGuid As Guid, _
         ByVal MemberIndex As Integer, _
         ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean

    ''' <summary>
    ''' Called twice per interface: once with no buffer and size 0 to learn RequiredSize, then with
    ''' a buffer of that size. Auto matches the path to PtrToStringAuto.
    ''' </summary>
    Private Declare Auto Function SetupDiGetDeviceInterfaceDetail Lib "setupapi.dll" _
        (ByVal DeviceInfoSet As IntPtr, _
         ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, _
         ByVal DeviceInterfaceDetailData As IntPtr, _
         ByVal DeviceInterfaceDetailDataSize As Integer, _
         ByRef RequiredSize As Integer, _
         ByVal DeviceInfoData As IntPtr) As Boolean

    ''' <summary>
    ''' Called in a Finally so the set is freed even if the enumeration throws.
    ''' </summary>
    Private Declare Function SetupDiDestroyDeviceInfoList Lib "setupapi.dll" _
        (ByVal DeviceInfoSet As IntPtr) As Boolean

End Class
