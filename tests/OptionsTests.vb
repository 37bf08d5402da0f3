''' <summary>
''' The options dialog through toolbar button 4 and the settings kept from start to close.
''' </summary>
Public Class OptionsTests
    ' Sensors at addresses 1 to 5 (stubs/SensorBus.ini); Moved has sensors at 2 and 4 only.
    Private Shared Function Bus(ByVal ParamArray Addresses() As String) As String
        ' The same stub file as BusTests, but each address copies its own section, so Bus("2",
        ' "4") gives a bus with sensors at 2 and 4 only.
        Dim Stock As New clSettings(clSettings.eStorageMethod.INI, Path.Combine(BusTests.SourceDir(), "stubs", "SensorBus.ini"))
        Stock.Load()
        Dim Text As String = "[A]" & vbLf & "i=IXRARIX-IF 1.2" & vbLf & "b=BATT 64" & vbLf
        For Each Adr As String In Addresses
            Text &= "[" & Adr & "]" & vbLf & "i=" & Stock.GetItem(Adr, "i", "") & vbLf & "e=" & Stock.GetItem(Adr, "e", "") & vbLf
        Next
        Return Text
    End Function

    ''' <summary>
    ''' Presses toolbar button 4 of Main; while the modal dialog is open, a timer on the UI thread
    ''' starts one step per tick on it, then closes it if it is still open.
    ''' </summary>
    Private Shared Sub ThroughOptions(ByVal Main As fTVmain, ByVal ParamArray Steps() As Action(Of fTVoptions))
        ' Done counts ticks that found the dialog visible. On tick k, step k runs, and the tick
        ' after the last step closes the dialog. With three steps, ticks 1 to 3 run the steps and
        ' tick 4 closes it.
        Dim Done As Integer = 0
        Dim Ticker As New Timer
        Ticker.Interval = 100
        AddHandler Ticker.Tick, Sub()
                                    For Each f As Form In Application.OpenForms
                                        If TypeOf f Is fTVoptions AndAlso f.Visible Then
                                            Done += 1
                                            If Done > Steps.Length Then
                                                Ticker.Stop()
                                                f.Close()
                                            Else
                                                ' Run after this tick, so the timer ticks on inside a message box the step opens.
                                                Dim StepNow As Action(Of fTVoptions) = Steps(Done - 1)
                                                ' StepNow is taken before queuing because Done keeps
                                                ' changing. BeginInvoke lets this tick return at
                                                ' once, so when a step blocks in a modal message box
                                                ' the timer still ticks and the next step can run
                                                ' inside that box.
                                                f.BeginInvoke(New MethodInvoker(Sub() StepNow(f)))
                                            End If
                                            ' Only the first visible options dialog is handled, so
                                            ' each tick takes at most one step.
                                            Exit Sub
                                        End If
                                    Next
                                End Sub
        Ticker.Start()
        ' Pushed is set before ButtonClick is raised through reflection, as a real click does. The
        ' Invoke returns only after the modal dialog has closed.
        Main.ToolBarButton5.Pushed = True
        GetType(ToolBar).GetMethod("OnButtonClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
            .Invoke(Main.ToolBar1, New Object() {New ToolBarButtonClickEventArgs(Main.ToolBarButton5)})
        ' By the time Dispose runs, the dialog has closed and the ticker has been stopped by the
        ' closing tick.
        Ticker.Dispose()
    End Sub

    <Fact>
    Public Sub OptionsSetThroughTheDialogAreWhatTheProgramReads()
        Behind.OnUi(Sub()
                        ' The start settings give only PORT, TESTTEMPLATE and SERVER, so the
                        ' dialog shows defaults for the other fields.
                        Dim Main As fTVmain = Behind.StartMainForm(Bus("1", "2", "3", "4", "5"), _
                            "[BUSIF]" & vbLf & "PORT=COM1" & vbLf & "[TILTVIEW]" & vbLf & "TESTTEMPLATE=T-###" & vbLf & "[DUPOS]" & vbLf & "SERVER=ON" & vbLf)
                        ' Only a port opened anew reads the bus file again.
                        File.WriteAllText(Environment.GetEnvironmentVariable("TV_SENSORBUS"), Bus("2", "4"))
                        Dim Shown As String = ""
                        ThroughOptions(Main, Sub(d)
                                                 Shown = String.Join("|", d.ComboBoxPort.Text, d.TextBoxBusScanMax.Text, d.TextBoxRootDir.Text, d.TextBoxTestTemplate.Text, _
                                                     d.CheckBoxQuickLook.Checked, d.TextBoxDefaultReadTime.Text, d.TextBoxCalWarnInterval.Text, d.TextBoxRoundStyle.Text, d.CheckBoxServer.Checked)
                                                 d.ComboBoxPort.Text = "USB"
                                                 d.TextBoxBusScanMax.Text = "3"
                                                 d.TextBoxTestTemplate.Text = "Run-##"
                                                 d.CheckBoxQuickLook.Checked = False
                                                 d.TextBoxRoundStyle.Text = "0.05"
                                                 d.CheckBoxServer.Checked = False
                                                 d.ButtonOK.PerformClick()
                                             End Sub)
                        ' The unset keys show the program's defaults: scan limit 9, the startup
                        ' folder as root, QuickLook on, read time "4 h", calibration warning 1 and
                        ' round style 0.1.
                        Assert.Equal("COM1|9|" & Application.StartupPath & "|T-###|True|4 h|1|0.1|True", Shown)
                        Assert.Equal("USB", Main.Settings.GetItem("BUSIF", "PORT", ""))
                        Assert.Equal("3", Main.Settings.GetItem("BUSIF", "BUSSCANMAX", ""))
                        Assert.Equal("Run-##", Main.Settings.GetItem("TILTVIEW", "TESTTEMPLATE", ""))
                        ' Unchecked boxes are stored as "OFF". DEFAULTREADTIME was never set at
                        ' start, yet OK stores the "4 h" the dialog showed.
                        Assert.Equal("OFF", Main.Settings.GetItem("TEMP/HUMI", "QUICKLOOK", ""))
                        Assert.Equal("4 h", Main.Settings.GetItem("TEMP/HUMI", "DEFAULTREADTIME", ""))
                        Assert.Equal("0.05", Main.Settings.GetItem("BUBBLE", "ROUNDSTYLE", ""))
                        Assert.Equal("OFF", Main.Settings.GetItem("DUPOS", "SERVER", ""))
                        ' The program releases the toolbar button itself once the dialog ends.
                        Assert.False(Main.ToolBarButton5.Pushed)
                        ' The new port reads the new bus, and the scan stops after address 3.
                        Main.TvScanSensors()
                        ' The new bus has sensors at 2 and 4, and the new limit of 3 ends the scan
                        ' before 4, so only address 2 is listed.
                        Assert.Equal("2", String.Join(",", Array.ConvertAll(clIXRARIX1400Core.ScannedSensors, Function(x) x.Address.ToString)))
                    End Sub)
    End Sub

    <Fact>
    Public Sub PortThatFailsKeepsTheDialogOpenAndCancelChangesNothing()
        Behind.OnUi(Sub()
                        Dim Main As fTVmain = Behind.StartMainForm(Bus("1", "2"), "[BUSIF]" & vbLf & "PORT=COM1" & vbLf & "BUSSCANMAX=4" & vbLf)
                        Dim Message As Form = Nothing
                        Dim StillOpen As Boolean
                        ' Without its bus file the HID device is missing.
                        File.Delete(Environment.GetEnvironmentVariable("TV_SENSORBUS"))
                        ' Step 1 presses OK with the HID port; the failure brings up a message
                        ' box, and this step stays blocked inside it until step 2 closes the box.
                        ThroughOptions(Main, Sub(d)
                                                 d.ComboBoxPort.Text = "HID"
                                                 d.TextBoxBusScanMax.Text = "2"
                                                 d.TextBoxRootDir.Text = "elsewhere"
                                                 d.ButtonOK.PerformClick()
                                             End Sub,
                                             Sub(d)
                                                 ' Runs inside the message box that the failed port brought up.
                                                 For Each f As Form In Application.OpenForms
                                                     ' The message box is told apart from the dialog by
                                                     ' its "Options" caption and its type.
                                                     If f.Text = "Options" AndAlso Not TypeOf f Is fTVoptions Then Message = f
                                                 Next
                                                 If Message IsNot Nothing Then
                                                     Message.Close()
                                                     Message.Owner = Nothing
                                                 End If
                                             End Sub,
                                             Sub(d)
                                                 ' A dialog still visible after the box closed shows
                                                 ' that the failed OK kept it open; Cancel then ends
                                                 ' it.
                                                 StillOpen = d.Visible
                                                 d.ButtonCancel.PerformClick()
                                             End Sub)
                        Assert.NotNull(Message)
                        Assert.True(StillOpen)
                        ' Cancel discards everything step 1 typed. ROOTDIR was never set, so the
                        ' fallback "none" comes back, and the core keeps the limit of 4.
                        Assert.Equal("COM1", Main.Settings.GetItem("BUSIF", "PORT", ""))
                        Assert.Equal("4", Main.Settings.GetItem("BUSIF", "BUSSCANMAX", ""))
                        Assert.Equal("none", Main.Settings.GetItem("TILTVIEW", "ROOTDIR", "none"))
                        Assert.Equal(4, Main.Core.BusScanUpperLimit)
                    End Sub)
    End Sub

    ''' <summary>
    ''' The close handler ends the process, so a child process (this test again, under the same
    ''' runner) starts the program and closes it; this one reads what it left.
    ''' </summary>
    <Fact>
    Public Sub SettingsLoadedAtStartAreSavedAtClose()
        ' The values hold a comma and an "=" inside the value, so the round trip checks that
        ' neither splits an item.
        Dim Lines() As String = {"[BUSIF]", "PORT=COM1", "BUSSCANMAX=4", "[BELTTOPLEFT]", "Belt left=120,340", "Belt right=120,700", "[TILTVIEW]", "ROOTDIR=/data/a=b"}
        Dim Marker As String = Environment.GetEnvironmentVariable("TV_CLOSE_CHILD")
        ' An unset variable gives Nothing, which VB's string comparison treats as equal to "", so
        ' the parent runs the second half.
        If Marker <> "" Then
            Behind.OnUi(Sub()
                            Dim Main As fTVmain = Behind.StartMainForm(Bus("1"), String.Join(vbLf, Lines))
                            ' The child writes the bus file's folder to the marker, and the parent
                            ' later reads TiltView.ini from that folder.
                            File.WriteAllText(Marker, Path.GetDirectoryName(Environment.GetEnvironmentVariable("TV_SENSORBUS")))
                            ' Closed as a shown form closes; this form was never shown (the licence check stays).
                            GetType(Form).GetMethod("OnClosed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Main, New Object() {EventArgs.Empty})
                        End Sub)
            ' The child reaches this line only if closing did not end the process; the throw then
            ' gives a nonzero exit code, which the parent catches.
            Throw New Exception("The program still runs after its main form closed.")
        End If

        Marker = Path.GetTempFileName()
        ' The child reruns this one test in the same runner, in the same way, with only the marker
        ' variable added.
        Dim Child As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName, _
            """" & Environment.GetCommandLineArgs()(0) & """ """ & GetType(OptionsTests).Assembly.Location & """ -noshadow -parallel none -method TVconverted.Tests.OptionsTests.SettingsLoadedAtStartAreSavedAtClose")
        Child.UseShellExecute = False
        Child.RedirectStandardOutput = True
        Child.EnvironmentVariables("TV_CLOSE_CHILD") = Marker
        Dim p As Process = Process.Start(Child)
        ' Output is read to its end before the wait, so a full pipe cannot stall the child; the
        ' output also serves as the failure message.
        Dim Output As String = p.StandardOutput.ReadToEnd()
        Assert.True(p.WaitForExit(60000), Output)
        Assert.True(p.ExitCode = 0, Output)
        ' Written back in the order loaded, a blank line before each section.
        Dim Saved As String = File.ReadAllText(Path.Combine(File.ReadAllText(Marker), "TiltView.ini"))
        Dim Expected As String = ""
        For Each Line As String In Lines
            ' Each section line gets a blank line in front, the first one too. "[BUSIF]" gives
            ' NewLine, "[BUSIF]", NewLine, so the saved file starts with a blank line.
            If Line.StartsWith("[") Then Expected &= Environment.NewLine
            Expected &= Line & Environment.NewLine
        Next
        Assert.Equal(Expected, Saved)
        File.Delete(Marker)
    End Sub
End Class
