''' <summary>
''' Runs a readout from a temperature and humidity logger head, shows its progress, can plot a live
''' quicklook graph, and exports the data to CSV and ISO files. The caller opens the form through
''' the ShowDialog overload, which stores the logger and the quicklook flag. The first Activated
''' event then reads TEDS data from the head, sizes the form, warns about an overdue calibration and
''' shows the default read time. Choosing a read time locks the controls and calls BeginReadoutData;
''' the logger answers through ReadoutProgress, which moves the progress bar, redraws the graph from
''' Temp, Humi and AuxTemp, and on success or failure unlocks the read-time choice again. Button2
''' and closing the form set the logger's AbortReadout flag.
''' </summary>
Public Class fLoggerDisplay
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so that Logger_ReadoutProgress is hooked to this instance; it is
    ''' assigned in ShowDialog before the form appears.
    ''' </summary>
    Private WithEvents Logger As clIXRARIX1401H
    ''' <summary>
    ''' Activated fires every time the form regains focus, so this flag limits the TEDS read and
    ''' control setup to the first activation. ShowDialog clears it, so a reused form sets up again.
    ''' </summary>
    Private IsDialogInitialized As Boolean = False
    Private AbortReadout As Boolean = False
    Private mIsQuicklookEnabled As Boolean

    ''' <summary>
    ''' Created only in quicklook mode and assigned to PictureBox1.Image; the graph is drawn into it
    ''' through Graphics.FromImage, and Refresh then shows it.
    ''' </summary>
    Private PictureboxImage As Bitmap

    Private Graph As clXYGraph
    Private PenBlack As Pen = New Pen(Color.Black)
    Private PenBlue As Pen = New Pen(Color.Blue, 2)
    Private PenLightBlue As Pen = New Pen(Color.SkyBlue)
    Private TemprAx As Integer
    Private HumiAx As Integer
    ''' <summary>
    ''' Indices returned by clXYGraph when axes, curves and cursors are added, used later to reach
    ''' them; AuxCurve is assigned only when the aux sensor is a KTY16.
    ''' </summary>
    Private TemprCurve As Integer
    Private HumiCurve As Integer
    Private AuxCurve As Integer
    Private MinLimitCursor As Integer
    Private MaxLimitCursor As Integer

    ''' <summary>
    ''' RootDir is the target passed to both export calls; DefaultReadTime is shown first and added
    ''' to the list if it is missing.
    ''' </summary>
    Public RootDir As String
    Public TestNameTemplate As String
    Public DefaultReadTime As String

    ''' <summary>
    ''' Use this overload and not the base ShowDialog, because Activated and every handler use
    ''' Logger, which only this overload sets.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal owner As IWin32Window, ByVal Logger As clIXRARIX1401H, ByVal IsQuicklookEnabled As Boolean) As DialogResult
        Me.Logger = Logger
        mIsQuicklookEnabled = IsQuicklookEnabled
        IsDialogInitialized = False
        Return MyBase.ShowDialog(owner)
    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Only the logger's flag is set here; setting DialogResult closes the modal form, and
        ' fLoggerDisplay_Closing then sets the flag again.
        Logger.AbortReadout = True
        Me.DialogResult = System.Windows.Forms.DialogResult.Abort
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        Dim ReadTimeSeconds As Integer
        Dim NumSteps As Integer
        Dim Ex As Exception
        Dim Digits As String()
        If ComboBox1.SelectedItem Is Nothing Then Exit Sub

        Try
            'Start reading with progress bar
            ReadTimeSeconds = Logger.ParseSecondsFromString(CStr(ComboBox1.SelectedItem))
            ' Number of samples to fetch, for example "10 min" with a 60 second interval gives 600
            ' / 60 = 10, plus 1 gives 11. Any exception while parsing or converting falls back to
            ' 32 samples.
            NumSteps = ReadTimeSeconds / Logger.LogIntervalSeconds
            NumSteps = NumSteps + 1
        Catch Ex
            NumSteps = 32
        End Try
        ' The read time stays locked until the readout ends, so no second readout starts over it.
        ComboBox1.Enabled = False
        Button1.Enabled = False
        AbortReadout = False
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        Me.Cursor = Cursors.WaitCursor
        If mIsQuicklookEnabled Then
            ' The item is split at the space into number and unit, such as "10 min"; the number
            ' becomes the X span and the unit the axis unit, which GraphDisplayProgress recognizes
            ' as s, min, h or d.
            Digits = CStr(Me.ComboBox1.SelectedItem).Split(" "c)
            GraphDisplayInit(Single.Parse(Digits(0)), Digits(1))
        End If

        ' Results arrive through the ReadoutProgress event, not through a return value.
        Logger.BeginReadoutData(NumSteps)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Ex As Exception
        'Export data to files
        Try
            ' The test name is also stored on the main form.
            fTVmain.TestName = TextBox3.Text
            ' The file name suffix is TextBox1 followed by TextBox2. Only the Boolean from
            ' WriteDataToIso decides the success message and the OK result, and a False return
            ' leaves the dialog open with no message. An exception from either write shows the
            ' error box and also leaves the dialog open.
            Logger.WriteDataToCsv(RootDir, TextBox3.Text, TextBox1.Text & TextBox2.Text)
            If Logger.WriteDataToIso(RootDir, TextBox3.Text, TextBox1.Text & TextBox2.Text) Then
                MsgBox("Files successfully written.", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "File export")
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If
        Catch Ex
            MsgBox("Files could not been written.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "File export")
        End Try
    End Sub

    Private Sub fLoggerDisplay_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Dim CalNeededString As String = ""
        Dim SensorString As String = ""
        Dim YearsCalValid As Integer = 1
        Dim WarnIntervalStr As String = ""

        If Not IsDialogInitialized Then
            'Get TEDS from logger head and initialize control settings
            IsDialogInitialized = True
            ComboBox1.Enabled = False
            Button1.Enabled = False
            TextBox3.Text = TestNameTemplate

            If mIsQuicklookEnabled Then
                PictureBox1.Visible = True
                ' The form height ends 28 pixels below the last visible control, the graph in
                ' quicklook mode and the progress bar otherwise.
                Me.Height = PictureBox1.Top + PictureBox1.Height + 28
                PictureboxImage = New Bitmap(PictureBox1.Width, PictureBox1.Height)
                PictureBox1.Image = PictureboxImage
            Else
                PictureBox1.Visible = False
                Me.Height = ProgressBar1.Top + ProgressBar1.Height + 28
            End If
            ' Repaints the resized form before the TEDS read from the sensor.
            Me.Refresh()

            Logger.ReadTedsFromSensor()
            Label1.Text = Logger.BaseTeds.Location

            Me.Text = "Temperature & Humidity"
            If Logger.BaseTeds.UserStr <> "" Then
                Me.Text = Me.Text & "  [" & Logger.BaseTeds.UserStr & "]"
            End If
            Me.Refresh()


            ' FindStringExact returns -1 when no item matches exactly.
            If Me.ComboBox1.FindStringExact(DefaultReadTime) = -1 Then
                '<DefaultReadTime> not in combobox list => add it.
                Me.ComboBox1.Items.Add(DefaultReadTime)
            End If

            'Calibration warning
            WarnIntervalStr = fTVmain.Settings.GetItem("TEMP/HUMI", "CALWARNINTERVAL", "1")
            ' Settings values other than "0", "1" or "2" keep the initial value of 1 year.
            If WarnIntervalStr = "0" Then
                YearsCalValid = 1           'Do not use '0' to avoid permanent warning message
            ElseIf WarnIntervalStr = "1" Then
                YearsCalValid = 1
            ElseIf WarnIntervalStr = "2" Then
                YearsCalValid = 2
            End If
            ' The warning appears once CalDate plus the valid years lies before the current time;
            ' with "2", that is more than two years after the last calibration.
            If Logger.BaseTeds.CalDate.AddYears(YearsCalValid) < Now Then
                'Calibration interval has passed since last calibration
                CalNeededString = CalNeededString & Logger.BaseTeds.CalDate.ToString("yyyy-MM-dd") & "  IXRARIX1401H" & Logger.BaseTeds.Serial & "  " & Logger.BaseTeds.Location & vbCrLf
            End If
            If CalNeededString <> "" Then
                MsgBox("These Sensors should be recalibrated:" & vbCrLf & vbCrLf & CalNeededString & vbCrLf & "(Date shown is date of last calibration)", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Calibration Date Warning")
            End If

            AbortReadout = False
            ' Clears any selected item before the default read time is written into the text.
            ComboBox1.SelectedIndex = -1
            ComboBox1.Text = DefaultReadTime
            ' This fires ComboBox2_SelectedIndexChanged, which returns at once when no graph
            ' exists yet.
            ComboBox2.SelectedIndex = 0
        End If
    End Sub

    Private Sub Logger_ReadoutProgress(ByVal Status As clIXRARIX1400Bif.eBifStatus, ByVal DataPointsCompleted As Integer, ByVal DataPointsRequested As Integer) Handles Logger.ReadoutProgress
        Select Case Status
            Case clIXRARIX1400Bif.eBifStatus.pending
                'Measurement is taking place => Update progress bar
                ProgressBar1.Minimum = 0
                ProgressBar1.Maximum = DataPointsRequested
                ' The value is clamped because a ProgressBar value above Maximum throws.
                If DataPointsCompleted <= ProgressBar1.Maximum Then
                    ProgressBar1.Value = DataPointsCompleted
                Else
                    ProgressBar1.Value = ProgressBar1.Maximum
                End If
                If mIsQuicklookEnabled Then
                    System.Diagnostics.Debug.WriteLine("LogReadProgress " & DataPointsCompleted.ToString)
                    ' Each progress report rebuilds and redraws every curve from the start.
                    GraphDisplayProgress(DataPointsCompleted)
                End If

            Case clIXRARIX1400Bif.eBifStatus.success
                'Readout successfully finished
                ProgressBar1.Value = ProgressBar1.Maximum
                If mIsQuicklookEnabled Then
                    GraphDisplayProgress(DataPointsCompleted)
                End If
                ProgressBar1.Visible = False
                ComboBox1.Enabled = True
                Button1.Enabled = True
                Me.Cursor = Cursors.Default

            Case clIXRARIX1400Bif.eBifStatus.failed
                'Error during readout process
                ProgressBar1.Visible = False
                ComboBox1.Enabled = True
                ' Export stays disabled after a failed readout.
                Button1.Enabled = False
                MsgBox("Logger readout failed.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")
                Me.Cursor = Cursors.Default
                ' Setting DialogResult and calling Close end the modal dialog with Abort.
                Me.DialogResult = System.Windows.Forms.DialogResult.Abort
                Me.Close()

        End Select
    End Sub

    Private Sub GraphDisplayInit(ByVal TimeSpan As Single, ByVal TimeUnit As String)
        ' Leaves 30 pixels on the left for axis labels and 10 on the right.
        Dim PlotRectangle As New Rectangle(30, 0, PictureBox1.Width - 40, PictureBox1.Height)
        Graph = New clXYGraph(PictureBox1, PlotRectangle)

        ' X runs from minus the span to 0, so the newest sample sits at 0 and older samples at
        ' negative times.
        Graph.InitXAxis(-TimeSpan, 0, -1, TimeUnit, "Time")
        TemprAx = Graph.AddYAxis(15, 35, 5, "°C", "Temperature")
        Graph.YAxis(TemprAx).NumSubDivs = 4
        Graph.YAxis(TemprAx).AxBrush = New SolidBrush(Color.Blue)
        HumiAx = Graph.AddYAxis(0, 100, 5, "%rH", "Humidity")
        Graph.YAxis(HumiAx).NumSubDivs = 4
        TemprCurve = Graph.AddCurve(TemprAx, PenBlue, "Temperature")
        HumiCurve = Graph.AddCurve(HumiAx, PenBlack, "Humidity")
        If Logger.Teds1401H.AuxSensorType = clIXRARIX1401H.eAuxTypes.KTY16 Then
            AuxCurve = Graph.AddCurve(TemprAx, PenLightBlue, "Aux-Temperature")
        End If

        ' Cursors start at 0 and 100, the same values as the "none" choice in ComboBox2.
        MinLimitCursor = Graph.AddYCursor(TemprAx, 0.0)
        MaxLimitCursor = Graph.AddYCursor(TemprAx, 100.0)

        ' Needs PictureBox1.Image, which Activated creates only in quicklook mode; Using disposes
        ' the Graphics after the draw.
        Using g As Graphics = Graphics.FromImage(PictureBox1.Image)
            g.Clear(Color.WhiteSmoke)
            Graph.Visible = True
            Graph.Draw(g)
        End Using
        Me.Refresh()
    End Sub

    Private Sub GraphDisplayProgress(ByVal DataPointsCompleted As Integer)
        Dim DataIdx As Integer
        Dim XstepInUnit As Double				'X step in unit
        'Copy logger measurement data to curves
        Graph.Curves(TemprCurve).DataPoints = New PointF(DataPointsCompleted - 1) {}
        Graph.Curves(HumiCurve).DataPoints = New PointF(DataPointsCompleted - 1) {}
        If Logger.Teds1401H.AuxSensorType = clIXRARIX1401H.eAuxTypes.KTY16 Then
            Graph.Curves(AuxCurve).DataPoints = New PointF(DataPointsCompleted - 1) {}
        End If

        'calculate X values
        If Graph.XAxis.UnitStr = "min" Then
            XstepInUnit = Logger.LogIntervalSeconds / 60.0
        ElseIf Graph.XAxis.UnitStr = "h" Then
            XstepInUnit = Logger.LogIntervalSeconds / 3600.0
        ElseIf Graph.XAxis.UnitStr = "d" Then
            XstepInUnit = Logger.LogIntervalSeconds / 86400.0
        ElseIf Graph.XAxis.UnitStr = "s" Then
            XstepInUnit = Logger.LogIntervalSeconds
        End If

        For DataIdx = 0 To DataPointsCompleted - 1
            ' Sample DataIdx goes to point n - 1 - DataIdx with X = -DataIdx * step, which treats
            ' logger index 0 as the newest sample and keeps the points in rising X. With n = 3 and
            ' step 1, Temp(0) becomes point 2 at X 0 and Temp(2) becomes point 0 at X -2.
            Graph.Curves(TemprCurve).DataPoints(DataPointsCompleted - 1 - DataIdx).X = (-DataIdx * XstepInUnit)
            Graph.Curves(HumiCurve).DataPoints(DataPointsCompleted - 1 - DataIdx).X = (-DataIdx * XstepInUnit)
        Next DataIdx
        If Logger.Teds1401H.AuxSensorType = clIXRARIX1401H.eAuxTypes.KTY16 Then
            For DataIdx = 0 To DataPointsCompleted - 1
                Graph.Curves(AuxCurve).DataPoints(DataPointsCompleted - 1 - DataIdx).X = (-DataIdx * XstepInUnit)
            Next DataIdx
        End If

        For DataIdx = 0 To DataPointsCompleted - 1
            Graph.Curves(TemprCurve).DataPoints(DataPointsCompleted - 1 - DataIdx).Y = Logger.Temp(DataIdx)
            Graph.Curves(HumiCurve).DataPoints(DataPointsCompleted - 1 - DataIdx).Y = Logger.Humi(DataIdx)
        Next DataIdx
        If Logger.Teds1401H.AuxSensorType = clIXRARIX1401H.eAuxTypes.KTY16 Then
            For DataIdx = 0 To DataPointsCompleted - 1
                Graph.Curves(AuxCurve).DataPoints(DataPointsCompleted - 1 - DataIdx).Y = Logger.AuxTemp(DataIdx)
            Next DataIdx
        End If

        Using g As Graphics = Graphics.FromImage(PictureBox1.Image)
            Graph.Draw(g)
        End Using
        Me.Refresh()
    End Sub

    Private Sub fLoggerDisplay_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Any way of closing the form, including the failure path, asks the logger to stop a
        ' readout still running.
        Logger.AbortReadout = True
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
        Dim SelectedString As String

        If ComboBox2.SelectedItem Is Nothing Then Exit Sub
        If Graph Is Nothing Then Exit Sub

        SelectedString = CStr(ComboBox2.SelectedItem)
        ' Each case sets a temperature band in °C on the temperature axis; an unknown string
        ' leaves the cursors where they are but still redraws.
        Select Case SelectedString
            Case "none"
                Graph.YCursors(MinLimitCursor).Y = 0.0
                Graph.YCursors(MaxLimitCursor).Y = 100.0
            Case "ECER94"
                Graph.YCursors(MinLimitCursor).Y = 19.0
                Graph.YCursors(MaxLimitCursor).Y = 22.0
            Case "ECER95"
                Graph.YCursors(MinLimitCursor).Y = 18.0
                Graph.YCursors(MaxLimitCursor).Y = 26.0
            Case "EuroNCAP"
                Graph.YCursors(MinLimitCursor).Y = 19.0
                Graph.YCursors(MaxLimitCursor).Y = 22.0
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
                Graph.YCursors(MinLimitCursor).Y = 20.0
                Graph.YCursors(MaxLimitCursor).Y = 23.0
            Case "Trias63"
                Graph.YCursors(MinLimitCursor).Y = 16.0
                Graph.YCursors(MaxLimitCursor).Y = 24.0
        End Select

        Using g As Graphics = Graphics.FromImage(PictureBox1.Image)
            ' The image is cleared first so the old cursor lines do not remain.
            g.Clear(Color.WhiteSmoke)
            Graph.Draw(g)
        End Using
        Me.Refresh()
    End Sub

End Class
