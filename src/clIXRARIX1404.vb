' Talks to one logger model through the inherited bus interface Bif. Its TEDS configuration record
' travels as a fixed-width string of hex fields and padded text, to and from the sensor or a .tbk
' backup file, guarded by a checksum byte that makes the covered bytes sum to 0 mod 256. Buffer
' readout is asynchronous: BeginReadoutData sizes the series arrays and sends the first request, a
' Bif callback decodes each answer, and a 50 ms form timer requests the next block at the new
' DataPointsAvailable offset. Teds1404.FirmwareRev, set by ReadTedsFromSensor, selects the record
' layout, so that read must come before parsing, building or checksumming a record.
Option Strict On
Option Explicit On 

Imports System.Windows.Forms

Public Class clIXRARIX1404
    Inherits clIXRARIXLogger

    ''' <summary>
    ''' Holds the model-specific part of the TEDS record next to the inherited BaseTeds and
    ''' LoggerTeds: signed calibration offsets for temperature and humidity, four offset/scale pairs
    ''' for the auxiliary channels (index 0 to 3 for Aux1 to Aux4), the firmware letter that decides
    ''' the string layout, and the four extra location labels that only the "B" layout carries.
    ''' </summary>
    Structure tTeds1404
        Dim CalOffsetTempr As Short
        Dim CalOffsetHumi As Short
        Dim AuxOfs() As Integer
        Dim AuxScl() As Integer
        Dim xCorrect1A As Byte
        Dim xCorrect1B As Byte
        Dim xCorrect2A As Byte
        Dim xCorrect2B As Byte
        Dim xCorrect3A As Byte
        Dim xCorrect3B As Byte
        Dim xCorrect4A As Byte
        Dim xCorrect4B As Byte
        Dim FirmwareRev As Char
        Dim LocationAux1 As String
        Dim LocationAux2 As String
        Dim LocationAux3 As String
        Dim LocationAux4 As String
    End Structure
    Public Teds1404 As tTeds1404
    ''' <summary>
    ''' Windows Forms timer, so its Tick runs on the UI message loop; ProgressReadoutData arms it
    ''' for a single tick between readout requests.
    ''' </summary>
    Private WithEvents ReadoutTimer As New Timer
    ''' <summary>
    ''' Both constants enter only the Pt1000 conversion and calibration formulas below; changing
    ''' either changes every converted aux temperature and the meaning of calibration values already
    ''' stored.
    ''' </summary>
    Const PtAlpha As Single = 3.85
    Const ResistorCurrentSet As Single = 1500

    ''' <summary>
    ''' The structure's arrays start as Nothing, so AuxOfs and AuxScl are sized here to four
    ''' elements (upper bound 3); parsing, building and checksumming the record all index 0 to 3
    ''' without checking.
    ''' </summary>
    Public Sub New(ByVal MyAdr As Char, ByVal BusInterface As clIXRARIX1400Bif)
        MyBase.New(MyAdr, BusInterface)
        ReDim Teds1404.AuxOfs(3)
        ReDim Teds1404.AuxScl(3)
    End Sub

    '+=========================================
    '| Load logger TEDS
    '\=========================================
    Overrides Sub ReadTedsFromSensor()
        Dim Ans As String = ""
        'get firmware revision letter
        Bif.Query(" #" & Me.BaseTeds.MyAdr & "i", Ans, 2000, True)
        ' The identify answer must be exactly 9 characters and start with "1404"; character index
        ' 8 carries the firmware revision letter.
        If (Ans.Length <> 9) OrElse (Ans.Substring(0, 4) <> "1404") Then
            Throw New IXRARIX1400Exception("[RDT09] IDFY read error: " & Ans)
        End If
        Teds1404.FirmwareRev = CChar(Ans.Substring(8, 1))
        'get channel availability bitmap for version b
        If Teds1404.FirmwareRev = "B"c Then
            ' Only revision "B" firmware is asked which channels exist; the "v" answer must be
            ' exactly two hex digits forming the channel bitmap.
            Bif.Query(" #" & Me.BaseTeds.MyAdr & "v", Ans, 2000, True)
            If Ans.Length <> 2 Then
                Throw New IXRARIX1400Exception("[RDT10] IDFY read error: " & Ans)
            End If
            Me.LoggerTeds.ChannelsAvail = CType(Byte.Parse(Ans.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier), clIXRARIXLogger.eLogSensor)
        Else
            ' Other revisions get the fixed value 63 (low six bits set) instead of a queried
            ' bitmap.
            Me.LoggerTeds.ChannelsAvail = CType(63, clIXRARIXLogger.eLogSensor)
        End If
        'get TEDS strings
        Bif.Query(" #" & Me.BaseTeds.MyAdr & "e", Ans, 2000)
        ' FirmwareRev was set above, and ParseTedsFromString needs it to choose the field layout
        ' and minimum length; the "!" is prepended because the parser requires it as the first
        ' character and strips it.
        ParseTedsFromString("!" & Ans)
        ' An intact record sums to 0 mod 256 because ChkSum balances the other fields. A corrupted
        ' record clears IsTedsValid and shows a message: the parsed values stay loaded and
        ' IsConfigDirty is still cleared.
        If Me.CalcTedsChecksum = 0 Then
            Me.IsTedsValid = True
        Else
            Me.IsTedsValid = False
            MsgBox("The TEDS is corrupted," & ControlChars.CrLf & "please store new values.", MsgBoxStyle.Exclamation, "TEDS-Error")
        End If
        ' Clearing the dirty flag here also makes TedsToString send "00" as the interval unit code
        ' until something sets IsConfigDirty again.
        Me.LoggerTeds.IsConfigDirty = False
    End Sub

    ''' <summary>
    ''' Computes the checksum over the current fields, sends the TedsToString output after the "$"
    ''' command to address SensAdr with a 6500 timeout, and expects the exact answer "OK".
    ''' </summary>
    Overrides Sub WriteTedsToSensor(ByVal SensAdr As Char)
        '------------------------------------
        Dim Ans As String = ""
        Dim TedsStr As String
        'calculate Teds checksum
        Me.BaseTeds.ChkSum = 0
        Dim chk As Integer = CalcTedsChecksum()
        ' Example: if the other fields sum to 55 mod 256, ChkSum becomes 201 and 55 + 201 = 256
        ' gives 0, the value ReadTedsFromSensor tests for; a sum that is already 0 leaves ChkSum
        ' at 0.
        If chk <> 0 Then Me.BaseTeds.ChkSum = 256 - chk
        'prepare string to send
        TedsStr = Me.TedsToString
        'upload TEDS
        Bif.Query(" #" & SensAdr & "$" & TedsStr, Ans, 6500, True)
        ' Any answer other than "OK" throws and leaves IsConfigDirty set.
        If Ans <> "OK" Then
            Throw New IXRARIX1400Exception("[WRT04] TEDS write error: " & Ans)
        End If
        Me.LoggerTeds.IsConfigDirty = False
    End Sub

    '+=========================================
    '| Load logger TEDS from TEDS backup file
    '\=========================================
    Overrides Sub ReadTedsFromFile(ByVal FilePath As String, ByVal Serial As String)
        '------------------------------------
        Dim FilNam As String = FilePath
        ' Appending a backslash lets callers pass a folder with or without a trailing separator.
        If Not FilNam.EndsWith("\") Then FilNam &= "\"
        ' The file name is IXRARIX1404 followed by the serial and ".tbk", so a backup is found by
        ' serial only.
        FilNam &= "IXRARIX1404" & Serial & ".tbk"
        Dim srr As New IO.StreamReader(FilNam)
        ' The file is expected to hold TedsToString output, which starts at the interval unit
        ' field; the parse below drops its "!" and puts a fixed 14-character prefix in front, so
        ' the record #0 fields (events, uptime, consumption, battery) are filled and the later
        ' offsets line up. FirmwareRev must already be "A" or "B" for the parse to accept it.
        Dim s As String = srr.ReadToEnd()
        srr.Close()
        'parse TEDS information string
        ParseTedsFromString("!0000000000F0C5" & s.Substring(1))
    End Sub

    Overrides Sub WriteTedsToFile(ByVal FilePath As String)
        '---------------------------------
        Dim FilNam As String = FilePath
        If Not FilNam.EndsWith("\") Then FilNam &= "\"
        FilNam &= "IXRARIX1404" & Me.BaseTeds.Serial & ".tbk"
        ' Writes the TedsToString output as it stands, including the current ChkSum, which this
        ' method does not recompute; the file name uses BaseTeds.Serial, so ReadTedsFromFile finds
        ' it with the same serial.
        Dim swr As New IO.StreamWriter(FilNam)
        swr.Write(Me.TedsToString)
        swr.Close()
    End Sub

    '+=================================================================
    '| Split logger TEDS parameters from TEDS information string
    '\=================================================================
    Private Sub ParseTedsFromString(ByVal s As String)
        '-----------------------------------------
        Dim Charge, StaticConsumption, DynamicConsumption As Single
        Dim x As Byte
        'check string length
        If Teds1404.FirmwareRev = "A"c Then
            ' Minimum lengths include the leading "!": 82 for layout "A" (81 data characters) and
            ' 106 for "B" (105); any other revision letter is rejected before any field is
            ' touched.
            If s.Length < 82 Then
                Throw New IXRARIX1400Exception("[PTST01] Teds format error: " & s)
            End If
        ElseIf Teds1404.FirmwareRev = "B"c Then
            If s.Length < 106 Then
                Throw New IXRARIX1400Exception("[PTST01] Teds format error: " & s)
            End If
        Else
            Throw New IXRARIX1400Exception("[PTST03] Teds format error: " & s)
        End If
        'check string content
        If s.Chars(0) <> "!" Then
            Throw New IXRARIX1400Exception("[PTST02] Teds format error: " & s)
        End If
        'remove first character
        s = s.Remove(0, 1)
        ' Offsets below count from after the removed "!": 0–13 record #0, 14 unit, 16 interval, 18
        ' sensors, 20 and 22 temperature and humidity offsets, 24–39 four aux offset/scale pairs,
        ' 40 checksum, 42 serial, 46 address, 47 date, then location and user text from 57.
        Try
            ' TEDS record #0
            Me.LoggerTeds.LogEvents = Int32.Parse(s.Substring(0, 6), Globalization.NumberStyles.AllowHexSpecifier)
            Me.LoggerTeds.Uptime = (Int32.Parse(s.Substring(6, 4), Globalization.NumberStyles.AllowHexSpecifier))
            Me.LoggerTeds.Consumption = Byte.Parse(s.Substring(10, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Me.LoggerTeds.BatCap = Byte.Parse(s.Substring(12, 2), Globalization.NumberStyles.AllowHexSpecifier)

            ' TEDS record #4
            x = Byte.Parse(s.Substring(14, 2), Globalization.NumberStyles.AllowHexSpecifier)
            ' Unit code 2 means seconds and 3 means minutes, the same codes TedsToString and
            ' CalcTedsChecksum use.
            If x = 2 Then
                Me.LoggerTeds.LogIntervalUnit = clIXRARIXLogger.eLogIntervalUnits.seconds
            ElseIf x = 3 Then
                Me.LoggerTeds.LogIntervalUnit = clIXRARIXLogger.eLogIntervalUnits.minutes
            Else
                'this is only for downward compatibility. Never happens.
                Me.LoggerTeds.LogIntervalUnit = clIXRARIXLogger.eLogIntervalUnits.minutes
                ' Any other code, including the "00" that TedsToString writes when the
                ' configuration is not dirty, falls back to minutes and shows the corrupted-TEDS
                ' message.
                MsgBox("The TEDS is corrupted," & ControlChars.CrLf & "please store new values.", MsgBoxStyle.Exclamation, "TEDS-Error")
            End If
            Me.LoggerTeds.LogIntervalValue = Byte.Parse(s.Substring(16, 2), Globalization.NumberStyles.AllowHexSpecifier)
            x = Byte.Parse(s.Substring(18, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Me.LoggerTeds.LogSensors = CType(x, clIXRARIXLogger.eLogSensor)
            x = Byte.Parse(s.Substring(20, 2), Globalization.NumberStyles.AllowHexSpecifier)
            ' Bytes above 127 are read as two's complement: "FE" = 254 becomes 254 - 256 = -2.
            If x > 127 Then Teds1404.CalOffsetTempr = CType(x - 256, Int16) Else Teds1404.CalOffsetTempr = x
            x = Byte.Parse(s.Substring(22, 2), Globalization.NumberStyles.AllowHexSpecifier)
            If x > 127 Then Teds1404.CalOffsetHumi = CType(x - 256, Int16) Else Teds1404.CalOffsetHumi = x
            x = Byte.Parse(s.Substring(24, 2), Globalization.NumberStyles.AllowHexSpecifier)
            ' Aux values follow the same two's-complement rule through ConvByteSignedInt, so each
            ' lies in -128..127.
            Teds1404.AuxOfs(0) = ConvByteSignedInt(x)
            x = Byte.Parse(s.Substring(26, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Teds1404.AuxScl(0) = ConvByteSignedInt(x)
            x = Byte.Parse(s.Substring(28, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Teds1404.AuxOfs(1) = ConvByteSignedInt(x)
            x = Byte.Parse(s.Substring(30, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Teds1404.AuxScl(1) = ConvByteSignedInt(x)
            x = Byte.Parse(s.Substring(32, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Teds1404.AuxOfs(2) = ConvByteSignedInt(x)
            x = Byte.Parse(s.Substring(34, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Teds1404.AuxScl(2) = ConvByteSignedInt(x)
            x = Byte.Parse(s.Substring(36, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Teds1404.AuxOfs(3) = ConvByteSignedInt(x)
            x = Byte.Parse(s.Substring(38, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Teds1404.AuxScl(3) = ConvByteSignedInt(x)
            ' The stored checksum is kept so that CalcTedsChecksum, run over the parsed fields,
            ' can confirm the record sums to 0.
            Me.BaseTeds.ChkSum = Byte.Parse(s.Substring(40, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Me.BaseTeds.Serial = s.Substring(42, 4)
            Me.BaseTeds.MyAdr = CChar(s.Substring(46, 1))
            Try
                ' The 10 characters are what TedsToString writes with the yyyy-MM-dd pattern;
                ' Date.Parse reads them with the current culture's rules.
                Me.BaseTeds.CalDate = Date.Parse(s.Substring(47, 10))
            Catch
                Throw New IXRARIX1400Exception("[TEDS02] Teds date format error")
            End Try
            ' Layout "A" has one 16-character location; "B" uses five 8-character labels instead,
            ' and both end with an 8-character user string. Trailing padding spaces are trimmed
            ' here, and TedsToString pads them back.
            If Teds1404.FirmwareRev = "A"c Then
                Me.BaseTeds.Location = s.Substring(57, 16).TrimEnd(" "c)
                Me.BaseTeds.UserStr = s.Substring(73, 8).TrimEnd(" "c)
            ElseIf Teds1404.FirmwareRev = "B"c Then
                Me.BaseTeds.Location = s.Substring(57, 8).TrimEnd(" "c)
                Teds1404.LocationAux1 = s.Substring(65, 8).TrimEnd(" "c)
                Teds1404.LocationAux2 = s.Substring(73, 8).TrimEnd(" "c)
                Teds1404.LocationAux3 = s.Substring(81, 8).TrimEnd(" "c)
                Teds1404.LocationAux4 = s.Substring(89, 8).TrimEnd(" "c)
                Me.BaseTeds.UserStr = s.Substring(97, 8).TrimEnd(" "c)
            End If
        Catch
            Throw New IXRARIX1400Exception("[TEDS04] Teds number format error ")
        End Try
        '-------------------
        'calculate endurance
        '=== Battery capacity ===
        Select Case Me.LoggerTeds.BatCap And &HFI
            ' The low nibble of BatCap picks a capacity step (50, 150 or 300, with unknown codes
            ' falling back to 50) and the high nibble is the step count. Example: BatCap &H51 has
            ' low nibble 1 and high nibble 5, so Charge = 5 × 150 = 750.
            Case 0 : Charge = (Me.LoggerTeds.BatCap \ 16) * 50 '(µAh)
            Case 1 : Charge = (Me.LoggerTeds.BatCap \ 16) * 150 '(µAh)
            Case 2 : Charge = (Me.LoggerTeds.BatCap \ 16) * 300 '(µAh)
            Case Else : Charge = (Me.LoggerTeds.BatCap \ 16) * 50 '(µAh)
        End Select
        '=== Static consumption ===
        StaticConsumption = CSng((18 - (Me.LoggerTeds.Consumption \ 16)) * 86400 / 1.0E+06) '(mAh/day)
        '=== Dynamic consumption ===
        DynamicConsumption = CSng(((86400 \ Me.LogIntervalSeconds) * (Me.LoggerTeds.Consumption And &HFI)) * 100 / 1.0E+06) '(mAh/day)
        '=== Remaining life ===
        Charge -= Me.LoggerTeds.Uptime * StaticConsumption '(mAh)
        ' Static consumption is (18 − high nibble of Consumption) × 0.0864 per day; dynamic
        ' consumption is samples per day (86400 \ LogIntervalSeconds, integer division) times the
        ' low nibble × 100 / 10^6. Charge loses Uptime times the static rate and the cost of
        ' LogEvents samples.
        Charge = CSng(Charge - (Me.LoggerTeds.LogEvents * (Me.LoggerTeds.Consumption And &HFI)) * 100.0 / 1.0E+06) '(mAh)
        ' Example with Charge 750, Consumption &H23, a 60 s interval, Uptime 100 and LogEvents
        ' 1000: static 16 × 0.0864 = 1.3824, dynamic 1440 × 3 × 100 / 10^6 = 0.432, Charge 750 −
        ' 138.24 − 0.3 = 611.46, life 611.46 / 1.8144 ≈ 337.
        Me.LoggerTeds.RemainingLife = CInt(Charge / (StaticConsumption + DynamicConsumption))  '(days)
        ' A used-up battery gives a negative estimate, which is clamped to 0.
        If LoggerTeds.RemainingLife < 0 Then LoggerTeds.RemainingLife = 0

    End Sub 'ParseTedsFromString

    '+========================================
    '| Build logger TEDS information string
    '\========================================
    Private Function TedsToString() As String
        '-------------------------------------------
        Dim s As String = "!"
        ' Builds the record #4 part of the TEDS string, in the order and widths
        ' ParseTedsFromString reads after its record #0 prefix, starting with "!". Numbers go out
        ' as two uppercase hex digits, text is space-padded or cut to its fixed width, and the
        ' revision letter chooses layout "A" or "B"; any other letter throws TEDS09.
        Dim i As Byte
        'create TEDS string
        If Me.LoggerTeds.IsConfigDirty Then
            ' Codes match those ParseTedsFromString maps, 2 for seconds and 3 for minutes; an
            ' unknown unit is sent as "00".
            Select Case Me.LoggerTeds.LogIntervalUnit
                Case clIXRARIXLogger.eLogIntervalUnits.seconds : s &= "02"
                Case clIXRARIXLogger.eLogIntervalUnits.minutes : s &= "03"
                Case Else : s &= "00"
            End Select
        Else
            s &= "00"
        End If
        s &= LoggerTeds.LogIntervalValue.ToString("X02")
        s &= CByte(Me.LoggerTeds.LogSensors).ToString("X02")
        ' Only offsets in -128..127 are encoded, as a two's-complement byte: -2 becomes 254 and is
        ' written "FE", while 5 is written "05".
        If (Teds1404.CalOffsetTempr >= 0) And (Teds1404.CalOffsetTempr <= 127) Then
            s &= Teds1404.CalOffsetTempr.ToString("X02")
        ElseIf (Teds1404.CalOffsetTempr < 0) And (Teds1404.CalOffsetTempr >= -128) Then
            i = CByte(Teds1404.CalOffsetTempr + 256)
            s &= i.ToString("X02")
        End If
        If (Teds1404.CalOffsetHumi >= 0) And (Teds1404.CalOffsetHumi <= 127) Then
            s &= Teds1404.CalOffsetHumi.ToString("X02")
        ElseIf (Teds1404.CalOffsetHumi < 0) And (Teds1404.CalOffsetHumi >= -128) Then
            i = CByte(Teds1404.CalOffsetHumi + 256)
            s &= i.ToString("X02")
        End If
        ' ConvSignedIntByte clamps each aux value into a byte before formatting, so values beyond
        ' -128..127 are stored as the nearest limit.
        s &= ConvSignedIntByte(Teds1404.AuxOfs(0)).ToString("X02")
        s &= ConvSignedIntByte(Teds1404.AuxScl(0)).ToString("X02")
        s &= ConvSignedIntByte(Teds1404.AuxOfs(1)).ToString("X02")
        s &= ConvSignedIntByte(Teds1404.AuxScl(1)).ToString("X02")
        s &= ConvSignedIntByte(Teds1404.AuxOfs(2)).ToString("X02")
        s &= ConvSignedIntByte(Teds1404.AuxScl(2)).ToString("X02")
        s &= ConvSignedIntByte(Teds1404.AuxOfs(3)).ToString("X02")
        s &= ConvSignedIntByte(Teds1404.AuxScl(3)).ToString("X02")
        ' ChkSum is written as held; WriteTedsToSensor recomputes it just before calling this
        ' function.
        s &= Me.BaseTeds.ChkSum.ToString("X02")
        ' Padding then cutting fixes the width: serial "12" becomes "12  " and "123456" becomes
        ' "1234".
        s &= (Me.BaseTeds.Serial & "    ").Substring(0, 4)
        s &= (Me.BaseTeds.MyAdr & " ").Substring(0, 1)
        ' yyyy-MM-dd gives exactly 10 characters, matching the parser's Substring(47, 10).
        s &= Me.BaseTeds.CalDate.ToString("yyyy-MM-dd")
        If Teds1404.FirmwareRev = "A"c Then
            s &= (Me.BaseTeds.Location & "                ").Substring(0, 16)
            s &= (Me.BaseTeds.UserStr & "        ").Substring(0, 8)
        ElseIf Teds1404.FirmwareRev = "B"c Then
            s &= (Me.BaseTeds.Location & "        ").Substring(0, 8)
            s &= (Teds1404.LocationAux1 & "        ").Substring(0, 8)
            s &= (Teds1404.LocationAux2 & "        ").Substring(0, 8)
            s &= (Teds1404.LocationAux3 & "        ").Substring(0, 8)
            s &= (Teds1404.LocationAux4 & "        ").Substring(0, 8)
            s &= (Me.BaseTeds.UserStr & "        ").Substring(0, 8)
        Else
            Throw New IXRARIX1400Exception("[TEDS09] Unknown Firmware Revision.")
        End If
        Return s
    End Function

    ''' <summary>
    ''' Sums the record #4 fields modulo 256: numeric fields count as their byte values, not as the
    ''' hex characters that carry them, and text fields count as the character codes of their padded
    ''' forms, mirroring TedsToString. Record #0 fields are not covered. Layouts "A" and "B" differ
    ''' only in the location part; other letters throw TEDS10.
    ''' </summary>
    Function CalcTedsChecksum() As Byte
        '----------------------------------
        Dim Sum As Long = 0
        ' Uses the same codes as ParseTedsFromString and TedsToString: 2 for seconds, 3 for
        ' minutes, 0 otherwise.
        Select Case Me.LoggerTeds.LogIntervalUnit
            Case clIXRARIXLogger.eLogIntervalUnits.seconds : Sum += SumInt16(2)
            Case clIXRARIXLogger.eLogIntervalUnits.minutes : Sum += SumInt16(3)
            Case Else : Sum += SumInt16(0)
        End Select
        Sum += SumInt16(Me.LoggerTeds.LogIntervalValue)
        Dim x As Byte
        ' The signed offsets are turned back into the byte TedsToString writes (-2 adds 254); the
        ' order of addition does not matter modulo 256.
        If Teds1404.CalOffsetHumi < 0 Then
            x = CByte(256 + Teds1404.CalOffsetHumi)
        Else
            x = CByte(Teds1404.CalOffsetHumi)
        End If
        Sum += x
        If Teds1404.CalOffsetTempr < 0 Then
            x = CByte(256 + Teds1404.CalOffsetTempr)
        Else
            x = CByte(Teds1404.CalOffsetTempr)
        End If
        Sum += x
        x = CByte(Me.LoggerTeds.LogSensors)
        Sum += x
        ' SumInt16 of a byte value returns the value itself, so these add the same bytes
        ' TedsToString formats.
        Sum += SumInt16(ConvSignedIntByte(Teds1404.AuxOfs(0)))
        Sum += SumInt16(ConvSignedIntByte(Teds1404.AuxScl(0)))
        Sum += SumInt16(ConvSignedIntByte(Teds1404.AuxOfs(1)))
        Sum += SumInt16(ConvSignedIntByte(Teds1404.AuxScl(1)))
        Sum += SumInt16(ConvSignedIntByte(Teds1404.AuxOfs(2)))
        Sum += SumInt16(ConvSignedIntByte(Teds1404.AuxScl(2)))
        Sum += SumInt16(ConvSignedIntByte(Teds1404.AuxOfs(3)))
        Sum += SumInt16(ConvSignedIntByte(Teds1404.AuxScl(3)))
        ' Including ChkSum is what lets a correct record total 0; WriteTedsToSensor zeroes it
        ' before calling this.
        Sum += SumInt16(Me.BaseTeds.ChkSum)
        ' Text is padded and cut to its field width so trailing spaces count, just as in the
        ' transmitted string; MyAdr counts as its single character.
        Sum += SumStr((Me.BaseTeds.Serial & "    ").Substring(0, 4))
        Sum += SumStr(CStr(Me.BaseTeds.MyAdr))
        Sum += SumStr(Me.BaseTeds.CalDate.ToString("yyyy-MM-dd"))
        If Teds1404.FirmwareRev = "A"c Then
            Sum += SumStr((Me.BaseTeds.Location & "                ").Substring(0, 16))
        ElseIf Teds1404.FirmwareRev = "B"c Then
            Sum += SumStr((Me.BaseTeds.Location & "        ").Substring(0, 8))
            Sum += SumStr((Teds1404.LocationAux1 & "        ").Substring(0, 8))
            Sum += SumStr((Teds1404.LocationAux2 & "        ").Substring(0, 8))
            Sum += SumStr((Teds1404.LocationAux3 & "        ").Substring(0, 8))
            Sum += SumStr((Teds1404.LocationAux4 & "        ").Substring(0, 8))
        Else
            Throw New IXRARIX1400Exception("[TEDS10] Unknown Firmware Revision.")
        End If
        Sum += SumStr((Me.BaseTeds.UserStr & "        ").Substring(0, 8))
        ' Reduces the total to one byte; 0 means the record, ChkSum included, balances.
        Return CByte(Sum Mod 256)
    End Function

    ''' <summary>
    ''' Adds the codes returned by Asc, which uses the current ANSI code page, and reduces modulo
    ''' 256; for example "AB" gives 65 + 66 = 131.
    ''' </summary>
    Private Shared Function SumStr(ByVal s As String) As Long
        Dim i As Int32
        Dim Sum As Long = 0
        For i = 0 To s.Length - 1
            Sum += Asc(s.Chars(i))
        Next
        Return Sum Mod 256
    End Function

    ''' <summary>
    ''' Adds the high and low byte of a 16-bit value, after mapping negatives to their unsigned
    ''' form. Example: -1 becomes 65535, and 255 + 255 = 510 gives 254; any input in 0..255 returns
    ''' itself.
    ''' </summary>
    Private Function SumInt16(ByVal i As Int32) As Int32
        Dim Sum As Long
        If i < 0 Then i = 65536 + i
        Sum = i \ 256 + i Mod 256
        Return CInt(Sum Mod 256)
    End Function

    ''' <summary>
    ''' Reads a byte as signed: 200 gives -56, 100 stays 100.
    ''' </summary>
    Private Function ConvByteSignedInt(ByVal b As Byte) As Int32
        If b > 127 Then Return b - 256 Else Return b
    End Function

    ''' <summary>
    ''' Inverse of ConvByteSignedInt with saturation: 300 gives 127, -200 gives 128 (the byte of
    ''' -128), -5 gives 251, 42 gives 42.
    ''' </summary>
    Private Function ConvSignedIntByte(ByVal i As Int32) As Byte
        If i > 127 Then Return 127
        If i < -128 Then Return 128
        If i < 0 Then Return CByte(256 + i)
        Return CByte(i)
    End Function

    ''' <summary>
    ''' Takes one reading of all channels and converts it: index 0 temperature, 1 humidity, 2 to 5
    ''' the four aux channels using AuxOfs/AuxScl at index 0 to 3. Channels not in SensorMask are
    ''' still converted, from the &amp;HFFFF filler that ReadRawValues leaves.
    ''' </summary>
    Overrides Function ReadMeasurement(ByVal SensorMask As Int32) As Single()
        '-------------------------------------------------------
        '| Single query on-line data read-out
        '-------------------------------------------------------
        Dim msr(5) As Single 'reading result
        Dim raw() As Int32 'raw data
        raw = ReadRawValues(CByte(SensorMask))
        msr(0) = SHT15TempLin(raw(0), Teds1404.CalOffsetTempr)
        ' Humidity linearisation takes the already converted temperature, so msr(0) must be
        ' computed first.
        msr(1) = SHT15HumiLin(raw(1), msr(0), Teds1404.CalOffsetHumi)
        msr(2) = Pt1000Celsius(raw(2), Teds1404.AuxOfs(0), Teds1404.AuxScl(0))
        msr(3) = Pt1000Celsius(raw(3), Teds1404.AuxOfs(1), Teds1404.AuxScl(1))
        msr(4) = Pt1000Celsius(raw(4), Teds1404.AuxOfs(2), Teds1404.AuxScl(2))
        msr(5) = Pt1000Celsius(raw(5), Teds1404.AuxOfs(3), Teds1404.AuxScl(3))
        Return msr
    End Function

    ''' <summary>
    ''' Sends one measure command and splits its fixed-width answer; temperature and humidity are
    ''' added to the mask in every case. The answer starts with 4 hex digits of temperature, a
    ''' separator, 2 hex digits of humidity and a separator; each requested aux channel then adds 4
    ''' hex digits plus a separator, in Aux1 to Aux4 order.
    ''' </summary>
    Function ReadRawValues(ByVal SensorMask As Byte) As Int32()
        '--------------------------------------------------------
        ' read-out raw values
        '--------------------------------------------------------
        Dim Ans As String = ""
        Dim StrPtr As Int32
        Dim x(5) As Int32 'hex values
        ' Aux channels that are not requested keep &HFFFF, so callers get a defined raw value.
        x(2) = &HFFFFI : x(3) = &HFFFFI
        x(4) = &HFFFFI : x(5) = &HFFFFI
        'single shot temperature/humidity
        SensorMask = CByte(SensorMask Or clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Humi)
        Bif.Query("  #" & Me.BaseTeds.MyAdr & "M" & SensorMask.ToString("X02"), Ans, 2500)
        ' Seven characters cover temperature (0–3) and humidity (5–6); the character at index 4 is
        ' skipped.
        If Ans.Length < 7 Then Throw New IXRARIX1400Exception("[RRV02] Answer format error: " & Ans)
        StrPtr = 0
        x(0) = Int32.Parse(Ans.Substring(0, 4), Globalization.NumberStyles.AllowHexSpecifier)
        x(1) = Int32.Parse(Ans.Substring(5, 2), Globalization.NumberStyles.AllowHexSpecifier)
        ' The next value starts after the separator at index 7. Example: with Aux1 and Aux2
        ' requested, Aux1 is read from 8–11 and Aux2 from 13–16, so the answer needs at least 17
        ' characters.
        StrPtr += 8
        ' single shot sensor
        If (SensorMask And clIXRARIXLogger.eLogSensor.Aux1) <> 0 Then
            ' Each aux field is checked for its 4 digits before parsing, so a short answer throws
            ' RRV02 rather than an exception from Substring.
            If Ans.Length < (StrPtr + 4) Then Throw New IXRARIX1400Exception("[RRV02] Answer format error: " & Ans)
            x(2) = Int32.Parse(Ans.Substring(StrPtr, 4), Globalization.NumberStyles.AllowHexSpecifier)
            StrPtr += 5
        End If
        If (SensorMask And clIXRARIXLogger.eLogSensor.Aux2) <> 0 Then
            If Ans.Length < (StrPtr + 4) Then Throw New IXRARIX1400Exception("[RRV02] Answer format error: " & Ans)
            x(3) = Int32.Parse(Ans.Substring(StrPtr, 4), Globalization.NumberStyles.AllowHexSpecifier)
            StrPtr += 5
        End If
        If (SensorMask And clIXRARIXLogger.eLogSensor.Aux3) <> 0 Then
            If Ans.Length < (StrPtr + 4) Then Throw New IXRARIX1400Exception("[RRV02] Answer format error: " & Ans)
            x(4) = Int32.Parse(Ans.Substring(StrPtr, 4), Globalization.NumberStyles.AllowHexSpecifier)
            StrPtr += 5
        End If
        If (SensorMask And clIXRARIXLogger.eLogSensor.Aux4) <> 0 Then
            If Ans.Length < (StrPtr + 4) Then Throw New IXRARIX1400Exception("[RRV02] Answer format error: " & Ans)
            x(5) = Int32.Parse(Ans.Substring(StrPtr, 4), Globalization.NumberStyles.AllowHexSpecifier)
            StrPtr += 5
        End If
        Return x
    End Function


    '=========================================================================
    '+ Start a quick read-out of the current logger buffer index (only Tempr)
    '+ and current logger time. Follow-up with loop to QuickRead1(startidx)
    '=========================================================================
    Sub StartQuickRead1()
        ' First step of a quick read: only temperature is marked as requested, then "d" and
        ' "L0101" are sent; "0101" is the same format code BeginReadoutData selects for compressed
        ' readout, so QuickRead1 answers are decoded as format 1.
        Dim Ans As String = ""
        ReadoutInfo.SensorsRequested = clIXRARIXLogger.eLogSensor.Tempr
        Bif.Query(" #" & Me.BaseTeds.MyAdr & "d", Ans, 2000) ' Get logger time, re-set logger buffer to index=0
        Bif.Query(" #" & Me.BaseTeds.MyAdr & "L0101", Ans, 2000) ' Format & Fühler setzen
    End Sub

    '=====================================================================
    '+ Call in loop during quick-read. Returns: record count to process
    '=====================================================================
    Function QuickRead1(ByVal startidx As Int32) As Int32
        Dim Ans As String = ""
        ' Requests records from startidx (4 hex digits, e.g. 30 gives "001E") and decodes them
        ' into Tempr.Value starting at index 0 on each call; returns the number decoded, or 0 when
        ' the answer is too short or its checksum fails. Tempr.Value must already be large enough.
        Bif.Query(" #" & Me.BaseTeds.MyAdr & "l" & startidx.ToString("X04"), Ans, 4000, True)
        Return Me.DecodeRecordFormat1(Ans, 0)
    End Function

    ''' <summary>
    ''' Decodes one block of standard-format records. Each record holds the requested channels in
    ''' Tempr, Humi, Aux1..Aux4 order followed by a checksum byte, and the block runs from the
    ''' newest sample backwards, so values are stored at falling indexes below those already filled.
    ''' Decoding stops at a short tail, a bad record checksum, or when the requested count is
    ''' reached; the return value is the number of good records.
    ''' </summary>
    Private Function DecodeRecordFormat0(ByVal recstr As String) As Int32
        '------------------------------------------------------------
        Dim RecCnt As Int32 = 0
        Dim RecSiz, ValBeg As Int32
        Dim Ptr As Int32
        Dim i1, i2 As Int32
        Dim Sum As Int32
        ' Record width in characters: 2 for the checksum byte, 4 per 16-bit channel and 2 for the
        ' one-byte humidity value. Example: Tempr, Humi and Aux1 give 2 + 4 + 2 + 4 = 12.
        RecSiz = 2
        If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Tempr) <> 0 Then RecSiz += 4
        If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Humi) <> 0 Then RecSiz += 2
        If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux1) <> 0 Then RecSiz += 4
        If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux2) <> 0 Then RecSiz += 4
        If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux3) <> 0 Then RecSiz += 4
        If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux4) <> 0 Then RecSiz += 4

        Ptr = 0
        ' ValBeg is the top index of the series, the largest ValidEndIdx (DataPointsRequested − 1
        ' after BeginReadoutData), less the records already read. Example: 101 requested and 30
        ' available give ValBeg = 100 − 30 = 70, so this block fills 70, 69 and so on.
        ValBeg = 0
        If Me.Tempr.ValidEndIdx > ValBeg Then ValBeg = Me.Tempr.ValidEndIdx
        If Me.Humi.ValidEndIdx > ValBeg Then ValBeg = Me.Humi.ValidEndIdx
        If Me.AuxTempr1.ValidEndIdx > ValBeg Then ValBeg = Me.AuxTempr1.ValidEndIdx
        If Me.AuxTempr2.ValidEndIdx > ValBeg Then ValBeg = Me.AuxTempr2.ValidEndIdx
        If Me.AuxTempr3.ValidEndIdx > ValBeg Then ValBeg = Me.AuxTempr3.ValidEndIdx
        If Me.AuxTempr4.ValidEndIdx > ValBeg Then ValBeg = Me.AuxTempr4.ValidEndIdx
        ValBeg -= Me.ReadoutInfo.DataPointsAvailable

        Do
            ' A tail shorter than one record ends the block without error.
            If (recstr.Length - Ptr) < RecSiz Then Exit Do
            Sum = 0
            If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Tempr) <> 0 Then
                i1 = Int32.Parse(recstr.Substring(Ptr, 4), Globalization.NumberStyles.AllowHexSpecifier)
                If Me.ReadoutInfo.IsRawData Then
                    Tempr.Value(ValBeg - RecCnt) = i1
                Else
                    Tempr.Value(ValBeg - RecCnt) = SHT15TempLin(i1, Teds1404.CalOffsetTempr)
                End If
                ' The record checksum adds the high and low byte of each 16-bit value, the
                ' humidity byte and the trailing checksum byte; the total must be 0 mod 256.
                Sum += i1 \ 256 + i1 Mod 256
                Ptr += 4
            End If
            If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Humi) <> 0 Then
                i2 = Byte.Parse(recstr.Substring(Ptr, 2), Globalization.NumberStyles.AllowHexSpecifier)
                If Me.ReadoutInfo.IsRawData Then
                    Humi.Value(ValBeg - RecCnt) = i2
                Else
                    ' Uses the temperature just stored at the same index in this record, so Tempr
                    ' must be decoded before Humi.
                    Humi.Value(ValBeg - RecCnt) = SHT15HumiLin(i2, Tempr.Value(ValBeg - RecCnt), Teds1404.CalOffsetHumi)
                End If
                Sum += i2
                Ptr += 2
            End If
            '-------------------  AUX sensors
            If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux1) <> 0 Then
                i1 = Int32.Parse(recstr.Substring(Ptr, 4), Globalization.NumberStyles.AllowHexSpecifier)
                If Me.ReadoutInfo.IsRawData Then
                    Me.AuxTempr1.Value(ValBeg - RecCnt) = i1
                Else
                    Me.AuxTempr1.Value(ValBeg - RecCnt) = Pt1000Celsius(i1, Teds1404.AuxOfs(0), Teds1404.AuxScl(0))
                End If
                Sum += i1 \ 256 + i1 Mod 256
                Ptr += 4
            End If
            If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux2) <> 0 Then
                i1 = Int32.Parse(recstr.Substring(Ptr, 4), Globalization.NumberStyles.AllowHexSpecifier)
                If Me.ReadoutInfo.IsRawData Then
                    Me.AuxTempr2.Value(ValBeg - RecCnt) = i1
                Else
                    Me.AuxTempr2.Value(ValBeg - RecCnt) = Pt1000Celsius(i1, Teds1404.AuxOfs(1), Teds1404.AuxScl(1))
                End If
                Sum += i1 \ 256 + i1 Mod 256
                Ptr += 4
            End If
            If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux3) <> 0 Then
                i1 = Int32.Parse(recstr.Substring(Ptr, 4), Globalization.NumberStyles.AllowHexSpecifier)
                If Me.ReadoutInfo.IsRawData Then
                    Me.AuxTempr3.Value(ValBeg - RecCnt) = i1
                Else
                    Me.AuxTempr3.Value(ValBeg - RecCnt) = Pt1000Celsius(i1, Teds1404.AuxOfs(2), Teds1404.AuxScl(2))
                End If
                Sum += i1 \ 256 + i1 Mod 256
                Ptr += 4
            End If
            If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux4) <> 0 Then
                i1 = Int32.Parse(recstr.Substring(Ptr, 4), Globalization.NumberStyles.AllowHexSpecifier)
                If Me.ReadoutInfo.IsRawData Then
                    Me.AuxTempr4.Value(ValBeg - RecCnt) = i1
                Else
                    Me.AuxTempr4.Value(ValBeg - RecCnt) = Pt1000Celsius(i1, Teds1404.AuxOfs(3), Teds1404.AuxScl(3))
                End If
                Sum += i1 \ 256 + i1 Mod 256
                Ptr += 4
            End If
            ' The checksum byte follows the last channel; Ptr stays inside the string here because
            ' the loop checked that a whole record remains.
            Sum += Byte.Parse(recstr.Substring(Ptr, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Ptr += 2

            'check sum
            Sum = Sum Mod 256
            ' A bad checksum stops decoding; that record's values were already written into the
            ' arrays but are outside the reported count.
            If Sum = 0 Then
                RecCnt += 1
            Else
                Exit Do
            End If
            ' Stops as soon as the running total reaches DataPointsRequested, so extra records in
            ' the answer are ignored.
            If ReadoutInfo.DataPointsAvailable + RecCnt = ReadoutInfo.DataPointsRequested Then Exit Do
        Loop While True
        ' Set flags to indicate valid data
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Tempr) = 0 Then Tempr.ValidStartIdx = ReadoutInfo.DataPointsRequested - ReadoutInfo.DataPointsAvailable - RecCnt
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Humi) = 0 Then Humi.ValidStartIdx = ReadoutInfo.DataPointsRequested - ReadoutInfo.DataPointsAvailable - RecCnt
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux1) = 0 Then Me.AuxTempr1.ValidStartIdx = ReadoutInfo.DataPointsRequested - ReadoutInfo.DataPointsAvailable - RecCnt
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux2) = 0 Then Me.AuxTempr2.ValidStartIdx = ReadoutInfo.DataPointsRequested - ReadoutInfo.DataPointsAvailable - RecCnt
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux3) = 0 Then Me.AuxTempr3.ValidStartIdx = ReadoutInfo.DataPointsRequested - ReadoutInfo.DataPointsAvailable - RecCnt
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux4) = 0 Then Me.AuxTempr4.ValidStartIdx = ReadoutInfo.DataPointsRequested - ReadoutInfo.DataPointsAvailable - RecCnt
        Return RecCnt
    End Function

    ''' <summary>
    ''' Decodes a compressed block: a 4-hex-digit base value, then one character per sample giving
    ''' its difference from the base as character code minus 48 ("0" is 0, "9" is 9, "A" is 17),
    ''' then a 2-hex-digit checksum. Values go forward from startidx into the first requested
    ''' channel in Tempr, Humi, Aux1..Aux4 order; only temperature and humidity are linearised.
    ''' Returns the count, or 0 for a string under 6 characters or a failed checksum, in which case
    ''' the values have already been written.
    ''' </summary>
    Private Function DecodeRecordFormat1(ByVal recstr As String, ByVal startidx As Int32) As Int32
        '--------------------------------------------------------------------------------
        Dim BaseI As Int32 'masked integer
        Dim RecCnt As Int32 = 0 'decoded records
        Dim BaseSum As Int32 = 0 'sum calculated from base values
        Dim Diff As Int32 'difference value
        Dim Ptr, DiffI As Int32
        If recstr.Length < 6 Then
            Return 0
        Else
            'first subsequent record
            BaseI = Int32.Parse(recstr.Substring(0, 4), Globalization.NumberStyles.AllowHexSpecifier)
            ' The base contributes its high and low byte to the checksum, like a 16-bit channel in
            ' format 0.
            BaseSum += BaseI \ 256
            BaseSum += BaseI Mod 256
            Ptr = 4
            For DiffI = Ptr To recstr.Length - 3
                ' Example: "0190123" followed by "69": base 400 adds 1 + 144 = 145, differences 1,
                ' 2 and 3 add 6, and &H69 = 105 brings the total to 256, so three samples with raw
                ' values 401, 402 and 403 are accepted.
                Diff = AscW(recstr.Chars(DiffI)) - 48
                BaseSum += Diff
                ' Only the first matching branch runs, so with several channels requested just one
                ' series receives data.
                If (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Tempr) <> 0 Then
                    Me.Tempr.Value(startidx) = SHT15TempLin(BaseI + Diff, Teds1404.CalOffsetTempr)
                ElseIf (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Humi) <> 0 Then
                    Humi.Value(startidx) = SHT15HumiLin(BaseI + Diff, Tempr.Value(startidx), Teds1404.CalOffsetHumi)
                ElseIf (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux1) <> 0 Then
                    Me.AuxTempr1.Value(startidx) = BaseI + Diff
                ElseIf (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux2) <> 0 Then
                    Me.AuxTempr2.Value(startidx) = BaseI + Diff
                ElseIf (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux3) <> 0 Then
                    Me.AuxTempr3.Value(startidx) = BaseI + Diff
                ElseIf (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux4) <> 0 Then
                    Me.AuxTempr4.Value(startidx) = BaseI + Diff
                End If
                startidx += 1
                RecCnt += 1
            Next
            BaseSum += Int32.Parse(recstr.Substring(recstr.Length - 2, 2), Globalization.NumberStyles.AllowHexSpecifier)
            If BaseSum Mod 256 = 0 Then
                Return RecCnt
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Entry point of the base class; it asks for converted values rather than raw readings.
    ''' </summary>
    Overloads Overrides Sub BeginReadoutData(ByVal SensorMask As Int32, ByVal SecondsRequested As Int32, ByVal Method As clIXRARIXLogger.eReadoutMethod)
        BeginReadoutData(SensorMask, SecondsRequested, Method, False)
    End Sub

    ''' <summary>
    ''' Prepares a buffer readout and starts it. The logged sensor combination sets how many samples
    ''' the logger holds, and the request is the covering number of samples plus one, capped by that
    ''' depth. Each requested series is reallocated, the logger clock is queried, the readout format
    ''' is set and checked, and the first block request is handed to Bif with the callback for the
    ''' chosen method. Returns before any data arrives.
    ''' </summary>
    Overloads Sub BeginReadoutData(ByVal SensorMask As Int32, ByVal SecondsRequested As Int32, _
                                    ByVal Method As clIXRARIXLogger.eReadoutMethod, ByVal IsRawData As Boolean)
        Dim Ans As String = ""
        Dim BuflenMax As Int32
        Dim GetFmt As String
        Dim LogFmt As Byte
        AbortReadout = False
        ' Buffer depth depends on the configured LogSensors, not on the requested SensorMask; more
        ' channels per sample leave fewer samples. Combinations not listed leave BuflenMax at 0.
        Select Case Me.LoggerTeds.LogSensors
            Case clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Humi : BuflenMax = &HFF00I ' 65280
            Case clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Humi Or clIXRARIXLogger.eLogSensor.Aux1 : BuflenMax = &H9900I ' 39168
            Case clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Humi Or clIXRARIXLogger.eLogSensor.Aux1 Or clIXRARIXLogger.eLogSensor.Aux2 : BuflenMax = &H6C00I ' 27648
            Case clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Humi Or clIXRARIXLogger.eLogSensor.Aux1 Or clIXRARIXLogger.eLogSensor.Aux2 Or clIXRARIXLogger.eLogSensor.Aux3 : BuflenMax = &H5400I ' 21504
            Case clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Humi Or clIXRARIXLogger.eLogSensor.Aux1 Or clIXRARIXLogger.eLogSensor.Aux2 _
                                      Or clIXRARIXLogger.eLogSensor.Aux3 Or clIXRARIXLogger.eLogSensor.Aux4 : BuflenMax = &H4500I ' 17664
            Case clIXRARIXLogger.eLogSensor.Aux1 : BuflenMax = &H9900I ' 39168
            Case clIXRARIXLogger.eLogSensor.Aux1 Or clIXRARIXLogger.eLogSensor.Aux2 : BuflenMax = &H6C00I ' 27648
            Case clIXRARIXLogger.eLogSensor.Aux1 Or clIXRARIXLogger.eLogSensor.Aux2 Or clIXRARIXLogger.eLogSensor.Aux3 : BuflenMax = &H4500I ' 17664
        End Select
        '----------------------------------------------------------------------
        Me.ReadoutInfo.DataPointsRequested = CInt(SecondsRequested / Me.LogIntervalSeconds + 1)  ' Request one more point
        ' Example: 3600 s at a 60 s interval gives CInt(60 + 1) = 61 points, covering both ends of
        ' the hour; CInt rounds a fractional result to the nearest integer, halves to even.
        If Me.ReadoutInfo.DataPointsRequested > BuflenMax Then Me.ReadoutInfo.DataPointsRequested = BuflenMax
        Me.ReadoutInfo.DataPointsAvailable = 0 ' set counters to zero
        Me.ReadoutInfo.SensorsRequested = CType(SensorMask, clIXRARIXLogger.eLogSensor)
        Me.ReadoutInfo.SensorsCompleted = CType(0, clIXRARIXLogger.eLogSensor)
        Me.ReadoutInfo.SensorsInProgress = CType(0, clIXRARIXLogger.eLogSensor)
        Me.ReadoutInfo.ReadoutMethod = Method
        Me.ReadoutInfo.IsRawData = IsRawData
        ' All six end indexes are cleared first, so DecodeRecordFormat0's maximum over them sees
        ' only the series requested now.
        Me.Tempr.ValidEndIdx = 0
        Me.Humi.ValidEndIdx = 0
        Me.AuxTempr1.ValidEndIdx = 0
        Me.AuxTempr2.ValidEndIdx = 0
        Me.AuxTempr3.ValidEndIdx = 0
        Me.AuxTempr4.ValidEndIdx = 0
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Tempr) = 0 Then
            ' ReDim with upper bound DataPointsRequested gives one slot more than the points
            ' requested; decoding fills indexes up to DataPointsRequested − 1.
            ReDim Me.Tempr.Value(Me.ReadoutInfo.DataPointsRequested)
            Me.Tempr.XInterval = Me.LogIntervalSeconds
            ' X0 puts the top index at time 0 and earlier samples at negative seconds: 61 points
            ' at 60 s give X0 = −3600. Start and end both begin at the top index, and
            ' DecodeRecordFormat0 lowers ValidStartIdx as records arrive.
            Me.Tempr.X0 = -((Me.ReadoutInfo.DataPointsRequested - 1) * Me.LogIntervalSeconds)
            Me.Tempr.ValidEndIdx = Me.ReadoutInfo.DataPointsRequested - 1
            Me.Tempr.ValidStartIdx = Me.ReadoutInfo.DataPointsRequested - 1
        End If
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Humi) = 0 Then
            ReDim Me.Humi.Value(Me.ReadoutInfo.DataPointsRequested)
            Me.Humi.XInterval = Me.LogIntervalSeconds
            Me.Humi.X0 = -((Me.ReadoutInfo.DataPointsRequested - 1) * Me.LogIntervalSeconds)
            Me.Humi.ValidEndIdx = Me.ReadoutInfo.DataPointsRequested - 1
            Me.Humi.ValidStartIdx = Me.ReadoutInfo.DataPointsRequested - 1
        End If
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux1) = 0 Then
            ReDim Me.AuxTempr1.Value(Me.ReadoutInfo.DataPointsRequested)
            Me.AuxTempr1.XInterval = Me.LogIntervalSeconds
            Me.AuxTempr1.X0 = -((Me.ReadoutInfo.DataPointsRequested - 1) * Me.LogIntervalSeconds)
            Me.AuxTempr1.ValidEndIdx = Me.ReadoutInfo.DataPointsRequested - 1
            Me.AuxTempr1.ValidStartIdx = Me.ReadoutInfo.DataPointsRequested - 1
        End If
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux2) = 0 Then
            ReDim Me.AuxTempr2.Value(Me.ReadoutInfo.DataPointsRequested)
            Me.AuxTempr2.XInterval = Me.LogIntervalSeconds
            Me.AuxTempr2.X0 = -((Me.ReadoutInfo.DataPointsRequested - 1) * Me.LogIntervalSeconds)
            Me.AuxTempr2.ValidEndIdx = Me.ReadoutInfo.DataPointsRequested - 1
            Me.AuxTempr2.ValidStartIdx = Me.ReadoutInfo.DataPointsRequested - 1
        End If
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux3) = 0 Then
            ReDim Me.AuxTempr3.Value(Me.ReadoutInfo.DataPointsRequested)
            Me.AuxTempr3.XInterval = Me.LogIntervalSeconds
            Me.AuxTempr3.X0 = -((Me.ReadoutInfo.DataPointsRequested - 1) * Me.LogIntervalSeconds)
            Me.AuxTempr3.ValidEndIdx = Me.ReadoutInfo.DataPointsRequested - 1
            Me.AuxTempr3.ValidStartIdx = Me.ReadoutInfo.DataPointsRequested - 1
        End If
        If Not (Me.ReadoutInfo.SensorsRequested And clIXRARIXLogger.eLogSensor.Aux4) = 0 Then
            ReDim Me.AuxTempr4.Value(Me.ReadoutInfo.DataPointsRequested)
            Me.AuxTempr4.XInterval = Me.LogIntervalSeconds
            Me.AuxTempr4.X0 = -((Me.ReadoutInfo.DataPointsRequested - 1) * Me.LogIntervalSeconds)
            Me.AuxTempr4.ValidEndIdx = Me.ReadoutInfo.DataPointsRequested - 1
            Me.AuxTempr4.ValidStartIdx = Me.ReadoutInfo.DataPointsRequested - 1
        End If

        ' Get logger time, re-set logger buffer to index=0, read-out buffer
        Bif.Query(" #" & Me.BaseTeds.MyAdr & "d", Ans, 2000)
        ' Now is taken right after the "d" query and kept as DateTimeLatestSample for this
        ' readout.
        Me.ReadoutInfo.DateTimeLatestSample = Now

        If Method = clIXRARIXLogger.eReadoutMethod.standard Then
            ' The standard format code is the requested sensor mask as two hex digits followed by
            ' "00"; a mask of &H07 gives "0700".
            LogFmt = CByte(Me.ReadoutInfo.SensorsRequested)
            GetFmt = LogFmt.ToString("X02") & "00"
            Bif.Query(" #" & Me.BaseTeds.MyAdr & "L" & GetFmt, Ans, 2000)
            ' The logger must echo the format code followed by "OK"; any other answer throws
            ' before the asynchronous part starts.
            If Ans <> (GetFmt & "OK") Then Throw New System.Exception("The logger does not support the requested readout format " & GetFmt & ".")
            Me.ReadoutInfo.SensorsInProgress = Me.ReadoutInfo.SensorsRequested
            ' The first request starts at offset 0000; later requests come from ReadoutTimer_Tick
            ' with the count already received.
            Bif.BeginQuery(" #" & Me.BaseTeds.MyAdr & "l0000", 100, 2500, 2, _
                            AddressOf ReadoutMethod0Callback)
        ElseIf Method = clIXRARIXLogger.eReadoutMethod.compressed Then
            ' Compressed readout uses format "0101" whatever SensorMask is; SensorsInProgress
            ' stays 0 here and is set by the callback after the first good block.
            GetFmt = "0101"
            Bif.Query(" #" & Me.BaseTeds.MyAdr & "L" & GetFmt, Ans, 2000)
            If Ans <> (GetFmt & "OK") Then Throw New System.Exception("The logger does not support the requested readout format " & GetFmt & ".")
            Bif.BeginQuery(" #" & Me.BaseTeds.MyAdr & "l0000", 100, 2500, 2, _
                            AddressOf ReadoutMethod1Callback)
        End If
    End Sub

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '+ Readout Timer
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub ProgressReadoutData()
        ' Arming the 50 ms timer issues the next request from the UI message loop after the
        ' callback has returned, instead of from inside it.
        ReadoutTimer.Interval = 50
        ReadoutTimer.Enabled = True
    End Sub
    Private Sub ReadoutTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReadoutTimer.Tick
        ' Disabled first so each arming yields exactly one request.
        ReadoutTimer.Enabled = False
        If Me.ReadoutInfo.ReadoutMethod = clIXRARIXLogger.eReadoutMethod.standard Then
            ' The offset is the number of samples received so far, as 4 hex digits: 30 received
            ' gives "l001E".
            Bif.BeginQuery(" #" & Me.BaseTeds.MyAdr & "l" & Me.ReadoutInfo.DataPointsAvailable.ToString("X04"), 100, 2500, 2, _
                            AddressOf ReadoutMethod0Callback)
        ElseIf Me.ReadoutInfo.ReadoutMethod = clIXRARIXLogger.eReadoutMethod.compressed Then
            Bif.BeginQuery(" #" & Me.BaseTeds.MyAdr & "l" & Me.ReadoutInfo.DataPointsAvailable.ToString("X04"), 100, 2500, 2, _
                            AddressOf ReadoutMethod1Callback)
        End If
    End Sub

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '+ Callback during on-line read-out
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub ReadoutMethod0Callback(ByVal Status As clIXRARIX1400Bif.eBifStatus, ByVal RetStr As String, ByVal TimeSinceSended As Int32, _
                                        ByRef DoAbort As Boolean)
        ' Handles each Bif status report for a standard readout. DoAbort is set when AbortReadout
        ' is flagged or a request has been pending for more than 7500 ms. A successful answer is
        ' decoded and added to DataPointsAvailable; no new records counts as failure, reaching the
        ' requested count is success with SensorsCompleted set, and anything else reports progress
        ' and schedules the next block.
        Dim c As Int32
        If AbortReadout Then DoAbort = True
        Select Case Status
            Case clIXRARIX1400Bif.eBifStatus.pending
                If TimeSinceSended > 7500 Then
                    RaiseEventReadoutProgress(clIXRARIX1400Bif.eBifStatus.failed, PercentCompletedMethod0, Me.ReadoutInfo.SensorsInProgress)
                    DoAbort = True
                End If
            Case clIXRARIX1400Bif.eBifStatus.failed
                RaiseEventReadoutProgress(clIXRARIX1400Bif.eBifStatus.failed, PercentCompletedMethod0, Me.ReadoutInfo.SensorsInProgress)
            Case clIXRARIX1400Bif.eBifStatus.success
                c = DecodeRecordFormat0(RetStr)
                Me.ReadoutInfo.DataPointsAvailable += c
                If c < 1 Then
                    RaiseEventReadoutProgress(clIXRARIX1400Bif.eBifStatus.failed, PercentCompletedMethod0, Me.ReadoutInfo.SensorsInProgress)
                ElseIf Me.ReadoutInfo.DataPointsAvailable >= Me.ReadoutInfo.DataPointsRequested Then
                    Me.ReadoutInfo.SensorsCompleted = Me.ReadoutInfo.SensorsRequested
                    RaiseEventReadoutProgress(clIXRARIX1400Bif.eBifStatus.success, PercentCompletedMethod0, Me.ReadoutInfo.SensorsInProgress)
                Else
                    RaiseEventReadoutProgress(clIXRARIX1400Bif.eBifStatus.pending, PercentCompletedMethod0, Me.ReadoutInfo.SensorsInProgress)
                    If Not AbortReadout Then
                        Me.ReadoutInfo.SensorsInProgress = Me.ReadoutInfo.SensorsRequested
                        ' The next block is scheduled only while AbortReadout is clear; otherwise
                        ' the readout ends after this progress event.
                        ProgressReadoutData()
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Same flow for compressed readout, except that the block is decoded forward from
    ''' DataPointsAvailable, SensorsCompleted is not set on success, and progress comes from
    ''' PercentCompletedMethod1.
    ''' </summary>
    Private Sub ReadoutMethod1Callback(ByVal Status As clIXRARIX1400Bif.eBifStatus, ByVal RetStr As String, ByVal TimeSinceSended As Int32, _
                                        ByRef DoAbort As Boolean)
        Dim c As Int32
        If AbortReadout Then DoAbort = True
        Select Case Status
            Case clIXRARIX1400Bif.eBifStatus.pending
                If TimeSinceSended > 7500 Then
                    RaiseEventReadoutProgress(clIXRARIX1400Bif.eBifStatus.failed, PercentCompletedMethod1, Me.ReadoutInfo.SensorsInProgress)
                    DoAbort = True
                End If
            Case clIXRARIX1400Bif.eBifStatus.failed
                RaiseEventReadoutProgress(clIXRARIX1400Bif.eBifStatus.failed, PercentCompletedMethod1, Me.ReadoutInfo.SensorsInProgress)
            Case clIXRARIX1400Bif.eBifStatus.success
                c = DecodeRecordFormat1(RetStr, Me.ReadoutInfo.DataPointsAvailable)
                Me.ReadoutInfo.DataPointsAvailable += c
                If c < 1 Then
                    RaiseEventReadoutProgress(clIXRARIX1400Bif.eBifStatus.failed, PercentCompletedMethod1, Me.ReadoutInfo.SensorsInProgress)
                ElseIf Me.ReadoutInfo.DataPointsAvailable >= Me.ReadoutInfo.DataPointsRequested Then
                    RaiseEventReadoutProgress(clIXRARIX1400Bif.eBifStatus.success, PercentCompletedMethod1, Me.ReadoutInfo.SensorsInProgress)
                Else
                    RaiseEventReadoutProgress(clIXRARIX1400Bif.eBifStatus.pending, PercentCompletedMethod1, Me.ReadoutInfo.SensorsInProgress)
                    If Not AbortReadout Then
                        Me.ReadoutInfo.SensorsInProgress = Me.ReadoutInfo.SensorsRequested
                        ProgressReadoutData()
                    End If
                End If
        End Select
    End Sub

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '+ Calculate percents completed
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Function PercentCompletedMethod0() As Int32
        Dim i As Int32
        ' Integer percentage, capped at 100: 30 of 61 gives 3000 \ 61 = 49.
        i = (100 * Me.ReadoutInfo.DataPointsAvailable) \ Me.ReadoutInfo.DataPointsRequested
        If i > 100 Then i = 100
        Return i
    End Function

    Private Function PercentCompletedMethod1() As Int32
        ' Compressed readout reports 0 percent at every stage.
        Return 0
    End Function

    '----------------------------------------------------------------------
    ' Calculate the logger memory depth in hours when configured 
    ' for the given LogSensors and LogInterval.
    ' The function only handles logging intervals < 1 day.
    '----------------------------------------------------------------------
    Overrides Function LogBuflenHours(ByVal LogSensors As clIXRARIXLogger.eLogSensor, ByVal LogUnit As clIXRARIXLogger.eLogIntervalUnits, _
                                                ByVal LogInterval As Int32) As Int32
        ' Converts the sample depth for a sensor combination into hours of logging. Example:
        ' temperature and humidity at 60 seconds give 65280 × 60 / 3600 = 1088 hours, and at 10
        ' minutes 65280 × 10 / 60 = 10880. Combinations not listed give 0, and a unit other than
        ' the three handled leaves the raw sample count.
        Dim Buflen As Single
        Select Case LogSensors
            Case clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Humi : Buflen = &HFF00I ' 65280
            Case clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Humi Or clIXRARIXLogger.eLogSensor.Aux1 : Buflen = &H9900I ' 39168
            Case clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Humi Or clIXRARIXLogger.eLogSensor.Aux1 Or clIXRARIXLogger.eLogSensor.Aux2 : Buflen = &H6C00I ' 27648
            Case clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Humi Or clIXRARIXLogger.eLogSensor.Aux1 Or clIXRARIXLogger.eLogSensor.Aux2 Or clIXRARIXLogger.eLogSensor.Aux3 : Buflen = &H5400I ' 21504
            Case clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Humi Or clIXRARIXLogger.eLogSensor.Aux1 Or clIXRARIXLogger.eLogSensor.Aux2 _
                                      Or clIXRARIXLogger.eLogSensor.Aux3 Or clIXRARIXLogger.eLogSensor.Aux4 : Buflen = &H4500I ' 17664
            Case clIXRARIXLogger.eLogSensor.Aux1 : Buflen = &H9900I ' 39168
            Case clIXRARIXLogger.eLogSensor.Aux1 Or clIXRARIXLogger.eLogSensor.Aux2 : Buflen = &H6C00I ' 27648
            Case Else : Buflen = 0.0!
        End Select
        Select Case LogUnit
            Case clIXRARIXLogger.eLogIntervalUnits.seconds : Buflen = Buflen * LogInterval / (60 * 60)
            Case clIXRARIXLogger.eLogIntervalUnits.minutes : Buflen = Buflen * LogInterval / 60
            Case clIXRARIXLogger.eLogIntervalUnits.hours : Buflen *= LogInterval
        End Select
        ' CInt rounds to the nearest integer, halves to even.
        Return CInt(Buflen)
    End Function

    '+=================================================================================================================
    '| Reset logger up-time to zero
    '---------------------------------
    Overrides Sub ResetLoggerUpTime()
        Dim Ans As String = ""
        ' The "<<>>" command must be answered with exactly "OK"; otherwise RSL02 is thrown with
        ' the answer.
        Bif.Query(" #" & Me.BaseTeds.MyAdr & "<<>>", Ans, 2000)
        If Ans <> "OK" Then Throw New IXRARIX1400Exception("[RSL02] Reset Logger failed: " & Ans)
    End Sub

    '+===================================================================================
    '| convert raw data to calibrated Pt1000 temperature
    '+===================================================================================
    Function Pt1000Celsius(ByVal AduValue As Int32, ByVal Offset As Int32, ByVal ScaleCorrection As Int32) As Single
        ' R = AduValue × 2 × 1500 / 65536 − 1000, the slope is (1 + ScaleCorrection / 1024) /
        ' 3.85, and Offset adds tenths of a degree. Example: AduValue 22938, scale 0 and offset 5
        ' give R ≈ 50.02, 50.02 / 3.85 ≈ 12.99, plus 0.5 ≈ 13.49.
        Dim x As Single = CSng((1 + (ScaleCorrection / (2 ^ 10))) / PtAlpha)
        x = CSng(x * (AduValue * 2 * ResistorCurrentSet / (2 ^ 16) - 1000))
        Return CSng(x + (Offset / 10))
    End Function

    '+==================================================================================================
    '| calculate Pt1000 offset and scale correction from two reference points
    '+==================================================================================================
    Sub Pt1000TwoPointCalibration(ByVal T1 As Single, ByVal Raw1 As Int32, ByVal T2 As Single, ByVal Raw2 As Int32, ByRef Offset As Int32, ByRef ScaleCorrection As Int32)
        ' Inverse of Pt1000Celsius for two reference pairs: ScaleCorrection makes the slope
        ' through both points match, and Offset then places the first point on T1 up to rounding.
        ' Raw1 and Raw2 must differ. Results outside -128..127 are clamped when stored in the TEDS
        ' record.
        Dim R1 As Single = CSng(Raw1 * 2 * ResistorCurrentSet / (2 ^ 16) - 1000)
        Dim R2 As Single = CSng(Raw2 * 2 * ResistorCurrentSet / (2 ^ 16) - 1000)
        Dim X As Single = CSng(((T1 - T2) / (R1 - R2) * PtAlpha - 1) * (2 ^ 10))
        ' Example: R1 = 50 at 13 °C and R2 = 150 at 39 °C give slope 0.26, and (0.26 × 3.85 − 1) ×
        ' 1024 ≈ 1.02, so ScaleCorrection = 1.
        ScaleCorrection = CInt(X)
        ' Offset uses the rounded ScaleCorrection, not X, so it matches what Pt1000Celsius will
        ' compute; in the example 13 − 50 × 1.00098 / 3.85 ≈ 0.0003, giving Offset 0.
        X = CSng(10 * (T1 - R1 * (1 + (ScaleCorrection / (2 ^ 10))) / PtAlpha))
        Offset = CInt(X)
    End Sub

End Class
