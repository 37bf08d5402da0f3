''' <summary>
''' Finds sensors on a shared bus by probing the single-character addresses '1' to '9' and builds
''' the Shared ScannedSensors list and NumSensors counts from their replies. It then drives timed
''' measurement cycles over that list: tilt sensors in one cycle, clIXRARIX1403 sensors in another.
''' Every sensor object it creates gets the same bus interface passed to the constructor, so all
''' traffic goes through one BusIf. TvStatus records the running activity: it is set when a scan or
''' cycle starts and set back to idle when it ends. SensorScan must run before either cycle is
''' started, because both cycles iterate ScannedSensors, which the scan erases and rebuilds.
''' </summary>
Public Class clIXRARIX1400Core

#Region " Member Declarations "

    ''' <summary>
    ''' Number of addresses SensorScan probes, counted from '1'; for example 4 probes '1' to '4'.
    ''' Values above 9 are cut to 9, and zero or less probes nothing.
    ''' </summary>
    Public BusScanUpperLimit As Integer

    ''' <summary>
    ''' Shared, so every instance sees one list, and each SensorScan rebuilds it; an entry's index
    ''' equals the SensorIndex given to its sensor object.
    ''' </summary>
    Public Shared ScannedSensors() As tScanSensor
    Public Shared NumSensors As tNumSensors

    Public TvStatus As eTvStatus = eTvStatus.idle

    ''' <summary>
    ''' Given to every sensor object the scan creates, so they all share this one bus interface.
    ''' </summary>
    Private BusIf As clIXRARIX1400Bif
    ''' <summary>
    ''' Raised once per probed address, with -1 when nothing answered or the new entry's index in
    ''' ScannedSensors when something did.
    ''' </summary>
    Public Shared Event SensorScanProgress(ByVal SensorIndex As Integer)
    Public Event xxxLoggerReadoutProgress()

    ''' <summary>
    ''' Both timers restart themselves at the end of each tick handler, so they run until the
    ''' matching End method stops them.
    ''' </summary>
    Private WithEvents TiltTimer As New Timer, BeltTimer As New Timer

#End Region

#Region " Constructor and destructor "

    Public Sub New(ByVal bif As clIXRARIX1400Bif)
        BusIf = bif

    End Sub

#End Region

#Region " Main Communication Methods "

    ''' <summary>
    ''' Calls the full overload with a timeout of 250.
    ''' </summary>
    Public Function CheckSensorPresent(ByVal AdrChar As Char, ByRef Answer As String) As Boolean
        Return CheckSensorPresent(AdrChar, Answer, 250)
    End Function

    ''' <summary>
    ''' Sends "  #" + address + "i" through BusIf.Query and counts the sensor as present when the
    ''' reply is longer than 7 characters; any exception from Query gives False.
    ''' </summary>
    Public Function CheckSensorPresent(ByVal AdrChar As Char, ByRef Answer As String, ByVal Timeout As Integer) As Boolean

        ' Cleared first, so a failed query does not leave the caller holding text from an earlier
        ' call.
        Answer = ""

        Try
            BusIf.Query("  #" & AdrChar & "i", Answer, Timeout, False)
            Debug.WriteLine("BusScanSuccess, " & Answer)

        Catch ex As Exception
            Debug.WriteLine("BusScanException, " & ex.Message & ", " & Answer)
            Return False
        End Try

        ' The shortest reply the scan decodes is a 4-character type plus a 4-character serial, for
        ' example "1402" + "0123", which is 8 characters and returns True.
        If Answer.Length > 7 Then
            Return True
        Else : Return False
        End If

    End Function

    ''' <summary>
    ''' Resets the counts and the list, then probes each address in turn, decodes the type and
    ''' serial from each reply, and raises SensorScanProgress after every address.
    ''' </summary>
    Public Function SensorScan()
        Dim AsStr As String
        Dim SensorCount As Integer = 0
        TvStatus = eTvStatus.BusScan

        ' The counts are zeroed so a new scan does not add to the totals from the previous one.
        NumSensors.IXRARIX1401T = 0
        NumSensors.IXRARIX1401AT = 0
        NumSensors.IXRARIX1401H = 0
        NumSensors.IXRARIX1402 = 0
        NumSensors.IXRARIX1403 = 0
        NumSensors.IXRARIX1404 = 0
        NumSensors.Unknown = 0
        NumSensors.Total = 0


        ' Leaves ScannedSensors as Nothing until the first sensor answers; the ReDim Preserve
        ' below then grows it by one slot per sensor.
        Erase ScannedSensors

        ' The address string holds nine characters, so a larger limit would index past its end.
        If BusScanUpperLimit > "123456789".Length Then BusScanUpperLimit = "123456789".Length

        ' The loop index picks the address character: index 0 gives '1' and index 8 gives '9'.
        For BusScanCount = 0 To BusScanUpperLimit - 1

            Dim LastSensor As eSensorTypes = eSensorTypes.None
            If CheckSensorPresent("123456789"(BusScanCount), AsStr) Then

                SensorCount += 1
                ReDim Preserve ScannedSensors(SensorCount - 1)
                ScannedSensors(SensorCount - 1) = New tScanSensor()

                ' The serial is the 4 characters that follow the type prefix; for example
                ' "1401AT1234" yields serial "1234". Each reply is longer than 7 characters, so
                ' the Substring calls stay in range.
                If AsStr.Substring(0, 6) = "1401AT" Then

                    ScannedSensors(SensorCount - 1).Address = "123456789"(BusScanCount)
                    ScannedSensors(SensorCount - 1).Serial = AsStr.Substring(6, 4)
                    ScannedSensors(SensorCount - 1).TypeString = "1401AT"
                    ScannedSensors(SensorCount - 1).Type = eSensorTypes.IXRARIX1401AT
                    LastSensor = eSensorTypes.IXRARIX1401AT
                    NumSensors.IXRARIX1401AT += 1

                    ScannedSensors(SensorCount - 1).Sensor = New clIXRARIX1401AT("123456789"(BusScanCount), BusIf)
                    ScannedSensors(SensorCount - 1).Sensor.SensorIndex = SensorCount - 1

                ElseIf AsStr.Substring(0, 5) = "1401T" Then

                    ' No sensor object is created for this type, so Sensor stays Nothing and the
                    ' tilt and belt loops pass over this entry.
                    ScannedSensors(SensorCount - 1).Address = "123456789"(BusScanCount)
                    ScannedSensors(SensorCount - 1).Serial = AsStr.Substring(5, 4)
                    ScannedSensors(SensorCount - 1).TypeString = "1401T"
                    ScannedSensors(SensorCount - 1).Type = eSensorTypes.IXRARIX1401T
                    LastSensor = eSensorTypes.IXRARIX1401T
                    NumSensors.IXRARIX1401T += 1

                ElseIf AsStr.Substring(0, 4) = "1402" Then

                    ScannedSensors(SensorCount - 1).Address = "123456789"(BusScanCount)
                    ScannedSensors(SensorCount - 1).Serial = AsStr.Substring(4, 4)
                    ScannedSensors(SensorCount - 1).TypeString = "1402"
                    ScannedSensors(SensorCount - 1).Type = eSensorTypes.IXRARIX1402
                    LastSensor = eSensorTypes.IXRARIX1402
                    NumSensors.IXRARIX1402 += 1

                    ScannedSensors(SensorCount - 1).Sensor = New clIXRARIX1402("123456789"(BusScanCount), BusIf)
                    ScannedSensors(SensorCount - 1).Sensor.SensorIndex = SensorCount - 1


                ElseIf AsStr.Substring(0, 5) = "1401H" Then

                    ScannedSensors(SensorCount - 1).Address = "123456789"(BusScanCount)
                    ScannedSensors(SensorCount - 1).Serial = AsStr.Substring(5, 4)
                    ScannedSensors(SensorCount - 1).TypeString = "1401H"
                    ScannedSensors(SensorCount - 1).Type = eSensorTypes.IXRARIX1401H
                    LastSensor = eSensorTypes.IXRARIX1401H
                    NumSensors.IXRARIX1401H += 1

                    ScannedSensors(SensorCount - 1).Sensor = New clIXRARIX1401H("123456789"(BusScanCount), BusIf)
                    ScannedSensors(SensorCount - 1).Sensor.SensorIndex = SensorCount - 1

                ElseIf AsStr.Substring(0, 4) = "1403" Then

                    ScannedSensors(SensorCount - 1).Address = "123456789"(BusScanCount)
                    ScannedSensors(SensorCount - 1).Serial = AsStr.Substring(4, 4)
                    ScannedSensors(SensorCount - 1).TypeString = "1403"
                    ScannedSensors(SensorCount - 1).Type = eSensorTypes.IXRARIX1403
                    LastSensor = eSensorTypes.IXRARIX1403
                    NumSensors.IXRARIX1403 += 1

                    ScannedSensors(SensorCount - 1).Sensor = New clIXRARIX1403("123456789"(BusScanCount), BusIf)
                    ScannedSensors(SensorCount - 1).Sensor.SensorIndex = SensorCount - 1

                ElseIf AsStr.Substring(0, 4) = "1404" Then

                    ScannedSensors(SensorCount - 1).Address = "123456789"(BusScanCount)
                    ScannedSensors(SensorCount - 1).Serial = AsStr.Substring(4, 4)
                    ScannedSensors(SensorCount - 1).TypeString = "1404"
                    ScannedSensors(SensorCount - 1).Type = eSensorTypes.IXRARIX1404
                    LastSensor = eSensorTypes.IXRARIX1404
                    NumSensors.IXRARIX1404 += 1

                    ScannedSensors(SensorCount - 1).Sensor = New clIXRARIX1404("123456789"(BusScanCount), BusIf)
                    ScannedSensors(SensorCount - 1).Sensor.SensorIndex = SensorCount - 1
                Else

                    ' For an unrecognised reply, the last 4 characters become the serial and the
                    ' rest becomes the type string. For example, "1499A0042" gives type "1499A"
                    ' and serial "0042". No sensor object is attached.
                    ScannedSensors(SensorCount - 1).Address = "123456789"(BusScanCount)
                    ScannedSensors(SensorCount - 1).Serial = AsStr.Substring(AsStr.Length - 4, 4)
                    ScannedSensors(SensorCount - 1).TypeString = AsStr.Substring(0, AsStr.Length - 4)
                    ScannedSensors(SensorCount - 1).Type = eSensorTypes.Unknown
                    LastSensor = eSensorTypes.Unknown
                    NumSensors.Unknown += 1

                End If

                ' Total counts every found entry, including those of unknown type.
                NumSensors.Total = SensorCount

            End If

            ' LastSensor keeps its initial value None only when the address did not answer.
            If LastSensor = eSensorTypes.None Then
                RaiseEvent SensorScanProgress(-1)
            Else
                RaiseEvent SensorScanProgress(SensorCount - 1)
            End If

            ' Pauses before the next address is probed. The scan therefore holds the calling
            ' thread for the whole pass.
            Win32.Sleep(100)

        Next BusScanCount

        TvStatus = eTvStatus.idle

    End Function

#End Region

#Region " Tilt Measurement "

    ''' <summary>
    ''' Reads TEDS from each tilt sensor whose TEDS is not yet valid, then starts TiltTimer with an
    ''' interval taken from the settings.
    ''' </summary>
    Public Sub BeginTiltMeasurementCycles()

        TvStatus = eTvStatus.TiltMeasure

        For Each ts As tScanSensor In ScannedSensors
            If TypeOf ts.Sensor Is clIXRARIXTiltSensor Then : If Not ts.Sensor.IsTedsValid Then ts.Sensor.ReadTedsFromSensor()
            End If
        Next

        Dim IntervalMs As Integer
        ' A ROUNDSTYLE setting of "0.05" gives an interval of 1000; any other value, including the
        ' default "0.1", gives 200.
        If fTVmain.Settings.GetItem("BUBBLE", "ROUNDSTYLE", "0.1") = "0.05" Then
            IntervalMs = 1000
        Else
            IntervalMs = 200
        End If



        Me.TiltTimer.Interval = IntervalMs
        Me.TiltTimer.Start()

    End Sub

    Public Sub EndTiltMeasurementCycles()

        Me.TiltTimer.Stop()
        Me.TvStatus = eTvStatus.idle

    End Sub

    ''' <summary>
    ''' Runs one tilt measurement on each tilt sensor, with a pause of 30 between sensors. Each
    ''' sensor's exception is caught and logged, so a failing sensor does not stop the others.
    ''' </summary>
    Private Sub TiltTimerTick(sender As Object, e As EventArgs) Handles TiltTimer.Tick

        ' Logs a tick that arrives while the timer is already disabled.
        If Not Me.TiltTimer.Enabled Then Debug.WriteLine("###### ein hängendes Tick-Event!")

        ' The timer is stopped during the pass so that a slow bus pass cannot overlap the next
        ' tick.
        TiltTimer.Stop()

        For Each ts As tScanSensor In ScannedSensors
            If TypeOf ts.Sensor Is clIXRARIXTiltSensor Then

                Try
                    CType(ts.Sensor, clIXRARIXTiltSensor).BeginTiltMeasurement()
                Catch ex As Exception
                    Debug.WriteLine("Exception while TiltMeasuring: " & ex.Message)
                End Try
                Win32.Sleep(30)

            End If
        Next

        ' Restarting here measures the interval from the end of the pass. With 3 tilt sensors and
        ' an interval of 200, the ticks come about 200 plus 90 of sleep plus bus time apart.
        TiltTimer.Start()

    End Sub

#End Region

#Region " Belt Tensiometer Measurement "

    ''' <summary>
    ''' Works like the tilt cycle, but for clIXRARIX1403 sensors only and with a fixed interval of
    ''' 250.
    ''' </summary>
    Public Sub BeginBeltMeasurementCycles()

        TvStatus = eTvStatus.BeltTensionMeas

        For Each ts As tScanSensor In ScannedSensors

            If TypeOf ts.Sensor Is clIXRARIX1403 Then : If Not ts.Sensor.IsTedsValid Then ts.Sensor.ReadTedsFromSensor()
            End If

        Next

        BeltTimer.Interval = 250
        BeltTimer.Start()

    End Sub

    Public Sub EndBeltMeasurementCycles()

        BeltTimer.Stop()
        TvStatus = eTvStatus.idle

    End Sub

    ''' <summary>
    ''' Follows the same pattern as TiltTimerTick: it stops the timer, measures each clIXRARIX1403
    ''' with its exceptions caught, and restarts the timer when the pass is done.
    ''' </summary>
    Private Sub BeltTimerTick(sender As Object, e As EventArgs) Handles BeltTimer.Tick

        If Not BeltTimer.Enabled Then Debug.WriteLine("###### ein hängendes Tick-Event!")

        BeltTimer.Stop()

        For Each ts As tScanSensor In ScannedSensors
            If TypeOf ts.Sensor Is clIXRARIX1403 Then

                Try
                    CType(ts.Sensor, clIXRARIX1403).BeginMeasurement()
                Catch ex As Exception
                    Debug.WriteLine("Exception while BeltMeasuring: " & ex.Message)
                End Try
                Win32.Sleep(30)

            End If
        Next

        BeltTimer.Start()

    End Sub

#End Region

#Region " IXRARIX1400 Commands "

#Region " 1401AT Commands "

    Private Sub ZeroSensor1401AT(ByVal Sensor As clIXRARIX1401AT)

        ' Any other entry, including a cancelled input box, returns without touching the sensor.
        Dim pw As String = InputBox("Authorisation reqired. Please enter password.", "Enter password")
        If pw <> "ZeroTilt" Then Exit Sub
        ' Only OK in the confirmation box continues; Cancel returns.
        If MsgBox("Attention! By clicking OK, the sensor´s output signal" & vbCrLf & "in it´s current position will be set to zero." & vbCrLf & "Please ensure that the sensor is in steady state" & vbCrLf & "temperature condition and not subjected to any" & vbCrLf & "acceleration except earth´s gravity." & vbCrLf & "The sensor must be powered down after zeroing.", MsgBoxStyle.OkCancel + MsgBoxStyle.Exclamation, "Zero Sensor Signal") <> MsgBoxResult.Ok Then Exit Sub

        Dim OffsetFactor As Int16
        ' The factor is 3 when the serial begins with "E" or "F" and 1 otherwise. It scales the
        ' averaged readings before they are added to the offsets, so an average X of 10 with
        ' factor 3 adds 30 to OffsetA.
        If Sensor.BaseTeds.Serial(0) = "E" Or Sensor.BaseTeds.Serial(0) = "F" Then OffsetFactor = 3 Else OffsetFactor = 1
        Dim MessungX As Int32 = 0, MessungY As Int32 = 0

        Dim RxBuf As String
        Dim MessungAnzahl As Int16 = 0
        Dim OffsetA As Int16, OffsetB As Int16

        For j As Int16 = 1 To 20

            If RxBuf <> "" Then
                MessungAnzahl += 1

            End If
        Next

        MessungX /= MessungAnzahl
        MessungY /= MessungAnzahl

        Debug.WriteLine("Alter OFSa: " & OffsetA)
        Debug.WriteLine("Alter OFSb: " & OffsetB)

        OffsetA += (MessungX * OffsetFactor)
        OffsetB += (MessungY * OffsetFactor)

        Debug.WriteLine("Neuer OFSa: " & OffsetA)
        Debug.WriteLine("Neuer OFSb: " & OffsetB)

    End Sub

#End Region

#Region " 1401H Commands "

#Region " LOGGER - 1401H "

    Public Sub TestLoggerReadAll(ByVal NumberRecords As Integer)

        Dim NumWins = NumberRecords \ 32 + 1
        For i = 0 To NumWins - 1
            For j = 0 To 31
            Next
        Next

    End Sub

    Public Function Logger1401HReadNextRecords(ByVal lnum As Int16, ByVal rsoll As Int16) As Boolean
        Dim i As Int16 = 0, j As Byte
        Dim NumRecRead As Int16

        i += NumRecRead
        If NumRecRead < 32 Then
        End If
        j = 0
        While i < rsoll
            j += 1
            i += NumRecRead
            If NumRecRead < 32 Then
            End If
        End While

    End Function

#End Region

#End Region


#End Region

#Region "  Type-definitions "

    ''' <summary>
    ''' SensorScan and the cycle methods set only idle, BusScan, TiltMeasure and BeltTensionMeas.
    ''' </summary>
    Public Enum eTvStatus
        idle
        BusScan
        EditSensor
        TiltMeasure
        LoggerReadout
        DistanceMeas
        BeltTensionMeas
    End Enum

    ''' <summary>
    ''' During a scan, None marks an address that did not answer; Unknown marks a reply whose type
    ''' prefix was not recognised.
    ''' </summary>
    Public Enum eSensorTypes
        None
        IXRARIX1401T
        IXRARIX1401AT
        IXRARIX1401H
        IXRARIX1402
        IXRARIX1403
        IXRARIX1404
        Unknown
        IXRARIX1401Avoc
        IXRARIX1405H
        PCLogger
    End Enum

    ''' <summary>
    ''' One scan entry. Sensor is Nothing for 1401T and unknown-type entries.
    ''' </summary>
    Public Structure tScanSensor

        Public Address As Char

        Public Type As eSensorTypes
        Public TypeString As String

        Public Serial As String

        Public Sensor As clIXRARIX1400Sensor

    End Structure

    ''' <summary>
    ''' Counts per type from the last scan; Total equals the number of entries in ScannedSensors.
    ''' </summary>
    Public Structure tNumSensors

        Public IXRARIX1401T As Integer
        Public IXRARIX1401AT As Integer
        Public IXRARIX1401H As Integer
        Public IXRARIX1402 As Integer
        Public IXRARIX1403 As Integer
        Public IXRARIX1404 As Integer
        Public Unknown As Integer
        Public Total As Integer

    End Structure

#End Region

End Class
