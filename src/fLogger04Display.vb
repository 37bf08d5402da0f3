' Runs a modal dialog that reads stored measurement data out of the logger, can plot it live, and
' exports it to files. ShowDialog stores the logger and the quicklook flag, and the first
' Activated event reads the TEDS, checks the calibration date and sizes the form. Picking a time
' span in ComboBox1 locks the controls, builds the graph and starts the readout. The logger's
' ReadoutProgress events then fill the progress bar and graph curves, and either unlock export and
' the timer display or close the dialog. Closing the form sets the logger's abort flag and stops
' the timer.
Option Explicit On 

Public Class fLogger04Display
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Declared WithEvents so ReadoutProgress from the logger is handled by Logger_ReadoutProgress
    ''' on this form.
    ''' </summary>
    Private WithEvents Logger As clIXRARIX1404

    ''' <summary>
    ''' Cleared by ShowDialog, so the setup in the Activated handler runs once per showing and not
    ''' on every reactivation.
    ''' </summary>
    Private IsDialogInitialized As Boolean = False     ' Flag indicates if dialog has already been initialized
    ''' <summary>
    ''' Reset before each readout; the readout itself is stopped through Logger.AbortReadout, not
    ''' this field.
    ''' </summary>
    Private AbortReadout As Boolean = False        ' Used to show Abort state and allow aborting when cycling
    Private mIsQuicklookEnabled As Boolean      ' If true show data in quicklook graph

    ' Quicklook Graph data
    Private PictureboxImage As Bitmap           ' Bitmap to draw graph into
    ''' <summary>
    ''' Created anew by GraphDisplayInit for each readout and stays Nothing until the first
    ''' quicklook readout, which ComboBox2's handler checks for.
    ''' </summary>
    Private Graph As clXYGraph
    Private PenBlack As New Pen(Color.Black)
    Private PenBlue As New Pen(Color.Blue, 2.0!)
    Private PenLightBlue As New Pen(Color.SkyBlue, 2.0!)
    Private PenDarkBlue As New Pen(Color.DarkBlue, 2.0!)
    Private PenViolet As New Pen(Color.Violet, 1.5)
    Private PenRed As New Pen(Color.Red, 1.5)       'width=1.5
    ''' <summary>
    ''' Handles returned by the graph's AddYAxis, AddCurve and AddYCursor calls; they are only valid
    ''' for the Graph instance that created them.
    ''' </summary>
    Private TemprAx, HumiAx As Integer
    Private TemprCurve As Integer
    Private HumiCurve As Integer
    Private Aux1Curve As Integer
    Private Aux2Curve As Integer
    Private Aux3Curve As Integer
    Private Aux4Curve As Integer
    Private MinLimitCursor As Integer
    Private MaxLimitCursor As Integer

    Public RootDir As String            ' Application data directory
    Public TestNameTemplate As String   ' Test name template
    Public DefaultReadTime As String    ' Default readout time value

    ' Displays
    Private WithEvents OnlineDisplayTimer As New System.Windows.Forms.Timer
    Private IsOnlineDisplayEnabled As Boolean = False   ' Flag set to enable online display values

    ''' <summary>
    ''' Shadows the base ShowDialog so the readout source and quicklook flag are set before the form
    ''' loads; callers must use this overload, or Logger stays Nothing.
    ''' </summary>
    Public Function ShowDialog(ByVal owner As IWin32Window, ByVal Logger As clIXRARIX1404, ByVal IsQuicklookEnabled As Boolean) As DialogResult
        Me.Logger = Logger                          ' Set readout source
        mIsQuicklookEnabled = IsQuicklookEnabled    ' Get quicklook flag
        IsDialogInitialized = False                 ' (Re)Initialize dialog

        ShowDialog = MyBase.ShowDialog(owner)       ' Display Dialog
    End Function

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Asks the running readout to stop; setting DialogResult then ends the modal loop, so the
        ' Closing handler also runs.
        Logger.AbortReadout = True

        Me.DialogResult = DialogResult.Abort
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        Dim NumSteps As Integer
        Dim ReadoutDur As Integer

        ' Exits when the selection is cleared, for example when the Activated handler sets
        ' SelectedIndex to -1.
        If ComboBox1.SelectedItem Is Nothing Then Exit Sub

        IsOnlineDisplayEnabled = False

        ' Get readout length / interval from time span
        ' ============================================
        Try
            ' Example: a 3600 s span with a 60 s log interval gives 3600 / 60 + 1 = 61 samples,
            ' counting both ends of the span.
            ReadoutDur = Logger.ParseSecondsFromString(CStr(ComboBox1.SelectedItem))
            NumSteps = CInt(ReadoutDur / Logger.LogIntervalSeconds) + 1
        Catch ex As Exception
            ' Select default sample count
            NumSteps = 32
            ' If the text cannot be parsed, 32 samples are used, so a 10 s interval gives a
            ' fallback span of 31 × 10 = 310 s.
            ReadoutDur = (NumSteps - 1) * Logger.LogIntervalSeconds
        End Try

        ' The time span stays locked until the readout ends, so no second readout starts over it.
        ComboBox1.Enabled = False
        Button1.Enabled = False
        AbortReadout = False

        ' Clear Progress Bar
        ' ==================
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        Cursor = Cursors.WaitCursor

        If mIsQuicklookEnabled Then
            ' Expects items of the form "<number> <unit>", so "2 h" gives an X axis from -2 to 0
            ' in hours, and the unit string later sets the sample spacing in GraphDisplayProgress.
            Dim SpanParts() As String = CStr(ComboBox1.SelectedItem).Split(CType(" ", Char))
            ' The graph must exist before BeginReadoutData, because progress events redraw the
            ' curves in GraphDisplayProgress.
            GraphDisplayInit(CInt(Logger.LoggerTeds.LogSensors), Single.Parse(SpanParts(0)), SpanParts(1))
        End If

        ' Start Logger readout process
        ' ============================
        Logger.BeginReadoutData(CInt(Logger.LoggerTeds.LogSensors), ReadoutDur, clIXRARIXLogger.eReadoutMethod.standard)
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            ' The test name is passed to the main form before exporting, even if the export then
            ' fails.
            TVconverted.fTVmain.TestName = TextBox3.Text
            ' The CSV and ISO exports share the same root, test name and file-name suffix made by
            ' joining TextBox1 and TextBox2. Only the ISO result decides whether success is
            ' reported.
            Logger.WriteDataToCsv(RootDir, TextBox3.Text, TextBox1.Text & TextBox2.Text)
            If Logger.WriteDataToIso(RootDir, TextBox3.Text, TextBox1.Text & TextBox2.Text) Then
                MsgBox("Files successfully written.", MsgBoxStyle.Information, "File export")
                ' Setting DialogResult closes the modal dialog only after a successful ISO export.
                ' On any exception the dialog stays open for another try.
                DialogResult = Windows.Forms.DialogResult.OK
            End If
        Catch ex As Exception

            ' Export failed
            MsgBox("Files could not be written.", MsgBoxStyle.Critical, "File export")
        End Try

    End Sub

    Private Sub fLogger04Display_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Dim WarningDateMsg As String
        Dim YearIncr As Integer
        Dim WarnIntervalStr As String

        ' Runs the setup only once per ShowDialog, although Activated fires each time the form
        ' regains focus.
        If Not IsDialogInitialized Then

            IsDialogInitialized = True

            ' Disable buttons
            ComboBox1.Enabled = False
            Button1.Enabled = False
            TextBox3.Text = TestNameTemplate    ' Default name

            IsOnlineDisplayEnabled = False  ' No online display here.

            If mIsQuicklookEnabled Then
                ' Adopt size of picture box
                PictureBox1.Visible = True
                ' The form height is fitted to end 28 pixels below the picture box, or below the
                ' progress bar when quicklook is off.
                Me.Height = PictureBox1.Top + PictureBox1.Height + 28
                ' The bitmap must be attached here, because GraphDisplayInit and the other drawing
                ' code paint into PictureBox1.Image and would fail without it.
                PictureboxImage = New Bitmap(PictureBox1.Width, PictureBox1.Height)
                PictureBox1.Image = PictureboxImage
            Else
                PictureBox1.Visible = False
                Me.Height = ProgressBar1.Top + ProgressBar1.Height + 28
            End If
            Me.Refresh()

            ' Read TEDS
            Logger.ReadTedsFromSensor()
            Label1.Text = Logger.BaseTeds.Location
            Me.Text = "Temperature & Humidity"
            If Logger.BaseTeds.UserStr <> "" Then Me.Text &= "  [" & Logger.BaseTeds.UserStr & "]"
            Me.Refresh()

            ' Add default time span if not in readout times
            If ComboBox1.FindStringExact(DefaultReadTime) = -1 Then ComboBox1.Items.Add(DefaultReadTime)

            ' Check for calibration warnings
            WarningDateMsg = ""
            WarnIntervalStr = ""
            YearIncr = 1
            ' "0" and "1" both mean a one-year interval and "2" means two years; any other setting
            ' keeps the default of 1.
            WarnIntervalStr = fTVmain.Settings.GetItem("TEMP/HUMI", "CALWARNINTERVAL", "1")

            If WarnIntervalStr = "0" Then
                YearIncr = 1
            ElseIf WarnIntervalStr = "1" Then
                YearIncr = 1
            ElseIf WarnIntervalStr = "2" Then
                YearIncr = 2
            End If


            ' Example: with a one-year interval, a sensor calibrated 13 months ago gets a warning
            ' and one calibrated 11 months ago does not.
            If Logger.BaseTeds.CalDate.AddYears(YearIncr) < Now() Then
                WarningDateMsg &= Logger.BaseTeds.CalDate.ToString("yyyy-MM-dd") & _
                                  "  IXRARIX1404" & Logger.BaseTeds.Serial & _
                                    "  " & Logger.BaseTeds.Location & ControlChars.CrLf

            End If


            ' Show Calibration warnings
            If WarningDateMsg <> "" Then MsgBox("These Sensors should be recalibrated:" & ControlChars.CrLf & ControlChars.CrLf & _
                WarningDateMsg & ControlChars.CrLf & "(Date shown is date of last calibration)", _
                MsgBoxStyle.Exclamation, "Calibration Date Warning")

            ' Start online display
            OnlineDisplayTimer.Interval = 4000
            ' Ticks every 4 s, but IsOnlineDisplayEnabled stays False, so ticks do nothing until a
            ' readout has finished.
            OnlineDisplayTimer.Start()
            IsOnlineDisplayEnabled = False

            TextBox4.Text = ""
            AbortReadout = False
            ComboBox1.SelectedIndex = -1
            ComboBox1.Text = DefaultReadTime
            ' Raises ComboBox2's handler, which exits at once while Graph is still Nothing.
            ComboBox2.SelectedIndex = 0

        End If

    End Sub

    Private Sub Logger_ReadoutProgress(ByVal Status As clIXRARIX1400Bif.eBifStatus, ByVal PercentCompleted As Integer, ByVal SensorsInProgress As clIXRARIXLogger.eLogSensor) Handles Logger.ReadoutProgress

        ' Every status is handled on this form. Only success and failure unlock ComboBox1 again,
        ' which keeps a second readout from starting over a running one.
        Select Case Status

            ' Readout in progress
            ' ===================
            Case clIXRARIX1400Bif.eBifStatus.pending
                ProgressBar1.Minimum = 0
                ProgressBar1.Maximum = 100

                ' Values above 100 are capped so the progress bar does not get an out-of-range
                ' value; for example, 130 shows as 100.
                If PercentCompleted <= ProgressBar1.Maximum Then
                    ProgressBar1.Value = PercentCompleted
                Else
                    ProgressBar1.Value = ProgressBar1.Maximum
                End If

                If mIsQuicklookEnabled Then
                    Debug.WriteLine("LogReadProgress " & PercentCompleted.ToString)
                    GraphDisplayProgress(SensorsInProgress)
                End If

                ' Readout finished
                ' ================
            Case clIXRARIX1400Bif.eBifStatus.success
                ' The final curve data is drawn once more on success, so the plot also shows the
                ' samples that arrived after the last pending event.
                ProgressBar1.Value = ProgressBar1.Maximum
                If mIsQuicklookEnabled Then
                    GraphDisplayProgress(SensorsInProgress)
                End If
                ProgressBar1.Visible = False
                ComboBox1.Enabled = True
                Button1.Enabled = True

                ' Lets timer ticks show live values now that the logger is no longer busy reading
                ' out.
                IsOnlineDisplayEnabled = True       ' Allow display

                Cursor = Cursors.Default

                ' Readout failed
                ' ==============
            Case clIXRARIX1400Bif.eBifStatus.failed
                ProgressBar1.Visible = False
                ComboBox1.Enabled = True
                ' Export stays disabled after a failure because there is no complete data set to
                ' write.
                Button1.Enabled = False

                ' Display generic Message
                MsgBox("Logger readout failed.", MsgBoxStyle.Critical, "Error")
                Cursor = Cursors.Default
                IsOnlineDisplayEnabled = True       ' Allow display

                ' A failed readout ends the dialog with Abort, which also triggers the Closing
                ' handler.
                DialogResult = Windows.Forms.DialogResult.Abort
                Me.Close()
        End Select
    End Sub

    Private Sub GraphDisplayInit(ByVal SensorMask As Integer, ByVal TimeSpan As Single, ByVal TimeUnit As String)
        Dim PlotRectangle As Rectangle

        ' Leaves 30 pixels on the left for the axis labels, and the plot area ends 10 pixels
        ' before the right edge of the picture box.
        PlotRectangle = New Rectangle(30, 0, PictureBox1.Width - 40, PictureBox1.Height)
        Graph = New clXYGraph(PictureBox1, PlotRectangle)

        Graph.InitXAxis(-TimeSpan, 0, -1, TimeUnit, "Time")

        ' One shared °C axis from 15 to 35 is made when the main or any auxiliary temperature
        ' sensor is in the mask, so all temperature curves use the same scale.
        If (SensorMask And (clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Aux1 Or _
                            clIXRARIXLogger.eLogSensor.Aux2 Or clIXRARIXLogger.eLogSensor.Aux3 Or _
                            clIXRARIXLogger.eLogSensor.Aux4)) <> 0 Then
            TemprAx = Graph.AddYAxis(15, 35, 5, "°C", "Temperature")            ' Channel 0 on right axis
            Graph.YAxis(TemprAx).NumSubDivs = 4             ' Insert 4 dots between values
            Graph.YAxis(TemprAx).AxBrush = New SolidBrush(Color.Blue)
        End If
        If (SensorMask And clIXRARIXLogger.eLogSensor.Humi) <> 0 Then
            HumiAx = Graph.AddYAxis(0, 100, 5, "%rH", "Humidity")         ' Channel 1 On Left Axis
            Graph.YAxis(HumiAx).NumSubDivs = 4              ' Insert 4 dots Between values
            HumiCurve = Graph.AddCurve(HumiAx, PenBlack, "Humidity")        ' Add Humidity Curve to Humidity Axis
        End If


        ' Curves are added only for sensors in the mask. GraphDisplayProgress fills the data of a
        ' curve only when its sensor bit is set.
        If (SensorMask And clIXRARIXLogger.eLogSensor.Tempr) <> 0 Then
            TemprCurve = Graph.AddCurve(TemprAx, PenBlue, "Temperature")      ' Add Temperature curve to Temp Channel
        End If
        If (SensorMask And clIXRARIXLogger.eLogSensor.Aux1) <> 0 Then
            Aux1Curve = Graph.AddCurve(TemprAx, PenLightBlue, "Aux1Tempr")
        End If
        If (SensorMask And clIXRARIXLogger.eLogSensor.Aux2) <> 0 Then
            Aux2Curve = Graph.AddCurve(TemprAx, PenDarkBlue, "Aux2Tempr")
        End If
        If (SensorMask And clIXRARIXLogger.eLogSensor.Aux3) <> 0 Then
            Aux3Curve = Graph.AddCurve(TemprAx, PenViolet, "Aux3Tempr")
        End If
        If (SensorMask And clIXRARIXLogger.eLogSensor.Aux4) <> 0 Then
            Aux4Curve = Graph.AddCurve(TemprAx, PenRed, "Aux4Tempr")
        End If

        ' Add limit cursors
        MinLimitCursor = Graph.AddYCursor(TemprAx, 0)
        ' Both cursors start at 0 and 100 °C on the temperature axis, the same values as the
        ' "none" preset in ComboBox2.
        MaxLimitCursor = Graph.AddYCursor(TemprAx, 100)


        ' Clear Graph
        Using g As Graphics = Graphics.FromImage(PictureBox1.Image)
            ' The old image is cleared before the new, empty graph is drawn, so no curves from a
            ' previous readout remain.
            g.Clear(Color.WhiteSmoke)

            Graph.Visible = True
            Graph.Draw(g)
        End Using
        Me.Refresh()

    End Sub

    Private Sub GraphDisplayProgress(ByVal SensorsInProgress As clIXRARIXLogger.eLogSensor)
        Dim TemprPts As Integer
        Dim HumiPts As Integer
        Dim Aux1Pts As Integer
        Dim Aux2Pts As Integer
        Dim Aux3Pts As Integer
        Dim Aux4Pts As Integer
        Dim PtIdx As Integer
        Dim XstepInUnit As Double

        ' Number of points in each graph
        ' ------------------------------

        ' Convert interval from seconds into Graph time Scale
        If Graph.XAxis.UnitStr = "min" Then      ' Convert interval minutes to graph scale
            ' Only the units min, h, d and s are mapped; any other unit leaves XstepInUnit at 0.
            ' Example: a 10 s log interval on an "h" axis gives 10 / 3600 ≈ 0.00278 h per point.
            XstepInUnit = (Logger.LogIntervalSeconds / 60)
        ElseIf Graph.XAxis.UnitStr = "h" Then
            XstepInUnit = (Logger.LogIntervalSeconds / 3600)
        ElseIf Graph.XAxis.UnitStr = "d" Then
            XstepInUnit = (Logger.LogIntervalSeconds / (3600 * 24))
        ElseIf Graph.XAxis.UnitStr = "s" Then
            XstepInUnit = Logger.LogIntervalSeconds
        End If

        ' And is used bitwise on the sensor mask here: any nonzero result counts as True. Curves
        ' whose bit is clear keep the points they already had.
        If SensorsInProgress And clIXRARIXLogger.eLogSensor.Tempr Then
            ' Newest sample goes last in the array at X = 0, older ones step left by XstepInUnit.
            ' Example: ValidStartIdx 0 and ValidEndIdx 5 give 5 points from indexes 5 down to 1,
            ' so the sample at ValidStartIdx is not drawn. Zero points give an empty array and the
            ' loop does not run.
            TemprPts = Logger.Tempr.ValidEndIdx - Logger.Tempr.ValidStartIdx
            ReDim Graph.Curves(TemprCurve).DataPoints(TemprPts - 1)        ' Redim to new size
            For PtIdx = 0 To TemprPts - 1
                Graph.Curves(TemprCurve).DataPoints(TemprPts - 1 - PtIdx).X = CSng(-PtIdx * XstepInUnit)
                Graph.Curves(TemprCurve).DataPoints(TemprPts - 1 - PtIdx).Y = Logger.Tempr.Value(Logger.Tempr.ValidEndIdx - PtIdx)
            Next PtIdx
        End If

        If SensorsInProgress And clIXRARIXLogger.eLogSensor.Humi Then
            HumiPts = Logger.Humi.ValidEndIdx - Logger.Humi.ValidStartIdx
            ReDim Graph.Curves(HumiCurve).DataPoints(HumiPts - 1)
            For PtIdx = 0 To HumiPts - 1
                Graph.Curves(HumiCurve).DataPoints(HumiPts - 1 - PtIdx).X = CSng(-PtIdx * XstepInUnit)
                Graph.Curves(HumiCurve).DataPoints(HumiPts - 1 - PtIdx).Y = Logger.Humi.Value(Logger.Humi.ValidEndIdx - PtIdx)
            Next PtIdx
        End If

        If SensorsInProgress And clIXRARIXLogger.eLogSensor.Aux1 Then
            Aux1Pts = Logger.AuxTempr1.ValidEndIdx - Logger.AuxTempr1.ValidStartIdx
            ReDim Graph.Curves(Aux1Curve).DataPoints(Aux1Pts - 1)
            For PtIdx = 0 To Aux1Pts - 1
                Graph.Curves(Aux1Curve).DataPoints(Aux1Pts - 1 - PtIdx).X = CSng(-PtIdx * XstepInUnit)
                Graph.Curves(Aux1Curve).DataPoints(Aux1Pts - 1 - PtIdx).Y = Logger.AuxTempr1.Value(Logger.AuxTempr1.ValidEndIdx - PtIdx)
            Next PtIdx
        End If
        If SensorsInProgress And clIXRARIXLogger.eLogSensor.Aux2 Then
            Aux2Pts = Logger.AuxTempr2.ValidEndIdx - Logger.AuxTempr2.ValidStartIdx
            ReDim Graph.Curves(Aux2Curve).DataPoints(Aux2Pts - 1)
            For PtIdx = 0 To Aux2Pts - 1
                Graph.Curves(Aux2Curve).DataPoints(Aux2Pts - 1 - PtIdx).X = CSng(-PtIdx * XstepInUnit)
                Graph.Curves(Aux2Curve).DataPoints(Aux2Pts - 1 - PtIdx).Y = Logger.AuxTempr2.Value(Logger.AuxTempr2.ValidEndIdx - PtIdx)
            Next PtIdx
        End If
        If SensorsInProgress And clIXRARIXLogger.eLogSensor.Aux3 Then
            Aux3Pts = Logger.AuxTempr3.ValidEndIdx - Logger.AuxTempr3.ValidStartIdx
            ReDim Graph.Curves(Aux3Curve).DataPoints(Aux3Pts - 1)
            For PtIdx = 0 To Aux3Pts - 1
                Graph.Curves(Aux3Curve).DataPoints(Aux3Pts - 1 - PtIdx).X = CSng(-PtIdx * XstepInUnit)
                Graph.Curves(Aux3Curve).DataPoints(Aux3Pts - 1 - PtIdx).Y = Logger.AuxTempr3.Value(Logger.AuxTempr3.ValidEndIdx - PtIdx)
            Next PtIdx
        End If
        If SensorsInProgress And clIXRARIXLogger.eLogSensor.Aux4 Then
            Aux4Pts = Logger.AuxTempr4.ValidEndIdx - Logger.AuxTempr4.ValidStartIdx
            ReDim Graph.Curves(Aux4Curve).DataPoints(Aux4Pts - 1)
            For PtIdx = 0 To Aux4Pts - 1
                Graph.Curves(Aux4Curve).DataPoints(Aux4Pts - 1 - PtIdx).X = CSng(-PtIdx * XstepInUnit)
                Graph.Curves(Aux4Curve).DataPoints(Aux4Pts - 1 - PtIdx).Y = Logger.AuxTempr4.Value(Logger.AuxTempr4.ValidEndIdx - PtIdx)
            Next PtIdx
        End If

        ' Draws onto the existing image without clearing it first, unlike GraphDisplayInit and
        ' ComboBox2's handler.
        Using g As Graphics = Graphics.FromImage(PictureBox1.Image)
            Graph.Draw(g)
        End Using
        Me.Refresh()
    End Sub

    Private Sub fLogger04Display_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Covers every way of closing, so a readout still in progress is told to stop and the
        ' timer stops reading the logger.
        Logger.AbortReadout = True
        OnlineDisplayTimer.Stop()
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
        Dim LimitString As String

        ' Nothing happens until a quicklook graph exists, because the cursor handles come from
        ' GraphDisplayInit.
        If ComboBox2.SelectedItem Is Nothing OrElse Graph Is Nothing Then Exit Sub

        LimitString = CStr(ComboBox2.SelectedItem)
        ' Each preset places the two limit lines in °C on the temperature axis; for example,
        ' "FMVSS208" marks 20.6 to 22.2 °C. Text not in the list leaves the cursors where they are
        ' but still redraws.
        Select Case LimitString

            Case "none"
                Graph.YCursors(MinLimitCursor).Y = 0
                Graph.YCursors(MaxLimitCursor).Y = 100

            Case "ECER94"
                Graph.YCursors(MinLimitCursor).Y = 19
                Graph.YCursors(MaxLimitCursor).Y = 22

            Case "ECER95"
                Graph.YCursors(MinLimitCursor).Y = 18
                Graph.YCursors(MaxLimitCursor).Y = 26

            Case "EuroNCAP"
                Graph.YCursors(MinLimitCursor).Y = 19
                Graph.YCursors(MaxLimitCursor).Y = 22

            Case "FMVSS208"
                Graph.YCursors(MinLimitCursor).Y = 20.6
                Graph.YCursors(MaxLimitCursor).Y = 22.2

            Case "FMVSS214"
                Graph.YCursors(MinLimitCursor).Y = 18.9
                Graph.YCursors(MaxLimitCursor).Y = 25.5

            Case "IIHS"
                Graph.YCursors(MinLimitCursor).Y = 20.6
                Graph.YCursors(MaxLimitCursor).Y = 22.2

            Case "Trias47"
                Graph.YCursors(MinLimitCursor).Y = 20
                Graph.YCursors(MaxLimitCursor).Y = 23

            Case "Trias63"
                Graph.YCursors(MinLimitCursor).Y = 16
                Graph.YCursors(MaxLimitCursor).Y = 24
        End Select

        ' Clear Graph
        Using g As Graphics = Graphics.FromImage(PictureBox1.Image)
            g.Clear(Color.WhiteSmoke)

            Graph.Draw(g)
        End Using
        Me.Refresh()

    End Sub

    Private Sub OnlineDisplayTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles OnlineDisplayTimer.Tick
        Dim SensorMask As Byte
        ' Live values are read only between readouts, so these reads never overlap a running data
        ' transfer.
        If IsOnlineDisplayEnabled Then
            ' Firmware revision "A" is read with a fixed mask of 3 and shows element 0. Other
            ' revisions use the available-channel mask, put element 2 in TextBox4 and element 3 in
            ' TextBox5, and take a fresh measurement for each box.
            If Logger.Teds1404.FirmwareRev = "A"c Then
                TextBox4.Text = Logger.ReadMeasurement(3)(0).ToString("F1")
            Else

                ' Read Temperature
                SensorMask = CType(Logger.LoggerTeds.ChannelsAvail, Byte)
                TextBox4.Text = Logger.ReadMeasurement(SensorMask)(2).ToString("F1")

                ' Read External temperature
                TextBox5.Text = Logger.ReadMeasurement(SensorMask)(3).ToString("F1")
            End If
        End If
    End Sub
End Class
