''' <summary>
''' Abstract base class for bus sensors. It holds the bus address and common TEDS fields, the bus
''' interface shared by all sensors, and the sensor's index in the scan list. Subclasses must
''' implement reading and writing TEDS to the sensor or to a file.
''' </summary>
Public MustInherit Class clIXRARIX1400Sensor

    Public Structure tBaseTeds

        Public MyAdr As Char

        Public Serial As String
        Public CalDate As Date
        Public Location As String
        Public UserStr As String

        Public ChkSum As Integer

    End Structure

    Public BaseTeds As tBaseTeds

    ''' <summary>
    ''' Stays False until set elsewhere; the cycle start methods call ReadTedsFromSensor while it is
    ''' False.
    ''' </summary>
    Public IsTedsValid As Boolean = False
    Public SensorIndex As Integer = -1

    Public Bif As clIXRARIX1400Bif

    Public MustOverride Sub ReadTedsFromSensor()
    Public MustOverride Sub WriteTedsToSensor()
    Public MustOverride Sub WriteTedsToSensor(ByVal SensAdr As Char)
    Public MustOverride Sub ReadTedsFromFile(ByVal FilePath As String, ByVal Serial As String)
    Public MustOverride Sub WriteTedsToFile(ByVal FilePath As String)

#Region " Constructor "

    Public Sub New(ByVal MyAdr As Char, ByVal BusInterface As clIXRARIX1400Bif)
        Me.BaseTeds.MyAdr = MyAdr
        Me.Bif = BusInterface
    End Sub

#End Region

#Region " Non-inheritable helper-routines "

    ''' <summary>
    ''' Reads a hex string as a signed 16-bit value, so "FFFF" parses as 65535 and becomes -1, while
    ''' "7FFF" stays 32767.
    ''' </summary>
    Protected Function ParseHexSigned(ByVal HexStr As String) As Int32
        Dim ParseVal = Int32.Parse(HexStr, Globalization.NumberStyles.AllowHexSpecifier)
        If ParseVal > 32767 Then : ParseVal -= 65536
        End If

        Return ParseVal
    End Function

#End Region

End Class
