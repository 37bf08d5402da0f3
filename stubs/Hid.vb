' Stand-in for hid.dll on Linux: the members of src/Hid.vb that UsbRemoteCmd calls, for the HID device of stubs/Win32.vb.

Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

' What it does: the HID class GUID is the one whose interface Win32 lists; the device has
' vendor 1538 and product 0016; flushing drops the bytes ready on the bus.

Friend NotInheritable Class Hid

    Friend Shared Function HidD_FlushQueue(ByVal HidDeviceObject As SafeFileHandle) As Boolean
        SyncLock Win32.BusLock
            If Win32.GetHidHandle(HidDeviceObject, 0) Is Nothing Then Return False
            Dim Scratch(63) As Byte
            Do While Win32.Bus.Read(Scratch, Scratch.Length) > 0
            Loop
            Return True
        End SyncLock
    End Function

    Friend Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, _
                                              ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
        SyncLock Win32.BusLock
            If Win32.GetHidHandle(HidDeviceObject, 0) Is Nothing Then Return False
            Attributes.VendorID = &H1538
            Attributes.ProductID = &H16
            Attributes.VersionNumber = &H100
            Return True
        End SyncLock
    End Function

    Friend Shared Sub HidD_GetHidGuid(ByRef HidGuid As System.Guid)
        HidGuid = Win32.HidGuid
    End Sub

    <StructLayout(LayoutKind.Sequential)> Friend Structure HIDD_ATTRIBUTES
        Friend Size As Integer
        Friend VendorID As UInt16
        Friend ProductID As UInt16
        Friend VersionNumber As UInt16
    End Structure

End Class
