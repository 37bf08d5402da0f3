''' <summary>
''' Main window of a sensor program for tilt, belt-tension and temperature/humidity logger sensors
''' on a serial bus interface. Load checks a license, shows a splash, reads TiltView.ini, opens the
''' bus port and can start the TVserver. Each toolbar mode first rescans sensors through Core, which
''' fills the shared ScannedSensors and NumSensors and raises SensorScanProgress to build the list.
''' TiltViewStatus allows one mode at a time. Tilt and belt modes open one window per matching
''' sensor and wire sensor events to it; their stop routines find sensors by SensorIndex, so no
''' rescan may happen between start and stop.
''' </summary>
Public Class fTVmain

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " member variables"
    ''' <summary>
    ''' Shown in the splash label and in the window title.
    ''' </summary>
    Public Const Revision As String = "OC27"
    ''' <summary>
    ''' Field initializers run in declaration order, so Bif exists before Core is built with it on
    ''' the next line.
    ''' </summary>
    Public WithEvents Bif As clIXRARIX1400Bif = New clIXRARIX1400Bif
    ''' <summary>
    ''' WithEvents lets SensorScanProgress below handle the events Core raises while it scans.
    ''' </summary>
    Public WithEvents Core As clIXRARIX1400Core = New clIXRARIX1400Core(Bif)
    Private Splash As fSplash = New fSplash
    ''' <summary>
    ''' Loaded in TV_Load and saved in TVMain_Closed; every GetItem call passes its own default,
    ''' used when a key is absent.
    ''' </summary>
    Public Settings As clSettings = New clSettings(clSettings.eStorageMethod.INI, "TiltView.ini")

    Private TiltSetupDialog As fTiltSetup = New fTiltSetup
    Private BeltSetupDialog As fBeltSetup = New fBeltSetup
    Private LoggerSetupDialog As fLogSetup = New fLogSetup
    Private Logger1404SetupDialog As fLog1404Setup = New fLog1404Setup
    Private OptionsDialog As fTVoptions = New fTVoptions
    Private ChestPressure As fChestPressure = New fChestPressure
    Private License As fLicensePC = New fLicensePC
    ''' <summary>
    ''' TiltBubbles and TiltCsvExport are parallel arrays: index n holds the window and the CSV
    ''' writer of the same sensor. Both stay Nothing until the first tilt measurement sizes them.
    ''' </summary>
    Private TiltBubbles() As fTiltBubble
    Private TiltCsvExport() As clCsvTiltExport
    Private LoggerDisplay As fLoggerDisplay = New fLoggerDisplay
    Private Logger04Display As fLogger04Display = New fLogger04Display
    ''' <summary>
    ''' Sized to the 1403 count when a belt measurement starts and read again when it stops.
    ''' </summary>
    Private BeltTensionScales() As fBeltTensionScale
    Private BeltLoadCells As clLoadCellList = New clLoadCellList
    ''' <summary>
    ''' Set from TILTVIEW/ROOTDIR, or the startup path when absent. Passed to the logger displays
    ''' and the CSV exports.
    ''' </summary>
    Private RootDirectory As String
    Public Shared TestName As String
    Public DuPos As clDuPosInterface = New clDuPosInterface
    ''' <summary>
    ''' Only Idle lets a toolbar button or a list click start anything; every other value marks the
    ''' one mode that is running.
    ''' </summary>
    Private Enum eTiltViewStatus
        Idle = 0
        MeasTilt = 1
        ReadLogger = 2
        MeasBeltTension = 3
        OptionDialog = 4
    End Enum
    Private TiltViewStatus As eTiltViewStatus

#End Region
    ' # On receiving AkkuLow -event the status bar warns ...
    Private Sub AkkuLow() Handles Bif.AkkuLowDetected
        ' Panel 0 is shared by all status messages, so the next message overwrites this warning.
        StatusBar1.Panels(0).Text = "Accu is almost empty!"
    End Sub

    ' # Debug-stuff
    Public Shared Sub Log(ByVal s As String)
        ' Debug.WriteLine is conditional on the DEBUG symbol, so release builds print nothing.
        Debug.WriteLine(s)
    End Sub

    ' # Mounting The Bif ...
    Public Function Qs1402(ByVal q As String, ByRef ans As String, ByVal tmout As Integer) As Boolean
        ' The query is given 300 ms more than asked for, and the answer comes back through the
        ' ByRef ans. The function returns True whatever the query did.
        Bif.Query(q, ans, tmout + 300)
        Return True
    End Function

    ''' <summary>
    ''' Order matters: license check, splash, settings, port, scan limit, TVserver. Every later step
    ''' reads values from the Settings loaded here.
    ''' </summary>
    Private Sub TV_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim Port As String
        Dim WaitTime As Integer = 1500

        Splash.lblRevision.Text = "2014 " & Revision
        Me.Text = "TV " & Revision
        ' When the license check fails, the file check below decides. If that also fails, End
        ' stops the process at once, so TVMain_Closed does not run and nothing is saved.
        If Not License.CheckLicense("TiltView2006") Then
            If IsAvailWelmelorLicense() Then
                Splash.BackgroundImage = Image.FromFile(Application.StartupPath & "\TvMainWrl.dll")
                WaitTime = 6000
            Else
                End
            End If
        End If
        Splash.Show()
        Splash.Refresh()
        ' Sleep blocks the UI thread, so the Refresh before it is what gets the splash painted.
        Threading.Thread.Sleep(WaitTime)

        TiltViewStatus = eTiltViewStatus.Idle
        ' # Let's try to restore all settings from the file TiltView.ini
        Try
            ' If loading fails, Settings keeps no values and every later GetItem returns its
            ' default, such as COM1 for the port.
            Settings.Load()
        Catch ex As Exception
            MsgBox("Settings-File not found, using defaults." & Chr(13) & Chr(10) & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
        Splash.Close()
        ProgressBar1.Visible = False

        Port = Settings.GetItem("BUSIF", "PORT", "COM1")
        Debug.WriteLine("Opening " & Port)

        Try
            ' A failing Open only puts its message in the status bar; the form still loads.
            Bif.Open(Port)
        Catch ex As Exception
            StatusBar1.Panels(0).Text = ex.Message
        End Try

        RootDirectory = Settings.GetItem("TILTVIEW", "ROOTDIR", Application.StartupPath)

        ' # Set the max number of IXRARIX-Sensors that the core has to search for.
        Core.BusScanUpperLimit = Integer.Parse(Settings.GetItem("BUSIF", "BUSSCANMAX", "9"))

        ' # Once the program is started, the TVserver should be up, too.
        If Settings.GetItem("DUPOS", "SERVER", "OFF") = "ON" Then
            DuPos.StartServer()
            If DuPos.IsTVserverRunning Then
                StatusBar1.Panels(0).Text = "TVserver is up, port " & DuPos.TvserverPort.ToString & "."
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saving here also stores the belt window positions put into Settings by
    ''' TvStopBeltMeasurement. End then stops the process after the bus and the TVserver are closed.
    ''' </summary>
    Private Sub TVMain_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
        Try
            Settings.Save()
        Catch ex As Exception
            MsgBox("Settings-File could not be written." & Chr(13) & Chr(10) & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

        Bif.Close()
        DuPos.Close()
        End
    End Sub

    ''' <summary>
    ''' Adds every byte of the file, each 0 to 255, into a Long and compares the total with a fixed
    ''' value. A file with bytes 1, 2, 3 sums to 6. On a mismatch the sum is shown in a message box
    ''' and False is returned.
    ''' </summary>
    Private Function IsAvailWelmelorLicense() As Boolean
        Dim i As Integer, s2 As Long
        If My.Computer.FileSystem.FileExists _
          (Application.StartupPath & "\TvMainWrl.dll") Then
            s2 = 0
            Dim tmp As System.IO.FileStream = _
                New System.IO.FileStream(Application.StartupPath & "\TvMainWrl.dll", _
                IO.FileMode.Open)
            ' The loop runs exactly Length times, so ReadByte never reaches the end of the file
            ' and never returns -1.
            For i = 0 To tmp.Length - 1
                s2 = s2 + tmp.ReadByte()
            Next
            tmp.Close()
            If s2 = 2195440 Then
                Return True
            Else
                MsgBox(s2.ToString)
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Buttons 0, 3 and 4 work as toggles and button 1 works as a push. A button pressed while
    ''' another mode runs is released again and leaves the running mode alone. Index 2 does nothing.
    ''' </summary>
    Private Sub ToolBar1_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick
        ToolBar1.Refresh()

        Select Case ToolBar1.Buttons.IndexOf(e.Button)
            Case 0  ' # Start Tilt-Measurement ...

                If e.Button.Pushed Then
                    If TiltViewStatus <> eTiltViewStatus.Idle Then
                        ToolBarButton1.Pushed = False
                    Else
                        TiltViewStatus = eTiltViewStatus.MeasTilt
                        TvScanSensors()
                        ToolBar1.Refresh()
                        ' Only 1401AT and 1402 count here. If neither was found, the mode falls
                        ' back to Idle and the button pops up.
                        If clIXRARIX1400Core.NumSensors.IXRARIX1401AT + clIXRARIX1400Core.NumSensors.IXRARIX1402 > 0 Then
                            TvStartTiltMeasurement()
                        Else
                            TiltViewStatus = eTiltViewStatus.Idle
                            e.Button.Pushed = False
                        End If
                    End If

                Else
                    ' Releasing the pushed button stops the measurement and unhooks all its
                    ' handlers.
                    TvStopTiltMeasurement()
                    TiltViewStatus = eTiltViewStatus.Idle
                    Debug.WriteLine("now " & TiltViewStatus.ToString)
                End If

            Case 1  ' # Read Logger/s ( IXRARIX1401Hs or IXRARIX1404)
                If e.Button.Pushed Then
                    If TiltViewStatus <> eTiltViewStatus.Idle Then
                        ToolBarButton2.Pushed = False
                    Else
                        TiltViewStatus = eTiltViewStatus.ReadLogger
                        TvScanSensors()
                        ToolBar1.Refresh()

                        ' # Switch for plotting "a quick look" at start or not
                        Dim hasQlook As Boolean = False
                        ' Quick look defaults to ON when the key is absent.
                        If Settings.GetItem("TEMP/HUMI", "QUICKLOOK", "ON") = "ON" Then
                            hasQlook = True
                        End If

                        ' # I do not want Logger-dialog to set these things ...
                        LoggerDisplay.RootDir = RootDirectory
                        Logger04Display.RootDir = RootDirectory
                        LoggerDisplay.TestNameTemplate = Settings.GetItem("TILTVIEW", "TESTTEMPLATE", "???")
                        Logger04Display.TestNameTemplate = Settings.GetItem("TILTVIEW", "TESTTEMPLATE", "???")
                        LoggerDisplay.DefaultReadTime = Settings.GetItem("TEMP/HUMI", "DEFAULTREADTIME", "4 h")
                        Logger04Display.DefaultReadTime = Settings.GetItem("TEMP/HUMI", "DEFAULTREADTIME", "4 h")

                        ' # Shall we read one sensor or many ?
                        If Not clIXRARIX1400Core.ScannedSensors Is Nothing Then
                            Dim i As Integer
                            ' Opens one modal dialog per IXRARIX1401H or IXRARIX1404 logger, in scan
                            ' order. Other sensor types are skipped.
                            For i = 0 To clIXRARIX1400Core.ScannedSensors.Length - 1
                                If clIXRARIX1400Core.ScannedSensors(i).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1401H Then
                                    LoggerDisplay.ShowDialog(Me, CType(clIXRARIX1400Core.ScannedSensors(i).Sensor, clIXRARIX1401H), hasQlook)
                                End If
                                If clIXRARIX1400Core.ScannedSensors(i).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1404 Then
                                    Logger04Display.ShowDialog(Me, CType(clIXRARIX1400Core.ScannedSensors(i).Sensor, clIXRARIX1404), hasQlook)
                                End If
                            Next i
                        End If
                        ' Reading is not a toggle. Once every modal dialog has returned, the
                        ' button is released and the mode goes back to Idle.
                        e.Button.Pushed = False
                        TiltViewStatus = eTiltViewStatus.Idle
                    End If
                End If

            Case 2
            Case 3                  ' # Measure Belt-Tension ...
                If e.Button.Pushed Then
                    If TiltViewStatus <> eTiltViewStatus.Idle Then
                        ToolBarButton4.Pushed = False
                    Else
                        TiltViewStatus = eTiltViewStatus.MeasBeltTension
                        TvScanSensors()
                        ToolBar1.Refresh()
                        ' Same pattern as tilt: with no 1403 found, the mode goes back to Idle.
                        If clIXRARIX1400Core.NumSensors.IXRARIX1403 > 0 Then
                            TvStartBeltMeasurement()
                        Else
                            TiltViewStatus = eTiltViewStatus.Idle
                            e.Button.Pushed = False
                        End If
                    End If
                Else
                    TvStopBeltMeasurement()
                    TiltViewStatus = eTiltViewStatus.Idle
                    Debug.WriteLine("now " & TiltViewStatus.ToString)
                End If

            Case 4                  ' # Options-Dialog ... 
                If e.Button.Pushed Then
                    If TiltViewStatus <> eTiltViewStatus.Idle Then
                        ToolBarButton5.Pushed = False
                    Else
                        TiltViewStatus = eTiltViewStatus.OptionDialog
                        ' The dialog gets the same Settings, Core and Bif objects, so whatever it
                        ' changes in them takes effect here directly.
                        OptionsDialog.Settings = Settings
                        OptionsDialog.Core = Core
                        OptionsDialog.Bif = Bif
                        OptionsDialog.Owner = Me
                        OptionsDialog.ShowDialog()

                        e.Button.Pushed = False
                        TiltViewStatus = eTiltViewStatus.Idle
                    End If
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Blocks until Core.SensorScan returns. During the scan, each SensorScanProgress event
    ''' advances the bar and adds a list row, and the status panel then shows the total.
    ''' </summary>
    Public Sub TvScanSensors()
        ListView1.Items.Clear()
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 9
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        ' Repaints so the cleared list and visible bar show before the blocking scan starts.
        Refresh()
        Core.SensorScan()
        ProgressBar1.Visible = False
        If clIXRARIX1400Core.NumSensors.Total = 0 Then
            StatusBar1.Panels(0).Text = "No 1401/2/3/4/5-sensors found."
        Else
            StatusBar1.Panels(0).Text = clIXRARIX1400Core.NumSensors.Total.ToString & " Sensors total."
        End If
    End Sub

    ' # Start Tilt-Measurement: one bubble window per tilt sensor ...
    Public Sub TvStartTiltMeasurement()
        Dim IxrarixT As clIXRARIXTiltSensor, n As Integer = 0

        ' The TEDS are read here, before the bubbles take centre, tolerance and texts from them.
        Core.BeginTiltMeasurementCycles()
        ' With 2 AT and 1 1402 sensors the arrays get 3 slots, 0 to 2, and n fills them in scan
        ' order.
        ReDim TiltBubbles(clIXRARIX1400Core.NumSensors.IXRARIX1401AT + clIXRARIX1400Core.NumSensors.IXRARIX1402 - 1)
        ReDim TiltCsvExport(TiltBubbles.Length - 1)
        For Each ts As clIXRARIX1400Core.tScanSensor In clIXRARIX1400Core.ScannedSensors
            If TypeOf ts.Sensor Is clIXRARIXTiltSensor Then
                IxrarixT = CType(ts.Sensor, clIXRARIXTiltSensor)
                TiltBubbles(n) = New fTiltBubble
                With TiltBubbles(n)
                    .SensorIndex = IxrarixT.SensorIndex
                    .LocationString = IxrarixT.BaseTeds.Location
                    .LocationVisible = True
                    .UserString = IxrarixT.BaseTeds.UserStr
                    .UserStrVisible = True
                    ' Rounding style from BUBBLE/ROUNDSTYLE, default "0.1".
                    .RoundStyle = Settings.GetItem("BUBBLE", "ROUNDSTYLE", "0.1")
                    .BigDigitsVisible = True
                    .StatusBarVisible = True
                    .SensorTypeSerial = ts.TypeString & ts.Serial
                    .SensorCalDate = IxrarixT.BaseTeds.CalDate.ToString("yyyy-MM-dd")
                    .CenterX = IxrarixT.TiltTeds.CenterX
                    .CenterY = IxrarixT.TiltTeds.CenterY
                    .Tolerance = IxrarixT.TiltTeds.LevelTol
                    .Show()
                End With
                ' One CSV writer per tilt sensor, under RootDirectory.
                TiltCsvExport(n) = New clCsvTiltExport(RootDirectory, ts.TypeString, IxrarixT)
                ' Each reading goes to the bubble, the CSV file and, while it runs, the TVserver.
                AddHandler IxrarixT.TiltMeasured, AddressOf TiltBubbles(n).UpdateDisplay
                AddHandler IxrarixT.TiltMeasured, AddressOf TiltCsvExport(n).WriteReading
                ' The TVserver handler is added only if the server is running at start; a server
                ' started later gets no readings.
                If DuPos.IsTVserverRunning Then AddHandler IxrarixT.TiltMeasured, AddressOf DuPos.Update
                n += 1
            End If
        Next
        ' ViewPointChanged is shared, so one handler hears the car icon of every bubble.
        AddHandler fTiltBubble.ViewPointChanged, AddressOf TiltBubbles_ViewPointChanged
    End Sub

    ' # Stop Tilt-Measurement, close the bubble windows and CSV files ...
    Public Sub TvStopTiltMeasurement()
        Dim IxrarixT As clIXRARIXTiltSensor, k As Integer

        ' Cycles end before the handlers are removed and the windows closed.
        Core.EndTiltMeasurementCycles()
        RemoveHandler fTiltBubble.ViewPointChanged, AddressOf TiltBubbles_ViewPointChanged
        ' Needs the arrays sized by TvStartTiltMeasurement; index k pairs each bubble with its CSV
        ' writer.
        For k = 0 To TiltBubbles.Length - 1
            ' As for the belt dialogs, SensorIndex must still point into the current ScannedSensors.
            IxrarixT = CType(clIXRARIX1400Core.ScannedSensors(TiltBubbles(k).SensorIndex).Sensor, clIXRARIXTiltSensor)
            RemoveHandler IxrarixT.TiltMeasured, AddressOf TiltBubbles(k).UpdateDisplay
            RemoveHandler IxrarixT.TiltMeasured, AddressOf TiltCsvExport(k).WriteReading
            ' RemoveHandler for a delegate that was never added does nothing, so this is harmless
            ' when the TVserver was off at start.
            RemoveHandler IxrarixT.TiltMeasured, AddressOf DuPos.Update
            TiltBubbles(k).Close()
            TiltCsvExport(k).Close()
        Next k
        ToolBar1.Buttons(0).Pushed = False
    End Sub

    ' # Start Belt-Measurement: one tension scale per belt sensor ...
    Public Sub TvStartBeltMeasurement()
        ' pos is the split "top,left" text, dlg the scale being built, and n the next free slot.
        Dim IxrarixB As clIXRARIX1403, pos() As String, dlg As fBeltTensionScale, n As Integer = 0

        ' LoadCells.ini lies beside TiltView.ini: "Center/Tol=50/5,75/5", then "name=mV/kN" lines.
        BeltLoadCells.ReadFromIni("LoadCells.ini")
        ' The TEDS (and so the locations) are read here, before the scales are made.
        Core.BeginBeltMeasurementCycles()
        ' One slot per 1403; n fills them in scan order.
        ReDim BeltTensionScales(clIXRARIX1400Core.NumSensors.IXRARIX1403 - 1)
        For Each ts As clIXRARIX1400Core.tScanSensor In clIXRARIX1400Core.ScannedSensors
            If ts.Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1403 Then
                IxrarixB = CType(ts.Sensor, clIXRARIX1403)
                dlg = New fBeltTensionScale(Me, BeltLoadCells)
                dlg.SensorIndex = IxrarixB.SensorIndex
                dlg.LocationString = IxrarixB.BaseTeds.Location
                dlg.Text = dlg.LocationString
                ' The position was stored as "top,left" by TvStopBeltMeasurement.
                pos = Settings.GetItem("BELTTOPLEFT", IxrarixB.BaseTeds.Location, "").Split(","c)
                If pos.Length = 2 Then
                    dlg.StartPosition = FormStartPosition.Manual
                    dlg.Location = New Point(CInt(pos(1)), CInt(pos(0)))
                End If
                ' Each result from this sensor updates only its own dialog.
                AddHandler IxrarixB.MeasurementResult, AddressOf dlg.UpdateDisplay
                dlg.Show()
                BeltTensionScales(n) = dlg
                n += 1
            End If
        Next
    End Sub

    ' # Stop Belt-Measurement, close any belt-tension-dialogs ...
    Private Sub TvStopBeltMeasurement()
        Dim IxrarixB As clIXRARIX1403, pos As String

        ' For each dialog, its handler is removed and its position is stored under its location
        ' before it closes.
        Core.EndBeltMeasurementCycles()
        For Each dlg As fBeltTensionScale In BeltTensionScales
            IxrarixB = CType(clIXRARIX1400Core.ScannedSensors(dlg.SensorIndex).Sensor, clIXRARIX1403)
            RemoveHandler IxrarixB.MeasurementResult, AddressOf dlg.UpdateDisplay
            pos = dlg.Top.ToString & "," & dlg.Left.ToString
            ' Goes to Settings only in memory; it reaches the file when the form closes.
            Settings.PutItem("BELTTOPLEFT", IxrarixB.BaseTeds.Location, pos)
            dlg.Close()
        Next
        ToolBar1.Buttons(0).Pushed = False
    End Sub

    ' # Select a sensor from the list to open a Tilt-Sensor-Setup-Dialog
    Private Sub SensorList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.Click
        ' These guards skip clicks that selected nothing.
        If ListView1 Is Nothing Then Exit Sub
        If ListView1.SelectedItems Is Nothing Then Exit Sub
        If ListView1.SelectedItems.Count <= 0 Then Exit Sub

        ' Setup dialogs open only in Idle; the check below stops a tilt cycle that Core still
        ' reports as running.
        If TiltViewStatus = eTiltViewStatus.Idle Then
            If Not (ListView1.SelectedItems(0) Is Nothing) Then

                ' # If Tilt-Observation is still running, flag it to stop and wait for completion before stopping the PC-timer
                If Core.TvStatus = clIXRARIX1400Core.eTvStatus.TiltMeasure Then
                    TvStopTiltMeasurement()
                End If

                ' # Call Sensor-Setup-Dialogs ...
                EditTedsRequest(ListView1.SelectedIndices(0))
            End If
        End If
    End Sub

    ' # Refresh scans on mouse-click when the list is empty
    ' # Leave, if not in idle-mode
    Private Sub ListView1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListView1.MouseDown
        ' A click on empty space makes GetItemAt return Nothing, so .Index throws and is caught.
        ' idx then keeps NumSensors.Total, which is greater than Total-1, so the list is
        ' rescanned. A click on an existing row keeps idx below Total and does nothing.
        Dim idx As Integer = clIXRARIX1400Core.NumSensors.Total
        If TiltViewStatus <> eTiltViewStatus.Idle Then Exit Sub
        Try
            idx = ListView1.GetItemAt(e.X, e.Y).Index
        Catch ex As System.Exception
        End Try
        If idx > clIXRARIX1400Core.NumSensors.Total - 1 Then TvScanSensors()
    End Sub

    ' # Display sensor-infos on the list while scanning ...
    Public Sub SensorScanProgress(ByVal SensorIndex As Integer) Handles Core.SensorScanProgress
        ' Every call advances the bar; a negative index only advances it and adds no row.
        ProgressBar1.Value += 1
        Dim info As String = ""
        If SensorIndex >= 0 Then
            ' Items(SensorIndex) is the row just added only because TvScanSensors empties the list
            ' first and rows come in index order.
            ListView1.Items.Add(clIXRARIX1400Core.ScannedSensors(SensorIndex).Serial)
            Select Case clIXRARIX1400Core.ScannedSensors(SensorIndex).Type
                Case clIXRARIX1400Core.eSensorTypes.IXRARIX1401AT
                    ListView1.Items(SensorIndex).SubItems.Add("Tilt")
                Case clIXRARIX1400Core.eSensorTypes.IXRARIX1401Avoc
                    ListView1.Items(SensorIndex).SubItems.Add("Tilt")
                Case clIXRARIX1400Core.eSensorTypes.IXRARIX1402
                    ListView1.Items(SensorIndex).SubItems.Add("Tilt")
                Case clIXRARIX1400Core.eSensorTypes.IXRARIX1401H
                    ListView1.Items(SensorIndex).SubItems.Add("Temp/Humi")
                Case clIXRARIX1400Core.eSensorTypes.IXRARIX1405H, clIXRARIX1400Core.eSensorTypes.IXRARIX1404
                    ListView1.Items(SensorIndex).SubItems.Add("Temp/Humi")
                Case clIXRARIX1400Core.eSensorTypes.IXRARIX1403
                    ListView1.Items(SensorIndex).SubItems.Add("Belt")
                Case clIXRARIX1400Core.eSensorTypes.PCLogger
                    ListView1.Items(SensorIndex).SubItems.Add("unknown")
            End Select
            ListView1.Refresh()
        End If
    End Sub

    ' # Start individual Sensor-Setup-Dialog, to change some TEDS-values 
    ' # like name of measurement location, having observed the sensor ...
    Public Sub EditTedsRequest(ByVal idx As Integer)
        ' idx must lie within ScannedSensors. Types without a branch, such as 1401Avoc, 1405H and
        ' PCLogger, open no dialog.
        If clIXRARIX1400Core.NumSensors.Total = 0 Then Exit Sub
        If clIXRARIX1400Core.ScannedSensors(idx).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1401AT Then
            TiltSetupDialog.ShowDialog(Me, CType(clIXRARIX1400Core.ScannedSensors(idx).Sensor, clIXRARIXTiltSensor))
        Else
            If clIXRARIX1400Core.ScannedSensors(idx).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1402 Then
                TiltSetupDialog.ShowDialog(Me, CType(clIXRARIX1400Core.ScannedSensors(idx).Sensor, clIXRARIXTiltSensor))
            Else
                If clIXRARIX1400Core.ScannedSensors(idx).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1401H Then
                    LoggerSetupDialog.ShowDialog(Me, CType(clIXRARIX1400Core.ScannedSensors(idx).Sensor, clIXRARIX1401H))
                Else
                    If clIXRARIX1400Core.ScannedSensors(idx).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1404 Then
                        Logger1404SetupDialog.ShowDialog(Me, CType(clIXRARIX1400Core.ScannedSensors(idx).Sensor, clIXRARIX1404))
                    Else
                        If clIXRARIX1400Core.ScannedSensors(idx).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1403 Then
                            BeltSetupDialog.ShowDialog(Me, CType(clIXRARIX1400Core.ScannedSensors(idx).Sensor, clIXRARIX1403))
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ' # Legacy ATs will send all results at once, so we do not need to calculate average values ...
    Public Sub IXRARIX1401ATMeasurementTaken(ByVal idx As Integer, ByVal tx As Single, ByVal ty As Single, ByVal tc As Single, ByVal errs As String)
        ' An empty errs means no error; only errors reach the status bar.
        If errs = "" Then
            Exit Sub
        End If
        StatusBar1.Panels(0).Text = "Error: " & errs
        Exit Sub
    End Sub

    Public Sub TiltMeasurementTaken(ByVal Sensor As Object, ByVal idx As Integer, ByVal tx As Single, ByVal ty As Single, _
        ByVal tc As Single, ByVal errs As String)
        ' This branch is empty, so every sensor type is handled the same way: only a non-empty
        ' errs is shown.
        If TypeOf Sensor Is clIXRARIX1401AT Then
            ' # This is some Code, related to very rare types of tilt-sensors that do not pass
            ' # their own TEDS-string to the pc, but just a "legacy-bit" to indicate that they are ...
            ' # However, since this was quite a short production-time, I assume you won´t have any IXRARIX-1401AT...
        End If
        If errs = "" Then Exit Sub
        StatusBar1.Panels(0).Text = "Error: " & errs
    End Sub

    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, so its Tick can only run while WasteTime pumps
    ''' messages.
    ''' </summary>
    Private WithEvents WasteTimer As New Timer()
    Private WasteCompleted As Boolean

    ''' <summary>
    ''' Waits about ms milliseconds without freezing the window, checking every 50 ms. DoEvents also
    ''' lets other clicks and events run during the wait.
    ''' </summary>
    Private Sub WasteTime(ByVal ms As Integer)
        WasteTimer.Interval = ms
        WasteCompleted = False
        WasteTimer.Start()
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop While Not WasteCompleted
    End Sub

    Private Sub WasteTimerTick(ByVal myObject As Object, _
           ByVal myEventArgs As System.EventArgs) Handles WasteTimer.Tick
        ' Stops after one tick, so each WasteTime call ends on a single elapsed interval.
        WasteTimer.Stop()
        WasteCompleted = True
    End Sub

    ''' <summary>
    ''' Sets the view on every bubble, including the one that raised the event, so all windows show
    ''' the same side.
    ''' </summary>
    Private Sub TiltBubbles_ViewPointChanged(ByVal IsViewFromDriverside As Boolean)
        Dim k As Integer
        For k = 0 To TiltBubbles.Length - 1
            TiltBubbles(k).IsViewFromDriverside = IsViewFromDriverside
        Next k
    End Sub

    ''' <summary>
    ''' Reads only from the first scanned sensor, and only if it is a 1401H or 1404 logger; any
    ''' other type does nothing.
    ''' </summary>
    Private Sub StatusBar1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StatusBar1.Click
        ' # This is a hidden test for debug only ...

        Dim Ixrarix04 As clIXRARIX1404
        Dim m As Single()

        If clIXRARIX1400Core.NumSensors.Total = 0 Then Exit Sub
        If clIXRARIX1400Core.ScannedSensors(0).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1401H Then
            m = CType(clIXRARIX1400Core.ScannedSensors(0).Sensor, clIXRARIXLogger).ReadMeasurement(5)
            System.Diagnostics.Debug.WriteLine(m(0).ToString)

        ElseIf clIXRARIX1400Core.ScannedSensors(0).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1404 Then
            Ixrarix04 = clIXRARIX1400Core.ScannedSensors(0).Sensor
            ' With LogSensors not 0 the 13 read is used and elements 0, 2 and 3 are printed, so
            ' the array needs at least four values; otherwise the 1 read prints element 0.
            If Ixrarix04.LoggerTeds.LogSensors <> 0 Then
                m = CType(clIXRARIX1400Core.ScannedSensors(0).Sensor, clIXRARIXLogger).ReadMeasurement(13)
                System.Diagnostics.Debug.WriteLine(m(0).ToString & "    " & m(2).ToString & "    " & m(3).ToString)
            Else
                m = CType(clIXRARIX1400Core.ScannedSensors(0).Sensor, clIXRARIXLogger).ReadMeasurement(1)
                System.Diagnostics.Debug.WriteLine(m(0).ToString)
            End If
        End If
    End Sub

End Class
