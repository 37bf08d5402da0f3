''' <summary>
''' Drives one logger on the bus reached through Bif. It reads and writes the logger's TEDS block,
''' either from the sensor or from a .tbk file, takes live readings, downloads the logged records
''' and exports them as CSV or as a set of ISO channel files. TedsToString and ParseTedsFromString
''' share one fixed layout: a leading "!", 36 hex characters, then location, calibration date and
''' user string separated by colons. Downloads run asynchronously in blocks of 32: BeginReadoutData
''' requests block 0, ReadoutCallback decodes each reply into the Temp, Humi and AuxTemp arrays, and
''' a form timer requests the next block. Parsed TEDS values (offsets, aux type, log interval) must
''' be loaded before readings or records are converted, and the writers rely on a readout having set
''' DataPointsRequested and TimeFirstSample.
''' </summary>
Public Class clIXRARIX1401H
    Inherits clIXRARIX1400Sensor

#Region "TEDS fields"

    ''' <summary>
    ''' The TEDS unit byte stores these as value + 2, except hours, which TedsToString writes as 5
    ''' and ParseTedsFromString maps back from 5.
    ''' </summary>
    Public Enum eLogIntervalUnits
        seconds = 0
        minutes = 1
        hours = 2
    End Enum
    ''' <summary>
    ''' Encoded in the top two bits of the aux byte: &amp;H80 for KTY16 and &amp;HC0 for ADURAW. Any
    ''' other bit pattern reads back as NONE.
    ''' </summary>
    Public Enum eAuxTypes
        NONE = 0
        KTY16 = 1
        ADURAW = 2
    End Enum

    ''' <summary>
    ''' Device-specific TEDS values filled by ParseTedsFromString. LogEvents and Uptime come only
    ''' from the sensor, because TedsToString writes zeros in their place. RemainingLife is computed
    ''' during parsing and never written back.
    ''' </summary>
    Public Structure tTeds1401H
        Public LogEvents As Integer
        Public Uptime As Integer
        ''' <summary>
        ''' Signed byte, -128 to 127. SHT15TempLin adds a tenth of it, so -2 shifts every
        ''' temperature by -0.2.
        ''' </summary>
        Public CalTofs As Short
        Public BatCap As Byte
        ''' <summary>
        ''' Estimated days left, rounded to a whole number, and 0 when the estimate is below 0.5.
        ''' </summary>
        Public RemainingLife As Short
        Public Consumption As Byte
        Public LogIntervalUnit As eLogIntervalUnits
        Public LogIntervalValue As Integer
        Public AuxSensorType As eAuxTypes
        ''' <summary>
        ''' Six-bit signed value, -32 to 31. KTY16Lin adds a tenth of it to the aux temperature.
        ''' </summary>
        Public CalAuxOfs As Short
    End Structure
    Public Teds1401H As tTeds1401H

#End Region

#Region "Data fields"
    ''' <summary>
    ''' Decoded samples by position: record n of block b lands at 32 * b + n. The writers treat
    ''' index 0 as the sample at TimeFirstSample and each higher index as one log interval earlier.
    ''' NaN marks out-of-range readings.
    ''' </summary>
    Public Temp(4000) As Single
    Public Humi(4000) As Single
    Public AuxTemp(4000) As Single
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised from ReadoutCallback with pending after each full block that still leaves data to
    ''' fetch, with success once enough points are decoded, and with failed on timeout, abort, bus
    ''' failure, or a short block that ends below the request.
    ''' </summary>
    Public Delegate Sub ReadoutProgressEventHandler(ByVal Status As clIXRARIX1400Bif.eBifStatus, ByVal DataPointsCompleted As Integer, ByVal DataPointsRequested As Integer)
    Public Event ReadoutProgress As ReadoutProgressEventHandler
#End Region

#Region "Internal data"
    ''' <summary>
    ''' Clamped to the device buffer by BeginReadoutData. It is also the number of rows or samples
    ''' the CSV and ISO writers output.
    ''' </summary>
    Private DataPointsRequested As Integer
    ''' <summary>
    ''' Running total of decoded records. Because whole blocks are decoded, it can exceed
    ''' DataPointsRequested by up to 31.
    ''' </summary>
    Public DataPointsAvailable As Integer
    ''' <summary>
    ''' Index of the 32-record block currently requested. ReadoutTimer_Tick advances it before each
    ''' further request.
    ''' </summary>
    Private CurrentRecord As Integer
    ''' <summary>
    ''' Set to Now when the readout starts; the writers stamp index 0 with it.
    ''' </summary>
    Public TimeFirstSample As DateTime
    ''' <summary>
    ''' Polled by ReadoutCallback, which then sets DoAbort and schedules no further block.
    ''' </summary>
    Public AbortReadout As Boolean
#End Region

    Public Sub New(ByVal MyAdr As Char, ByVal BusInterface As clIXRARIX1400Bif)
        MyBase.New(MyAdr, BusInterface)
    End Sub

#Region "Const converter"
    ''' <summary>
    ''' Example: raw 1600 with CalTofs 0 gives -38.4 + 62.72 = 24.32.
    ''' </summary>
    Private Function SHT15TempLin(ByVal raw As Integer) As Single
        Return CSng(-38.4 + 0.0392 * raw + 0.1 * Teds1401H.CalTofs)
    End Function

    ''' <summary>
    ''' lin is a quadratic in the raw value, and the second term corrects it for temperature; the
    ''' correction is zero at 25. Example: raw 100 gives -4 + 64.8 - 7.2 = 53.6, and at 35 the
    ''' correction adds 10 * (0.01 + 0.008) = 0.18, giving 53.78. A NaN temperature makes the result
    ''' NaN.
    ''' </summary>
    Private Function SHT15HumiLin(ByVal rawhumi As Integer, ByVal Temp As Single) As Single
        Dim lin As Single

        lin = CSng(-4.0 + 0.648 * rawhumi - 0.00072 * rawhumi * rawhumi)
        Return CSng(((Temp - 25.0) * (0.01 + 0.00008 * rawhumi) + lin))
    End Function

    Private Function KTY16Lin(ByVal raw As Integer) As Single
        Dim tempr As Double
        Dim R As Double

        ' Capping raw at 45000 keeps the divisor 65535 - raw away from zero, so R tops out near
        ' 4383.
        If raw > 45000 Then
            raw = 45000
        End If
        ' R is the resistance derived from the divider ratio against 2000; raw 32767 gives about
        ' 2000.
        R = raw * 2000.0 / (65535 - raw)
        ' Below R = 1000 the term under the square root can turn negative (at R = 0 it is about
        ' -0.0000154), so the floor keeps the result real. R = 1000 yields about -53.7.
        If R < 1000 Then
            R = 1000
        End If
        ' Solves the quadratic in tempr - 25 for the ratio R / 2000. At R = 2000 the root equals
        ' 0.00788, the difference is zero, and the result is exactly 25 plus CalAuxOfs / 10.
        tempr = Math.Sqrt(0.00788 * 0.00788 - 4 * 0.00001937 + 4 * 0.00001937 * R / 2000.0) - 0.00788
        tempr = tempr / 2.0 / 0.00001937
        tempr = tempr + 25 + Teds1401H.CalAuxOfs / 10.0
        Return CSng(tempr)
    End Function
#End Region

#Region "Public general methods"
    ''' <summary>
    ''' Converts the TEDS interval to seconds; for example, 15 minutes gives 900.
    ''' </summary>
    Public ReadOnly Property LogIntervalSeconds() As Integer
        Get
            If Teds1401H.LogIntervalUnit = eLogIntervalUnits.hours Then
                Return Teds1401H.LogIntervalValue * 3600
            End If

            If Teds1401H.LogIntervalUnit = eLogIntervalUnits.minutes Then
                Return Teds1401H.LogIntervalValue * 60
            End If

            If Teds1401H.LogIntervalUnit = eLogIntervalUnits.seconds Then
                Return Teds1401H.LogIntervalValue
            End If

            ' Reached only for a unit outside the enum. The writers then stamp every sample with
            ' the same time.
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Accepts "&lt;integer&gt; &lt;unit&gt;" where the unit is "min", "h" or "d", matched
    ''' case-sensitively. For example, "5 min" gives 300 and "2 d" gives 172800. Any other unit,
    ''' including seconds, throws FormatException. A string without a space fails when indexing
    ''' v(1), and a non-numeric count fails in Integer.Parse.
    ''' </summary>
    Public Function ParseSecondsFromString(ByVal s As String) As Integer
        Dim v() As String
        Dim r As Integer

        v = s.Split(" "c)
        r = Integer.Parse(v(0))
        If v(1) = "min" Then
            r = r * 60
        ElseIf v(1) = "h" Then
            r = r * 60 * 60
        ElseIf v(1) = "d" Then
            r = r * 60 * 60 * 24
        Else
            Throw New System.FormatException("Parse error at " + s)
        End If
        Return r
    End Function

    ''' <summary>
    ''' Returns how many hours the device buffer spans: 2720 samples without an aux sensor or 1632
    ''' with one, times the interval. Example: NONE at 10 seconds gives 27200 / 3600, about 7.56
    ''' hours; an aux sensor at 5 minutes gives 8160 / 60 = 136. Any unit other than seconds or
    ''' minutes is treated as hours.
    ''' </summary>
    Public Function LogBuflenHours(ByVal auxtype As eAuxTypes, ByVal unit As eLogIntervalUnits, ByVal value As Integer) As Single
        Dim bufsize As Double

        If auxtype = eAuxTypes.NONE Then
            bufsize = 2720 * value
        Else
            bufsize = 1632 * value
        End If
        If unit = eLogIntervalUnits.seconds Then
            Return CSng(bufsize / 3600.0)
        ElseIf unit = eLogIntervalUnits.minutes Then
            Return CSng(bufsize / 60.0)
        Else
            Return CSng(bufsize)
        End If
    End Function

    ''' <summary>
    ''' Fetches the 36-character hex block with command "e" and the colon-separated text with "s".
    ''' It then prefixes "!" so the joined string matches TedsToString output and reaches the length
    ''' of 49 that ParseTedsFromString requires. IsTedsValid is set only if both replies and the
    ''' parse succeed.
    ''' </summary>
    Public Overrides Sub ReadTedsFromSensor()
        Dim s As String = Nothing
        Dim tstr As String = Nothing

        Bif.Query("  #" + BaseTeds.MyAdr + "e", s, 2500, True)
        If s.Length <> 36 Then
            Throw New IXRARIX1400Exception("[RDT02] Teds Syntax error: " + s)
        End If
        Bif.Query("  #" + BaseTeds.MyAdr + "s", tstr, 2000, True)
        If tstr.Length < 12 Then
            Throw New IXRARIX1400Exception("[RDT04] Teds Syntax error: " + tstr)
        End If
        ParseTedsFromString("!" + s + tstr)
        IsTedsValid = True
    End Sub

    ''' <summary>
    ''' Parses one TEDS string that starts with "!". After the "!" is removed, Mid positions are
    ''' 1-based and Substring indexes 0-based, so Mid(s, 21, 2) and index 20 address the same
    ''' characters. Besides filling Teds1401H and BaseTeds, it computes the battery estimate.
    ''' </summary>
    Private Sub ParseTedsFromString(ByVal s As String)
        Dim monthTens, monthOnes As Byte
        Dim dayTens, hexByte As Byte
        Dim dayOnes As Byte
        Dim dayBcd As Byte
        Dim auxOfsRaw As Byte

        If s.Length < 49 Then
            Throw New IXRARIX1400Exception("[PTST01] Teds format error: " + s)
        End If
        If s(0) <> "!" Then
            Throw New IXRARIX1400Exception("[PTST02] Teds format error: " + s)
        End If
        s = s.Remove(0, 1)

        ' The first six characters hold LogEvents in hex.
        Teds1401H.LogEvents = Integer.Parse(s.Substring(0, 6), System.Globalization.NumberStyles.AllowHexSpecifier)
        ' The next two bytes hold day and month as BCD. The masks keep two bits of the day tens
        ' digit and one bit of the month tens digit.
        dayBcd = CByte(Val("&H" + Mid(s, 7, 2)))
        dayTens = CByte((dayBcd And 63) \ 16)
        dayOnes = CByte(dayBcd And 15)
        hexByte = CByte(Val("&H" + Mid(s, 9, 2)))
        monthTens = CByte((hexByte And 31) \ 16)
        monthOnes = CByte(hexByte And 15)
        ' Example: monthTens 1, monthOnes 3, dayTens 2 and dayOnes 5 give 300 + 60 + 20 + 4 = 384.
        ' The battery estimate below scales Uptime as days.
        Teds1401H.Uptime = 5 * 60 * monthTens + 30 * (monthOnes - 1) + 10 * dayTens + (dayOnes - 1)
        ' Four hex-encoded characters, the inverse of the Asc(...).ToString("X2") calls in
        ' TedsToString. Characters 18 and 19 hold the address and are not read back.
        BaseTeds.Serial = Chr(CInt(Val("&H" + Mid(s, 11, 2)))) + Chr(CInt(Val("&H" + Mid(s, 13, 2)))) + Chr(CInt(Val("&H" + Mid(s, 15, 2)))) + Chr(CInt(Val("&H" + Mid(s, 17, 2))))
        hexByte = CByte(Val("&H" + Mid(s, 21, 2)))
        ' Two's complement: &HFE (254) becomes -2.
        If hexByte > 127 Then
            Teds1401H.CalTofs = CShort(hexByte - 256)
        Else
            Teds1401H.CalTofs = hexByte
        End If
        Teds1401H.BatCap = CByte(Val("&H" + Mid(s, 23, 2)))
        Teds1401H.Consumption = CByte(Val("&H" + Mid(s, 25, 2)))
        ' The interval byte holds 100 - value as two decimal digits, so "90" gives 90 and a value
        ' of 10.
        hexByte = CByte(Val("&H" + Mid(s, 29, 1)))
        hexByte = CByte(10 * hexByte + Val("&H" + Mid(s, 30, 1)))
        Teds1401H.LogIntervalValue = 100 - hexByte
        ' Subtracting 2 maps stored units 2, 3 and 5 to 0, 1 and 3. Any other stored value leaves
        ' LogIntervalUnit as it was.
        hexByte = CByte(Val("&H" + Mid(s, 31, 2)) - 2)
        If hexByte = 0 Then
            Teds1401H.LogIntervalUnit = eLogIntervalUnits.seconds
        ElseIf hexByte = 1 Then
            Teds1401H.LogIntervalUnit = eLogIntervalUnits.minutes
        ElseIf hexByte = 3 Then
            Teds1401H.LogIntervalUnit = eLogIntervalUnits.hours
        End If
        ' The low six bits are the aux offset, sign-extended from bit 5, so &H3E (62) gives -2.
        ' The top two bits select the aux type.
        hexByte = CByte(Val("&H" + Mid(s, 33, 2)))
        auxOfsRaw = CByte(hexByte And 63)
        If auxOfsRaw > 31 Then
            Teds1401H.CalAuxOfs = CShort(auxOfsRaw - 64)
        Else
            Teds1401H.CalAuxOfs = auxOfsRaw
        End If
        hexByte = CByte(hexByte And &HC0)
        Teds1401H.AuxSensorType = eAuxTypes.NONE
        If hexByte = &H80 Then
            Teds1401H.AuxSensorType = eAuxTypes.KTY16
        ElseIf hexByte = 192 Then
            Teds1401H.AuxSensorType = eAuxTypes.ADURAW
        End If

        Dim curr_on As Double
        Dim curr_per As Double
        Dim runtime As Double

        ' The low nibble of Consumption sets the charge per logged event (20 per step, at least
        ' 50). Consumption / 16 sets the standing draw (at least 8). Charge used so far is Uptime
        ' days times seconds per day times the standing draw, plus one event charge per logged
        ' event.
        curr_per = 20 * (Teds1401H.Consumption And 15)
        If curr_per < 50 Then
            curr_per = 50
        End If

        curr_on = Teds1401H.Consumption / 16.0
        If curr_on < 8 Then
            curr_on = 8
        End If
        runtime = Teds1401H.Uptime * 24.0 * 3600.0 * curr_on
        runtime = runtime + Math.Abs(Teds1401H.LogEvents) * curr_per

        Dim cycles_day As Double
        Dim pos As Integer
        Dim pos2 As Integer

        ' cycles_day is the number of logging events per day, and it is at least 1.
        If Teds1401H.LogIntervalUnit = eLogIntervalUnits.minutes Then
            cycles_day = 24 * 60.0
        ElseIf Teds1401H.LogIntervalUnit = eLogIntervalUnits.hours Then
            cycles_day = 24.0
        Else
            cycles_day = 24 * 60 * 60.0
        End If
        cycles_day = cycles_day / Teds1401H.LogIntervalValue
        If cycles_day < 1 Then
            cycles_day = 1
        End If
        ' Remaining charge divided by daily use gives days. Example: Consumption &H80 gives an
        ' event charge of 50 and a draw of 8, and BatCap 1 gives 3000000. With Uptime 0, no events
        ' and 10-minute logging, cycles_day is 144 and daily use is 144 * 50 + 8 * 86400 = 698400.
        ' That yields about 4.3, stored as 4.
        runtime = (Teds1401H.BatCap * 3000000.0 - runtime) / (cycles_day * curr_per + curr_on * 24 * 3600.0)
        If runtime < 0.5 Then
            runtime = 0
        End If
        Teds1401H.RemainingLife = CShort(runtime)

        pos = s.IndexOf(":")
        ' Location runs from index 36 to the first colon. TedsToString pads it to 8 characters,
        ' which are trimmed here. A missing colon or an empty field throws.
        If pos < 37 Then
            Throw New IXRARIX1400Exception("[PTST03] Teds format error: " + s)
        End If
        BaseTeds.Location = s.Substring(36, pos - 36).TrimEnd(" "c)
        ' A second colon must follow the first. IndexOf returns -1 when it is absent, which is
        ' below pos and throws.
        pos2 = s.IndexOf(":", pos + 1)
        If pos2 < pos Then
            Throw New IXRARIX1400Exception("[PTST04] Teds format error: " + s)
        End If
        ' An unparsable date becomes 0001-01-01 instead of failing the whole parse. TedsToString
        ' writes the date as yyyy-MM-dd.
        Try
            BaseTeds.CalDate = Date.Parse(s.Substring(pos + 1, pos2 - pos - 1))
        Catch
            BaseTeds.CalDate = Date.Parse("0001-01-01")
        End Try
        ' UserStr is everything after the second colon, including any further colons.
        BaseTeds.UserStr = s.Substring(pos2 + 1)
    End Sub

    ''' <summary>
    ''' Writes to the address stored in BaseTeds.
    ''' </summary>
    Public Overrides Sub WriteTedsToSensor()
        Call WriteTedsToSensor(BaseTeds.MyAdr)
    End Sub

    ''' <summary>
    ''' After the "!" is removed, characters 10 to 35 (serial through checksum) go with command "$",
    ''' and the location:date:user text goes with "S". Each is ended by a line feed, and each reply
    ''' must be exactly "OK". The first ten characters, LogEvents and the day and month bytes, are
    ''' never sent.
    ''' </summary>
    Public Overrides Sub WriteTedsToSensor(ByVal SensAdr As Char)
        Dim rstr As String = Nothing
        Dim TedsStr As String

        TedsStr = TedsToString()

        TedsStr = TedsStr.Remove(0, 1)
        Bif.Query("  #" + SensAdr + "$" + TedsStr.Substring(10, 26) + vbLf, rstr, 5000, True)
        If rstr <> "OK" Then
            Throw New IXRARIX1400Exception("[WRT04] TEDS write error: " + rstr)
        End If
        Bif.Query("  #" + SensAdr + "S" + TedsStr.Substring(36) + vbLf, rstr, 2000, True)
        If rstr <> "OK" Then
            Throw New IXRARIX1400Exception("[WRT03] TEDS write error: " + rstr)
        End If

    End Sub

    ''' <summary>
    ''' Reads a file written by WriteTedsToFile, named "IXRARIX1401H" + serial + ".tbk" in the given
    ''' folder, and parses its whole content. IsTedsValid is left unchanged.
    ''' </summary>
    Public Overrides Sub ReadTedsFromFile(ByVal FilePath As String, ByVal Serial As String)
        Dim fs As System.IO.StreamReader
        Dim s As String

        s = FilePath
        If Not s.EndsWith("\") Then
            s = s + "\"
        End If
        s = s + "IXRARIX1401H" + Serial + ".tbk"
        fs = New System.IO.StreamReader(s)
        s = fs.ReadToEnd()
        fs.Close()
        ParseTedsFromString(s)
    End Sub

    ''' <summary>
    ''' The file name uses the serial now in BaseTeds, so ReadTedsFromFile finds the file when given
    ''' that same serial.
    ''' </summary>
    Public Overrides Sub WriteTedsToFile(ByVal FilePath As String)
        Dim fs As System.IO.StreamWriter
        Dim s As String

        s = FilePath
        If Not s.EndsWith("\") Then
            s = s + "\"
        End If
        s = s + "IXRARIX1401H" + BaseTeds.Serial + ".tbk"
        fs = New System.IO.StreamWriter(s)
        fs.Write(TedsToString())
        fs.Close()
    End Sub

    ''' <summary>
    ''' Builds the TEDS string in the layout ParseTedsFromString reads. It holds "!", then ten
    ''' zeros, then serial, address, CalTofs, BatCap, Consumption, "00", interval, unit, aux byte
    ''' and checksum as two hex digits each. Then come Location padded to 8, ":", CalDate, ":" and
    ''' UserStr. Serial needs at least four characters.
    ''' </summary>
    Private Function TedsToString() As String
        Dim TedsStr As String

        TedsStr = "!"
        TedsStr = TedsStr + "0000000000" 'LogEvents
        TedsStr = TedsStr + Asc(BaseTeds.Serial(0)).ToString("X2") 'Serialnumber
        TedsStr = TedsStr + Asc(BaseTeds.Serial(1)).ToString("X2")
        TedsStr = TedsStr + Asc(BaseTeds.Serial(2)).ToString("X2")
        TedsStr = TedsStr + Asc(BaseTeds.Serial(3)).ToString("X2")
        TedsStr = TedsStr + Asc(BaseTeds.MyAdr).ToString("X2")
        Dim calTofsByte As Integer
        ' Negative offsets are stored as two's complement: -2 becomes 254, written "FE".
        If Teds1401H.CalTofs >= 0 Then
            calTofsByte = Teds1401H.CalTofs
        Else
            calTofsByte = Teds1401H.CalTofs + 256
        End If
        TedsStr = TedsStr + calTofsByte.ToString("X2") 'CalTofs
        TedsStr = TedsStr + Teds1401H.BatCap.ToString("X2")
        TedsStr = TedsStr + Teds1401H.Consumption.ToString("X2")

        'Berechnung PAHB
        TedsStr = TedsStr + "00" 'berechneter Wert

        Dim chksum As Integer
        Dim high As Byte
        Dim low As Byte
        Dim loginterv As Byte
        Dim lu As Byte

        ' The checksum covers only the interval, unit and aux bytes. It is the value that brings
        ' their sum to 0 modulo 256.
        chksum = 0
        ' Example: LogIntervalValue 10 gives high 9 and low 0, so loginterv is &H90 (144).
        high = CByte((100 - Teds1401H.LogIntervalValue) \ 10)
        low = CByte((100 - Teds1401H.LogIntervalValue) Mod 10)
        loginterv = CByte(16 * high + low)
        chksum = chksum + loginterv
        ' Seconds map to 2, minutes to 3 and hours to 5.
        lu = CByte(Teds1401H.LogIntervalUnit + 2)
        If Teds1401H.LogIntervalUnit = eLogIntervalUnits.hours Then lu = 5
        chksum = chksum + lu

        Dim auxs As Byte
        Dim auxOfsRaw As Byte

        ' Negative aux offsets wrap into the six-bit field: -2 becomes 62 (&H3E).
        If Teds1401H.CalAuxOfs < 0 Then
            auxOfsRaw = CByte(64 + Teds1401H.CalAuxOfs)
        Else
            auxOfsRaw = CByte(Teds1401H.CalAuxOfs)
        End If

        If Teds1401H.AuxSensorType = eAuxTypes.KTY16 Then
            auxs = &H80
        ElseIf Teds1401H.AuxSensorType = eAuxTypes.ADURAW Then
            auxs = &HC0
        Else
            auxs = 0
        End If
        auxs = auxs Or auxOfsRaw
        chksum = chksum + auxs

        ' Example: a 10-second interval with no aux sensor and offset 0 sums to 144 + 2 + 0 = 146,
        ' so chksum is 110 (&H6E). A sum that is already a multiple of 256 gives 0.
        chksum = chksum Mod 256
        If chksum <> 0 Then
            chksum = 256 - chksum
        End If

        TedsStr = TedsStr + loginterv.ToString("X2")
        TedsStr = TedsStr + lu.ToString("X2")
        TedsStr = TedsStr + auxs.ToString("X2")
        TedsStr = TedsStr + chksum.ToString("X2")
        ' PadRight fills short names to 8 characters but leaves longer ones whole;
        ' ParseTedsFromString trims the padding.
        TedsStr = TedsStr + BaseTeds.Location.PadRight(8)
        TedsStr = TedsStr + ":"
        TedsStr = TedsStr + BaseTeds.CalDate.ToString("yyyy-MM-dd")
        TedsStr = TedsStr + ":"
        BaseTeds.UserStr.PadRight(8)
        TedsStr = TedsStr + BaseTeds.UserStr
        Return TedsStr
    End Function

    ''' <summary>
    ''' Temperature is converted first because the humidity formula uses it. Aux is 65535 when no
    ''' aux sensor is configured.
    ''' </summary>
    Public Sub ReadMeasurement(ByRef Temp As Single, ByRef Humi As Single, ByRef Aux As Single)
        Dim RawTemp, RawHumi, RawAux As Integer

        ReadRawValues(RawTemp, RawHumi, RawAux)

        Temp = SHT15TempLin(RawTemp)
        Humi = SHT15HumiLin(RawHumi, Temp)
        If Teds1401H.AuxSensorType = eAuxTypes.KTY16 Then
            Aux = KTY16Lin(RawAux)
        ElseIf Teds1401H.AuxSensorType = eAuxTypes.ADURAW Then
            Aux = RawAux
        Else
            Aux = 65535
        End If
    End Sub

    ''' <summary>
    ''' Command "m" returns 4 hex digits of temperature, a separator and 2 hex digits of humidity, 7
    ''' characters in all. With aux, a separator and 4 hex digits follow, 12 characters in all.
    ''' Without aux, RawAux is &amp;HFFFF, and any other length throws.
    ''' </summary>
    Public Sub ReadRawValues(ByRef RawTemp As Integer, ByRef RawHumi As Integer, ByRef RawAux As Integer)
        Dim s As String = Nothing

        Bif.Query("  #" + BaseTeds.MyAdr + "m", s, 2000)
        If s.Length = 7 Then
            RawTemp = Integer.Parse(s.Substring(0, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            RawHumi = Integer.Parse(s.Substring(5, 2), System.Globalization.NumberStyles.AllowHexSpecifier)
            RawAux = &HFFFF
        ElseIf s.Length = 12 Then
            RawTemp = Integer.Parse(s.Substring(0, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            RawHumi = Integer.Parse(s.Substring(5, 2), System.Globalization.NumberStyles.AllowHexSpecifier)
            RawAux = Integer.Parse(s.Substring(8, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
        Else
            Throw New IXRARIX1400Exception("[RRV02] Answer format error: " + s)
        End If
    End Sub

    ''' <summary>
    ''' Decodes the colon-started records of one block reply into the arrays from startidx onward
    ''' and returns the count. Each record is ":" plus 4 hex temperature digits, one character and 2
    ''' hex humidity digits. With an aux sensor, one character and 4 hex digits follow, so records
    ''' are 8 or 13 characters. Decoding stops at the first position without a colon, or when fewer
    ''' than two characters remain.
    ''' </summary>
    Private Function DecodeRecords(ByVal recstr As String, ByVal startidx As Integer) As Integer
        Dim tmp As Integer
        Dim tc As Single
        Dim i As Integer

        DecodeRecords = 0
        If recstr = "" Then
            Return 0
        End If
        i = 1
        Do
            'decode temperature
            If Mid(recstr, i, 1) <> ":" Then
                Debug.WriteLine("Decode err: " + recstr)
                Exit Do
            End If
            tmp = CInt(Val("&H" + Mid(recstr, i + 1, 4)))
            tc = SHT15TempLin(tmp)
            ' Temperatures below -20 become NaN, which also makes the humidity derived from them
            ' NaN.
            If tc < -20.0 Then
                tc = Single.NaN
            End If
            Temp(DecodeRecords + startidx) = tc

            'decode humidity
            tmp = CInt(Val("&H" + Mid(recstr, i + 6, 2)))
            tc = SHT15HumiLin(tmp, Temp(DecodeRecords + startidx))
            ' Humidity above 110 becomes NaN, and 100 to 110 is clamped to 100. A NaN fails both
            ' tests and stays NaN.
            If tc > 110 Then
                tc = Single.NaN
            ElseIf tc > 100 Then
                tc = 100.0
            End If
            Humi(DecodeRecords + startidx) = tc

            'decode aux
            tmp = CInt(Val("&H" + Mid(recstr, i + 9, 4)))
            ' Maps a negative result back into 0 to 65535, so -1 becomes 65535.
            If tmp < 0 Then
                tmp = tmp + 65536
            End If
            If Teds1401H.AuxSensorType = eAuxTypes.KTY16 Then
                ' Values above 65520 are stored as NaN rather than converted.
                If tmp > 65520 Then
                    tc = Single.NaN
                Else
                    tc = KTY16Lin(tmp)
                End If
                AuxTemp(DecodeRecords + startidx) = tc
                ' Skips the separator and the four aux digits; the 8 added below covers the colon,
                ' temperature, separator and humidity.
                i = i + 5
            ElseIf Teds1401H.AuxSensorType = eAuxTypes.ADURAW Then
                AuxTemp(DecodeRecords + startidx) = tmp
                i = i + 5
            End If

            i = i + 8
            DecodeRecords = DecodeRecords + 1
        Loop While i < Len(recstr) - 1
    End Function

    'returns -1 on error
    Public Function ReadDecode32Records(ByVal StartRecord As Integer) As Integer
        ' Requests one block synchronously, with its number sent as two hex digits. Records land
        ' at 32 * StartRecord, and any count other than 32 is treated as an error.
        Dim buf As String = Nothing

        Bif.Query("  #" + BaseTeds.MyAdr + "l" + StartRecord.ToString("X2"), buf, 1500)
        If DecodeRecords(buf, 32 * StartRecord) <> 32 Then
            Return -1
        End If
        Return 0
    End Function

    Public Sub ResetLoggerUpTime()
        Dim s As String = Nothing

        ' Any reply other than exactly "OK" throws.
        Bif.Query("  #" + BaseTeds.MyAdr + "><", s, 2000)
        If s <> "OK" Then
            Throw New IXRARIX1400Exception("[RSL02] Reset Logger failed: " + s)
        End If
    End Sub

    ''' <summary>
    ''' Starts the asynchronous download. It clamps the request to 2720 samples, or 1632 with aux
    ''' (85 or 51 blocks of 32), resets the counters and requests block 0 with ReadoutCallback as
    ''' handler. TimeFirstSample is the moment the readout starts.
    ''' </summary>
    Public Sub BeginReadoutData(ByVal DataPointsRequested As Integer)
        Dim buflen As Integer

        AbortReadout = False
        If Teds1401H.AuxSensorType = eAuxTypes.NONE Then
            buflen = 2720
        Else
            buflen = 1632
        End If
        Me.DataPointsRequested = DataPointsRequested
        If DataPointsRequested > buflen Then
            Me.DataPointsRequested = buflen
        End If
        CurrentRecord = 0
        DataPointsAvailable = 0
        Bif.BeginQuery("  #" + BaseTeds.MyAdr + "l00", 100, 2500, 2, AddressOf ReadoutCallback)
        TimeFirstSample = Now
    End Sub

    ''' <summary>
    ''' A Windows Forms timer, so Tick runs on the UI message loop. It stops itself on each tick, so
    ''' each ProgressReadoutData call sends exactly one block request after about 50 ms.
    ''' </summary>
    Private WithEvents ReadoutTimer As New System.Windows.Forms.Timer

    Private Sub ProgressReadoutData()
        ReadoutTimer.Interval = 50
        ReadoutTimer.Start()
    End Sub

    Private Sub ReadoutTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReadoutTimer.Tick
        ReadoutTimer.Stop()
        CurrentRecord = CurrentRecord + 1
        Bif.BeginQuery("  #" + BaseTeds.MyAdr + "l" + CurrentRecord.ToString("X2"), 100, 2500, 2, AddressOf ReadoutCallback)
    End Sub

    ''' <summary>
    ''' Pending with no reply after 7500 ms reports failure and aborts, and a bus abort or failure
    ''' reports failure. Success decodes the block at 32 * CurrentRecord. Example: a request for 100
    ''' reads blocks 0 to 3, and after block 3 DataPointsAvailable is 128, so success is reported as
    ''' 100 of 100. A block with fewer than 32 records ends the readout; it counts as success only
    ''' if enough points were gathered.
    ''' </summary>
    Private Sub ReadoutCallback(ByVal Status As clIXRARIX1400Bif.eBifStatus, ByVal RetStr As String, ByVal TimeSinceSended As Integer, ByRef DoAbort As Boolean)
        Dim DPCount As Integer

        ' The abort flag is forwarded to the bus on every status update, and it also stops a new
        ' block from being scheduled.
        If AbortReadout Then
            DoAbort = True
        End If
        Select Case Status
            Case clIXRARIX1400Bif.eBifStatus.pending
                If TimeSinceSended > 7500 Then
                    RaiseEvent ReadoutProgress(clIXRARIX1400Bif.eBifStatus.failed, DataPointsAvailable, DataPointsRequested)
                    DoAbort = True
                End If
            Case clIXRARIX1400Bif.eBifStatus.abort, clIXRARIX1400Bif.eBifStatus.failed
                RaiseEvent ReadoutProgress(clIXRARIX1400Bif.eBifStatus.failed, DataPointsAvailable, DataPointsRequested)
            Case clIXRARIX1400Bif.eBifStatus.success
                DPCount = DecodeRecords(RetStr, 32 * CurrentRecord)
                DataPointsAvailable = DataPointsAvailable + DPCount
                If DPCount = 32 Then
                    If DataPointsAvailable >= DataPointsRequested Then
                        RaiseEvent ReadoutProgress(clIXRARIX1400Bif.eBifStatus.success, DataPointsRequested, DataPointsRequested)
                    Else
                        RaiseEvent ReadoutProgress(clIXRARIX1400Bif.eBifStatus.pending, DataPointsAvailable, DataPointsRequested)
                        If Not AbortReadout Then
                            ProgressReadoutData()
                        End If
                    End If
                Else
                    If DataPointsAvailable >= DataPointsRequested Then
                        RaiseEvent ReadoutProgress(clIXRARIX1400Bif.eBifStatus.success, DataPointsAvailable, DataPointsRequested)
                    Else
                        RaiseEvent ReadoutProgress(clIXRARIX1400Bif.eBifStatus.failed, DataPointsAvailable, DataPointsRequested)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Writes RootPath\TestName\&lt;first two characters of
    ''' LocationIdentifier&gt;&lt;Location&gt;.csv, creating the folder, with a four-line header.
    ''' LocationIdentifier needs at least two characters. Rows run oldest to newest: with 3 samples
    ''' at 60 seconds and TimeFirstSample 12:00:00, they are stamped 11:58:00, 11:59:00 and
    ''' 12:00:00. Numbers use the current culture's format.
    ''' </summary>
    Public Sub WriteDataToCsv(ByVal RootPath As String, ByVal TestName As String, ByVal LocationIdentifier As String)
        Dim s As String
        Dim sw As System.IO.StreamWriter
        Dim i As Integer
        Dim ts As TimeSpan
        Dim sampleTime As DateTime

        s = RootPath
        If Not s.EndsWith("\") Then
            s = s + "\"
        End If
        s = s + TestName
        System.IO.Directory.CreateDirectory(s)
        s = s + "\" + LocationIdentifier.Substring(0, 2) + BaseTeds.Location + ".csv"
        sw = New System.IO.StreamWriter(s)
        sw.WriteLine("Test object;" + LocationIdentifier.Substring(0, 1) + ";;")
        sw.WriteLine("Seat position;" + LocationIdentifier.Substring(1, 1) + ";;")
        sw.WriteLine("Location;" + BaseTeds.Location + ";;")
        sw.WriteLine("ID;" + BaseTeds.UserStr + ";;")
        If Teds1401H.AuxSensorType = eAuxTypes.KTY16 Then
            sw.WriteLine("Time;Degree C;%rH;AUX Degree C")
        ElseIf Teds1401H.AuxSensorType = eAuxTypes.ADURAW Then
            sw.WriteLine("Time;Degree C;%rH;RAW")
        Else
            sw.WriteLine("Time;Degree C;%rH;")
        End If
        For i = Me.DataPointsRequested - 1 To 0 Step -1
            ts = TimeSpan.FromSeconds((i * Me.LogIntervalSeconds))
            sampleTime = Me.TimeFirstSample.Subtract(ts)
            sw.Write(sampleTime.ToString("yyyy-MM-dd HH:mm:ss") + ";")
            sw.Write(Temp(i).ToString("F01") + ";" + Humi(i).ToString("F01") + ";")
            If Teds1401H.AuxSensorType = eAuxTypes.KTY16 Then
                ' NaN KTY16 values are written as "-".
                If Not Single.IsNaN(AuxTemp(i)) Then
                    sw.WriteLine(AuxTemp(i).ToString("F01"))
                Else
                    sw.WriteLine("-")
                End If
            ElseIf Teds1401H.AuxSensorType = eAuxTypes.ADURAW Then
                sw.WriteLine(CInt(AuxTemp(i)).ToString())
            Else
                sw.WriteLine("")
            End If
        Next
        sw.Close()
    End Sub

    ''' <summary>
    ''' Writes each channel as TestName.NNN in RootPath\TestName and rewrites the index
    ''' TestName.CHN. Existing numbers are reused when a channel code matches case-insensitively,
    ''' after the user confirms overwriting; Cancel returns False with nothing written. New channels
    ''' take the next numbers after those already listed.
    ''' </summary>
    Public Function WriteDataToIso(ByVal RootPath As String, ByVal TestName As String, ByVal LocationIdentifier As String) As Boolean
        Dim s As String
        Dim IsoList() As tIsoFileInfo
        Dim ChannelList(2) As tIsoFileInfo
        Dim sw As System.IO.StreamWriter
        Dim i As Integer
        Dim starttime As DateTime
        Dim ts As TimeSpan
        ' A separate en-US instance whose separators and NaN symbol can be changed without
        ' affecting the thread culture. NaN samples come out as "NOVALUE".
        Dim nfi As System.Globalization.NumberFormatInfo = New System.Globalization.CultureInfo("en-US", False).NumberFormat
        Dim MaxChannels As Integer

        ' starttime is the oldest sample: TimeFirstSample minus (samples - 1) intervals.
        ts = TimeSpan.FromSeconds((Me.DataPointsRequested - 1) * Me.LogIntervalSeconds)
        starttime = TimeFirstSample.Subtract(ts)

        nfi.NumberDecimalSeparator = "."
        nfi.NumberGroupSeparator = ""
        nfi.NaNSymbol = "NOVALUE"

        If Teds1401H.AuxSensorType = eAuxTypes.NONE Then
            MaxChannels = 2
        Else
            MaxChannels = 3
        End If

        ' Holds existing plus new channels, at most 26 in all.
        ReDim IsoList(25)
        ' Each code is LocationIdentifier, then Location padded with zeros to ten characters, then
        ' a four-character suffix. The aux channel pads to eight characters and puts "01" before
        ' its suffix.
        ChannelList(0).ChannelCode = LocationIdentifier + BaseTeds.Location.PadRight(10, "0"c) + "TE00"
        ChannelList(0).ChannelNumber = 0
        ChannelList(1).ChannelCode = LocationIdentifier + BaseTeds.Location.PadRight(10, "0"c) + "HU00"
        ChannelList(1).ChannelNumber = 0
        If Teds1401H.AuxSensorType = eAuxTypes.KTY16 Then
            ChannelList(2).ChannelCode = LocationIdentifier + BaseTeds.Location.PadRight(8, "0"c) + "01TE00"
            ChannelList(2).ChannelNumber = 0
        Else
            ChannelList(2).ChannelCode = LocationIdentifier + BaseTeds.Location.PadRight(8, "0"c) + "010000"
            ChannelList(2).ChannelNumber = 0
        End If
        s = RootPath
        If Not s.EndsWith("\") Then
            s = s + "\"
        End If
        s = s + TestName
        Dim OldChannelCount As Integer

        OldChannelCount = GetIsochannelList(s, TestName, IsoList)

        If OldChannelCount > 0 Then
            Dim bAskForOverwrite As Boolean

            bAskForOverwrite = False
            For i = 0 To OldChannelCount - 1
                ' ChannelNumber stays 0 for a channel not already listed. A match copies the
                ' listed number and triggers the overwrite prompt.
                If IsoList(i).ChannelCode.ToUpper = ChannelList(0).ChannelCode.ToUpper Then
                    bAskForOverwrite = True
                    ChannelList(0).ChannelNumber = IsoList(i).ChannelNumber
                End If
                If IsoList(i).ChannelCode.ToUpper = ChannelList(1).ChannelCode.ToUpper Then
                    bAskForOverwrite = True
                    ChannelList(1).ChannelNumber = IsoList(i).ChannelNumber
                End If
                If IsoList(i).ChannelCode.ToUpper = ChannelList(2).ChannelCode.ToUpper Then
                    bAskForOverwrite = True
                    ChannelList(2).ChannelNumber = IsoList(i).ChannelNumber
                End If
            Next
            If bAskForOverwrite Then
                If MsgBox("Overwrite existing ISO files?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "Write ISO data") = MsgBoxResult.Cancel Then
                    Return False
                End If
            End If
        Else
            System.IO.Directory.CreateDirectory(s)
        End If

        ' Example: a .CHN with 3 channels and no match gives temperature 004, humidity 005 and aux
        ' 006, and the index is rewritten with 6 entries.
        If ChannelList(0).ChannelNumber = 0 Then
            ChannelList(0).ChannelNumber = OldChannelCount + 1
            IsoList(OldChannelCount).ChannelNumber = OldChannelCount + 1
            IsoList(OldChannelCount).ChannelCode = ChannelList(0).ChannelCode
            OldChannelCount = OldChannelCount + 1
        Else
            ' throw existing entry
        End If
        If ChannelList(1).ChannelNumber = 0 Then
            ChannelList(1).ChannelNumber = OldChannelCount + 1
            IsoList(OldChannelCount).ChannelNumber = OldChannelCount + 1
            IsoList(OldChannelCount).ChannelCode = ChannelList(1).ChannelCode
            OldChannelCount = OldChannelCount + 1
        Else
            ' throw existing entry
        End If
        If Teds1401H.AuxSensorType <> eAuxTypes.NONE Then
            If ChannelList(2).ChannelNumber = 0 Then
                ChannelList(2).ChannelNumber = OldChannelCount + 1
                IsoList(OldChannelCount).ChannelNumber = OldChannelCount + 1
                IsoList(OldChannelCount).ChannelCode = ChannelList(2).ChannelCode
                OldChannelCount = OldChannelCount + 1
            Else
                ' throw existing entry
            End If
        End If
        ' Each data file is a header whose values start at column 29, followed by one sample per
        ' line from oldest to newest.
        sw = New System.IO.StreamWriter(s + "\" + TestName + "." + ChannelList(0).ChannelNumber.ToString("D03"))
        Debug.WriteLine("writing " + s + "\" + TestName + "." + ChannelList(0).ChannelNumber.ToString("D03"))
        sw.WriteLine("Channel code                :" + ChannelList(0).ChannelCode)
        sw.WriteLine("Name of the channel         :Temperature")
        sw.WriteLine("Unit                        :C")
        sw.WriteLine("Sampling interval           :" + Me.LogIntervalSeconds.ToString)
        sw.WriteLine("Time of first sample        :0.0")
        sw.WriteLine(".Local time of first sample :" + starttime.ToString("yyyy-MM-dd HH:mm:ss"))
        sw.WriteLine("Number of samples           :" + Me.DataPointsRequested.ToString)
        sw.WriteLine("Data status                 :ok")
        For i = Me.DataPointsRequested - 1 To 0 Step -1
            sw.WriteLine(Temp(i).ToString("F01", nfi))
            Debug.WriteLine(Temp(i).ToString)
        Next
        sw.Close()

        sw = New System.IO.StreamWriter(s + "\" + TestName + "." + ChannelList(1).ChannelNumber.ToString("D03"))
        sw.WriteLine("Channel code                :" + ChannelList(1).ChannelCode)
        sw.WriteLine("Name of the channel         :% Humidity")
        sw.WriteLine("Unit                        :1")
        sw.WriteLine("Sampling interval           :" + Me.LogIntervalSeconds.ToString)
        sw.WriteLine("Time of first sample        :0.0")
        sw.WriteLine(".Local time of first sample :" + starttime.ToString("yyyy-MM-dd HH:mm:ss"))
        sw.WriteLine("Number of samples           :" + Me.DataPointsRequested.ToString)
        sw.WriteLine("Data status                 :ok")
        For i = Me.DataPointsRequested - 1 To 0 Step -1
            sw.WriteLine(Humi(i).ToString("F01", nfi))
        Next
        sw.Close()

        If MaxChannels = 3 Then
            sw = New System.IO.StreamWriter(s + "\" + TestName + "." + ChannelList(2).ChannelNumber.ToString("D03"))
            sw.WriteLine("Channel code                :" + ChannelList(2).ChannelCode)
            If (Teds1401H.AuxSensorType = eAuxTypes.KTY16) Then
                sw.WriteLine("Name of the channel         :Temperature")
                sw.WriteLine("Unit                        :C")
            Else
                sw.WriteLine("Name of the channel         :Raw values")
                sw.WriteLine("Unit                        :1")
            End If
            sw.WriteLine("Sampling interval           :" + Me.LogIntervalSeconds.ToString)
            sw.WriteLine("Time of first sample        :0.0")
            sw.WriteLine(".Local time of first sample :" + starttime.ToString("yyyy-MM-dd HH:mm:ss"))
            sw.WriteLine("Number of samples           :" + Me.DataPointsRequested.ToString)
            sw.WriteLine("Data status                 :ok")
            For i = Me.DataPointsRequested - 1 To 0 Step -1
                sw.WriteLine(AuxTemp(i).ToString("F01", nfi))
            Next
            sw.Close()
        End If
        ' The layout matches what GetIsochannelList reads back: the count from column 29, and in
        ' each entry the number at columns 16 to 18 and the code from column 29.
        sw = New System.IO.StreamWriter(s + "\" + TestName + ".CHN")
        sw.WriteLine("Number of channels          :" + OldChannelCount.ToString)
        For i = 1 To OldChannelCount
            sw.WriteLine("Name of channel " + IsoList(i - 1).ChannelNumber.ToString("D03") + "         :" + IsoList(i - 1).ChannelCode)
        Next
        sw.Close()
        Return True
    End Function

    ''' <summary>
    ''' One .CHN entry: a channel code and its file number.
    ''' </summary>
    Private Structure tIsoFileInfo
        Public ChannelCode As String
        Public ChannelNumber As Integer
    End Structure

    ''' <summary>
    ''' Reads the index written by WriteDataToIso into ChannelList and returns the count. Any
    ''' failure opening the file or reading the count yields 0, which the caller treats as a new
    ''' test, creating the folder. The entry lines after the count are read without that fallback.
    ''' </summary>
    Private Function GetIsochannelList(ByVal IsoDir As String, ByVal TestName As String, ByRef ChannelList() As tIsoFileInfo) As Integer
        Dim fs As System.IO.StreamReader = Nothing
        Dim s As String
        Dim channelcount As Integer
        Dim i As Integer

        Try
            s = IsoDir
            s = s + "\" + TestName + ".CHN"
            fs = New System.IO.StreamReader(s)
            channelcount = Integer.Parse(fs.ReadLine().Substring(29))
        Catch ex As Exception
            channelcount = 0
            If (Not fs Is Nothing) Then
                fs.Close()
            End If
            Return channelcount
        End Try
        For i = 0 To channelcount - 1
            s = fs.ReadLine()
            ChannelList(i).ChannelCode = s.Substring(29)
            ChannelList(i).ChannelNumber = Integer.Parse(s.Substring(16, 3))
        Next
        fs.Close()
        Return channelcount
    End Function

#End Region

End Class
