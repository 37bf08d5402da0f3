''' <summary>
''' Scanning the bus, battery low and the bus transports through the program's own classes on a bus file the test writes.
''' </summary>
Public Class BusTests
    ' One sensor of each kind at addresses 1 to 5 (taken from stubs/SensorBus.ini), address 6 empty,
    ' and a 1402 again at address 7.
    Private Shared Function BusWith(ByVal Battery As String) As String
        ' Stock reads the stub bus file found by SourceDir, and its numbered sections supply the i
        ' and e answers that each address copies below.
        Dim Stock As New clSettings(clSettings.eStorageMethod.INI, Path.Combine(SourceDir(), "stubs", "SensorBus.ini"))
        Stock.Load()
        ' Battery goes straight into the b item of the interface section; the tests pass "64", and
        ' the low-battery test passes "0A" and expects the accu-low state.
        Dim Text As String = "[A]" & vbLf & "i=IXRARIX-IF 1.2" & vbLf & "b=BATT " & Battery & vbLf & "x=OK" & vbLf
        For Each Adr As String In New String() {"1", "2", "3", "4", "5", "7"}
            ' Address 7 copies section 2, so the scan sees a second sensor of the kind at address
            ' 2. That is why the first test counts two 1402s and a total of 6. IIf returns Object,
            ' which is converted to String here.
            Dim From As String = IIf(Adr = "7", "2", Adr)
            ' Only i and e are copied for each address, and address 6 gets no section at all, so
            ' it never answers and a scan or query there waits for its timeout.
            Text &= "[" & Adr & "]" & vbLf & "i=" & Stock.GetItem(From, "i", "") & vbLf & "e=" & Stock.GetItem(From, "e", "") & vbLf
        Next
        Return Text
    End Function

    ''' <summary>
    ''' SourceDir climbs from the test assembly's folder to the first ancestor that holds
    ''' stubs/SensorBus.ini, so that stub file must exist in that folder or one above it.
    ''' </summary>
    Friend Shared Function SourceDir() As String
        Dim Dir As String = Path.GetDirectoryName(GetType(BusTests).Assembly.Location)
        Do Until File.Exists(Path.Combine(Dir, "stubs", "SensorBus.ini"))
            ' TrimEnd drops a trailing separator first, because GetDirectoryName of "a/b/" returns
            ' "a/b" and the loop would not move up a level.
            Dir = Path.GetDirectoryName(Dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Dir
    End Function

    <Fact>
    Public Sub ScanListsEverySensorAtItsAddress()
        Behind.OnUi(Sub()
                        Dim Main As fTVmain = Behind.StartMainForm(BusWith("64"))
                        Main.TvScanSensors()
                        Dim s = clIXRARIX1400Core.ScannedSensors
                        ' Address 6 is missing from the list because it never answers, and the
                        ' others appear in ascending address order, with 7 last.
                        Assert.Equal("1,2,3,4,5,7", String.Join(",", Array.ConvertAll(s, Function(x) x.Address.ToString)))
                        Assert.Equal(clIXRARIX1400Core.eSensorTypes.IXRARIX1401AT, s(0).Type)
                        Assert.Equal(clIXRARIX1400Core.eSensorTypes.IXRARIX1402, s(1).Type)
                        Assert.Equal(clIXRARIX1400Core.eSensorTypes.IXRARIX1403, s(2).Type)
                        Assert.Equal(clIXRARIX1400Core.eSensorTypes.IXRARIX1404, s(3).Type)
                        Assert.Equal(clIXRARIX1400Core.eSensorTypes.IXRARIX1401H, s(4).Type)
                        Assert.Equal("A101", s(0).Serial)
                        Assert.Equal(6, clIXRARIX1400Core.NumSensors.Total)
                        Assert.Equal(2, clIXRARIX1400Core.NumSensors.IXRARIX1402)
                        Assert.Equal(1, clIXRARIX1400Core.NumSensors.IXRARIX1401AT)
                        ' The status text and the six list rows count address 7 too.
                        Assert.Equal("6 Sensors total.", Main.StatusBar1.Panels(0).Text)
                        Assert.Equal(6, Main.ListView1.Items.Count)
                        ' Rows follow scan order, so row 2 is address 3 (the 1403) shown as Belt,
                        ' and rows 3 and 4 (the 1404 and 1401H) both show Temp/Humi.
                        Assert.Equal("Belt", Main.ListView1.Items(2).SubItems(1).Text)
                        Assert.Equal("Temp/Humi", Main.ListView1.Items(3).SubItems(1).Text)
                        Assert.Equal("Temp/Humi", Main.ListView1.Items(4).SubItems(1).Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub ScanThroughUsbHidRadioAndEmptyBus()
        Behind.OnUi(Sub()
                        ' A USB interface that does not answer fails to open, and opens once it answers.
                        Assert.StartsWith("[TMO01]", Record.Exception(Sub() Behind.StartMainForm("", "[BUSIF]" & vbLf & "PORT=USB" & vbLf)).Message)
                        ' BUSSCANMAX=4 ends the scan after address 4, so only four sensors are
                        ' found and the last one is the 1404.
                        Dim Main As fTVmain = Behind.StartMainForm(BusWith("64"), "[BUSIF]" & vbLf & "PORT=USB" & vbLf & "BUSSCANMAX=4" & vbLf)
                        Main.TvScanSensors()
                        Assert.Equal(4, clIXRARIX1400Core.NumSensors.Total)
                        Assert.Equal(clIXRARIX1400Core.eSensorTypes.IXRARIX1404, clIXRARIX1400Core.ScannedSensors(3).Type)
                        ' While the write pipe is gone, sends and a polled query's resend fail; later queries work.
                        Dim Pipe = Win32.HandleTable.First(Function(h) h.Value.Name.EndsWith("\PIPE01"))
                        ' Last receives whatever status the polled query's callback reports.
                        Dim Answer As String = "", Last As clIXRARIX1400Bif.eBifStatus
                        ' With the write pipe's entry removed from the handle table, writes fail,
                        ' so both Query and BeginQuery throw SND01 before any answer is awaited.
                        Win32.HandleTable.Remove(Pipe.Key)
                        Assert.StartsWith("[SND01]", Record.Exception(Sub() Main.Bif.Query("#1i", Answer, 500)).Message)
                        Assert.StartsWith("[SND01]", Record.Exception(Sub() Main.Bif.BeginQuery("#1i", Nothing)).Message)
                        Win32.HandleTable.Add(Pipe.Key, Pipe.Value)
                        ' Address 6 never answers, so this query polls and resends. The pipe is
                        ' removed right after it starts, so a resend during Pump fails and the
                        ' callback reports failed.
                        Main.Bif.BeginQuery("#6i", 50, 100, 1, Sub(s As clIXRARIX1400Bif.eBifStatus, Received As String, t As Integer, ByRef a As Boolean) Last = s)
                        Win32.HandleTable.Remove(Pipe.Key)
                        Behind.Pump(300)
                        Win32.HandleTable.Add(Pipe.Key, Pipe.Value)
                        Assert.Equal(clIXRARIX1400Bif.eBifStatus.failed, Last)
                        ' Once the pipe entry is back, a plain query to address 1 works again.
                        Main.Bif.Query("#1i", Answer, 500)
                        Assert.StartsWith("1401AT", Answer)
                        Main = Behind.StartMainForm(BusWith("64"), "[BUSIF]" & vbLf & "PORT=HID" & vbLf)
                        Dim Taken As Integer = Win32.HandleTable.Count
                        Main.TvScanSensors()
                        ' An equal handle count shows that a scan over HID leaves no extra handle
                        ' open.
                        Assert.Equal(Taken, Win32.HandleTable.Count)
                        Assert.Equal("1,2,3,4,5,7", String.Join(",", Array.ConvertAll(clIXRARIX1400Core.ScannedSensors, Function(x) x.Address.ToString)))
                        Assert.Equal("A101", clIXRARIX1400Core.ScannedSensors(0).Serial)
                        ' The WLU4 port honours BUSSCANMAX too: 2 limits the total to 2.
                        Main = Behind.StartMainForm(BusWith("64"), "[BUSIF]" & vbLf & "PORT=WLU4" & vbLf & "BUSSCANMAX=2" & vbLf)
                        Main.TvScanSensors()
                        Assert.Equal(2, clIXRARIX1400Core.NumSensors.Total)
                        Main = Behind.StartMainForm("[A]" & vbLf & "i=IXRARIX-IF 1.2" & vbLf)
                        Main.TvScanSensors()
                        Assert.Equal(0, clIXRARIX1400Core.NumSensors.Total)
                        ' A bus with no sensors leaves ScannedSensors as Nothing, not an empty
                        ' array, and the status bar gives the none-found text.
                        Assert.Null(clIXRARIX1400Core.ScannedSensors)
                        Assert.Equal("No 1401/2/3/4/5-sensors found.", Main.StatusBar1.Panels(0).Text)
                        ' The status bar's debug click finds no sensor to read.
                        GetType(fTVmain).GetMethod("StatusBar1_Click", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).Invoke(Main, {Main.StatusBar1, EventArgs.Empty})
                        ' An error left in errs by an earlier call, and one failed USB read, fail no later call.
                        Dim errs As String = "[OPN01] earlier", r As String = ""
                        Dim Hid As New clHidUsb
                        ' errs already holds an error text, yet Open still returns True.
                        Assert.True(Hid.Open("1538", "0016", errs))
                        Hid.Close(errs)
                        Dim Usb As New clSiBulkUsb
                        Assert.True(Usb.Open("1538", "0001", errs))
                        ' Receive returns 0 on success. After CancelIo on the private read handle,
                        ' the next Receive returns nonzero, and the following send and receive
                        ' work again.
                        Assert.Equal(0, Usb.Receive(r))
                        Win32.CancelIo(GetType(clSiBulkUsb).GetField("hUSBRead", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Usb))
                        Assert.NotEqual(0, Usb.Receive(r))
                        Usb.Send("#Ai", errs)
                        Assert.Equal(0, Usb.Receive(r))
                        Assert.StartsWith("#Ai", r)
                        Usb.Close(errs)
                    End Sub)
    End Sub

    <Fact>
    Public Sub LowBatteryShowsInStatusBarAndSilentAddressTimesOut()
        Behind.OnUi(Sub()
                        Dim Main As fTVmain = Behind.StartMainForm(BusWith("0A"))
                        ' The status text is cleared so that the accu warning checked below can
                        ' only come from this query.
                        Main.StatusBar1.Panels(0).Text = ""
                        Dim Answer As String = ""
                        Main.Bif.Query("#1i", Answer, 500)
                        Assert.StartsWith("1401AT", Answer)
                        Assert.True(Main.Bif.IsAkkuLow)
                        Assert.Equal("Accu is almost empty!", Main.StatusBar1.Panels(0).Text)
                        ' The silent address 6 throws TMO01 once the 300 timeout runs out.
                        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Main.Bif.Query("#6i", Answer, 300))
                        Assert.StartsWith("[TMO01]", ex.Message)
                    End Sub)
    End Sub
End Class
