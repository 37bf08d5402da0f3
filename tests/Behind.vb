Imports System.Threading

''' <summary>
''' Starts the program behind its licence check, which cannot pass here: the main form that the
''' program's own classes use (My.Forms.fTVmain), with what TV_Load does after the check. All
''' WinForms work runs on one thread, so the forms and the timers of the program share one
''' message queue.
''' </summary>
Public Module Behind
    Private UiThread As Thread
    Private ReadOnly Work As New System.Collections.Concurrent.BlockingCollection(Of Action)

    ''' <summary>Runs Job on the UI thread and waits for it; its exception is thrown here.</summary>
    Public Sub OnUi(ByVal Job As Action)
        Dim Failure As Exception = Nothing
        Dim Done As New ManualResetEventSlim(False)
        SyncLock Work
            If UiThread Is Nothing Then
                UiThread = New Thread(Sub()
                                          For Each a As Action In Work.GetConsumingEnumerable()
                                              a()
                                          Next
                                      End Sub)
                UiThread.IsBackground = True
                UiThread.SetApartmentState(ApartmentState.STA)
                UiThread.Start()
            End If
        End SyncLock
        Work.Add(Sub()
                     Try
                         Job()
                         ' A form still owned by the main form when the run ends is finalized with
                         ' its owner's fonts already gone, which Mono does not survive.
                         For Each Owned As Form In TVconverted.My.MyProject.Forms.fTVmain.OwnedForms
                             Owned.Owner = Nothing
                         Next
                     Catch ex As Exception
                         Failure = ex
                     End Try
                     Done.Set()
                 End Sub)
        Done.Wait()
        If Failure IsNot Nothing Then Throw New Exception(Failure.Message, Failure)
    End Sub

    ''' <summary>
    ''' Writes Bus as the stand-in's bus file and Ini as TiltView.ini, then does what TV_Load does
    ''' after the licence check: settings loaded, bus port opened, scan limit, root folder and TVserver set. Call on the UI thread.
    ''' </summary>
    Public Function StartMainForm(ByVal Bus As String, Optional ByVal Ini As String = "") As fTVmain
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "tv-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        File.WriteAllText(Path.Combine(Dir, "bus.ini"), Bus)
        File.WriteAllText(Path.Combine(Dir, "TiltView.ini"), Ini)
        Environment.SetEnvironmentVariable("TV_SENSORBUS", Path.Combine(Dir, "bus.ini"))
        Dim Main As fTVmain = TVconverted.My.MyProject.Forms.fTVmain
        Main.Bif.Close()
        Main.Settings = New clSettings(clSettings.eStorageMethod.INI, Path.Combine(Dir, "TiltView.ini"))
        Main.Settings.Load()
        Main.Bif.Open(Main.Settings.GetItem("BUSIF", "PORT", "COM1"))
        Main.Core.BusScanUpperLimit = Integer.Parse(Main.Settings.GetItem("BUSIF", "BUSSCANMAX", "9"))
        ' Without ROOTDIR the files go under the temporary folder, not the program folder.
        GetType(fTVmain).GetField("RootDirectory", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Main, Main.Settings.GetItem("TILTVIEW", "ROOTDIR", Dir))
        Main.DuPos.Close()
        Main.DuPos = New clDuPosInterface
        If Main.Settings.GetItem("DUPOS", "SERVER", "OFF") = "ON" Then Main.DuPos.StartServer()
        Return Main
    End Function

    ''' <summary>Pumps the UI thread's messages for Ms milliseconds, so timers tick.</summary>
    Public Sub Pump(ByVal Ms As Integer)
        Dim Until As DateTime = Now.AddMilliseconds(Ms)
        Do While Now < Until
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub
End Module
