' Converts raw logger counts into physical values and exports a completed readout either as a
' semicolon-separated CSV table or as one ISO text file per channel plus a .CHN channel index.
' clYVector carries one channel's samples with an inclusive valid index range. The abstract logger
' class holds the logging configuration in tLoggerTeds, readout bookkeeping in ReadoutInfo and six
' such vectors, and leaves readout and device operations to derived classes. Both exporters pick
' channels from the ReadoutInfo.SensorsCompleted bitmask in the fixed order Tempr, Humi, Aux1 to
' Aux4, and date samples backwards from DateTimeLatestSample at LogIntervalSeconds spacing, so
' these fields, the interval and the vectors must be filled before either is called. The ISO
' export reads an existing .CHN so that channel numbers stay stable across calls for the same
' test.
Option Strict On
''' <summary>
''' Holds one channel's sample series; the exporters read Value only from ValidStartIdx to
''' ValidEndIdx, both inclusive, so Value needs at least ValidEndIdx + 1 elements.
''' </summary>
Public Class clYVector
    Public Value() As Single
    Public ValidStartIdx As Integer
    Public ValidEndIdx As Integer
    Public X0 As Single
    Public XInterval As Single
End Class

''' <summary>
''' Abstract logger on the sensor bus that keeps the logging configuration, the readout bookkeeping
''' and one sample vector per channel, and turns them into files; device-specific readout,
''' measurement and buffer calculations are left to derived classes.
''' </summary>
Public MustInherit Class clIXRARIXLogger
    Inherits clIXRARIX1400Sensor

    ''' <summary>
    ''' Each value is a single bit, so channels combine with Or into a mask and are tested with And;
    ''' for example Tempr Or Aux1 is 5, and every export branch tests SensorsCompleted this way.
    ''' </summary>
    Public Enum eLogSensor
        Tempr = 1
        Humi = 2
        Aux1 = 4
        Aux2 = 8
        Aux3 = 16
        Aux4 = 32
    End Enum
    ''' <summary>
    ''' LogIntervalSeconds maps these units to the multipliers 1, 60 and 3600.
    ''' </summary>
    Public Enum eLogIntervalUnits
        seconds
        minutes
        hours
    End Enum
    Public Enum eReadoutMethod
        standard
        compressed
    End Enum
    ''' <summary>
    ''' Reports readout progress, with the channels still in progress given as an eLogSensor mask;
    ''' it is raised only through RaiseEventReadoutProgress.
    ''' </summary>
    Public Event ReadoutProgress(ByVal Status As clIXRARIX1400Bif.eBifStatus, ByVal PercentCompleted As Integer, ByVal SensorsInProgress As eLogSensor)
    ''' <summary>
    ''' Logger configuration. Because this is a structure, a setter changes the flag only on the
    ''' instance it is called on, which for the LoggerTeds field is the field itself.
    ''' </summary>
    Public Structure tLoggerTeds
        Public IsConfigDirty As Boolean
        Public LogEvents As Integer
        Public Uptime As Integer
        Public RemainingLife As Integer
        Public BatCap As Byte
        Public Consumption As Byte
        Public ChannelsAvail As eLogSensor
        Private mLogSensors As eLogSensor
        Private mLogIntervalUnit As eLogIntervalUnits
        Private mLogIntervalValue As Integer
        Public Property LogIntervalUnit() As eLogIntervalUnits
            Get
                Return mLogIntervalUnit
            End Get
            Set(ByVal Value As eLogIntervalUnits)
                ' The equality check means that writing an unchanged value never marks the
                ' configuration dirty; the same rule holds for the two setters below.
                If Value = mLogIntervalUnit Then Exit Property
                mLogIntervalUnit = Value
                IsConfigDirty = True
            End Set
        End Property
        Public Property LogIntervalValue() As Integer
            Get
                Return mLogIntervalValue
            End Get
            Set(ByVal Value As Integer)
                If Value = mLogIntervalValue Then Exit Property
                mLogIntervalValue = Value
                IsConfigDirty = True
            End Set
        End Property
        Public Property LogSensors() As eLogSensor
            Get
                Return mLogSensors
            End Get
            Set(ByVal Value As eLogSensor)
                If Value = mLogSensors Then Exit Property
                mLogSensors = Value
                IsConfigDirty = True
            End Set
        End Property
    End Structure
    ''' <summary>
    ''' Readout bookkeeping. The export methods here read SensorsCompleted to choose channels and
    ''' DateTimeLatestSample to anchor the timestamps.
    ''' </summary>
    Protected Structure tReadoutInfo
        Public SensorsRequested As eLogSensor
        Public SensorsInProgress As eLogSensor
        Public SensorsCompleted As eLogSensor
        Public ReadoutMethod As eReadoutMethod
        Public DataPointsAvailable As Integer
        Public DataPointsRequested As Integer
        Public IsRawData As Boolean
        Public DateTimeLatestSample As Date
    End Structure
    Protected ReadoutInfo As tReadoutInfo

    ''' <summary>
    ''' Each vector below belongs to one eLogSensor bit: Tempr, Humi, and AuxTempr1 to AuxTempr4 for
    ''' Aux1 to Aux4.
    ''' </summary>
    Public LoggerTeds As tLoggerTeds
    Public Tempr As New clYVector
    Public Humi As New clYVector
    Public AuxTempr1 As New clYVector
    Public AuxTempr2 As New clYVector
    Public AuxTempr3 As New clYVector
    Public AuxTempr4 As New clYVector
    Public AbortReadout As Boolean

    Public Sub New(ByVal MyAdr As Char, ByVal BusInterface As clIXRARIX1400Bif)
        MyBase.New(MyAdr, BusInterface)
        ' A new logger starts with IsConfigDirty set, as if its configuration had already been
        ' changed.
        LoggerTeds.IsConfigDirty = True
    End Sub
    Public Overrides Sub WriteTedsToSensor()
        ' Forwards to the overload that takes an address, passing this sensor's own
        ' BaseTeds.MyAdr.
        WriteTedsToSensor(BaseTeds.MyAdr)
    End Sub
    ''' <summary>
    ''' Device-specific operations that each concrete logger must supply.
    ''' </summary>
    Public MustOverride Sub BeginReadoutData(ByVal SensorMask As Integer, ByVal SecondsRequested As Integer, ByVal Method As eReadoutMethod)
    Public MustOverride Function ReadMeasurement(ByVal SensorMask As Integer) As Single()
    Public MustOverride Function LogBuflenHours(ByVal LogSensors As eLogSensor, ByVal LogUnit As eLogIntervalUnits, ByVal LogInterval As Integer) As Integer
    Public MustOverride Sub ResetLoggerUpTime()
    ''' <summary>
    ''' Visual Basic lets only the declaring class raise an event, so derived loggers call this
    ''' helper to raise ReadoutProgress.
    ''' </summary>
    Protected Sub RaiseEventReadoutProgress(ByVal Status As clIXRARIX1400Bif.eBifStatus, ByVal PercentCompleted As Integer, ByVal SensorsInProgress As eLogSensor)
        RaiseEvent ReadoutProgress(Status, PercentCompleted, SensorsInProgress)
    End Sub
    ''' <summary>
    ''' Converts a raw temperature count with a quadratic centred at 1750, then adds 0.1 per CalTofs
    ''' step. For example, raw 1750 with CalTofs 0 gives -39.6 + 70 = 30.4.
    ''' </summary>
    Protected Function SHT15TempLin(ByVal raw As Integer, ByVal CalTofs As Integer) As Single
        SHT15TempLin = -39.6! + 0.04! * raw - 0.00000576! * (raw - 1750) * (raw - 1750) + 0.1! * CalTofs
        ' Only for the serial "JA13" is the result further scaled by 0.947 and shifted by 1.05, so
        ' 30.4 becomes about 29.84.
        If (BaseTeds.Serial = "JA13") Then
            Debug.WriteLine("JA13-Korrektur!")
            SHT15TempLin = CSng(SHT15TempLin * 0.947 + 1.05)
        End If
    End Function
    ''' <summary>
    ''' Linearises a raw humidity count with a quadratic, corrects it for the difference of Temp
    ''' from 25, then adds CalHofs in quarter steps. For example, rawhumi 100 gives -4 + 64.8 - 7.2
    ''' = 53.6, Temp 25 adds nothing, and CalHofs 2 adds 0.5 for a result of 54.1.
    ''' </summary>
    Protected Function SHT15HumiLin(ByVal rawhumi As Integer, ByVal Temp As Single, ByVal CalHofs As Integer) As Single
        Dim uncomp As Single
        uncomp = -4.0! + 0.648! * rawhumi - 0.00072! * rawhumi * rawhumi
        ' The correction term is zero at 25 and grows with rawhumi; at Temp 35 and rawhumi 100 it
        ' adds 10 × (0.01 + 0.008) = 0.18.
        SHT15HumiLin = (Temp - 25.0!) * (0.01! + 0.00008! * rawhumi) + uncomp
        SHT15HumiLin = CSng(SHT15HumiLin + CalHofs / 4.0)
    End Function
    ''' <summary>
    ''' Converts a raw divider count into temperature. The count first gives a resistance relative
    ''' to R0, and then R/R0 = 1 + A·d + B·d² is solved for d = T − T0.
    ''' </summary>
    Protected Function KTY16Lin(ByVal raw As Integer, ByVal CalAuxOfs As Integer) As Single
        Dim R As Double
        Dim CalcTempr As Double
        Const T0 As Double = 25
        Const R0 As Double = 2000
        Const A As Double = 0.00788
        Const B As Double = 0.00001937

        ' Clamping the count to 45000 keeps the denominator 65535 − raw positive and caps R at
        ' about 4383.
        If raw > 45000 Then
            raw = 45000
        End If
        ' For example, raw 32767 gives R ≈ 1999.9, which solves to about 25 before the offset is
        ' added.
        R = raw * R0 / (65535 - raw)
        ' The lower bound of 1000 keeps the square-root argument positive, because A² − 2B > 0 at
        ' R/R0 = 0.5, so Math.Sqrt never receives a negative value.
        If R < 1000 Then
            R = 1000
        End If

        ' This is the positive root of B·d² + A·d + (1 − R/R0) = 0; the next two lines divide by
        ' 2B and add T0 back.
        CalcTempr = Math.Sqrt(A * A - 4 * B + 4 * B * R / R0) - A
        CalcTempr = CalcTempr / 2 / B
        ' CalAuxOfs counts tenths, because "/" is floating division in Visual Basic; an offset of
        ' 5 adds 0.5.
        CalcTempr = CalcTempr + T0 + CalAuxOfs / 10

        Return CSng(CalcTempr)
    End Function
    ''' <summary>
    ''' Parses "&lt;integer&gt; &lt;unit&gt;" with unit "min", "h" or "d" into seconds: "5 min"
    ''' gives 300, "2 h" gives 7200 and "1 d" gives 86400. Units compare case-sensitively, and any
    ''' other unit, including "s", throws FormatException.
    ''' </summary>
    Public Function ParseSecondsFromString(ByVal s As String) As Integer
        Dim r As Integer
        Dim h() As String
        ' The split is on single spaces and tokens after the unit are ignored. Input with no space
        ' leaves only h(0), so h(1) throws IndexOutOfRangeException, and a double space makes h(1)
        ' empty, which ends in the FormatException below.
        h = s.Split(New Char() {" "c})
        r = Integer.Parse(h(0))
        If h(1) = "min" Then
            r = r * 60
        ElseIf h(1) = "h" Then
            r = r * 3600
        ElseIf h(1) = "d" Then
            r = r * 86400
        Else
            Throw New System.FormatException("Parse error at " & s)
        End If
        Return r
    End Function

    ''' <summary>
    ''' Converts the configured interval into seconds, so 15 minutes gives 900. A unit outside the
    ''' three enum values falls through and returns 0. Both exporters use this value as the spacing
    ''' between samples.
    ''' </summary>
    Public ReadOnly Property LogIntervalSeconds() As Integer
        Get
            If LoggerTeds.LogIntervalUnit = eLogIntervalUnits.hours Then
                Return LoggerTeds.LogIntervalValue * 3600
            ElseIf LoggerTeds.LogIntervalUnit = eLogIntervalUnits.minutes Then
                Return LoggerTeds.LogIntervalValue * 60
            ElseIf LoggerTeds.LogIntervalUnit = eLogIntervalUnits.seconds Then
                Return LoggerTeds.LogIntervalValue
            Else
            End If
        End Get
    End Property

    ''' <summary>
    ''' Writes the completed channels to RootPath\TestName\&lt;first two characters of
    ''' LocationIdentifier&gt;&lt;Location&gt;.csv as semicolon-separated text, creating the folder
    ''' when needed and overwriting an existing file. LocationIdentifier needs at least two
    ''' characters for the Substring calls.
    ''' </summary>
    Public Sub WriteDataToCsv(ByVal RootPath As String, ByVal TestName As String, ByVal LocationIdentifier As String)
        Dim FileFullPath As String
        Dim sw As System.IO.StreamWriter
        Dim s As String
        Dim CurrSampleIdx As Integer
        Dim FirstSampleIdx As Integer
        Dim LastSampleIdx As Integer
        Dim SampleTimestamp As Date
        Dim dToStart As System.TimeSpan

        FileFullPath = RootPath
        ' Ensures exactly one backslash between the root and the test name, whether or not
        ' RootPath already ends with one.
        If Not FileFullPath.EndsWith("\") Then FileFullPath += "\"
        FileFullPath += TestName
        System.IO.Directory.CreateDirectory(FileFullPath)

        FileFullPath += "\" & LocationIdentifier.Substring(0, 2) & BaseTeds.Location & ".csv"

        sw = New System.IO.StreamWriter(FileFullPath)

        ' The first and second characters of LocationIdentifier are written as test object and
        ' seat position. Each metadata row is padded with empty fields.
        sw.WriteLine("Test object;" & LocationIdentifier.Substring(0, 1) & ";;;;;;")
        sw.WriteLine("Seat position;" & LocationIdentifier.Substring(1, 1) & ";;;;;;")
        sw.WriteLine("Location;" & BaseTeds.Location & ";;;;;;")
        sw.WriteLine("ID;" & BaseTeds.UserStr & ";;;;;;")

        ' Header columns follow the fixed order Tempr, Humi, Aux1 to Aux4, the same order the data
        ' rows use below, and a column appears only for a completed channel.
        s = "Time;"
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Tempr) <> 0) Then
            s += "TMPR Degree C;"
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Humi) <> 0) Then
            s += "HUMI %rH;"
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux1) <> 0) Then
            s += "AUX1 Degree C;"
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux2) <> 0) Then
            s += "AUX2 Degree C;"
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux3) <> 0) Then
            s += "AUX3 Degree C;"
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux4) <> 0) Then
            s += "AUX4 Degree C;"
        End If
        sw.WriteLine(s)

        ' The row range comes from the first completed channel among Tempr, Aux1 and Aux2 and is
        ' applied to every written channel, so all of their vectors must be valid over that range.
        ' If none of these three is completed, both bounds stay 0 and only index 0 is written.
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Tempr) <> 0) Then
            FirstSampleIdx = Tempr.ValidStartIdx
            LastSampleIdx = Tempr.ValidEndIdx
        ElseIf ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux1) <> 0) Then
            FirstSampleIdx = AuxTempr1.ValidStartIdx
            LastSampleIdx = AuxTempr1.ValidEndIdx
        ElseIf ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux2) <> 0) Then
            FirstSampleIdx = AuxTempr2.ValidStartIdx
            LastSampleIdx = AuxTempr2.ValidEndIdx
        End If
        For CurrSampleIdx = FirstSampleIdx To LastSampleIdx
            ' The last index is stamped with DateTimeLatestSample and each earlier index one
            ' interval sooner; at 60 s, indices 10 to 12 get latest − 120 s, latest − 60 s and
            ' latest.
            dToStart = System.TimeSpan.FromSeconds((LastSampleIdx - CurrSampleIdx) * LogIntervalSeconds)
            SampleTimestamp = ReadoutInfo.DateTimeLatestSample.Subtract(dToStart)
            sw.Write(SampleTimestamp.ToString("yyyy-MM-dd HH:mm:ss") & ";")
            If ((ReadoutInfo.SensorsCompleted And eLogSensor.Tempr) <> 0) Then
                ' Values have one decimal and use the current culture, so the decimal separator
                ' may be a comma.
                sw.Write(Tempr.Value(CurrSampleIdx).ToString("F01") & ";")
            End If
            If ((ReadoutInfo.SensorsCompleted And eLogSensor.Humi) <> 0) Then
                sw.Write(Humi.Value(CurrSampleIdx).ToString("F01") & ";")
            End If
            If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux1) <> 0) Then
                ' Only Aux1 turns NaN into "-"; the other channels print NaN as the culture's NaN
                ' text.
                If (Not (Single.IsNaN(AuxTempr1.Value(CurrSampleIdx)))) Then sw.Write(AuxTempr1.Value(CurrSampleIdx).ToString("F01") & ";") Else sw.Write("-;")
            End If
            If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux2) <> 0) Then
                sw.Write(AuxTempr2.Value(CurrSampleIdx).ToString("F01") & ";")
            End If
            If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux3) <> 0) Then
                sw.Write(AuxTempr3.Value(CurrSampleIdx).ToString("F01") & ";")
            End If
            If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux4) <> 0) Then
                sw.Write(AuxTempr4.Value(CurrSampleIdx).ToString("F01") & ";")
            End If
            ' Ends the row; every row keeps a trailing semicolon after its last value.
            sw.WriteLine("")
        Next

        sw.Close()
    End Sub

    Private Structure tIsoFileInfo
        Public ChannelCode As String
        Public ChannelNumber As Integer
    End Structure
    ''' <summary>
    ''' Writes each completed channel as its own ISO text file TestName.NNN under RootPath\TestName
    ''' and rewrites TestName.CHN so it lists every known channel. Numbers already recorded in an
    ''' existing .CHN are reused for matching codes, and new codes get the next free numbers.
    ''' Returns False only when the user cancels the overwrite prompt, and True otherwise.
    ''' </summary>
    Public Function WriteDataToIso(ByVal RootPath As String, ByVal TestName As String, ByVal LocationIdentifier As String) As Boolean
        Dim FirstTimestamp As Date
        Dim FileFullPath As String
        ' Holds the channels read from .CHN plus the new ones appended below; with indices 0 to 25
        ' it has room for 26 entries in total.
        Dim IsoChannels(25) As tIsoFileInfo
        Dim CurrentChannelNum As Integer
        Dim NumExistingIsoChannels As Integer
        Dim ChannelList() As tIsoFileInfo
        Dim IsoIdx As Integer
        Dim ANumSamples As Integer
        Dim OverwriteExistingFiles As Boolean
        Dim MyNumberFormatInfo As System.Globalization.NumberFormatInfo

        Dim sw As System.IO.StreamWriter
        Dim NumChannels As Integer
        Dim FirstSampleIdx As Integer
        Dim LastSampleIdx As Integer

        ' A writable en-US number format with "." as the decimal separator, no grouping and
        ' "NOVALUE" for NaN, so sample values come out the same whatever the machine's culture.
        MyNumberFormatInfo = New System.Globalization.CultureInfo("en-US", False).NumberFormat
        MyNumberFormatInfo.NumberDecimalSeparator = "."
        MyNumberFormatInfo.NumberGroupSeparator = ""
        MyNumberFormatInfo.NaNSymbol = "NOVALUE"

        ' The sample count written into every channel header comes from the Tempr range, or from
        ' the Aux1 range when Tempr is not completed.
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Tempr) <> 0) Then
            ANumSamples = Tempr.ValidEndIdx - Tempr.ValidStartIdx + 1
        Else
            ANumSamples = AuxTempr1.ValidEndIdx - AuxTempr1.ValidStartIdx + 1
        End If
        Dim dToStart As System.TimeSpan
        ' The first sample lies (N − 1) intervals before the latest one; for example, 3 samples at
        ' 60 s start 120 s before DateTimeLatestSample.
        dToStart = System.TimeSpan.FromSeconds((ANumSamples - 1) * LogIntervalSeconds)

        'disregard entries before ValidStartIdx
        FirstTimestamp = ReadoutInfo.DateTimeLatestSample.Subtract(dToStart)

        ' Counts the completed channels; it sizes ChannelList.
        NumChannels = 0

        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Tempr) <> 0) Then
            NumChannels += 1
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Humi) <> 0) Then
            NumChannels += 1
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux1) <> 0) Then
            NumChannels += 1
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux2) <> 0) Then
            NumChannels += 1
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux3) <> 0) Then
            NumChannels += 1
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux4) <> 0) Then
            NumChannels += 1
        End If
        ' With no completed channel, NumChannels is 0 and ReDim yields an empty array with upper
        ' bound -1.
        ReDim ChannelList(NumChannels - 1)

        ' A channel code is LocationIdentifier, then Location padded with "0" to 10 characters
        ' plus "TE00" or "HU00"; aux channels pad to 8 characters and add "01TE00" to "04TE00".
        ' Location "AB" yields "AB00000000TE00" and "AB00000001TE00" after the identifier, and
        ' PadRight never shortens a longer Location. ChannelNumber 0 marks a channel that has no
        ' number yet.
        CurrentChannelNum = 0
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Tempr) <> 0) Then
            ChannelList(CurrentChannelNum).ChannelCode = LocationIdentifier & BaseTeds.Location.PadRight(10, "0"c) & "TE00"
            ChannelList(CurrentChannelNum).ChannelNumber = 0
            CurrentChannelNum += 1
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Humi) <> 0) Then
            ChannelList(CurrentChannelNum).ChannelCode = LocationIdentifier & BaseTeds.Location.PadRight(10, "0"c) & "HU00"
            ChannelList(CurrentChannelNum).ChannelNumber = 0
            CurrentChannelNum += 1
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux1) <> 0) Then
            ChannelList(CurrentChannelNum).ChannelCode = LocationIdentifier & BaseTeds.Location.PadRight(8, "0"c) & "01TE00"
            ChannelList(CurrentChannelNum).ChannelNumber = 0
            CurrentChannelNum += 1
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux2) <> 0) Then
            ChannelList(CurrentChannelNum).ChannelCode = LocationIdentifier & BaseTeds.Location.PadRight(8, "0"c) & "02TE00"
            ChannelList(CurrentChannelNum).ChannelNumber = 0
            CurrentChannelNum += 1
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux3) <> 0) Then
            ChannelList(CurrentChannelNum).ChannelCode = LocationIdentifier & BaseTeds.Location.PadRight(8, "0"c) & "03TE00"
            ChannelList(CurrentChannelNum).ChannelNumber = 0
            CurrentChannelNum += 1
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux4) <> 0) Then
            ChannelList(CurrentChannelNum).ChannelCode = LocationIdentifier & BaseTeds.Location.PadRight(8, "0"c) & "04TE00"
            ChannelList(CurrentChannelNum).ChannelNumber = 0
            CurrentChannelNum += 1
        End If

        FileFullPath = RootPath

        If Not (FileFullPath.EndsWith("\")) Then
            FileFullPath += "\"
        End If

        FileFullPath += TestName

        ' Reads the existing channel index into IsoChannels; a result of 0 means there was no
        ' usable .CHN.
        NumExistingIsoChannels = Me.GetIsochannelList(FileFullPath, TestName, IsoChannels)
        If NumExistingIsoChannels > 0 Then
            'look if the current data is already in the list of existing Iso-channels
            OverwriteExistingFiles = False
            ' Codes are compared case-insensitively. A match copies the recorded number into
            ' ChannelList, so the old file is overwritten instead of a new number being used.
            For IsoIdx = 0 To NumExistingIsoChannels - 1 Step +1
                For CurrentChannelNum = 0 To ChannelList.Length - 1
                    If IsoChannels(IsoIdx).ChannelCode.ToUpper = ChannelList(CurrentChannelNum).ChannelCode.ToUpper Then
                        OverwriteExistingFiles = True
                        ChannelList(CurrentChannelNum).ChannelNumber = IsoChannels(IsoIdx).ChannelNumber
                    End If
                Next
            Next
            ' Any single match triggers one prompt for the whole export. Cancel returns before
            ' anything is written, while OK goes on and overwrites every matching file.
            If OverwriteExistingFiles Then
                If MsgBox("Overwrite existing ISO files?", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkCancel Or MsgBoxStyle.ApplicationModal Or MsgBoxStyle.Question, "Write ISO data") = MsgBoxResult.Cancel Then
                    Return False
                End If
            End If
        Else
            ' The folder is created only when no channels were read, because otherwise the .CHN
            ' was just read from inside it.
            System.IO.Directory.CreateDirectory(FileFullPath)
        End If

        ' Walks the channels in the same fixed order used to build ChannelList, so IsoIdx stays
        ' aligned with it. Each unnumbered channel gets NumExistingIsoChannels + 1 and is appended
        ' to IsoChannels; with 3 existing channels, new Tempr and Humi channels become 4 and 5.
        IsoIdx = -1
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Tempr) <> 0) Then
            IsoIdx += 1
            If ChannelList(IsoIdx).ChannelNumber = 0 Then
                'new channel, add to channel list
                ChannelList(IsoIdx).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelCode = ChannelList(IsoIdx).ChannelCode
                NumExistingIsoChannels = NumExistingIsoChannels + 1
            Else
            End If
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Humi) <> 0) Then
            IsoIdx += 1
            If ChannelList(IsoIdx).ChannelNumber = 0 Then
                'new channel, add to channel list
                ChannelList(IsoIdx).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelCode = ChannelList(IsoIdx).ChannelCode
                NumExistingIsoChannels = NumExistingIsoChannels + 1
            Else
            End If
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux1) <> 0) Then
            IsoIdx += 1
            If ChannelList(IsoIdx).ChannelNumber = 0 Then
                'new channel, add to channel list
                ChannelList(IsoIdx).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelCode = ChannelList(IsoIdx).ChannelCode
                NumExistingIsoChannels = NumExistingIsoChannels + 1
            Else
            End If
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux2) <> 0) Then
            IsoIdx += 1
            If ChannelList(IsoIdx).ChannelNumber = 0 Then
                'new channel, add to channel list
                ChannelList(IsoIdx).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelCode = ChannelList(IsoIdx).ChannelCode
                NumExistingIsoChannels = NumExistingIsoChannels + 1
            Else
            End If
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux3) <> 0) Then
            IsoIdx += 1
            If ChannelList(IsoIdx).ChannelNumber = 0 Then
                'new channel, add to channel list
                ChannelList(IsoIdx).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelCode = ChannelList(IsoIdx).ChannelCode
                NumExistingIsoChannels = NumExistingIsoChannels + 1
            Else
            End If
        End If
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux4) <> 0) Then
            IsoIdx += 1
            If ChannelList(IsoIdx).ChannelNumber = 0 Then
                'new channel, add to channel list
                ChannelList(IsoIdx).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelNumber = NumExistingIsoChannels + 1
                IsoChannels(NumExistingIsoChannels).ChannelCode = ChannelList(IsoIdx).ChannelCode
                NumExistingIsoChannels = NumExistingIsoChannels + 1
            Else
            End If
        End If

        'write files
        IsoIdx = -1
        ' File names carry the channel number as three digits, so channel 7 goes to TestName.007.
        ' Header labels are padded so that each value starts at character 29, the same as in the
        ' .CHN lines.
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Tempr) <> 0) Then
            IsoIdx += 1
            sw = New System.IO.StreamWriter(FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            Debug.WriteLine("writing " & FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            sw.WriteLine("Channel code                :" & ChannelList(IsoIdx).ChannelCode)
            sw.WriteLine("Name of the channel         :Temperature")
            sw.WriteLine("Unit                        :C")
            sw.WriteLine("Sampling interval           :" & LogIntervalSeconds.ToString)
            ' The first-sample time is relative (0.0); the absolute start is on the local-time
            ' line.
            sw.WriteLine("Time of first sample        :0.0")
            sw.WriteLine(".Local time of first sample :" & FirstTimestamp.ToString("yyyy-MM-dd HH:mm:ss"))
            ' The header count comes from the single range chosen above, while the loop below
            ' walks this channel's own ValidStartIdx to ValidEndIdx.
            sw.WriteLine("Number of samples           :" & ANumSamples.ToString)
            sw.WriteLine("Data status                 :ok")
            FirstSampleIdx = Tempr.ValidStartIdx
            LastSampleIdx = Tempr.ValidEndIdx
            For CurrentChannelNum = FirstSampleIdx To LastSampleIdx Step +1
                Debug.WriteLine(Tempr.Value(CurrentChannelNum).ToString)
                ' NaN values are written as "NOVALUE" through MyNumberFormatInfo.
                sw.WriteLine(Tempr.Value(CurrentChannelNum).ToString("F01", MyNumberFormatInfo))
            Next
            sw.Close()
        End If

        ' Same layout as the temperature file except for the channel name and unit lines.
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Humi) <> 0) Then
            IsoIdx += 1
            sw = New System.IO.StreamWriter(FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            Debug.WriteLine("writing " & FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            sw.WriteLine("Channel code                :" & ChannelList(IsoIdx).ChannelCode)
            sw.WriteLine("Name of the channel         :% Humidity")
            sw.WriteLine("Unit                        :1")
            sw.WriteLine("Sampling interval           :" & LogIntervalSeconds.ToString)
            sw.WriteLine("Time of first sample        :0.0")
            sw.WriteLine(".Local time of first sample :" & FirstTimestamp.ToString("yyyy-MM-dd HH:mm:ss"))
            sw.WriteLine("Number of samples           :" & ANumSamples.ToString)
            sw.WriteLine("Data status                 :ok")
            FirstSampleIdx = Humi.ValidStartIdx
            LastSampleIdx = Humi.ValidEndIdx
            For CurrentChannelNum = FirstSampleIdx To LastSampleIdx Step +1
                sw.WriteLine(Humi.Value(CurrentChannelNum).ToString("F01", MyNumberFormatInfo))
            Next
            sw.Close()
        End If

        ' Each aux channel reuses the temperature header and writes its own vector.
        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux1) <> 0) Then
            IsoIdx += 1
            sw = New System.IO.StreamWriter(FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            Debug.WriteLine("writing " & FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            sw.WriteLine("Channel code                :" & ChannelList(IsoIdx).ChannelCode)
            sw.WriteLine("Name of the channel         :Temperature")
            sw.WriteLine("Unit                        :C")
            sw.WriteLine("Sampling interval           :" & LogIntervalSeconds.ToString)
            sw.WriteLine("Time of first sample        :0.0")
            sw.WriteLine(".Local time of first sample :" & FirstTimestamp.ToString("yyyy-MM-dd HH:mm:ss"))
            sw.WriteLine("Number of samples           :" & ANumSamples.ToString)
            sw.WriteLine("Data status                 :ok")
            FirstSampleIdx = AuxTempr1.ValidStartIdx
            LastSampleIdx = AuxTempr1.ValidEndIdx
            For CurrentChannelNum = FirstSampleIdx To LastSampleIdx Step +1
                sw.WriteLine(AuxTempr1.Value(CurrentChannelNum).ToString("F01", MyNumberFormatInfo))
            Next
            sw.Close()
        End If

        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux2) <> 0) Then
            IsoIdx += 1
            sw = New System.IO.StreamWriter(FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            Debug.WriteLine("writing " & FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            sw.WriteLine("Channel code                :" & ChannelList(IsoIdx).ChannelCode)
            sw.WriteLine("Name of the channel         :Temperature")
            sw.WriteLine("Unit                        :C")
            sw.WriteLine("Sampling interval           :" & LogIntervalSeconds.ToString)
            sw.WriteLine("Time of first sample        :0.0")
            sw.WriteLine(".Local time of first sample :" & FirstTimestamp.ToString("yyyy-MM-dd HH:mm:ss"))
            sw.WriteLine("Number of samples           :" & ANumSamples.ToString)
            sw.WriteLine("Data status                 :ok")
            FirstSampleIdx = AuxTempr2.ValidStartIdx
            LastSampleIdx = AuxTempr2.ValidEndIdx
            For CurrentChannelNum = FirstSampleIdx To LastSampleIdx Step +1
                sw.WriteLine(AuxTempr2.Value(CurrentChannelNum).ToString("F01", MyNumberFormatInfo))
            Next
            sw.Close()
        End If

        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux3) <> 0) Then
            IsoIdx += 1
            sw = New System.IO.StreamWriter(FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            Debug.WriteLine("writing " & FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            sw.WriteLine("Channel code                :" & ChannelList(IsoIdx).ChannelCode)
            sw.WriteLine("Name of the channel         :Temperature")
            sw.WriteLine("Unit                        :C")
            sw.WriteLine("Sampling interval           :" & LogIntervalSeconds.ToString)
            sw.WriteLine("Time of first sample        :0.0")
            sw.WriteLine(".Local time of first sample :" & FirstTimestamp.ToString("yyyy-MM-dd HH:mm:ss"))
            sw.WriteLine("Number of samples           :" & ANumSamples.ToString)
            sw.WriteLine("Data status                 :ok")
            FirstSampleIdx = AuxTempr3.ValidStartIdx
            LastSampleIdx = AuxTempr3.ValidEndIdx
            For CurrentChannelNum = FirstSampleIdx To LastSampleIdx Step +1
                sw.WriteLine(AuxTempr3.Value(CurrentChannelNum).ToString("F01", MyNumberFormatInfo))
            Next
            sw.Close()
        End If

        If ((ReadoutInfo.SensorsCompleted And eLogSensor.Aux4) <> 0) Then
            IsoIdx += 1
            sw = New System.IO.StreamWriter(FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            Debug.WriteLine("writing " & FileFullPath & "\" & TestName & "." & ChannelList(IsoIdx).ChannelNumber.ToString("D03"))
            sw.WriteLine("Channel code                :" & ChannelList(IsoIdx).ChannelCode)
            sw.WriteLine("Name of the channel         :Temperature")
            sw.WriteLine("Unit                        :C")
            sw.WriteLine("Sampling interval           :" & LogIntervalSeconds.ToString)
            sw.WriteLine("Time of first sample        :0.0")
            sw.WriteLine(".Local time of first sample :" & FirstTimestamp.ToString("yyyy-MM-dd HH:mm:ss"))
            sw.WriteLine("Number of samples           :" & ANumSamples.ToString)
            sw.WriteLine("Data status                 :ok")
            FirstSampleIdx = AuxTempr4.ValidStartIdx
            LastSampleIdx = AuxTempr4.ValidEndIdx
            For CurrentChannelNum = FirstSampleIdx To LastSampleIdx Step +1
                sw.WriteLine(AuxTempr4.Value(CurrentChannelNum).ToString("F01", MyNumberFormatInfo))
            Next
            sw.Close()
        End If

        ' The index is rewritten from IsoChannels, which now holds the channels read earlier plus
        ' those appended above, so channels of other locations already in this test stay listed; a
        ' count line comes first, then one "Name of channel NNN" line per entry.
        sw = New System.IO.StreamWriter(FileFullPath & "\" & TestName & ".CHN")
        sw.WriteLine("Number of channels          :" & NumExistingIsoChannels.ToString)
        For CurrentChannelNum = 1 To NumExistingIsoChannels Step +1
            sw.WriteLine("Name of channel " & IsoChannels(CurrentChannelNum - 1).ChannelNumber.ToString("D03") & "         :" & IsoChannels(CurrentChannelNum - 1).ChannelCode)
        Next
        sw.Close()

        Return True
    End Function

    ''' <summary>
    ''' Reads TestName.CHN from IsoDir into ChannelList and returns the channel count, parsed from
    ''' character 29 of the first line. Any exception while opening the file or parsing that line,
    ''' such as a missing file, yields 0. Errors in the channel lines are not caught here. The
    ''' caller's array must have room for NumChannels entries.
    ''' </summary>
    Private Function GetIsochannelList(ByVal IsoDir As String, ByVal TestName As String, ByRef ChannelList() As tIsoFileInfo) As Integer
        Dim sr As System.IO.StreamReader = Nothing
        Dim s As String
        Dim i As Integer
        Dim NumChannels As Integer
        s = Nothing
        Try
            s = IsoDir
            s += "\" & TestName & ".CHN"
            sr = New System.IO.StreamReader(s)
            NumChannels = Integer.Parse(sr.ReadLine.Substring(29))
        Catch ex As Exception
            NumChannels = 0
            If Not (sr Is Nothing) Then
                sr.Close()
            End If
            Return NumChannels
        End Try

        For i = 0 To NumChannels - 1 Step +1
            s = sr.ReadLine
            ' Codes start after the colon at character 29, where WriteDataToIso writes them.
            ChannelList(i).ChannelCode = s.Substring(29)
            ' Channel lines are "Name of channel " (16 chars), a 3-digit number, then padding to
            ' column 29. This must stay in step with WriteDataToIso.
            ChannelList(i).ChannelNumber = Integer.Parse(s.Substring(16, 3))
        Next

        sr.Close()

        Return NumChannels
    End Function

End Class

''' <summary>
''' Abstract tilt sensor on the same bus; it holds the TiltTeds values and declares the measurement
''' operations that derived classes supply.
''' </summary>
Public MustInherit Class clIXRARIXTiltSensor
    Inherits clIXRARIX1400Sensor
    Public Structure tTiltTeds
        Public CenterX As Single
        Public CenterY As Single
        Public LevelTol As Single ' +/- tolerance in percent
    End Structure
    Public TiltTeds As tTiltTeds
    Public MustOverride Sub BeginTiltMeasurement()
    Public MustOverride Sub TiltMeasurement(ByRef TiltByX As Single, ByRef TiltByY As Single, ByRef Temperature As Single)
    Public MustOverride Sub TiltMeasurement(ByRef TiltByX As Single, ByRef TiltByY As Single, ByRef Temperature As Single, ByVal IgnoreMountInfo As Boolean)
    Public MustOverride Sub ReadRawvalues(ByRef RawTiltA As Integer, ByRef RawTiltB As Integer, ByRef RawTemperature As Integer)
    Public Event TiltMeasured(ByVal SensorIndex As Integer, ByVal TiltByX As Single, ByVal TiltByY As Single, ByVal Temperature As Single)

    Public Sub New(ByVal MyAdr As Char, ByVal BusInterface As clIXRARIX1400Bif)
        MyBase.New(MyAdr, BusInterface)
    End Sub
    ''' <summary>
    ''' Derived tilt sensors raise TiltMeasured through this helper, because Visual Basic allows
    ''' RaiseEvent only in the declaring class.
    ''' </summary>
    Protected Sub RaiseTiltMeasuredEvent(ByVal SensorIndex As Integer, ByVal TiltByX As Single, ByVal TiltByY As Single, ByVal Temperature As Single)
        RaiseEvent TiltMeasured(SensorIndex, TiltByX, TiltByY, Temperature)
    End Sub
End Class
