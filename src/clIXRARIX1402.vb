' Talks to an IXRARIX1402 tilt sensor through the bus interface in Bif, and keeps its calibration
' record in Teds1402 plus the inherited BaseTeds and TiltTeds. ParseTedsFromString fills those
' fields from the 107-character record, whether it comes from the sensor's "e" reply or from a
' .tbk file, and TedsToString rebuilds the same layout for writing back. Before a write to the
' sensor, CalcTedsChecksum sets ChkSum so that the record's byte sum is a multiple of 256. Tilt
' readings are corrected with the mount offsets and the three-character MountStr, so a record must
' be loaded before TiltMeasurement uses mount information. The calibration functions change
' Teds1402 only in memory, and a write call is needed to store them.
Imports System.Globalization.NumberStyles

''' <summary>
''' Driver for the IXRARIX1402 tilt sensor. Its calibration record (TEDS) is a fixed 107-character text
''' that starts with "!" and is the same on the bus and in the backup file.
''' </summary>
Public Class clIXRARIX1402
    Inherits clIXRARIXTiltSensor
    ''' <summary>
    ''' Sensor-specific calibration values; serial, address, date, location, user text and checksum
    ''' are kept in BaseTeds, and the tilt centre and level tolerance in TiltTeds.
    ''' </summary>
    Public Teds1402 As tTeds1402

    ''' <summary>
    ''' The Integer members are written as 4 hex digits, so they must stay within 0 to FFFF. The
    ''' Short members and TmprOfs are written in two's complement, so -1 becomes "FFFF".
    ''' </summary>
    Public Structure tTeds1402
        Public CalOfsA As Integer
        Public CalSclA As Integer
        Public CalAlgA As Short
        Public CalOfsB As Integer
        Public CalSclB As Integer
        Public CalAlgB As Short
        Public CorrectA As Short
        Public CorrectB As Short
        Public TmprOfs As Integer
        Public TmprScl As Integer
        Public MountOfsA As Short
        Public MountOfsB As Short
        Public MountStr As String
    End Structure

    Public Sub New(ByVal MyAdr As Char, ByVal BusInterface As clIXRARIX1400Bif)
        MyBase.New(MyAdr, BusInterface)
    End Sub

    'Reading the Teds from the sensor
    Public Overrides Sub ReadTedsFromSensor()
        Dim TedsStr As String = ""
        Bif.Query("#" + BaseTeds.MyAdr + "e", TedsStr, 1000)
        ' The reply is taken to be the record without its leading "!", so one is prepended, and
        ' ParseTedsFromString then requires exactly 107 characters.
        ParseTedsFromString("!" + TedsStr)
        ' Validity here rests on the parse succeeding, because the checksum is not compared; a
        ' parse failure throws before this flag is set.
        IsTedsValid = True
    End Sub

    Public Overrides Sub WriteTedsToSensor()
        WriteTedsToSensor(BaseTeds.MyAdr)
    End Sub
    'Writing the Teds to the sensor
    Public Overrides Sub WriteTedsToSensor(ByVal SensAdr As Char)
        Dim Answer As String = ""
        ' The old checksum is zeroed so it does not count toward the sum; the new one tops the
        ' total up to a multiple of 256, as CalcTedsChecksum expects of a stored record.
        BaseTeds.ChkSum = 0
        Dim CsTmp As Integer = CalcTedsChecksum()
        ' For example, a sum of 200 gives ChkSum 56, and SumInt16(56) adds 56 to reach 256. A sum
        ' of 0 leaves ChkSum at 0, because a value of 256 would be summed as 1 + 0.
        If CsTmp <> 0 Then BaseTeds.ChkSum = 256 - CsTmp
        ' The command is a space, "#", the target address, "$", the record and a line feed, with a
        ' 2000 ms wait. SensAdr only addresses the command: the address inside the record is still
        ' BaseTeds.MyAdr.
        Bif.Query(" #" + SensAdr + "$" + TedsToString() + ControlChars.Lf, Answer, 2000)
        If Answer <> "OK" Then
            Throw New IXRARIX1400Exception("[WRT02] TEDS write error: " + Answer)
        End If
    End Sub

    Public Overrides Sub ReadTedsFromFile(ByVal FilePath As String, ByVal Serial As String)
        Dim TedsFileName As String = FilePath
        If Not TedsFileName.EndsWith("\") Then
            TedsFileName &= "\"
        End If
        ' The file name is the path, then "IXRARIX1402", the serial and ".tbk". A serial of "0042"
        ' gives "IXRARIX14020042.tbk".
        TedsFileName &= "IXRARIX1402" + Serial + ".tbk"

        Dim TedsFile As New System.IO.StreamReader(TedsFileName)
        Dim TedsStr As String = TedsFile.ReadToEnd
        TedsFile.Close()
        ' The file must hold exactly the 107-character record with no trailing line break, as
        ' WriteTedsToFile writes it; no checksum check is made and IsTedsValid is left unchanged.
        ParseTedsFromString(TedsStr)
    End Sub

    Public Overrides Sub WriteTedsToFile(ByVal FilePath As String)
        Dim TedsFileName As String = FilePath
        If Not TedsFileName.EndsWith("\") Then
            TedsFileName &= "\"
        End If
        TedsFileName &= "IXRARIX1402" + BaseTeds.Serial + ".tbk"

        Dim TedsFile As New System.IO.StreamWriter(TedsFileName)
        ' The record is written with the ChkSum already stored, while WriteTedsToSensor recomputes
        ' it first. The name uses BaseTeds.Serial, so ReadTedsFromFile must later be given that
        ' serial.
        TedsFile.Write(TedsToString())
        TedsFile.Close()


    End Sub
    'Measures tilt and temperature, invokes the TiltMeasured() event
    Public Overrides Sub BeginTiltMeasurement()
        Dim TiltX, TiltY, Temperature As Single
        TiltMeasurement(TiltX, TiltY, Temperature)
        ' Runs synchronously: the event is raised on the calling thread after the query returns,
        ' and a failed query throws before any event.
        RaiseTiltMeasuredEvent(SensorIndex, TiltX, TiltY, Temperature)
    End Sub
    Public Overrides Sub TiltMeasurement(ByRef TiltByX As Single, ByRef TiltByY As Single, ByRef Temperature As Single)
        TiltMeasurement(TiltByX, TiltByY, Temperature, False)
    End Sub
    Public Overrides Sub TiltMeasurement(ByRef TiltByX As Single, ByRef TiltByY As Single, ByRef Temperature As Single, ByVal IgnoreMountInfo As Boolean)
        Dim Answer As String = ""
        Dim RsTiltA, RsTiltB, RsTmpr As Integer
        ' The reply is expected as three 4-digit hex values separated by single spaces, "AAAA BBBB
        ' TTTT": tilt A, tilt B and temperature, each scaled by ten.
        Bif.Query("#" + BaseTeds.MyAdr + "m", Answer, 1500)

        If Answer.Length <> 4 + 1 + 4 + 1 + 4 Then
            Throw New IXRARIX1400Exception("[RMT03] Answer format error: " + Answer)
        End If

        ' The length check above guarantees 14 characters, so these Substring calls stay in range
        ' even though Or evaluates both sides.
        If Answer.Substring(4, 1) <> " " Or Answer.Substring(9, 1) <> " " Then
            Throw New IXRARIX1400Exception("[RMT02] Answer format error: " + Answer)
        End If

        Try
            RsTiltA = ParseHexSigned(Answer.Substring(0, 4))
            RsTiltB = ParseHexSigned(Answer.Substring(5, 4))
            RsTmpr = ParseHexSigned(Answer.Substring(10, 4))

        Catch ex As Exception
            Throw New IXRARIX1400Exception("[RMT03] Answer format error: " + Answer)
        End Try
        If Not IgnoreMountInfo Then
            ' MountStr(2) chooses the axis mapping. "L" takes X from tilt B and Y from tilt A, and
            ' the other allowed value, "S", takes X from A and Y from B. MountStr(1) sets the sign
            ' of X and MountStr(0) the sign of Y, and each mount offset stays with its own
            ' channel.
            If Teds1402.MountStr(2) = "L" Then
                If Teds1402.MountStr(1) = "-" Then
                    ' With MountStr "+-L", RsTiltB 120 and MountOfsB 20, TiltByX is -(120 - 20) /
                    ' 10 = -10.0.
                    TiltByX = (-1 * (RsTiltB - Teds1402.MountOfsB)) / 10
                Else
                    TiltByX = (1 * (RsTiltB - Teds1402.MountOfsB)) / 10
                End If

                If Teds1402.MountStr(0) = "-" Then
                    TiltByY = (-1 * (RsTiltA - Teds1402.MountOfsA)) / 10
                Else
                    TiltByY = (1 * (RsTiltA - Teds1402.MountOfsA)) / 10
                End If

            Else
                If Teds1402.MountStr(1) = "-" Then
                    TiltByX = (-1 * (RsTiltA - Teds1402.MountOfsA)) / 10
                Else
                    TiltByX = (1 * (RsTiltA - Teds1402.MountOfsA)) / 10
                End If
                If Teds1402.MountStr(0) = "-" Then
                    TiltByY = (-1 * (RsTiltB - Teds1402.MountOfsB)) / 10
                Else
                    TiltByY = (1 * (RsTiltB - Teds1402.MountOfsB)) / 10
                End If
            End If
        Else
            ' Ignoring the mount keeps the "L" axis mapping with positive signs, but the mount
            ' offsets are still subtracted.
            TiltByX = (1 * (RsTiltB - Teds1402.MountOfsB)) / 10
            TiltByY = (1 * (RsTiltA - Teds1402.MountOfsA)) / 10
        End If
        ' Temperature is only divided by ten; TmprOfs and TmprScl are not applied here.
        Temperature = RsTmpr / 10
    End Sub
    Public Overrides Sub ReadRawvalues(ByRef RawTiltA As Integer, ByRef RawTiltB As Integer, ByRef RawTemperature As Integer)
        Dim Answer As String = ""
        ' Uses the "c" command with a 200 ms wait. Unlike TiltMeasurement, the values are parsed
        ' as unsigned, 0 to 65535, and no mount or offset correction is made.
        Bif.Query("#" + BaseTeds.MyAdr + "c", Answer, 200)
        If Answer.Length <> 4 + 1 + 4 + 1 + 4 OrElse Answer.Substring(4, 1) <> " " OrElse Answer.Substring(9, 1) <> " " Then
            Throw New IXRARIX1400Exception("[RRV02] Answer format error: " + Answer)
        End If
        Try
            RawTiltA = Integer.Parse(Answer.Substring(0, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            RawTiltB = Integer.Parse(Answer.Substring(5, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            RawTemperature = Integer.Parse(Answer.Substring(10, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
        Catch ex As Exception
            Throw New IXRARIX1400Exception("[RRV03] Answer format error: " + Answer)
        End Try
    End Sub

#Region "TEDS format handling"
    ''' <summary>
    ''' Record layout by character index: 0 is "!"; 1 to 60 hold fifteen 4-digit hex fields in the
    ''' order below; 61 checksum; 65 serial (4); 69 address (1); 70 date (10); 80 location (16); 96
    ''' mount (3); 99 user text (8), which ends at 107.
    ''' </summary>
    Private Sub ParseTedsFromString(ByVal s As String)
        If s.Length <> 107 OrElse s.Substring(0, 1) <> "!" Then
            fTVmain.Log("[TEDS01] Teds format error")
            Throw New IXRARIX1400Exception("[TEDS01] Teds format error")
        End If

        Try
            ' Each field is stored as soon as it is parsed, so a failure part way leaves the
            ' earlier fields already replaced.
            Teds1402.CalOfsA = Integer.Parse(s.Substring(1, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            Teds1402.CalSclA = Integer.Parse(s.Substring(5, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            Teds1402.CalAlgA = ParseHexSigned(s.Substring(9, 4))
            Teds1402.CalOfsB = Integer.Parse(s.Substring(13, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            Teds1402.CalSclB = Integer.Parse(s.Substring(17, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            Teds1402.CalAlgB = ParseHexSigned(s.Substring(21, 4))
            Teds1402.CorrectA = ParseHexSigned(s.Substring(25, 4))
            Teds1402.CorrectB = ParseHexSigned(s.Substring(29, 4))
            Teds1402.TmprOfs = ParseHexSigned(s.Substring(33, 4))
            Teds1402.TmprScl = Integer.Parse(s.Substring(37, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            Teds1402.MountOfsA = ParseHexSigned(s.Substring(41, 4))
            Teds1402.MountOfsB = ParseHexSigned(s.Substring(45, 4))
            ' Centre and level tolerance are stored in tenths; a stored 0019 gives LevelTol 2.5.
            TiltTeds.CenterX = ParseHexSigned(s.Substring(49, 4)) * 0.1
            TiltTeds.CenterY = ParseHexSigned(s.Substring(53, 4)) * 0.1
            TiltTeds.LevelTol = Integer.Parse(s.Substring(57, 4), System.Globalization.NumberStyles.AllowHexSpecifier) * 0.1
            BaseTeds.ChkSum = Integer.Parse(s.Substring(61, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
        Catch
            fTVmain.Log("[TEDS04] Teds number format error")
            Throw New IXRARIX1400Exception("[TEDS04] Teds number format error")
        End Try
        BaseTeds.Serial = s.Substring(65, 4)
        BaseTeds.MyAdr = s.Substring(69, 1)
        Try
            ' Date.Parse uses the current culture, while TedsToString always writes yyyy-MM-dd.
            BaseTeds.CalDate = Date.Parse(s.Substring(70, 10))
        Catch ex As Exception
            fTVmain.Log("[TEDS02] Teds date format error")
            Throw New IXRARIX1400Exception("[TEDS02] Teds date format error")
        End Try
        BaseTeds.Location = s.Substring(80, 16).TrimEnd(" ")
        Teds1402.MountStr = s.Substring(96, 3)
        ' The mount must be "+" or "-" for the Y sign, then "+" or "-" for the X sign, then "L" or
        ' "S", which are the cases TiltMeasurement distinguishes.
        If (Teds1402.MountStr.Substring(0, 1) <> "+" And Teds1402.MountStr.Substring(0, 1) <> "-") Or _
            (Teds1402.MountStr.Substring(1, 1) <> "+" And Teds1402.MountStr.Substring(1, 1) <> "-") Or _
            (Teds1402.MountStr.Substring(2, 1) <> "L" And Teds1402.MountStr.Substring(2, 1) <> "S") Then
            fTVmain.Log("[TEDS03] Teds mount format error")
            Throw New IXRARIX1400Exception("[TEDS03] Teds mount format error")
        End If
        BaseTeds.UserStr = s.Substring(99, 8).TrimEnd(" ")
        Return
    End Sub
    ''' <summary>
    ''' Builds the record in the layout ParseTedsFromString reads. Text fields are padded with
    ''' spaces and cut to width, and Short values print negatives in two's complement: CenterX -0.5
    ''' becomes -5 and then "FFFB".
    ''' </summary>
    Private Function TedsToString() As String
        Dim Result As String = "!"
        Result &= Teds1402.CalOfsA.ToString("X04")
        Result &= Teds1402.CalSclA.ToString("X04")
        Result &= Teds1402.CalAlgA.ToString("X04")
        Result &= Teds1402.CalOfsB.ToString("X04")
        Result &= Teds1402.CalSclB.ToString("X04")
        Result &= Teds1402.CalAlgB.ToString("X04")
        Result &= Teds1402.CorrectA.ToString("X04")
        Result &= Teds1402.CorrectB.ToString("X04")
        Result &= CType(Teds1402.TmprOfs, Short).ToString("X04")
        Result &= Teds1402.TmprScl.ToString("X04")
        Result &= Teds1402.MountOfsA.ToString("X04")
        Result &= Teds1402.MountOfsB.ToString("X04")
        Result &= CType(ToInteger(10 * TiltTeds.CenterX), Short).ToString("X04")
        Result &= CType(ToInteger(10 * TiltTeds.CenterY), Short).ToString("X04")
        Result &= CType(ToInteger(10 * TiltTeds.LevelTol), Short).ToString("X04")
        Result &= BaseTeds.ChkSum.ToString("X04")
        Result &= (BaseTeds.Serial + "    ").Substring(0, 4)
        Result &= (BaseTeds.MyAdr + " ").Substring(0, 1)
        Result &= BaseTeds.CalDate.ToString("yyyy-MM-dd")
        Result &= (BaseTeds.Location & "                ").Substring(0, 16)
        Result &= (Teds1402.MountStr & "   ").Substring(0, 3)
        Result &= (BaseTeds.UserStr & "        ").Substring(0, 8)
        Return Result
    End Function
    ''' <summary>
    ''' Sums the record's binary values, not its hex characters. Each 16-bit field adds its high and
    ''' low byte and each text field its character codes, each part reduced modulo 256, and the
    ''' leading "!" is not counted. Text is padded exactly as in TedsToString, so the sum matches
    ''' the written record.
    ''' </summary>
    Public Function CalcTedsChecksum() As Integer
        Dim Result As Long = 0
        Result += SumInt16(Teds1402.CalOfsA)
        Result += SumInt16(Teds1402.CalSclA)
        Result += SumInt16(Teds1402.CalAlgA)
        Result += SumInt16(Teds1402.CalOfsB)
        Result += SumInt16(Teds1402.CalSclB)
        Result += SumInt16(Teds1402.CalAlgB)
        Result += SumInt16(Teds1402.CorrectA)
        Result += SumInt16(Teds1402.CorrectB)
        Result += SumInt16(Teds1402.TmprOfs)
        Result += SumInt16(Teds1402.TmprScl)
        Result += SumInt16(Teds1402.MountOfsA)
        Result += SumInt16(Teds1402.MountOfsB)
        ' The derived fields are rounded through ToInteger as TedsToString rounds them, so the sum
        ' covers the values actually written.
        Result += SumInt16(CShort(ToInteger(10.0 * TiltTeds.CenterX)))
        Result += SumInt16(CShort(ToInteger(10.0 * TiltTeds.CenterY)))
        Result += SumInt16(CShort(ToInteger(10.0 * TiltTeds.LevelTol)))
        Result += SumInt16(BaseTeds.ChkSum)
        Result += SumStr((BaseTeds.Serial + "    ").Substring(0, 4))
        Result += SumStr(BaseTeds.MyAdr)
        Result += SumStr(BaseTeds.CalDate.ToString("yyyy-MM-dd"))
        Result += SumStr((BaseTeds.Location & "                ").Substring(0, 16))
        Result += SumStr((Teds1402.MountStr & "   ").Substring(0, 3))
        Result += SumStr((BaseTeds.UserStr & "        ").Substring(0, 8))
        Return Result Mod 256
    End Function
    ''' <summary>
    ''' Rounds half away from zero: 12.5 gives 13 and -12.5 gives -13.
    ''' </summary>
    Private Function ToInteger(ByVal x As Single) As Integer
        If x >= 0 Then
            x = Fix(x + 0.5)
        Else
            x = Fix(x - 0.5)
        End If
        Return x
    End Function
    Private Shared Function SumStr(ByVal s As String) As Long
        Dim i As Integer
        Dim Result As Long = 0
        For i = 0 To s.Length - 1
            Result += Asc(s(i))
        Next
        Return Result Mod 256
    End Function
    Private Function SumInt16(ByVal i As Integer) As Integer
        ' Negatives are first taken as 16-bit two's complement. For example, -1 becomes 65535, so
        ' 255 + 255 = 510 gives 254, and 0x1234 gives 0x12 + 0x34 = 70.
        If i < 0 Then
            i += 65536
        End If
        Dim Result As Long = i \ 256 + i Mod 256
        Return CType(Result Mod 256, Integer)
    End Function

#End Region

#Region "Calibration"
    ''' <summary>
    ''' The offset is taken directly from raw(1). The scale is the mean of (raw - offset) /
    ''' sin(angle) at reference angles ref(0) and ref(2), in degrees, so neither angle may be zero.
    ''' For raw 10000, 8000, 6000 and ref(0) 30, ref(2) -30, both terms are 2000 / 0.5 = 4000, so
    ''' CalSclA is 4000.
    ''' </summary>
    Public Function CalibrateTiltA(ByVal num As Integer, ByVal ref() As Single, ByVal raw() As Integer, ByRef errs As String) As Boolean
        CalibrateTiltA = False
        'Offset
        Teds1402.CalOfsA = raw(1)
        'Scale
        Dim CalSclA0, CalSclA2 As Double
        CalSclA0 = _
         (raw(0) - Teds1402.CalOfsA) / Math.Sin((3.1415926 / 180) * ref(0))
        CalSclA2 = _
         (raw(2) - Teds1402.CalOfsA) / Math.Sin((3.1415926 / 180) * ref(2))
        ' Math.Round rounds the sum before halving, and the halved Double is rounded again when it
        ' is converted to Integer.
        Teds1402.CalSclA = Math.Round(CalSclA0 + CalSclA2) / 2
        Teds1402.CalAlgA = 0
        CalibrateTiltA = True
    End Function
    ''' <summary>
    ''' Same method as CalibrateTiltA, applied to channel B.
    ''' </summary>
    Public Function CalibrateTiltB(ByVal num As Integer, ByVal ref() As Single, ByVal raw() As Integer, ByRef errs As String) As Boolean
        CalibrateTiltB = False
        'Offset
        Teds1402.CalOfsB = raw(1)
        'Scale
        Dim CalSclB0, CalSclB2 As Double
        CalSclB0 = _
         (raw(0) - Teds1402.CalOfsB) / Math.Sin((3.1415926 / 180) * ref(0))
        CalSclB2 = _
         (raw(2) - Teds1402.CalOfsB) / Math.Sin((3.1415926 / 180) * ref(2))
        Teds1402.CalSclB = Math.Round(CalSclB0 + CalSclB2) / 2
        Teds1402.CalAlgB = 0
        CalibrateTiltB = True
    End Function
    ''' <summary>
    ''' Two-point linear fit, so raw(0) and raw(1) must differ. TmprScl holds degrees per count
    ''' times 10 with 16 fractional bits, and TmprOfs holds the offset in tenths, matching the
    ''' formula in CalibrateTemperatureOffset. For ref 20 and 30 at raw 1000 and 1200, Scale is
    ''' 0.05, TmprScl 32768 and TmprOfs 300, so raw 1200 gives (600 - 300) / 10 = 30.
    ''' </summary>
    Public Function CalibrateTemperature(ByVal num As Integer, ByVal ref() As Single, ByVal raw() As Integer, ByRef errs As String) As Boolean
        CalibrateTemperature = False
        Dim Scale, Offset As Double
        Scale = (ref(0) - ref(1)) / (raw(0) - raw(1))
        ' TmprScl must stay within FFFF to be written, which limits Scale to just under 0.1 degree
        ' per count.
        Teds1402.TmprScl = CType(Scale * 65536 * 10, Int32)
        Offset = ((Scale * raw(0) - ref(0)))
        Offset = (Offset * 10)
        Teds1402.TmprOfs = CType(Offset, Int32)
        CalibrateTemperature = True
    End Function
    Public Function CalibrateTemperatureOffset(ByVal ref As Single, ByVal raw As Integer) As Boolean
        CalibrateTemperatureOffset = False
        Dim UseTemp As Single

        ' A reference outside 15 to 30 returns False and changes nothing.
        If ref < 15 Or ref > 30 Then
            Exit Function
        End If

        ' Raising TmprOfs by ten times the error lowers the computed temperature by exactly that
        ' error. UseTemp 22.3 against ref 22.0 gives tmp 3, and the next computation gives 22.0.
        UseTemp = ((raw * Teds1402.TmprScl) / 65536 - Teds1402.TmprOfs) / 10
        Dim tmp As Int32 = Math.Floor(((UseTemp - ref) * 10) + 0.5)
        Teds1402.TmprOfs += tmp

        CalibrateTemperatureOffset = True

    End Function


#End Region


End Class
