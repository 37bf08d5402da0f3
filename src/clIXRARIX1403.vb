' Talks to an IXRARIX1403 sensor through the bus interface in Bif, and keeps its calibration
' record in Teds1403 and the inherited BaseTeds. ParseTedsFromString reads the 56-character
' record, whether it comes from the sensor's "e" reply or from a .tbk file, and TedsToString
' rebuilds it for writing back. Reading from the sensor checks the checksum, and writing to the
' sensor recomputes it first. ReadMeasurement turns the 4-digit hex reading into a scaled value
' using ScaleVolt and FullScaleTag, and BeginMeasurement passes that value on through the
' MeasurementResult event.
Imports System.Globalization.NumberStyles
''' <summary>
''' Driver for the IXRARIX1403 strain/force sensor. Its TEDS is a fixed 56-character text starting with
''' "!".
''' </summary>
Public Class clIXRARIX1403
    Inherits clIXRARIX1400Sensor
    Public Teds1403 As tTeds1403
    ''' <summary>
    ''' FullScaleTag and NumAvg are written as 2 hex digits, so they must stay within 0 to FF;
    ''' ScaleVolt and ScaleNewton must stay within 0 to FFFF.
    ''' </summary>
    Public Structure tTeds1403
        Public NumAvg As Integer
        Public ScaleVolt As Integer
        Public ScaleNewton As Integer
        Public FullScaleTag As Integer
    End Structure

    Public Event MeasurementResult(ByVal SensorIndex As Integer, ByVal MeasuredMicroVolts As Double)

    Public Sub New(ByVal MyAdr As Char, ByVal BusInterface As clIXRARIX1400Bif)
        MyBase.New(MyAdr, BusInterface)
    End Sub
    'Reading the Teds from the sensor

    Public Overrides Sub ReadTedsFromSensor()
        Dim TedsStr As String = ""
        Bif.Query("#" + BaseTeds.MyAdr + "e", TedsStr, 1000)
        ParseTedsFromString("!" + TedsStr)
        ' A valid record sums to 0 modulo 256, including its stored checksum. If the check fails,
        ' the parsed values stay loaded but IsTedsValid is cleared.
        If CalcTedsChecksum() = 0 Then
            IsTedsValid = True
        Else
            IsTedsValid = False
            ' MsgBox shows a modal dialog, so this call waits for the user before it returns.
            MsgBox("The TEDS is corrupted," & vbCrLf & _
                        "please store new values.", MsgBoxStyle.Exclamation, "TEDS-Error")
        End If

    End Sub

    'Writing the Teds to the sensor
    Public Overrides Sub WriteTedsToSensor()
        WriteTedsToSensor(BaseTeds.MyAdr)
    End Sub
    'Writing the Teds to the sensor
    Public Overrides Sub WriteTedsToSensor(ByVal SensAdr As Char)
        Dim Answer As String = ""
        BaseTeds.ChkSum = 0 'Calculate checksum without old checksum, then add modification for checksum
        Dim CsTmp As Integer = CalcTedsChecksum()
        ' A sum of 0 keeps ChkSum at 0, since a value of 256 would be summed as 1 + 0.
        If CsTmp <> 0 Then
            BaseTeds.ChkSum = 256 - CsTmp
        End If

        ' The record sent carries BaseTeds.MyAdr, which may differ from SensAdr; any reply other
        ' than exactly "OK" throws.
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
        TedsFileName &= "IXRARIX1403" + Serial + ".tbk"

        Dim TedsFile As New System.IO.StreamReader(TedsFileName)
        Dim TedsStr As String = TedsFile.ReadToEnd
        TedsFile.Close()
        ' The file must contain exactly the 56-character record; no checksum check is made here
        ' and IsTedsValid is not changed.
        ParseTedsFromString(TedsStr)
    End Sub

    Public Overrides Sub WriteTedsToFile(ByVal FilePath As String)
        Dim TedsFileName As String = FilePath
        If Not TedsFileName.EndsWith("\") Then
            TedsFileName &= "\"
        End If
        TedsFileName &= "IXRARIX1403" + BaseTeds.Serial + ".tbk"

        Dim TedsFile As New System.IO.StreamWriter(TedsFileName)
        ' The record is written with the ChkSum already stored, and the name uses BaseTeds.Serial.
        TedsFile.Write(TedsToString())
        TedsFile.Close()


    End Sub

    'Measures and invokes the MeasurementResult() event
    Public Sub BeginMeasurement()
        ' The event is raised synchronously, and a bad reply throws before it.
        RaiseEvent MeasurementResult(SensorIndex, ReadMeasurement())
    End Sub

    ''' <summary>
    ''' Sends the same "m" query as ReadMeasurement but returns the unscaled reading, 0 to 65535.
    ''' </summary>
    Public Function ReadRawValue() As Integer
        Dim Answer As String = ""
        Bif.Query("#" + BaseTeds.MyAdr + "m", Answer, 1500)

        If Answer.Length <> 4 Then
            Throw New IXRARIX1400Exception("[RMT03] Answer format error: " + Answer)
        End If

        Try 'Parse HE values to SI values
            Return Integer.Parse(Answer.Substring(0, 4), System.Globalization.NumberStyles.AllowHexSpecifier)

        Catch
            Throw New IXRARIX1400Exception("[RMT03] Answer format error: " + Answer)
        End Try

    End Function
    Public Function ReadMeasurement() As Double
        Dim Answer As String = ""
        Bif.Query("#" + BaseTeds.MyAdr + "m", Answer, 1500)

        If Answer.Length <> 4 Then
            Throw New IXRARIX1400Exception("[RMT03] Answer format error: " + Answer)
        End If

        Dim Adin As Integer

        Try 'Parse HE values to SI values
            Adin = Integer.Parse(Answer.Substring(0, 4), System.Globalization.NumberStyles.AllowHexSpecifier)

        Catch
            Throw New IXRARIX1400Exception("[RMT03] Answer format error: " + Answer)
        End Try


        ' The reading is offset binary around 0x8000. With Adin 0x9000 and ScaleVolt 1000, the
        ' numerator is 4096000: FullScaleTag 2 divides it by 38230 to give about 107.14, and any
        ' other tag divides it by 0x80000 to give 7.8125.
        Dim AdinV As Double = (Adin - &H8000) * Teds1403.ScaleVolt
        If Teds1403.FullScaleTag = 2 Then
            AdinV = AdinV / 38230
        Else
            AdinV = AdinV / &H80000
        End If
        Return AdinV

    End Function

#Region "TEDS format handling"
    ''' <summary>
    ''' Layout by character index: 0 "!"; 1 FullScaleTag (2); 3 NumAvg (2); 5 ScaleVolt (4); 9
    ''' ScaleNewton (4); 13 checksum (4); 17 serial (4); 21 address (1); 22 date (10); 32 location
    ''' (16); 48 user text (8). Each value is stored as soon as it is parsed, so a failure part way
    ''' leaves the earlier fields replaced.
    ''' </summary>
    Private Sub ParseTedsFromString(ByVal s As String)
        If s.Length <> 56 OrElse s.Substring(0, 1) <> "!" Then
            Debug.WriteLine("Teds format Error: " + s)
            Throw New IXRARIX1400Exception("[TEDS01] Teds format error")
        End If
        Try
            Teds1403.NumAvg = Integer.Parse(s.Substring(3, 2), System.Globalization.NumberStyles.AllowHexSpecifier)
            Teds1403.FullScaleTag = Integer.Parse(s.Substring(1, 2), System.Globalization.NumberStyles.AllowHexSpecifier)
            Teds1403.ScaleVolt = Integer.Parse(s.Substring(5, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            Teds1403.ScaleNewton = Integer.Parse(s.Substring(9, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
            BaseTeds.ChkSum = Integer.Parse(s.Substring(13, 4), System.Globalization.NumberStyles.AllowHexSpecifier)
        Catch
            Throw New IXRARIX1400Exception("[TEDS04] Teds number format error")
        End Try

        BaseTeds.Serial = s.Substring(17, 4)
        BaseTeds.MyAdr = s(21)
        Try
            BaseTeds.CalDate = Date.Parse(s.Substring(22, 10))
        Catch ex As Exception
            Throw New IXRARIX1400Exception("[TEDS02] Teds date format error")
        End Try

        BaseTeds.Location = s.Substring(32, 16).TrimEnd(" ")
        BaseTeds.UserStr = s.Substring(48, 8).TrimEnd(" ")

        Return
    End Sub
    Private Function TedsToString() As String
        Dim Result As String = "!"
        ' The order must match the parse indices, with FullScaleTag before NumAvg, even though the
        ' parser reads those two the other way round.
        Result &= Teds1403.FullScaleTag.ToString("X02")
        Result &= Teds1403.NumAvg.ToString("X02")
        Result &= Teds1403.ScaleVolt.ToString("X04")
        Result &= Teds1403.ScaleNewton.ToString("X04")
        Result &= BaseTeds.ChkSum.ToString("X04")
        Result &= (BaseTeds.Serial + "    ").Substring(0, 4)
        Result &= (BaseTeds.MyAdr + " ").Substring(0, 1)
        Result &= BaseTeds.CalDate.ToString("yyyy-MM-dd")
        Result &= (BaseTeds.Location & "                ").Substring(0, 16)
        Result &= (BaseTeds.UserStr & "        ").Substring(0, 8)
        Return Result
    End Function
    ''' <summary>
    ''' This uses the same byte sum as the IXRARIX1402 record, over this record's fields. The two
    ''' 2-digit fields simply add their own value.
    ''' </summary>
    Public Function CalcTedsChecksum() As Integer
        Dim Result As Long = 0
        Result += SumInt16(Teds1403.NumAvg)
        Result += SumInt16(Teds1403.FullScaleTag)
        Result += SumInt16(Teds1403.ScaleVolt)
        Result += SumInt16(Teds1403.ScaleNewton)
        Result += SumInt16(BaseTeds.ChkSum)
        Result += SumStr((BaseTeds.Serial + "    ").Substring(0, 4))
        Result += SumStr(BaseTeds.MyAdr)
        Result += SumStr(BaseTeds.CalDate.ToString("yyyy-MM-dd"))
        Result += SumStr((BaseTeds.Location & "                ").Substring(0, 16))
        Result += SumStr((BaseTeds.UserStr & "        ").Substring(0, 8))
        Return Result Mod 256
    End Function
    Private Function ToInteger(ByVal x As Single) As Integer
        If x >= 0 Then
            x = Fix(x + 0.5F)
        Else
            x = Fix(x - 0.5F)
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
        If i < 0 Then
            i = 65536 + i
        End If
        ' A value over 255 adds its high and low byte: 1000 (0x03E8) adds 3 + 232 = 235.
        Dim Result As Long = i \ 256 + i Mod 256
        Return Result Mod 256
    End Function
#End Region

End Class
