Imports System.Linq

''' <summary>
''' The sensor setup dialogs: EditTedsRequest opens a kind's dialog with the TEDS read from the
''' sensor; OK writes the edited values, which a fresh scan reads back. Stand-in: stubs/SensorBus.ini,
''' 1401AT at 1, 1402 at 2, 1403 at 3, 1404 at 4, 1401H at 5.
''' </summary>
Public Class SetupTests
    ''' <summary>Message boxes closed while the last dialog was open.</summary>
    Private Messages As Integer

    ''' <summary>
    ''' Starts the main form on the bus file with a scan limit of 5, one address per sensor kind
    ''' listed above, and scans once so that EditTedsRequest has indexes 0 to 4 to open.
    ''' </summary>
    Private Shared Function StartOnStockBus() As fTVmain
        Dim Main As fTVmain = Behind.StartMainForm(File.ReadAllText(Path.Combine(BusTests.SourceDir(), "stubs", "SensorBus.ini")), "[BUSIF]" & vbLf & "BUSSCANMAX=5" & vbLf)
        Main.TvScanSensors()
        Return Main
    End Function

    ''' <summary>
    ''' Opens the dialog of sensor Index as a click on its row does; once it shows, Act fills it and
    ''' presses its buttons. Any other modal form (a message box) is closed and counted.
    ''' </summary>
    Private Function Edit(Of T As Form)(ByVal Main As fTVmain, ByVal Index As Integer, ByVal Act As Action(Of T)) As T
        ' Dialog and Failure are set inside the Tick handlers and read after EditTedsRequest
        ' returns, because the handlers run on this same thread while that call pumps messages.
        Dim Dialog As T = Nothing
        Dim Failure As Exception = Nothing
        ' A timer does not tick again while its own Tick runs, so a second one closes the messages.
        Dim Driver As New Timer With {.Interval = 50}, Closer As New Timer With {.Interval = 50}
        ' Reset on each call, so a count read after Edit covers only that dialog: in
        ' CancelAndUnparsableNumberWriteNothing it reaches 1 for the tilt dialog, then starts
        ' again at 0 and reaches 1 and 2 for the two refused OKs of the logger dialog.
        Messages = 0
        AddHandler Driver.Tick, Sub()
                                    ' Polls until a visible T exists; until then the tick returns
                                    ' and the timer keeps running.
                                    Dialog = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.Visible)
                                    If Dialog Is Nothing Then Exit Sub
                                    ' Stopped before Act so that Act runs once per call; a dialog
                                    ' still visible after Act, as after a refused OK, would
                                    ' otherwise be found again on the next tick.
                                    Driver.Stop()
                                    Try
                                        Act(Dialog)
                                    Catch ex As Exception
                                        ' An exception escaping a Tick handler would reach the
                                        ' message loop rather than the test, so it is kept to be
                                        ' rethrown later, and the dialog is closed so that
                                        ' EditTedsRequest can return.
                                        Failure = ex
                                        Dialog.Close()
                                    End Try
                                End Sub
        AddHandler Closer.Tick, Sub()
                                    ' ToArray copies the forms first because closing one removes
                                    ' it from Application.OpenForms, which must not change while
                                    ' it is being enumerated.
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal And Not TypeOf x Is T).ToArray()
                                        Messages += 1
                                        f.Close()
                                        ' Mono keeps a closed message box among its owner's forms, where the finalizer fails on it.
                                        f.Owner = Nothing
                                    Next
                                End Sub
        ' Both timers start before EditTedsRequest, whose dialog holds this thread until it
        ' closes; meanwhile their ticks are what fill and close it.
        Driver.Start()
        Closer.Start()
        Main.EditTedsRequest(Index)
        Driver.Dispose()
        Closer.Dispose()
        If Failure IsNot Nothing Then Throw Failure
        ' Fails if EditTedsRequest returned without a visible T ever being found.
        Assert.NotNull(Dialog)
        Return Dialog
    End Function

    ''' <summary>
    ''' Edits one sensor of each kind and records what each dialog first showed. It then scans again
    ''' and rereads every TEDS from the bus to prove OK wrote the edits. Finally it checks that a
    ''' cleared 1401H location reopens and that negative calibration words survive a file backup.
    ''' </summary>
    <Fact>
    Public Sub SetupDialogsWriteWhatAFreshScanReadsBack()
        Behind.OnUi(Sub()
            Dim Main As fTVmain = StartOnStockBus()
            Dim Shown As New List(Of String)
            Edit(Of fTiltSetup)(Main, 0, Sub(d)
                Shown.Add(d.TextBoxLocation.Text & "|" & d.TextBoxTolerance.Text & "|" & d.LabelInfo.Text)
                d.TextBoxLocation.Text = "Door"
                d.TextBoxCenterX.Text = "1.2"
                d.TextBoxTolerance.Text = "3.5"
                d.ButtonOK.PerformClick()
            End Sub)
            Edit(Of fTiltSetup)(Main, 1, Sub(d)
                Shown.Add(d.TextBoxLocation.Text & "|" & d.TextBoxTolerance.Text)
                d.TextBoxLocation.Text = "Rear row"
                d.TextBoxTolerance.Text = "4"
                d.ButtonOK.PerformClick()
            End Sub)
            Edit(Of fBeltSetup)(Main, 2, Sub(d)
                Shown.Add(d.TextBoxLocation.Text & "|" & d.TextBoxUserStr.Text)
                d.TextBoxLocation.Text = "Belt right"
                d.ButtonOK.PerformClick()
            End Sub)
            Edit(Of fLog1404Setup)(Main, 3, Sub(d)
                ' Item and checked counts are taken before one channel is unchecked below; 4 and 4
                ' means every channel starts checked.
                Shown.Add(d.TextBoxLocation.Text & "|" & d.TextBoxInterval.Text & "|" & d.ComboBoxUnit.Text & "|" & d.CheckedListBoxChannels.Items.Count & "|" & d.CheckedListBoxChannels.CheckedItems.Count)
                d.TextBoxLocation.Text = "Roof"
                d.TextBoxInterval.Text = "30"
                d.ComboBoxUnit.SelectedIndex = 0
                d.CheckedListBoxChannels.SetItemChecked(1, False)
                d.ButtonOK.PerformClick()
            End Sub)
            Dim Logger As fLogSetup = Edit(Of fLogSetup)(Main, 4, Sub(d)
                Shown.Add(d.TextBoxLocation.Text & "|" & d.TextBoxInterval.Text & "|" & d.ComboBoxUnit.Text)
                d.TextBoxLocation.Text = "Seat6"
                d.TextBoxInterval.Text = "5"
                d.ComboBoxUnit.SelectedIndex = 2
                d.ButtonOK.PerformClick()
            End Sub)
            ' Read from the dialog returned after it closed, showing the logger's OK was accepted
            ' rather than refused.
            Assert.Equal(DialogResult.OK, Logger.DialogResult)
            ' Messages only holds the count of the last Edit, the 1401H one, so this covers that
            ' dialog alone.
            Assert.Equal(0, Messages)
            Assert.Equal(New String() {"Front|2.5|Serial A101, calibrated 2023-05-17", "Rear seat|2.5", "Belt left|U1403-01", "Cabin|10|minutes|4|4", "Seat5|10|minutes"}, Shown.ToArray)

            ' After this scan ReadTedsFromSensor loads each TEDS from the bus, so the values
            ' compared below are what the sensors now hold, not what the dialog objects kept.
            Main.TvScanSensors()
            Dim s = Array.ConvertAll(clIXRARIX1400Core.ScannedSensors, Function(x) x.Sensor)
            For Each Sensor As clIXRARIX1400Sensor In s
                Sensor.ReadTedsFromSensor()
                Assert.True(Sensor.IsTedsValid)
            Next
            ' These conversions throw if the scan order stops matching the kinds at bus addresses
            ' 1 to 5.
            Dim At As clIXRARIX1401AT = s(0), T1402 As clIXRARIX1402 = s(1), Belt As clIXRARIX1403 = s(2), L1404 As clIXRARIX1404 = s(3), L1401H As clIXRARIX1401H = s(4)
            Assert.Equal("Door|1.2|3.5", At.BaseTeds.Location & "|" & At.TiltTeds.CenterX & "|" & At.TiltTeds.LevelTol)
            Assert.Equal("Rear row|4", T1402.BaseTeds.Location & "|" & T1402.TiltTeds.LevelTol)
            Assert.Equal(0, T1402.CalcTedsChecksum())
            Assert.Equal("Belt right|U1403-01", Belt.BaseTeds.Location & "|" & Belt.BaseTeds.UserStr)
            ' Unit index 0 in the 1404 dialog reads back as seconds and index 2 in the 1401H
            ' dialog as hours; the channel choice is compared as the integer value of LogSensors.
            Assert.Equal("Roof|30|seconds|13", L1404.BaseTeds.Location & "|" & L1404.LoggerTeds.LogIntervalValue & "|" & L1404.LoggerTeds.LogIntervalUnit.ToString & "|" & CInt(L1404.LoggerTeds.LogSensors))
            Assert.Equal("Seat6|5|hours", L1401H.BaseTeds.Location & "|" & L1401H.Teds1401H.LogIntervalValue & "|" & L1401H.Teds1401H.LogIntervalUnit.ToString)
            ' A cleared 1401H location reads back empty, and its dialog opens again.
            Edit(Of fLogSetup)(Main, 4, Sub(d)
                d.TextBoxLocation.Text = ""
                d.ButtonOK.PerformClick()
            End Sub)
            ' This Edit cancels, so Shown.Last is the location exactly as the dialog loaded it
            ' after the clear.
            Edit(Of fLogSetup)(Main, 4, Sub(d)
                Shown.Add("[" & d.TextBoxLocation.Text & "]")
                d.ButtonCancel.PerformClick()
            End Sub)
            Assert.Equal("[]", Shown.Last)
            Assert.Equal(0, Messages)

            ' Backups keep negative calibration words, and the 1401AT writes them back to the sensor.
            Dim Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
            ' Only the objects in memory are changed; zeroing them after the backup is written
            ' makes the read below the only source of the negative values.
            At.Teds1401AT.CalOfsA = -5 : At.Teds1401AT.CalSclB = -2 : T1402.Teds1402.TmprOfs = -3
            At.WriteTedsToFile(Dir) : T1402.WriteTedsToFile(Dir)
            At.Teds1401AT.CalOfsA = 0 : At.Teds1401AT.CalSclB = 0 : T1402.Teds1402.TmprOfs = 0
            ' The second argument names the serial whose backup is read, matching the serials the
            ' scan reported for these two sensors.
            At.ReadTedsFromFile(Dir, "A101") : T1402.ReadTedsFromFile(Dir, "B202")
            Assert.Equal("-5 -2 -3", At.Teds1401AT.CalOfsA & " " & At.Teds1401AT.CalSclB & " " & T1402.Teds1402.TmprOfs)
            ' Writes the restored negative words to the 1401AT; the test only requires this not to
            ' throw.
            At.WriteTedsToSensor()
        End Sub)
    End Sub

    <Fact>
    Public Sub CancelAndUnparsableNumberWriteNothing()
        Behind.OnUi(Sub()
            Dim Main As fTVmain = StartOnStockBus()
            Dim Results As New List(Of String)
            Edit(Of fBeltSetup)(Main, 2, Sub(d)
                d.TextBoxLocation.Text = "Changed"
                d.ButtonCancel.PerformClick()
            End Sub)
            ' Cancel raises no message box, so the first entry is 0.
            Results.Add(Messages.ToString)
            Edit(Of fTiltSetup)(Main, 0, Sub(d)
                d.TextBoxLocation.Text = "Changed"
                ' 2,5x does not parse, so OK is refused; Closer closes the resulting message box
                ' inside PerformClick, so Messages is already 1 when it returns.
                d.TextBoxTolerance.Text = "2,5x"
                d.ButtonOK.PerformClick()
                Results.Add(d.Visible & "|" & Messages)
                d.ButtonCancel.PerformClick()
            End Sub)
            Edit(Of fLogSetup)(Main, 4, Sub(d)
                d.TextBoxLocation.Text = "Changed"
                d.TextBoxInterval.Text = "ten"
                d.ButtonOK.PerformClick()
                Results.Add(d.Visible & "|" & Messages)
                ' 1401H intervals run from 1 to 100: a larger one fails in the sensor's own encoding.
                d.TextBoxInterval.Text = "300"
                d.ButtonOK.PerformClick()
                Results.Add(d.Visible & "|" & Messages)
                d.ButtonCancel.PerformClick()
            End Sub)
            Assert.Equal(New String() {"0", "True|1", "True|1", "True|2"}, Results.ToArray)

            ' Indexes 0, 2 and 4 are the tilt, belt and 1401H sensors edited above; their
            ' locations are reread from the bus.
            For Each i As Integer In New Integer() {0, 2, 4}
                Dim Sensor As clIXRARIX1400Sensor = clIXRARIX1400Core.ScannedSensors(i).Sensor
                Sensor.ReadTedsFromSensor()
                Results.Add(Sensor.BaseTeds.Location)
            Next
            ' Skip(4) passes over the four entries gathered from the dialogs.
            Assert.Equal(New String() {"Front", "Belt left", "Seat5"}, Results.Skip(4).ToArray)
        End Sub)
    End Sub
End Class
