Imports System.Net.Sockets

''' <summary>
''' Measuring tilt and the TVserver through fTVmain on a bus file the test writes.
''' </summary>
Public Class TiltTests
    ' A 1401AT at address 1 (mount ":+-L", offsets A 5, B -10) reading A 55, B 130, 400/16 degrees C,
    ' and a 1402 at address 2 (mount "-+S", offsets A 20, B -3, centre 0.5/-0.3) reading A 25, B -21.
    Private Const Bus As String = "[A]" & vbLf & "i=IXRARIX-IF 1.2" & vbLf & "b=BATT 64" & vbLf & "x=OK" & vbLf &
        "[1]" & vbLf & "i=1401ATA101" & vbLf & "e04=008E" & vbLf & "e07=0010" & vbLf & "e08=2710" & vbLf & "e09=0000" & vbLf &
        "e0A=FFF0" & vbLf & "e0B=2710" & vbLf & "e0C=0002" & vbLf & "e0D=0000" & vbLf & "e0E=0201" & vbLf & "e0F=190A" & vbLf &
        "e10=0005" & vbLf & "e11=FFF6" & vbLf & "e14=0000" & vbLf & "e15=0000" & vbLf & "s05=2023-05-17" & vbLf &
        "s06=Front" & vbLf & "s12=:+-L" & vbLf & "s13=U001" & vbLf & "m=0037 0082 0190" & vbLf &
        "[2]" & vbLf & "i=1402B202" & vbLf &
        "e=00121F400000FFF01F40000000000000000019990014FFFD0005FFFD00190003B20222023-06-01Rear seat       -+SU1402-01" & vbLf &
        "m=0019 FFEB 00FA" & vbLf

    ''' <summary>
    ''' A scan limit of 2 matches the two addresses in Bus, and ROOTDIR is the directory where
    ''' measurement writes its CSV files; Extra appends any further sections a test needs.
    ''' </summary>
    Private Shared Function Ini(ByVal Root As String, ByVal Extra As String) As String
        Return "[BUSIF]" & vbLf & "BUSSCANMAX=2" & vbLf & "[TILTVIEW]" & vbLf & "ROOTDIR=" & Root & vbLf & Extra
    End Function

    ''' <summary>
    ''' A new path per call, so CSV files from earlier runs cannot be counted; the directory is not
    ''' created here.
    ''' </summary>
    Private Shared Function NewRoot() As String
        Return Path.Combine(Path.GetTempPath(), "tvtilt-" & Guid.NewGuid().ToString("N"))
    End Function

    ''' <summary>The open bubble windows in sensor order.</summary>
    Private Shared Function Bubbles() As fTiltBubble()
        Dim b As List(Of fTiltBubble) = Application.OpenForms.OfType(Of fTiltBubble)().ToList()
        ' OpenForms lists forms in opening order, so sorting on SensorIndex is what makes b(0) the
        ' first scanned sensor.
        b.Sort(Function(x, y) x.SensorIndex.CompareTo(y.SensorIndex))
        Return b.ToArray()
    End Function

    ''' <summary>What the bubble paints: its private text and colour state.</summary>
    Private Shared Function Shown(ByVal b As fTiltBubble) As String
        ' Reads private fields by name; GetField returns Nothing for a renamed field, so a rename
        ' makes this throw rather than compare a wrong value.
        Dim f As Func(Of String, Object) = Function(n) GetType(fTiltBubble).GetField(n, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(b)
        Return f("TiltXstr") & " " & f("TiltYstr") & " " & f("IsBubbleInside").ToString & " | " & b.Text & " | " &
            String.Join(" ", b.StatusBar1.Panels.Cast(Of StatusBarPanel).Select(Function(p) p.Text))
    End Function

    Private Shared Sub ClickCar(ByVal b As fTiltBubble)
        ' Control.OnClick is protected, so reflection calls it on PictureBox1 to raise its Click
        ' event as a mouse click would.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(b.PictureBox1, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub MeasureTiltShowsBubblesWritesCsvTurnsViewpointAndStops()
        Dim Root As String = NewRoot()
        Behind.OnUi(Sub()
                        Dim Main As fTVmain = Behind.StartMainForm(Bus, Ini(Root, ""))
                        Main.TvScanSensors()
                        Main.TvStartTiltMeasurement()
                        ' Lets the measurement run for a second so the bubbles open and several
                        ' CSV rows are written.
                        Behind.Pump(1000)
                        Dim b() As fTiltBubble = Bubbles()
                        Assert.Equal(2, b.Length)
                        ' Each string holds the two tilt texts, whether the bubble is inside, the
                        ' caption and the status panels; the first sensor is outside tolerance,
                        ' the second inside.
                        Assert.Equal("-14.0° -5.0° False | U001 - Front | 25.0°C 2023-05-17 2.5° 1401ATA101", Shown(b(0)))
                        Assert.Equal("0.5° 1.8° True | U1402-01 - Rear seat | 25.0°C 2023-06-01 2.5° 1402B202", Shown(b(1)))
                        ' The car icon of either bubble turns both.
                        ClickCar(b(1))
                        Assert.True(b(0).IsViewFromDriverside And b(1).IsViewFromDriverside)
                        ClickCar(b(0))
                        Assert.False(b(0).IsViewFromDriverside Or b(1).IsViewFromDriverside)
                        Main.TvStopTiltMeasurement()
                        ' The bubbles only close once messages are pumped after the stop.
                        Behind.Pump(300)
                        Assert.Empty(Bubbles())
                        Assert.Equal(clIXRARIX1400Core.eTvStatus.idle, Main.Core.TvStatus)
                        ' Zero calibration turns the reading back into raw A 55, B 130 under every mount.
                        Dim At As clIXRARIX1401AT = clIXRARIX1400Core.ScannedSensors(0).Sensor
                        ' Each pass zeroes both offsets first so no pass depends on the one
                        ' before; the same 61 and 143 are expected under all eight mounts.
                        For Each Mount As String In {":++L", ":+-L", ":-+L", ":--L", ":++S", ":+-S", ":-+S", ":--S"}
                            Dim x, y, t As Single
                            At.Teds1401AT.MountStr = Mount
                            At.Teds1401AT.CalOfsA = 0 : At.Teds1401AT.CalOfsB = 0
                            At.TiltMeasurement(x, y, t)
                            At.CalibrateTiltZeroOffset(x, y)
                            Assert.Equal(Mount & " 61 143", Mount & " " & At.Teds1401AT.CalOfsA & " " & At.Teds1401AT.CalOfsB)
                        Next
                    End Sub)
        ' Read after OnUi returns, when measurement has stopped; sorting by name puts the 1401AT's
        ' file first, which the header checks below rely on.
        Dim Csv() As String = Directory.GetFiles(Root, "*.csv")
        Array.Sort(Csv)
        Assert.Equal(2, Csv.Length)
        Dim a() As String = File.ReadAllLines(Csv(0)), c() As String = File.ReadAllLines(Csv(1))
        Assert.Equal({"Sensor;1401ATA101;;", "Location;Front;;", "ID;U001;;", "Time;X Degree;Y Degree;Degree C"}, a.Take(4))
        ' Four header lines precede the data, so more than 5 lines means at least two readings.
        Assert.True(a.Length > 5)
        ' Only the endings are compared because each row starts with its time; the bus readings
        ' never change, so every row holds the same values.
        Assert.All(a.Skip(4), Sub(l) Assert.EndsWith(";-14.0;-5.0;25.0", l))
        Assert.Equal("Sensor;1402B202;;", c(0))
        Assert.All(c.Skip(4), Sub(l) Assert.EndsWith(";0.5;1.8;25.0", l))
    End Sub

    <Fact>
    Public Sub TvServerAnswersSensorsAndValuesButNotUnknownCodes()
        Dim Main As fTVmain = Nothing
        Behind.OnUi(Sub()
                        ' SERVER=ON starts the server the client below reaches on port 1499, and
                        ' ROUNDSTYLE=0.01 sets the two-digit bubble text checked below.
                        Main = Behind.StartMainForm(Bus, Ini(NewRoot(), "[DUPOS]" & vbLf & "SERVER=ON" & vbLf & "[BUBBLE]" & vbLf & "ROUNDSTYLE=0.01" & vbLf))
                        Main.TvScanSensors()
                        Main.TvStartTiltMeasurement()
                    End Sub)
        Try
            Using Client As New TcpClient("localhost", 1499)
                Dim s As NetworkStream = Client.GetStream()
                s.ReadTimeout = 3000
                ' Frames: marker, length 5 (low, high), command code (low, high); 9 is no command.
                For Each Code As Byte In New Byte() {9, 3, 4}
                    s.Write({0, 5, 0, Code, 0}, 0, 5)
                Next
                ' Style 0.01 shows the mean of the last 32 readings (missing ones count 0) to two digits.
                Behind.OnUi(Sub()
                                ' The requests are answered while the UI thread pumps here, so the
                                ' replies are read only afterwards.
                                Behind.Pump(1500)
                                Assert.Matches("^-\d+\.\d\d° -\d+\.\d\d° ", Shown(Bubbles()(0)))
                            End Sub)
                Dim Sensors() As Byte = Reply(s), Values() As Byte = Reply(s)
                ' A string field is its length in two bytes, low byte first, then the text; the
                ' high byte is 0 because every name here is shorter than 256 characters.
                Dim Str As Func(Of String, String) = Function(t) Chr(t.Length) & Chr(0) & t
                ' Length 60 covers the whole frame: 6 header bytes, 1 + 6 + 8 + 8 for the first
                ' sensor and 1 + 6 + 12 + 12 for the second. Code page 28591 maps each byte to the
                ' character of the same value, so Chr(255) compares as byte 255.
                Assert.Equal(Chr(255) & Chr(60) & Chr(0) & Chr(3) & Chr(0) & Chr(0) &
                             Chr(2) & Str("A101") & Str("FrontX") & Str("FrontY") &
                             Chr(2) & Str("B202") & Str("Rear seatX") & Str("Rear seatY"), Text.Encoding.GetEncoding(28591).GetString(Sensors))
                Assert.Equal(New Byte() {255, 22, 0, 4, 0, 0}, Values.Take(6))
                ' Each value is a 4-byte single read with BitConverter at bytes 6, 10, 14 and 18;
                ' 6 + 4 × 4 = 22 is the length given in the header.
                Assert.Equal({-14.0F, -5.0F, 0.5F, 1.8F}, {5, 9, 13, 17}.Select(Function(i) BitConverter.ToSingle(Values, i + 1)))
            End Using
            ' Once that client has gone, the next one is served (OpenSource).
            Using Client As New TcpClient("localhost", 1499)
                Dim s As NetworkStream = Client.GetStream()
                s.ReadTimeout = 3000
                s.Write({0, 5, 0, 1, 0}, 0, 5)
                Behind.OnUi(Sub() Behind.Pump(1000))
                ' Code 1 is answered with a header-only frame of length 6.
                Assert.Equal(New Byte() {255, 6, 0, 1, 0, 0}, Reply(s))
            End Using
        Finally
            ' In Finally, so the measurement and its server stop even after a failed assertion, on
            ' the UI thread that started them.
            Behind.OnUi(Sub() Main.TvStopTiltMeasurement())
        End Try
    End Sub

    Private Shared Function Reply(ByVal s As NetworkStream) As Byte()
        Dim Head(4) As Byte
        Fill(s, Head, 0, 5)
        ' Bytes 1 and 2 give the whole frame's length, low byte first; for 60 and 0 the array has
        ' 60 bytes, and the 5 bytes already read are copied to its start.
        Dim Frame(Head(1) + 256 * Head(2) - 1) As Byte
        Head.CopyTo(Frame, 0)
        Fill(s, Frame, 5, Frame.Length - 5)
        Return Frame
    End Function

    Private Shared Sub Fill(ByVal s As NetworkStream, ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer)
        Do While Count > 0
            ' Read may return fewer bytes than asked, so this loops until Count is met; 0 means
            ' the server closed the connection, which ends the wait with an exception instead of
            ' looping forever.
            Dim n As Integer = s.Read(Buffer, Offset, Count)
            If n = 0 Then Throw New IOException("closed")
            Offset += n : Count -= n
        Loop
    End Sub
End Class
