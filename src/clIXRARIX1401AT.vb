''' <summary>
''' Reads, writes and converts the calibration record (TEDS) of a two-axis tilt sensor, and turns
''' its measurement replies into tilts and a temperature. Every exchange goes through Bif.Query as a
''' short ASCII command: "#", the sensor address and a command letter. Integer fields travel as four
''' hex digits and strings as plain text, each field picked by one of the tag constants.
''' ReadTedsFromSensor or ReadTedsFromFile fill Teds1401AT, TiltTeds and BaseTeds, and the write,
''' measurement and calibration methods then work on that shared state. The calibration methods
''' change only the in-memory record, so WriteTedsToSensor has to follow before the sensor uses the
''' new values.
''' </summary>
Public Class clIXRARIX1401AT
    Inherits clIXRARIXTiltSensor

    ''' <summary>
    ''' Tag numbers go into read and write commands as two hex digits, so tag 16 is sent as "10".
    ''' Each ...len constant is the longest text accepted for the string field with the matching
    ''' tag.
    ''' </summary>
    Private Const cUSEROFSAtag As Short = 16
    Private Const cUSEROFSBtag As Short = 17
    Private Const cLOCATIONtag As Short = 6
    Private Const cLOCATIONlen As Short = 8
    Private Const cMOUNTSTRtag As Short = 18
    Private Const cMOUNTSTRlen As Short = 4
    Private Const cCALDATtag As Short = 5
    Private Const cCALDATlen As Short = 10
    Private Const cCALOFSatag As Short = 7
    Private Const cCALOFSbtag As Short = 10
    Private Const cCALSKLatag As Short = 8
    Private Const cCALSKLbtag As Short = 11
    Private Const cCALALGatag As Short = 9
    Private Const cCALALGbtag As Short = 12
    Private Const cDUMIDtag As Short = 19
    Private Const cDUMIDlen As Short = 4
    Private Const cMYADRtag As Short = 1
    Private Const cSERIAL1tag As Short = 2
    Private Const cSERIAL2tag As Short = 3
    Private Const cCHKSUMtag As Short = 4
    Private Const cTMPOFStag As Short = 13
    Private Const cTMPCOMPtag As Short = 14
    Private Const cCENTERXtag As Short = 20
    Private Const cCENTERYtag As Short = 21
    Private Const cAVGTOLtag As Short = 15

    ' TEDS structure for sensor-specific part
    Structure tTeds1401AT
        ''' <summary>
        ''' CalOfs and CalScl are held as Integer but always travel to the sensor and the file as
        ''' 16-bit values. TmprCompA and TmprCompB are the two signed bytes of one shared 16-bit
        ''' sensor field.
        ''' </summary>
        Dim CalOfsA, CalSclA As Integer
        Dim CalAlgA As Short
        Dim CalOfsB, CalSclB As Integer
        Dim CalAlgB As Short
        Dim TmprOfs As Short
        Dim TmprCompA, TmprCompB As Short
        Dim MountOfsA, MountOfsB As Short
        Dim NumberAverages As Integer
        Dim MountStr As String
    End Structure

    ' specific TEDS data
    Public Teds1401AT As tTeds1401AT

    Public Sub New(ByVal MyAdr As Char, ByVal BusInterface As clIXRARIX1400Bif)

        MyBase.New(MyAdr, BusInterface)

    End Sub

    Public Overrides Sub ReadTedsFromSensor()

        Dim tx As String
        ' The "i" reply must be at least 10 characters long, because the 4-character serial is
        ' taken from offset 6.
        Bif.Query("#" + BaseTeds.MyAdr + "i", tx, 500)
        BaseTeds.Serial = tx.Substring(6, 4)

        ' Each ReadSensInt is a separate bus round trip. Any failing query throws out of this
        ' method before IsTedsValid is set.
        Teds1401AT.CalOfsA = ReadSensInt(cCALOFSatag)
        Teds1401AT.CalSclA = ReadSensInt(cCALSKLatag)
        Teds1401AT.CalAlgA = ReadSensInt(cCALALGatag)
        Teds1401AT.CalOfsB = ReadSensInt(cCALOFSbtag)
        Teds1401AT.CalSclB = ReadSensInt(cCALSKLbtag)
        Teds1401AT.CalAlgB = ReadSensInt(cCALALGbtag)
        Teds1401AT.MountOfsA = ReadSensInt(cUSEROFSAtag)
        Teds1401AT.MountOfsB = ReadSensInt(cUSEROFSBtag)
        Teds1401AT.TmprOfs = ReadSensInt(cTMPOFStag)
        ' This tag packs two signed bytes: TmprCompA in the high byte and TmprCompB in the low
        ' byte. ReadSensInt returns a signed value, so it is first lifted to 0..65535. Example:
        ' reply FE05 reads as -507, becomes 65029, and splits into A = 254 → -2 and B = 5.
        Dim tc As Integer = ReadSensInt(cTMPCOMPtag)
        If tc < 0 Then
            tc = tc + 65536
        End If
        Teds1401AT.TmprCompA = tc \ 256
        Teds1401AT.TmprCompB = tc Mod 256
        If Teds1401AT.TmprCompA > 127 Then Teds1401AT.TmprCompA -= 256
        If Teds1401AT.TmprCompB > 127 Then Teds1401AT.TmprCompB -= 256
        ' Centers are stored in tenths, so a stored 123 becomes 12.3.
        TiltTeds.CenterX = ReadSensInt(cCENTERXtag) / 10
        TiltTeds.CenterY = ReadSensInt(cCENTERYtag) / 10
        ' The high byte holds the level tolerance in tenths and the low byte holds the number of
        ' averages. Example: 0x1908 = 6408 gives NumberAverages 8 and LevelTol 25 / 10 = 2.5.
        Dim i As Integer = ReadSensInt(cAVGTOLtag)
        If i < 0 Then i = i + 65536
        Teds1401AT.NumberAverages = i Mod 256
        TiltTeds.LevelTol = (i \ 256) / 10

        ' The stored checksum is only copied here; nothing compares it with CalcTedsChecksum.
        BaseTeds.ChkSum = ReadSensInt(cCHKSUMtag)
        Teds1401AT.MountStr = ReadSensStr(cMOUNTSTRtag, cMOUNTSTRlen)
        ' DateTime.Parse throws if the stored text is not a date. WriteTedsToSensor stores it as
        ' yyyy-MM-dd.
        BaseTeds.CalDate = DateTime.Parse(ReadSensStr(cCALDATtag, cCALDATlen))
        BaseTeds.Location = ReadSensStr(cLOCATIONtag, cLOCATIONlen)
        ' Strings come back at most as long as their field, and any padding spaces are cut off.
        BaseTeds.Location = BaseTeds.Location.TrimEnd(" ")
        BaseTeds.UserStr = ReadSensStr(cDUMIDtag, cDUMIDlen)
        BaseTeds.UserStr = BaseTeds.UserStr.TrimEnd(" ")

        ' The record counts as valid before the update prompt, so it stays valid whether the user
        ' cancels or the write fails.
        IsTedsValid = True

        ' Update from old Version of TiltView-Software:
        If TiltTeds.LevelTol < 0.5 Then
            ' The message box blocks until the user answers. On OK, LevelTol becomes 2.5 in memory
            ' and the whole record is rewritten. A failed write is only reported and not rethrown,
            ' so the read still completes with LevelTol at 2.5.
            If MsgBox("New Version of TiltView requires TEDS-Update." + ControlChars.CrLf + _
                    "OK to update sensor now?", _
                    MsgBoxStyle.OkCancel + MsgBoxStyle.Exclamation + MsgBoxStyle.DefaultButton1, "TEDS Update") = MsgBoxResult.Ok Then
                TiltTeds.LevelTol = 2.5
                Try
                    WriteTedsToSensor()
                    MsgBox("Update was successfull.", MsgBoxStyle.Information, "TEDS Update")
                Catch ex As Exception
                    MsgBox("Automatic Update failed. Please change value TOLERANCE to > 0.5!", MsgBoxStyle.Critical, "Error")
                End Try
            End If
        End If

    End Sub


    ''' <summary>
    ''' The reply is four hex digits, and values above 32767 are folded to negative.
    ''' </summary>
    Private Function ReadSensInt(ByVal tag As Short) As Short

        Dim tx As String
        Dim cmd As String = "#" + BaseTeds.MyAdr + "e" + tag.ToString("X2")

        Bif.Query(cmd, tx, 500)
        ' The reply is read as hex. Example: "FFFE" gives 65534, which is then folded to -2.
        Dim l As Integer = Val("&H" + tx)
        If l > 32767 Then l -= 65536
        Return l

    End Function


    ''' <summary>
    ''' A length of zero skips the query and returns "". A reply longer than ln throws RDT04. A
    ''' shorter reply is returned as-is without padding, so callers trim it themselves.
    ''' </summary>
    Private Function ReadSensStr(ByVal tag As Short, ByVal ln As Short) As String

        Dim tx As String
        Dim rv As String = ""
        If ln <> 0 Then
            Dim cmd As String = "#" + BaseTeds.MyAdr + "s" + tag.ToString("X2")
            Bif.Query(cmd, tx, 1000)
            If tx.Length > ln Then Throw New IXRARIX1400Exception("[RDT04] Answer too long")
            rv = tx
        End If
        Return rv

    End Function


    ''' <summary>
    ''' Writes back to the bus address the sensor already has.
    ''' </summary>
    Public Overrides Sub WriteTedsToSensor()
        WriteTedsToSensor(BaseTeds.MyAdr)
    End Sub

    ''' <summary>
    ''' SensAdr only selects which bus address receives the commands. The address stored last is
    ''' BaseTeds.MyAdr, so a sensor reached at one address can be given another.
    ''' </summary>
    Public Overrides Sub WriteTedsToSensor(ByVal SensAdr As Char)

        ' TEDS data into sensor
        Dim i As Integer = Asc(BaseTeds.Serial.Chars(0)) + 256 * Asc(BaseTeds.Serial.Chars(1))
        If i >= 32768 Then i -= 65536
        WriteSensInt(SensAdr, cSERIAL1tag, CType(i, Short))
        i = Asc(BaseTeds.Serial.Chars(2)) + 256 * Asc(BaseTeds.Serial.Chars(3))
        If i >= 32768 Then i -= 65536
        WriteSensInt(SensAdr, cSERIAL2tag, CType(i, Short))

        ' A tolerance out of range falls back to 2.5, so 10 * LevelTol fits the high byte (at most
        ' 255). Example: 2.5 with 8 averages packs as 25 * 256 + 8 = 6408.
        If (TiltTeds.LevelTol <= 0) Or (TiltTeds.LevelTol > 25.5) Then TiltTeds.LevelTol = 2.5
        Dim lt As Short = CType(ToInteger(10 * TiltTeds.LevelTol), Short)
        i = 256 * lt + Teds1401AT.NumberAverages
        If i >= 32768 Then i -= 65536
        WriteSensInt(SensAdr, cAVGTOLtag, CType(i, Short))

        ' CType to Short throws OverflowException when an Integer field lies outside
        ' -32768..32767.
        WriteSensInt(SensAdr, cCALOFSatag, CType(Teds1401AT.CalOfsA, Short))
        WriteSensInt(SensAdr, cCALSKLatag, CType(Teds1401AT.CalSclA, Short))
        WriteSensInt(SensAdr, cCALALGatag, Teds1401AT.CalAlgA)
        WriteSensInt(SensAdr, cCALOFSbtag, CType(Teds1401AT.CalOfsB, Short))
        WriteSensInt(SensAdr, cCALSKLbtag, CType(Teds1401AT.CalSclB, Short))
        WriteSensInt(SensAdr, cCALALGbtag, Teds1401AT.CalAlgB)
        WriteSensInt(SensAdr, cTMPOFStag, Teds1401AT.TmprOfs)
        Dim j As Integer
        ' Packs the two compensation bytes back into one word, the reverse of the unpacking in
        ' ReadTedsFromSensor: A = -2, B = 5 gives 254 * 256 + 5 = 65029, written as -507.
        i = Teds1401AT.TmprCompA : If i < 0 Then i += 256
        j = Teds1401AT.TmprCompB : If j < 0 Then j += 256
        i = 256 * i + j
        If i >= 32768 Then i -= 65536
        WriteSensInt(SensAdr, cTMPCOMPtag, CType(i, Short))
        WriteSensInt(SensAdr, cUSEROFSAtag, Teds1401AT.MountOfsA)
        WriteSensInt(SensAdr, cUSEROFSBtag, Teds1401AT.MountOfsB)
        Debug.WriteLine("Start Center")
        WriteSensInt(SensAdr, cCENTERXtag, CType(ToInteger(10 * TiltTeds.CenterX), Short))
        WriteSensInt(SensAdr, cCENTERYtag, CType(ToInteger(10 * TiltTeds.CenterY), Short))

        ' WriteSensStr cuts each string to its field length before sending.
        WriteSensStr(SensAdr, cMOUNTSTRtag, cMOUNTSTRlen, Teds1401AT.MountStr)
        ' yyyy-MM-dd always gives 10 characters, which matches cCALDATlen.
        WriteSensStr(SensAdr, cCALDATtag, cCALDATlen, BaseTeds.CalDate.ToString("yyyy-MM-dd"))
        WriteSensStr(SensAdr, cLOCATIONtag, cLOCATIONlen, BaseTeds.Location)
        WriteSensStr(SensAdr, cDUMIDtag, cDUMIDlen, BaseTeds.UserStr)

        ' calculate new checksum
        WriteSensInt(SensAdr, cCHKSUMtag, CalcTedsChecksum)

        ' Letzter Schritt: Adresse einschreiben, damit Gatefunktion aktiv wird
        WriteSensInt(SensAdr, cMYADRtag, CType(Asc(BaseTeds.MyAdr), Short))

    End Sub


    ''' <summary>
    ''' The upper-case "E" writes, while "e" reads. The value is sent as the four hex digits of its
    ''' 16-bit form, so -2 goes out as FFFE. Any reply other than "OK" throws WRI04.
    ''' </summary>
    Private Function WriteSensInt(ByVal sadr As Char, ByVal tag As Short, ByVal val As Short) As Boolean

        Dim tx As String

        ' hexadezimal encodieren
        Dim cmd As String = "#" + sadr + "E" + tag.ToString("X2")
        cmd += val.ToString("X4")

        Bif.Query(cmd, tx, 1000)
        If tx <> "OK" Then Throw New IXRARIX1400Exception("[WRI04] TEDS write int error: " + tx)

    End Function


    ''' <summary>
    ''' Text longer than l is cut, and a line feed ends the text. Example: Location "Hall" with l =
    ''' 8 is sent as "Hall" plus LF. Any reply other than "OK" throws WRS02.
    ''' </summary>
    Private Sub WriteSensStr(ByVal sadr As Char, ByVal tag As Short, ByVal l As Short, ByVal s As String)

        Dim tx As String

        If Len(s) < l Then l = Len(s)
        Dim cmd As String = "#" + sadr + "S" + tag.ToString("X2")
        cmd += s.Substring(0, l) + ControlChars.Lf
        Bif.Query(cmd, tx, 2000)
        If tx <> "OK" Then Throw New IXRARIX1400Exception("[WRS02] TEDS write string error: " + tx)

    End Sub

    ''' <summary>
    ''' Rounds half away from zero: 2.5 gives 3, -2.5 gives -3, and 12.4 gives 12.
    ''' </summary>
    Private Function ToInteger(ByVal x As Single) As Integer
        If x >= 0 Then
            x = Microsoft.VisualBasic.Fix(x + 0.5)
        Else
            x = Microsoft.VisualBasic.Fix(x - 0.5)
        End If
        Return CType(x, Integer)
    End Function

    ''' <summary>
    ''' Adds the high and low bytes of the 16-bit form, modulo 256. Example: -2 → 65534 → 255 + 254
    ''' = 509 → 253.
    ''' </summary>
    Private Function SumInt16(ByVal i As Integer) As Integer

        If i < 0 Then i = 65536 + i
        Dim ii As Long
        ii = i \ 256 + i Mod 256
        Return CType(ii Mod 256, Integer)

    End Function


    ''' <summary>
    ''' Only the calibration and temperature fields count toward the checksum. Mount offsets,
    ''' centers, tolerance and strings do not. The result brings the byte sum of the covered fields
    ''' plus the checksum to 0 modulo 256: a sum of 300 leaves 44, so the checksum is 212.
    ''' </summary>
    Function CalcTedsChecksum() As Byte

        Dim ck As Long = 0

        ck += SumInt16(Teds1401AT.CalOfsA)
        ck += SumInt16(Teds1401AT.CalSclA)
        ck += SumInt16(Teds1401AT.CalAlgA)
        ck += SumInt16(Teds1401AT.CalOfsB)
        ck += SumInt16(Teds1401AT.CalSclB)
        ck += SumInt16(Teds1401AT.CalAlgB)
        ck += SumInt16(Teds1401AT.TmprOfs)
        Dim i As Integer
        ' The compensation bytes are added as unsigned bytes, the same as their packed form on the
        ' sensor.
        i = Teds1401AT.TmprCompA : If i < 0 Then i += 256
        ck += i
        i = Teds1401AT.TmprCompB : If i < 0 Then i += 256
        ck += i

        ck = ck Mod 256
        If ck <> 0 Then ck = 256 - ck
        Debug.WriteLine("Chksum:" + ck.ToString())
        Return CType(ck, Byte)

    End Function

    ' ----------------------------------------------------------- ->
    ' Sensor File operations -----------------------------------> 
    ' ----------------------------------------------------------- ->

    Public Overrides Sub ReadTedsFromFile(ByVal FilePath As String, ByVal Serial As String)

        ' The file name is fixed per serial and joined with a backslash. StreamReader throws if
        ' the file is missing, and the content must follow the 96-character layout of
        ' ParseTedsFromString.
        Dim path As String = FilePath
        If Not path.EndsWith("\") Then path += "\"
        path += "IXRARIX1401AT" + Serial + ".tbk"

        Dim sdat As System.IO.StreamReader = New System.IO.StreamReader(path)
        Dim tx As String = sdat.ReadToEnd()
        sdat.Close()

        ParseTedsFromString(tx)

    End Sub


    ''' <summary>
    ''' StreamWriter replaces any existing backup for the same serial.
    ''' </summary>
    Public Overrides Sub WriteTedsToFile(ByVal FilePath As String)

        Dim path As String = FilePath
        If Not path.EndsWith("\") Then path += "\"
        path += "IXRARIX1401AT" + BaseTeds.Serial + ".tbk"

        Dim sdat As System.IO.StreamWriter = New System.IO.StreamWriter(path)
        sdat.Write(TedsToString)
        sdat.Close()

    End Sub

    ' ----------------------------------------------------------- ->
    ' Measurement ----------------------------------------------> 
    ' ----------------------------------------------------------- ->

    Public Overrides Sub BeginTiltMeasurement()

        ' Measures synchronously and then raises the event with this sensor's SensorIndex. If the
        ' measurement throws, no event is raised.
        Dim tbx As Single
        Dim tby As Single
        Dim t As Single

        TiltMeasurement(tbx, tby, t)
        RaiseTiltMeasuredEvent(SensorIndex, tbx, tby, t)

    End Sub

    ''' <summary>
    ''' This overload always applies the mount orientation and offsets.
    ''' </summary>
    Public Overrides Sub TiltMeasurement(ByRef TiltByX As Single, ByRef TiltByY As Single, ByRef Temperature As Single)
        Call TiltMeasurement(TiltByX, TiltByY, Temperature, False)
    End Sub

    Public Overrides Sub TiltMeasurement(ByRef TiltByX As Single, ByRef TiltByY As Single, ByRef Temperature As Single, ByVal IgnoreMountInfo As Boolean)

        Dim tx As String
        ' The "m" reply must be 14 characters: three 4-digit hex fields for tilt A, tilt B and
        ' temperature, separated by single spaces.
        Bif.Query("#" + BaseTeds.MyAdr + "m", tx, 2500)

        If tx.Length <> 14 Then Throw New IXRARIX1400Exception("[RMT03] Answer format error: " + tx)
        If (tx.Substring(4, 1) <> " ") Or (tx.Substring(9, 1) <> " ") Then Throw New IXRARIX1400Exception("[RMT02] Answer format error: " + tx)

        ' Any parse failure is reported as RMT03 together with the raw reply.
        Dim tiltB As Integer
        Dim tiltA As Integer
        Dim temp As Integer
        Try
            tiltA = ParseHexSigned(tx.Substring(0, 4))
            tiltB = ParseHexSigned(tx.Substring(5, 4))
            temp = ParseHexSigned(tx.Substring(10, 4))
        Catch ex As Exception
            Throw New IXRARIX1400Exception("[RMT03] Answer format error: " + tx)
        End Try

        Debug.WriteLine("MOUNT " + Teds1401AT.MountStr)
        ' Tilt is in tenths of a degree, with the mount offset subtracted. "L" maps axis B to
        ' X, and otherwise axis A maps to X. The sign characters flip each axis. Example: tiltB =
        ' 125, MountOfsB = 5 gives 12.0.
        If Not IgnoreMountInfo Then
            ' consider Sensor-Offset
            If Teds1401AT.MountStr(3) = "L" Then
                ' MountStr needs at least four characters. Under "L", a "-" at index 2 negates X,
                ' while a "-" at index 1 makes Y follow axis A positively. Example: ":++L" with
                ' tiltA = 30 and MountOfsA = 0 gives TiltByY = -3.0.
                If Teds1401AT.MountStr(2) = "-" Then
                    TiltByX = -1 * (tiltB - Teds1401AT.MountOfsB) / 10
                Else
                    TiltByX = 1 * (tiltB - Teds1401AT.MountOfsB) / 10
                End If
                If Teds1401AT.MountStr(1) = "-" Then
                    TiltByY = 1 * (tiltA - Teds1401AT.MountOfsA) / 10
                Else
                    TiltByY = -1 * (tiltA - Teds1401AT.MountOfsA) / 10
                End If
            Else
                ' Without "L", a "+" at index 2 gives X = -(tiltA - MountOfsA) / 10. Example:
                ' tiltA = 40 and MountOfsA = 10 give -3.0.
                If Teds1401AT.MountStr(2) = "-" Then
                    TiltByX = 1 * (tiltA - Teds1401AT.MountOfsA) / 10
                Else
                    TiltByX = -1 * (tiltA - Teds1401AT.MountOfsA) / 10
                End If
                If Teds1401AT.MountStr(1) = "-" Then
                    TiltByY = -1 * (tiltB - Teds1401AT.MountOfsB) / 10
                Else
                    TiltByY = 1 * (tiltB - Teds1401AT.MountOfsB) / 10
                End If
            End If
        Else
            ' Ignoring the mount info gives the same mapping as a ":++L" mount string.
            TiltByX = 1 * (tiltB - Teds1401AT.MountOfsB) / 10
            TiltByY = -1 * (tiltA - Teds1401AT.MountOfsA) / 10
        End If

        ' The raw temperature is in sixteenths: 400 gives 25.
        Temperature = temp / 16

    End Sub


    ''' <summary>
    ''' The "c" reply has the same 14-character layout. Each field is parsed unsigned into 0..65535,
    ''' so "FFFE" gives 65534, and no mount or offset correction is applied.
    ''' </summary>
    Public Overrides Sub ReadRawvalues(ByRef RawTiltA As Integer, ByRef RawTiltB As Integer, ByRef RawTemperature As Integer)

        Dim tx As String
        Bif.Query("#" + BaseTeds.MyAdr + "c", tx, 2000)

        If (tx.Length <> 14) OrElse (tx.Substring(4, 1) <> " ") OrElse (tx.Substring(9, 1) <> " ") Then Throw New IXRARIX1400Exception("[RRV02] Answer format error: " + tx)

        Try
            RawTiltA = Int32.Parse(tx.Substring(0, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            RawTiltB = Int32.Parse(tx.Substring(5, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            RawTemperature = Int32.Parse(tx.Substring(10, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
        Catch ex As Exception
            Throw New IXRARIX1400Exception("[RRV03] Answer format error: " + tx)
        End Try

    End Sub


    ' ----------------------------------------------------------- ->
    ' TEDS content conversions ---------------------------------> 
    ' ----------------------------------------------------------- ->

    Private Sub ParseTedsFromString(ByVal s As String)

        ' Check format
        If (s.Length <> 96) OrElse (s.Substring(0, 1) <> "!") Then Throw New IXRARIX1400Exception("[TEDS01] Teds format error")

        ' ********** parse Teds data and check for format errors *********************
        Try
            ' Layout: "!" and sixteen 4-digit hex fields (offsets 1 to 64), then serial (4),
            ' address (1), date (10), location (8), mount (4) and user (4), for 96 characters.
            ' Fields are assigned as they parse, so a later error leaves the earlier fields
            ' already overwritten.
            Teds1401AT.CalOfsA = ParseHexSigned(s.Substring(1, 4))
            Teds1401AT.CalSclA = ParseHexSigned(s.Substring(5, 4))
            Teds1401AT.CalAlgA = CType(ParseHexSigned(s.Substring(9, 4)), Short)
            Teds1401AT.CalOfsB = ParseHexSigned(s.Substring(13, 4))
            Teds1401AT.CalSclB = ParseHexSigned(s.Substring(17, 4))
            Teds1401AT.CalAlgB = CType(ParseHexSigned(s.Substring(21, 4)), Short)
            Teds1401AT.TmprOfs = CType(ParseHexSigned(s.Substring(25, 4)), Short)
            Teds1401AT.TmprCompA = CType(ParseHexSigned(s.Substring(29, 4)), Short)
            Teds1401AT.TmprCompB = CType(ParseHexSigned(s.Substring(33, 4)), Short)
            Teds1401AT.MountOfsA = CType(ParseHexSigned(s.Substring(37, 4)), Short)
            Teds1401AT.MountOfsB = CType(ParseHexSigned(s.Substring(41, 4)), Short)
            ' In the file, NumberAverages has its own field, unlike the sensor, where it shares a
            ' word with the tolerance.
            Teds1401AT.NumberAverages = ParseHexSigned(s.Substring(45, 4))
            TiltTeds.CenterX = ParseHexSigned(s.Substring(49, 4)) / 10
            TiltTeds.CenterY = ParseHexSigned(s.Substring(53, 4)) / 10
            ' The tolerance from the file is not range-checked here. Only WriteTedsToSensor resets
            ' an out-of-range value.
            TiltTeds.LevelTol = ParseHexSigned(s.Substring(57, 4)) / 10
            ' The checksum field is parsed unsigned.
            BaseTeds.ChkSum = Int32.Parse(s.Substring(61, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
        Catch
            Throw New IXRARIX1400Exception("[TEDS04] Teds number format error")
        End Try

        ' Serial and address are taken without trimming.
        BaseTeds.Serial = s.Substring(65, 4)
        BaseTeds.MyAdr = CType(s.Substring(69, 1), Char)

        Try
            BaseTeds.CalDate = DateTime.Parse(s.Substring(70, 10))
        Catch ex As Exception
            Throw New IXRARIX1400Exception("[TEDS02] Teds date format error")
        End Try

        BaseTeds.Location = s.Substring(80, 8)
        BaseTeds.Location = BaseTeds.Location.TrimEnd(" ")
        ' A valid mount string is ":", two sign characters ("+" or "-") and "L" or "S".
        ' TiltMeasurement and CalibrateTiltZeroOffset rely on this shape.
        Teds1401AT.MountStr = s.Substring(88, 4)

        ' Check mount info
        If (Teds1401AT.MountStr.Substring(0, 1) <> ":") Or _
            (Teds1401AT.MountStr.Substring(1, 1) <> "+" And Teds1401AT.MountStr.Substring(1, 1) <> "-") Or _
            (Teds1401AT.MountStr.Substring(2, 1) <> "+" And Teds1401AT.MountStr.Substring(2, 1) <> "-") Or _
            (Teds1401AT.MountStr.Substring(3, 1) <> "L" And Teds1401AT.MountStr.Substring(3, 1) <> "S") Then Throw New IXRARIX1400Exception("[TEDS03] Teds mount format error")

        BaseTeds.UserStr = s.Substring(92, 4)
        BaseTeds.UserStr = BaseTeds.UserStr.TrimEnd(" ")

    End Sub

    ''' <summary>
    ''' Builds the exact layout that ParseTedsFromString reads. Numbers are written in their 16-bit
    ''' hex form, and strings are padded with spaces or cut to their field width.
    ''' </summary>
    Private Function TedsToString() As String

        ' **********  Teds to be saved in datafile ***
        Dim s As String

        s = "!"
        ' CType to Short throws if a value is outside the 16-bit range, for example a scale of
        ' 40000.
        s += CType(Teds1401AT.CalOfsA, Short).ToString("X04")
        s += CType(Teds1401AT.CalSclA, Short).ToString("X04")
        s += Teds1401AT.CalAlgA.ToString("X04")
        s += CType(Teds1401AT.CalOfsB, Short).ToString("X04")
        s += CType(Teds1401AT.CalSclB, Short).ToString("X04")
        s += Teds1401AT.CalAlgB.ToString("X04")
        s += Teds1401AT.TmprOfs.ToString("X04")
        s += Teds1401AT.TmprCompA.ToString("X04")
        s += Teds1401AT.TmprCompB.ToString("X04")
        s += Teds1401AT.MountOfsA.ToString("X04")
        s += Teds1401AT.MountOfsB.ToString("X04")
        s += Teds1401AT.NumberAverages.ToString("X04")
        s += CType(ToInteger(10 * TiltTeds.CenterX), Short).ToString("X04")
        s += CType(ToInteger(10 * TiltTeds.CenterY), Short).ToString("X04")
        s += CType(ToInteger(10 * TiltTeds.LevelTol), Short).ToString("X04")
        s += BaseTeds.ChkSum.ToString("X04")
        s += (BaseTeds.Serial + "    ").Substring(0, 4)
        s += (BaseTeds.MyAdr + " ").Substring(0, 1)
        s += BaseTeds.CalDate.ToString("yyyy-MM-dd")
        s += (BaseTeds.Location + "        ").Substring(0, 8)
        s += (Teds1401AT.MountStr + "    ").Substring(0, 4)
        s += (BaseTeds.UserStr + "    ").Substring(0, 4)

        Return s

    End Function

    ' ----------------------------------------------------------- ->
    ' Calibration ----------------------------------------------> 
    ' ----------------------------------------------------------- ->

    Public Function CalibrateTemperatureOffset(ByVal ref As Single, ByVal raw As Integer) As Boolean

        ' Accepts only a reference between 15 and 30. Works in sixteenths: ref 22 against raw 336
        ' (21.0) adds 16 to TmprOfs. The change stays in memory only.
        Dim success As Boolean = False

        ' Plausibilitätskontrolle
        If (ref < 15) Or (ref > 30) Then Return False

        Dim tempDiff As Double = ref - raw / 16
        ' Math.Floor(x + 0.5) rounds halves upward, so -2.5 gives -2, unlike ToInteger, which
        ' gives -3.
        Dim offs As Integer = Math.Floor(tempDiff * 16 + 0.5)
        Teds1401AT.TmprOfs += offs
        success = True

        Return success

    End Function

    ''' <summary>
    ''' Inverts the mapping of TiltMeasurement to get each axis tilt in tenths, mount offset
    ''' included. It then turns that tilt into raw counts as k * sin(angle) and adds them to CalOfsA
    ''' and CalOfsB. The serial prefix selects k.
    ''' </summary>
    Public Function CalibrateTiltZeroOffset(ByVal TiltByX As Single, ByVal TiltByY As Single) As Boolean

        Dim success As Boolean = False

        Dim k As Double
        Dim tba, tbb, rota, rotb As Double

        If BaseTeds.Serial.StartsWith("E") Or BaseTeds.Serial.StartsWith("F") Then
            k = 2078  'Serie 2000
        Else
            k = 636   'Serie 3000
        End If

        ' Each branch solves a TiltMeasurement formula for the raw axis value. Example: X = -(B -
        ' ofs) / 10 gives B = -10 * X + ofs.
        If Teds1401AT.MountStr(3) = "L" Then
            If Teds1401AT.MountStr(2) = "-" Then
                tbb = -10 * TiltByX + Teds1401AT.MountOfsB
            Else
                tbb = 10 * TiltByX + Teds1401AT.MountOfsB
            End If
            If Teds1401AT.MountStr(1) = "-" Then
                tba = 10 * TiltByY + Teds1401AT.MountOfsA
            Else
                tba = -10 * TiltByY + Teds1401AT.MountOfsA
            End If

        Else

            If Teds1401AT.MountStr(2) = "-" Then
                tba = 10 * TiltByX + Teds1401AT.MountOfsA
            Else
                tba = -10 * TiltByX + Teds1401AT.MountOfsA
            End If
            If Teds1401AT.MountStr(1) = "-" Then
                tbb = -10 * TiltByY + Teds1401AT.MountOfsB
            Else
                tbb = 10 * TiltByY + Teds1401AT.MountOfsB
            End If
        End If

        ' Example: k = 636 and tba = 50 (5.0 degrees) give 636 * 0.08716 = 55.43, rounded to 55.
        rota = Math.Floor(k * Math.Sin(tba / 10 * (Math.PI / 180.0)) + 0.5)
        rotb = Math.Floor(k * Math.Sin(tbb / 10 * (Math.PI / 180.0)) + 0.5)

        ' The corrections add to the existing offsets, so the passed tilts must come from the
        ' current calibration.
        Teds1401AT.CalOfsA += CType(rota, Integer)
        Teds1401AT.CalOfsB += CType(rotb, Integer)
        success = True

        Return success

    End Function

    ' Calibrierung in Achse Axis mit 3 Punkten mit Angabe von RefAngle
    ' Achtung: RawAngle auf kompensierte Temperatur umrechnen!!!
    Public Function CalibrateTilt3Point(ByVal Axis As Char, ByVal RefAngle As Double, ByVal RawZero As Double, ByVal RawPlus As Double, ByVal RawMinus As Double, ByVal Temperature As Double) As Boolean

        ' Uses raw readings at zero, +RefAngle and -RefAngle to set slope, offset and alignment
        ' for one axis. RawPlus must differ from RawMinus. The serial prefix selects k and the
        ' temperature factor temprs.
        Dim success As Boolean = False
        Dim k As Double
        Dim a As Double
        Dim newslp As Double
        Dim newofs As Double
        Dim newalg As Double
        Dim temprs As Short

        If BaseTeds.Serial.StartsWith("E") Or BaseTeds.Serial.StartsWith("F") Then
            k = 2078  'Serie 2000
            temprs = 2
        Else
            k = 636 'Serie 3000
            temprs = 1
        End If

        a = Math.Sin(RefAngle * Math.PI / 180)
        ' Example: k = 636, RefAngle = 30 (a = 0.5), RawPlus = 520, RawMinus = -480 and RawZero =
        ' 20 give slope 6360, offset 318 * 40 / 1000 = 12.72 and alignment 0.
        newslp = (k * 10000 / 0.5) * a / (RawPlus - RawMinus)                               ' Steigung
        newofs = k * a * (RawPlus + RawMinus) / (RawPlus - RawMinus)                        ' Offset
        newalg = -1800 / Math.PI * (Math.Asin(((2 * RawZero - RawPlus - RawMinus) * a) / (RawPlus - RawMinus)))     ' Winkelfehler

        ' Any Axis other than "A" updates axis B.
        If Axis = "A" Then
            ' Removes the temperature share of the offset. Example: TmprCompA = 4, Temperature =
            ' 25 and temprs = 1 give 4 * 25 * 16 / 256 = 6.25, so 12.72 becomes 6.47 and is stored
            ' as 6.
            newofs -= Teds1401AT.TmprCompA * Temperature * 16 * temprs / 256
            Teds1401AT.CalOfsA = CType(Math.Floor(newofs + 0.5), Integer)
            Teds1401AT.CalSclA = CType(Math.Floor(newslp + 0.5), Integer)
            Teds1401AT.CalAlgA = CType(Math.Floor(newalg + 0.5), Short)
        Else
            newofs -= Teds1401AT.TmprCompB * Temperature * 16 * temprs / 256
            Teds1401AT.CalOfsB = CType(Math.Floor(newofs + 0.5), Integer)
            Teds1401AT.CalSclB = CType(Math.Floor(newslp + 0.5), Integer)
            Teds1401AT.CalAlgB = CType(Math.Floor(newalg + 0.5), Short)
        End If
        success = True

        Return success

    End Function


End Class
