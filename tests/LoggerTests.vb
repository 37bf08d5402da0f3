Imports System.Linq
Imports System.Reflection

''' <summary>
''' Reading the loggers: toolbar button 1 opens fLoggerDisplay for each 1401H and
''' fLogger04Display for each 1404, on a bus file the test writes.
''' </summary>
Public Class LoggerTests
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Private Messages As New List(Of String)

    ' Raw samples, newest first: temperature 1600 + 10 k, humidity 100 - k, then Aux.
    Private Shared Function Samples(ByVal Count As Integer, ByVal Aux As String) As String
        Return "samples=" & String.Join(",", Enumerable.Range(0, Count).Select(Function(k) (1600 + 10 * k).ToString("X4") & " " & (100 - k).ToString("X2") & Aux)) & vbLf
    End Function

    ' A 1401H logging every minute, serial "000" & Adr; AuxByte 80 is a KTY16 aux, 00 none.
    Private Shared Function Logger1401H(ByVal Adr As String, ByVal Location As String, ByVal CalDate As String, ByVal AuxByte As String, ByVal Count As Integer, ByVal Aux As String) As String
        Dim h As String = Hex(Asc(Adr))
        Return "[" & Adr & "]" & vbLf & "i=1401H000" & Adr & vbLf & "e=0001200B01303030" & h & h & "00649A009903" & AuxByte & "00" & vbLf &
            "s=" & Location & ":" & CalDate & ":U" & Adr & vbLf & Samples(Count, Aux)
    End Function

    ' A 1404 revision B at address 3 logging temperature, humidity, Aux1 and Aux2 every minute.
    Private Shared Function Logger1404(ByVal Count As Integer) As String
        Return "[3]" & vbLf & "i=14040303B" & vbLf & "v=0F" & vbLf & "d=2090-01-01 00:00:00" & vbLf & "M0F=0640 64 5A00 6000" & vbLf &
            "e=000000000093F203010F000000000000000000007B030332090-01-01CABIN   PROBE1  PROBE2                  USER0003" & vbLf & Samples(Count, " 5A00 6000")
    End Function

    ' The scan stops at address ScanMax, as each empty address waits for its timeout.
    Private Shared Function Start(ByVal Root As String, ByVal ReadTime As String, ByVal ScanMax As Integer, ByVal Loggers As String) As fTVmain
        Return Behind.StartMainForm("[A]" & vbLf & "i=IXRARIX-IF 1.2" & vbLf & "b=BATT 64" & vbLf & "x=OK" & vbLf & Loggers,
            "[BUSIF]" & vbLf & "BUSSCANMAX=" & ScanMax & vbLf & "[TILTVIEW]" & vbLf & "ROOTDIR=" & Root & vbLf & "TESTTEMPLATE=T5" & vbLf & "[TEMP/HUMI]" & vbLf & "DEFAULTREADTIME=" & ReadTime & vbLf)
    End Function

    ''' <summary>
    ''' Presses toolbar button 1 as a click does (the toggle button pushed, then ButtonClick) and
    ''' returns when every display has closed. Meanwhile Act sees each open display every 100 ms,
    ''' and each message box is noted and answered OK.
    ''' </summary>
    Private Sub PressButton1(ByVal Main As fTVmain, ByVal Act As Action(Of Form))
        Dim Boxes As New Timer With {.Interval = 50}
        Dim Displays As New Timer With {.Interval = 100}
        Dim Deadline As DateTime = Now.AddSeconds(30)
        AddHandler Boxes.Tick, Sub()
            For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType().Name = "MessageBoxForm").ToArray()
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", Hidden).GetValue(f)))
                ' Mono would later finalize the box with its owner, whose fonts are gone by then.
                f.Owner = Nothing
                f.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
            Next
        End Sub
        AddHandler Displays.Tick, Sub()
            For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible And (TypeOf x Is fLoggerDisplay Or TypeOf x Is fLogger04Display)).ToArray()
                ' Xvfb has no window manager to activate the dialog: raise Activated as it would.
                GetType(Form).GetMethod("OnActivated", Hidden).Invoke(f, New Object() {EventArgs.Empty})
                If Now > Deadline Then f.Close() Else Act(f)
            Next
        End Sub
        Boxes.Start()
        Displays.Start()
        Try
            Main.ToolBarButton2.Pushed = True
            GetType(ToolBar).GetMethod("OnButtonClick", Hidden).Invoke(Main.ToolBar1, New Object() {New ToolBarButtonClickEventArgs(Main.ToolBarButton2)})
        Finally
            Boxes.Stop()
            Displays.Stop()
        End Try
    End Sub

    ' The oldest and the newest value of an ISO channel file, and its sample count.
    Private Shared Function Iso(ByVal File As String) As String
        Dim Lines() As String = IO.File.ReadAllLines(File)
        Return Lines(8) & " " & Lines.Last() & " " & Lines(6).Substring(29) & " " & (Lines.Length - 8)
    End Function

    <Fact>
    Public Sub ReadoutThroughEachDisplaySavesCsvAndIsoTwice()
        Behind.OnUi(Sub()
            Dim Root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            ' 39 min at one sample a minute is 40 samples: two 1401H pages, two 1404 blocks.
            Dim Main As fTVmain = Start(Root, "39 min", 3, Logger1401H("1", "SEATA", "2090-01-01", "00", 40, "") &
                Logger1401H("2", "SEATB", "2090-01-01", "80", 40, " 8000") & Logger1404(40))
            Dim Online As String = "", Graph As String = ""
            Dim Repicked As New HashSet(Of String), Unlocked As Integer
            For Round As Integer = 1 To 2
                Dim First As Boolean = (Round = 1)
                PressButton1(Main, Sub(f)
                    If Not f.Controls("Button1").Enabled Then Exit Sub
                    If First And Repicked.Add(f.Controls("Label1").Text) Then
                        ' Another read time starts a second readout; the read time stays locked until it ends.
                        CType(f.Controls("ComboBox1"), ComboBox).SelectedItem = "10 min"
                        If f.Controls("ComboBox1").Enabled Then Unlocked += 1
                        Exit Sub
                    End If
                    If First And f.Controls("Label1").Text = "SEATB" Then
                        ' ECER95 limit lines (red) and the aux curve (sky blue) cross the middle column.
                        CType(f.Controls("ComboBox2"), ComboBox).SelectedItem = "ECER95"
                        Dim Image As Bitmap = CType(f.Controls("PictureBox1"), PictureBox).Image
                        Graph = String.Join(" ", Enumerable.Range(0, Image.Height).Select(Function(y) Image.GetPixel(Image.Width \ 2, y).Name).Where(Function(c) c = "ffff0000" Or c = "ff87ceeb").Distinct())
                    End If
                    If First And TypeOf f Is fLogger04Display Then
                        ' After the readout the online boxes show Aux1 and Aux2, read every 4 s.
                        If f.Controls("TextBox4").Text = "" Then Exit Sub
                        Online = f.Controls("TextBox4").Text & " " & f.Controls("TextBox5").Text
                    End If
                    CType(f.Controls("Button1"), Button).PerformClick()
                End Sub)
            Next
            Assert.Equal(6, Messages.Where(Function(m) m = "Files successfully written.").Count)
            Assert.Equal(3, Messages.Where(Function(m) m = "Overwrite existing ISO files?").Count)
            Assert.Equal("ffff0000 ff87ceeb", Graph)
            Assert.Equal("14.2 32.5", Online)
            Assert.Equal(3, Repicked.Count)
            Assert.Equal(0, Unlocked)
            Dim Dir As String = Path.Combine(Root, "T5")
            ' The second Save finds every channel in the list and keeps its number.
            Assert.Equal("Number of channels  9;001 11SEATA00000TE00;002 11SEATA00000HU00;003 11SEATB00000TE00;004 11SEATB00000HU00;005 11SEATB00001TE00;" &
                         "006 11CABIN00000TE00;007 11CABIN00000HU00;008 11CABIN00001TE00;009 11CABIN00002TE00",
                         String.Join(";", File.ReadAllLines(Path.Combine(Dir, "T5.CHN")).Select(Function(l) l.Replace("Name of channel ", "").Replace("         :", " "))))
            ' 1401H: -38.4 + 0.0392 raw; 1404: -39.6 + 0.04 raw - 0.00000576 (raw - 1750)²; KTY16 and Pt1000 aux.
            Assert.Equal("39.6 24.3 40 40", Iso(Path.Combine(Dir, "T5.001")))
            Assert.Equal("33.1 53.6 40 40", Iso(Path.Combine(Dir, "T5.002")))
            Assert.Equal("25.0 25.0 40 40", Iso(Path.Combine(Dir, "T5.005")))
            Assert.Equal("39.7 24.3 40 40", Iso(Path.Combine(Dir, "T5.006")))
            Assert.Equal("14.2 14.2 40 40", Iso(Path.Combine(Dir, "T5.008")))
            Assert.Equal("32.5 32.5 40 40", Iso(Path.Combine(Dir, "T5.009")))
            Dim Csv() As String = File.ReadAllLines(Path.Combine(Dir, "11SEATB.csv"))
            Assert.Equal("Time;Degree C;%rH;AUX Degree C", Csv(4))
            Assert.Equal(45, Csv.Length)
            Assert.EndsWith(";39.6;33.1;25.0", Csv(5))
            Assert.EndsWith(";24.3;53.6;25.0", Csv(44))
            Assert.Equal(TimeSpan.FromMinutes(39), Date.Parse(Csv(44).Split(";"c)(0)) - Date.Parse(Csv(5).Split(";"c)(0)))
            Assert.EndsWith(";24.3;53.6;", File.ReadAllLines(Path.Combine(Dir, "11SEATA.csv")).Last())
            Csv = File.ReadAllLines(Path.Combine(Dir, "11CABIN.csv"))
            Assert.Equal("Time;TMPR Degree C;HUMI %rH;AUX1 Degree C;AUX2 Degree C;", Csv(4))
            Assert.EndsWith(";39.7;33.1;14.2;32.5;", Csv(5))
            Assert.EndsWith(";24.3;53.6;14.2;32.5;", Csv(44))
            ' A 1404 logging Aux3 and Aux4 as well gets a channel and a file for each.
            Dim Logger As New clIXRARIX1404("4"c, Nothing)
            Logger.BaseTeds.Location = "REAR"
            For Each Vector As clYVector In {Logger.Tempr, Logger.AuxTempr3, Logger.AuxTempr4}
                Vector.Value = New Single() {20, 21}
                Vector.ValidEndIdx = 1
            Next
            Dim Info As FieldInfo = GetType(clIXRARIXLogger).GetField("ReadoutInfo", Hidden)
            Dim Readout As ValueType = Info.GetValue(Logger)
            Readout.GetType().GetField("SensorsCompleted").SetValue(Readout, clIXRARIXLogger.eLogSensor.Tempr Or clIXRARIXLogger.eLogSensor.Aux3 Or clIXRARIXLogger.eLogSensor.Aux4)
            Info.SetValue(Logger, Readout)
            Assert.True(Logger.WriteDataToIso(Root, "T6", "11"))
            Assert.Equal(4, File.ReadAllLines(Path.Combine(Root, "T6", "T6.CHN")).Length)
            Assert.Equal("20.0 21.0 2 2", Iso(Path.Combine(Root, "T6", "T6.003")))
            ' A raw aux reads aux code 8000 as 32768, as the live reading does.
            Dim SeatB As clIXRARIX1401H = clIXRARIX1400Core.ScannedSensors(1).Sensor
            SeatB.Teds1401H.AuxSensorType = clIXRARIX1401H.eAuxTypes.ADURAW
            Assert.Equal(0, SeatB.ReadDecode32Records(0))
            Assert.Equal(32768.0F, SeatB.AuxTemp(0))
        End Sub)
    End Sub

    <Fact>
    Public Sub ShortReadoutFailsAndAbortStops()
        Behind.OnUi(Sub()
            Dim Root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            ' 4 h is 241 samples: 20 end both short readouts, 300 are read until Abort.
            Dim Main As fTVmain = Start(Root, "4 h", 5, Logger1401H("1", "SHORT", "2020-01-01", "00", 20, "") & Logger1404(20) &
                Logger1401H("5", "LONG", "2090-01-01", "00", 300, ""))
            PressButton1(Main, Sub(f)
                If f.Controls("Label1").Text = "LONG" And CType(f.Controls("ProgressBar1"), ProgressBar).Value > 0 Then CType(f.Controls("Button2"), Button).PerformClick()
            End Sub)
            Assert.StartsWith("These Sensors should be recalibrated:" & vbCrLf & vbCrLf & "2020-01-01  IXRARIX1401H0001  SHORT" & vbCrLf, Messages(0))
            Assert.Equal(New String() {"Logger readout failed.", "Logger readout failed."}, Messages.Skip(1).ToArray())
            Assert.False(Directory.Exists(Root))
            Dim Logger As clIXRARIX1401H = clIXRARIX1400Core.ScannedSensors(2).Sensor
            Behind.Pump(300)
            Dim Read As Integer = Logger.DataPointsAvailable
            Behind.Pump(500)
            Assert.Equal(Read, Logger.DataPointsAvailable)
            Assert.InRange(Read, 32, 224)
            ' The bus is free again.
            Dim Answer As String = Nothing
            Main.Bif.Query("#Ai", Answer)
            Assert.Equal("IXRARIX-IF 1.2", Answer)
        End Sub)
    End Sub
End Class
