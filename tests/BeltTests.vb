Imports System.Linq
Imports System.Reflection

''' <summary>
''' Belt tension: toolbar button 3 opens one scale per 1403; load cell and range chosen, zero
''' taken from five readings, tension shown in N, green or red by tolerance; off stores positions.
''' </summary>
Public Class BeltTests
    ' Two 1403 at addresses 1 and 2, TEDS with valid checksums, ScaleVolt 1000 hex (4096), so
    ' m=B200 is 3200 hex * 4096 / 80000 hex = 100 µV and m=C000 is 128 µV.
    Private Const Bus As String = "[1]" & vbCrLf & "i=14030011" & vbCrLf &
        "e=0104100003E80090001112024-01-15Front left              " & vbCrLf & "m=B200" & vbCrLf &
        "[2]" & vbCrLf & "i=14030012" & vbCrLf &
        "e=0104100003E8003B001222024-01-15Front right             " & vbCrLf & "m=C000" & vbCrLf

    Private Shared Function Shown(ByVal Scale As fBeltTensionScale) As String
        Return CStr(GetType(fBeltTensionScale).GetField("TensionStr", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Scale))
    End Function

    ' Pixels of the pointer's colour when the scale is drawn.
    Private Shared Function Pixels(ByVal Scale As fBeltTensionScale, ByVal c As Color) As Integer
        Dim n As Integer
        Using b As New Bitmap(Scale.Width, Scale.Height), g As Graphics = Graphics.FromImage(b)
            Scale.DrawTensionScale(g)
            For x As Integer = 0 To b.Width - 1
                For y As Integer = 0 To b.Height - 1
                    If b.GetPixel(x, y).ToArgb = c.ToArgb Then n += 1
                Next
            Next
        End Using
        Return n
    End Function

    Private Shared Sub ClickBelt(ByVal Main As fTVmain, ByVal Pushed As Boolean)
        Main.ToolBar1.Buttons(3).Pushed = Pushed
        GetType(fTVmain).GetMethod("ToolBar1_ButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main, {Main.ToolBar1, New ToolBarButtonClickEventArgs(Main.ToolBar1.Buttons(3))})
    End Sub

    <Fact>
    Public Sub BeltButtonShowsScalesZeroesAndStoresPositions()
        Dim Here As String = Environment.CurrentDirectory
        Try
            Behind.OnUi(Sub()
                            Dim Main As fTVmain = Behind.StartMainForm(Bus, "[BELTTOPLEFT]" & vbCrLf & "Front left=100,200" & vbCrLf)
                            ' The program reads LoadCells.ini beside TiltView.ini; the shipped one is used.
                            Dim Dir As String = Path.Combine(Path.GetTempPath(), "tv-belt-" & Guid.NewGuid().ToString("N"))
                            Directory.CreateDirectory(Dir)
                            File.Copy(Path.Combine(Path.GetDirectoryName(GetType(BeltTests).Assembly.Location), "LoadCells.ini"), Path.Combine(Dir, "LoadCells.ini"))
                            Environment.CurrentDirectory = Dir
                            ClickBelt(Main, True)
                            Dim Scales As New List(Of fBeltTensionScale)
                            For Each Form As Form In Application.OpenForms
                                If TypeOf Form Is fBeltTensionScale Then Scales.Add(Form)
                            Next
                            Assert.Equal(2, Scales.Count)
                            Dim Left As fBeltTensionScale = Scales.Find(Function(s) s.LocationString = "Front left")
                            Dim Right As fBeltTensionScale = Scales.Find(Function(s) s.LocationString = "Front right")
                            Assert.Equal(New Point(200, 100), Left.Location)
                            Assert.Equal(1, Right.SensorIndex)
                            Assert.Equal({"none", "Load cell 1", "Load cell 2"}, Left.ComboBox1.Items.Cast(Of String)())
                            ' Load cell 1 (2 mV/kN), range 50 N ± 5 N.
                            For Each Scale As fBeltTensionScale In Scales
                                Scale.ComboBox1.SelectedIndex = 1
                                Scale.ComboBox2.SelectedIndex = 0
                                Scale.Button1.PerformClick()
                                Assert.Equal("Zero", Scale.Button1.Text)
                                Assert.False(Scale.ComboBox1.Visible)
                                Scale.Button1.PerformClick()
                            Next
                            ' Left: five zero readings of 0, 2, 4, 2, 2 µV give 1 N; four are not enough.
                            For Each MicroVolts As Double In {0, 2, 4, 2}
                                Left.UpdateDisplay(0, MicroVolts)
                            Next
                            Assert.Equal("==", Shown(Left))
                            Left.UpdateDisplay(0, 2)
                            ' Right zeroes on its own five readings from the sensor.
                            Behind.Pump(2500)
                            Assert.Equal("49", Shown(Left))
                            Assert.True(Pixels(Left, Color.LimeGreen) > 0)
                            Assert.Equal(0, Pixels(Left, Color.OrangeRed))
                            Assert.Equal("0", Shown(Right))
                            Assert.True(Pixels(Right, Color.OrangeRed) > 0)
                            Assert.Equal(0, Pixels(Right, Color.LimeGreen))
                            Right.Location = New Point(30, 40)
                            ClickBelt(Main, False)
                            Assert.Equal("100,200", Main.Settings.GetItem("BELTTOPLEFT", "Front left", ""))
                            Assert.Equal("40,30", Main.Settings.GetItem("BELTTOPLEFT", "Front right", ""))
                            Assert.True(Left.IsDisposed And Right.IsDisposed)
                            Assert.Equal(clIXRARIX1400Core.eTvStatus.idle, Main.Core.TvStatus)
                        End Sub)
        Finally
            Environment.CurrentDirectory = Here
        End Try
    End Sub

    <Fact>
    Public Sub ScaleLeavesSetupOnlyWithSensitivityAndTensionColourIsInclusive()
        Dim Ini As String = Path.GetTempFileName()
        ' A file that cannot be read gives the default ranges, and a cell added then is written.
        Dim Cells As New clLoadCellList
        Cells.ReadFromIni(Ini & ".none")
        Cells.Add("New", 1)
        Cells.WriteToIni(Ini)
        Assert.Equal({"Center/Tol = 50/5, 75/5", "New = 1.000"}, File.ReadAllLines(Ini))
        File.WriteAllText(Ini, "Center/Tol=100/10" & vbCrLf & "Broken=0" & vbCrLf & "Good=2.5" & vbCrLf)
        Cells.ReadFromIni(Ini)
        ' Written and read back, the names stay as they were.
        Cells.WriteToIni(Ini)
        Cells = New clLoadCellList
        Cells.ReadFromIni(Ini)
        File.Delete(Ini)
        Assert.Equal(1, Cells.IndexOf("Good"))
        Behind.OnUi(Sub()
                        Dim Scale As New fBeltTensionScale(Nothing, Cells)
                        Scale.Show()
                        ' "none" and a sensitivity of 0 both keep the scale in setup.
                        For Each Index As Integer In {0, 1}
                            Scale.ComboBox1.SelectedIndex = Index
                            Scale.Button1.PerformClick()
                            Assert.Equal("Selection OK", Scale.Button1.Text)
                            Assert.True(Scale.ComboBox1.Visible)
                        Next
                        Scale.ComboBox1.SelectedIndex = 2
                        Scale.Button1.PerformClick()
                        Assert.Equal("Zero", Scale.Button1.Text)
                        ' Not zeroed: a grey pointer before any reading, then no value shown.
                        Assert.True(Pixels(Scale, Color.Gray) > 0)
                        Scale.UpdateDisplay(0, 275)
                        Assert.Equal("--", Shown(Scale))
                        Scale.Button1.PerformClick()
                        For i As Integer = 1 To 5
                            Scale.UpdateDisplay(0, 25)
                        Next
                        ' 2.5 mV/kN, zero 10 N: 275 µV is 100 N, centre; 300 µV is 110 N, the limit,
                        ' still green; 302.5 µV is 111 N, red.
                        For Each Reading As Double() In {New Double() {275, 100, 1}, New Double() {300, 110, 1}, New Double() {302.5, 111, 0}}
                            Scale.UpdateDisplay(0, Reading(0))
                            Assert.Equal(Reading(1).ToString, Shown(Scale))
                            Assert.Equal(Reading(2) = 1, Pixels(Scale, Color.LimeGreen) > 0)
                            Assert.Equal(Reading(2) = 0, Pixels(Scale, Color.OrangeRed) > 0)
                        Next
                        Scale.Close()
                        ' A fixed sensitivity of 2.5 mV/kN and no load cells: zero 10 N, 150 µV is 50 N,
                        ' the centre of the default range.
                        Scale = New fBeltTensionScale(Nothing, 2.5)
                        Scale.Show()
                        Scale.Button1.PerformClick()
                        For i As Integer = 1 To 5
                            Scale.UpdateDisplay(0, 25)
                        Next
                        Scale.UpdateDisplay(0, 150)
                        Assert.Equal("50", Shown(Scale))
                        Assert.True(Pixels(Scale, Color.LimeGreen) > 0)
                        Scale.Close()
                        ' No load cell list: only "none", the scale stays in setup.
                        Scale = New fBeltTensionScale(Nothing, CType(Nothing, clLoadCellList))
                        Scale.Show()
                        Scale.Button1.PerformClick()
                        Assert.Equal("Selection OK", Scale.Button1.Text)
                        Assert.Equal(0, Pixels(Scale, Color.LimeGreen))
                        Scale.Close()
                    End Sub)
    End Sub
End Class
