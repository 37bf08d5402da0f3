Option Explicit On 

Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

' NOTE:  This module might not contain all API declarations needed for your application.  
' If you need additional declarations, add them to this module or to another module.

Friend NotInheritable Class Hid

    ' Hid constants:

    Friend Const HidP_Input As Short = 0
    ''' <summary>
    ''' These are the report type values for the ReportType argument of HidP_GetValueCaps.
    ''' </summary>
    Friend Const HidP_Output As Short = 1
    Friend Const HidP_Feature As Short = 2

    ' =======================
    '  Hid API declarations:
    ' =======================

    ' Use HidD_FlushQueue to clear the internal Windows queue of input reports.

    Declare Function HidD_FlushQueue Lib "hid.dll" _
      (ByVal HidDeviceObject As SafeFileHandle) As Boolean

    ' Use HidD_FreePreparsedData to free the preparsed data. 

    Declare Function HidD_FreePreparsedData Lib "hid.dll" _
      (ByVal PreparsedData As IntPtr) As Boolean

    ' Use HidD_GetAttributes to retrieve a described device's attributes
    ' (Product ID, Vendor ID, and Version Number).
    ' HidD_GetAttributes is passed and fills a HIDD_ATTRIBUTES structure.

    Declare Function HidD_GetAttributes Lib "hid.dll" _
        (ByVal HidDeviceObject As SafeFileHandle, _
        ByRef Attributes As HIDD_ATTRIBUTES) As Boolean

    ' Use HidD_GetFeature to retrieve a feature report from a device.

    Declare Function HidD_GetFeature Lib "hid.dll" _
        (ByVal HidDeviceObject As SafeFileHandle, _
         ByVal lpReportBuffer() As Byte, _
         ByVal ReportBufferLength As Integer) As Boolean

    ' Use HidD_GetInputReport to read an input report from an HID 1.1 device.

    Declare Function HidD_GetInputReport Lib "hid.dll" _
        (ByVal HidDeviceObject As SafeFileHandle, _
         ByVal lpReportBuffer() As Byte, _
         ByVal ReportBufferLength As Integer) As Boolean

    ' Use HidD_GetHidGuid to retrieve the interface class GUID for the
    ' HID class.  HidD_GetHidGuid is passed and fills a GUID.

    Declare Sub HidD_GetHidGuid Lib "hid.dll" _
      (ByRef HidGuid As System.Guid)

    ' Use HidD_GetNumInputBuffers to retrieve the number of input reports that
    ' Windows stores for your application.  Windows reserves one input buffer
    ' for each top-level collection in your HID application.
    ' Applications must read input reports fast enough to prevent
    ' Windows from overwriting reports.

    Declare Function HidD_GetNumInputBuffers Lib "hid.dll" _
      (ByVal HidDeviceObject As SafeFileHandle, _
      ByRef NumberBuffers As Integer) As Boolean

    ' Use HidD_GetPreparsedData to retrieve a pointer to a buffer containing
    ' information about the device's capabilities.  HidP_GetCaps and other 
    ' HidP functions use this data.

    Declare Function HidD_GetPreparsedData Lib "hid.dll" _
      (ByVal HidDeviceObject As SafeFileHandle, _
      ByRef PreparsedData As IntPtr) As Boolean

    ' Use HidD_SetFeature to send a feature report to a device.

    Declare Function HidD_SetFeature Lib "hid.dll" _
        (ByVal HidDeviceObject As SafeFileHandle, _
         ByVal lpReportBuffer() As Byte, _
         ByVal ReportBufferLength As Integer) As Boolean

    ' Use HidD_SetNumInputBuffers to set the number of input reports that
    ' Windows can store for your application.  
    ' Windows reserves one input buffer for each top-level collection in
    ' your HID application.
    ' Applications must read input reports fast enough to prevent
    ' Windows from overwriting reports.
    ' If no applications read input reports, Windows will store up to 512
    ' reports.

    Declare Function HidD_SetNumInputBuffers Lib "hid.dll" _
      (ByVal HidDeviceObject As SafeFileHandle, _
      ByVal NumberBuffers As Integer) As Boolean

    ' Use HidD_SetOutputReport to write a report to an HID 1.1 device.

    Declare Function HidD_SetOutputReport Lib "hid.dll" _
        (ByVal HidDeviceObject As SafeFileHandle, _
         ByRef lpReportBuffer As Byte, _
         ByVal ReportBufferLength As Integer) As Boolean

    ' Use HidP_GetCaps to find out a device's capabilities.
    ' HidP_GetCaps is passed a pointer to a preparsed data buffer, as
    ' returned by HidD_GetPreparsedData, and fills a HIDP_CAPS structure.

    Declare Function HidP_GetCaps Lib "hid.dll" _
      (ByVal PreparsedData As IntPtr, _
      ByRef Capabilities As HIDP_CAPS) As Integer

    ' Use HidP_GetValueCaps to find out information about the device's value
    ' controls. HidP_GetValueCaps is passed the type of report ( 0 = input,
    ' 1 = output, 2 = feature ) and an empty array of HidP_ValueCaps structures.

    Declare Function HidP_GetValueCaps Lib "hid.dll" _
        (ByVal ReportType As Integer, _
         ByVal ValueCaps() As Byte, _
         ByRef ValueCapsLength As Integer, _
         ByVal PreparsedData As IntPtr) As Integer

    ' ====================
    '  Hid API structures
    ' ====================

    ' The HIDD_ATTRIBUTES structure contains vendor information about a
    ' HIDClass device.

    <StructLayout(LayoutKind.Sequential)> Friend Structure HIDD_ATTRIBUTES
        ''' <summary>
        ''' Size is set to Marshal.SizeOf of this structure before each HidD_GetAttributes call, as
        ''' FindTheHid does. The Integer plus three UInt16 layout must stay as declared.
        ''' </summary>
        Friend Size As Integer
        ''' <summary>
        ''' This is stored as UInt16 and compared with the Integer parsed in Open, so a VID or PID
        ''' above FFFF never matches.
        ''' </summary>
        Friend VendorID As UInt16
        Friend ProductID As UInt16
        Friend VersionNumber As UInt16
    End Structure

    ' The HIDP_CAPS structure contains information about a top-level collection's
    ' capabilities.  See also HidP_GetCaps.

    <StructLayout(LayoutKind.Sequential)> Friend Structure HIDP_CAPS
        ''' <summary>
        ''' The native fields are unsigned 16-bit. Held in Short, any value above 7FFF reads as
        ''' negative; for example, usage page FF00 reads as -256.
        ''' </summary>
        Friend Usage As Short
        Friend UsagePage As Short
        ''' <summary>
        ''' These lengths include the leading report ID byte, and the buffers passed to ReadFile and
        ''' WriteFile are sized against them.
        ''' </summary>
        Friend InputReportByteLength As Short
        Friend OutputReportByteLength As Short
        Friend FeatureReportByteLength As Short
        ''' <summary>
        ''' Reserved must stay exactly 17 shorts. With Sequential layout this keeps every following
        ''' count at the offset the native HIDP_CAPS uses.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)> Public Reserved() As Short
        Friend NumberLinkCollectionNodes As Short
        Friend NumberInputButtonCaps As Short
        Friend NumberInputValueCaps As Short
        Friend NumberInputDataIndices As Short
        Friend NumberOutputButtonCaps As Short
        Friend NumberOutputValueCaps As Short
        Friend NumberOutputDataIndices As Short
        Friend NumberFeatureButtonCaps As Short
        Friend NumberFeatureValueCaps As Short
        Friend NumberFeatureDataIndices As Short
    End Structure

    ' The HidP_ValueCaps structure contains information about the value
    ' controls of a specific top-level collection.
    ' See also HidP_GetValueCaps.
    ' HidP_ValueCaps has a bitfield that can't be represented in VB.NET.  So
    ' this structure declaration substitutes a short, BitField, for the bitfields.

    <StructLayout(LayoutKind.Sequential)> Friend Structure HidP_Value_Caps
        ''' <summary>
        ''' Field order and widths must follow the native structure exactly, because Sequential
        ''' layout places members in declaration order.
        ''' </summary>
        Friend UsagePage As Short
        Friend ReportID As Byte
        Friend IsAlias As Byte               ' boolean 
        ''' <summary>
        ''' One Short stands in for all the native bitfield bits, so individual flags have to be
        ''' masked out of it by hand.
        ''' </summary>
        Friend BitField As Short             ' unsigned
        Friend LinkCollection As Short       ' unsigned
        Friend LinkUsage As Short            ' unsigned
        Friend LinkUsagePage As Short        ' unsigned
        Friend IsRange As Byte               ' boolean 
        Friend IsStringRange As Byte         ' boolean 
        Friend IsDesignatorRange As Byte     ' boolean 
        Friend IsAbsolute As Byte            ' boolean 
        Friend HasNull As Byte               ' boolean 
        Friend Reserved As Byte              ' unsigned char'
        Friend BitSize As Short              ' unsigned
        Friend ReportCount As Short          ' unsigned
        Friend Reserved2 As Short            ' unsigned
        Friend Reserved3 As Short            ' unsigned
        Friend Reserved4 As Short            ' unsigned
        Friend Reserved5 As Short            ' unsigned
        Friend Reserved6 As Short            ' unsigned
        Friend UnitsExp As Integer           ' ULONG 
        Friend Units As Integer              ' ULONG 
        ''' <summary>
        ''' The native LONG is 32-bit on Windows, hence Integer rather than the 64-bit VB Long.
        ''' </summary>
        Friend LogicalMin As Integer         ' LONG 
        Friend LogicalMax As Integer         ' LONG 
        Friend PhysicalMin As Integer        ' LONG 
        Friend PhysicalMax As Integer        ' LONG 
        ''' <summary>
        ''' These are unsigned in native code, so values above 7FFF appear negative here, as with
        ''' the other Short fields.
        ''' </summary>
        Friend UsageMin As Short             ' unsigned
        Friend UsageMax As Short             ' unsigned
        Friend StringMin As Short            ' unsigned
        Friend StringMax As Short            ' unsigned
        Friend DesignatorMin As Short        ' unsigned
        Friend DesignatorMax As Short        ' unsigned
        Friend DataIndexMin As Short         ' unsigned
        Friend DataIndexMax As Short	     ' unsigned
    End Structure

End Class
