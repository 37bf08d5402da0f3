Imports System.Net
Imports System.Net.Sockets
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text


''' <summary>
''' Serves one tiltview client at a time without blocking. Nothing runs in the background: the
''' socket is only polled when Update or ServiceDuPos is called, so a request waits until the next
''' such call.
''' </summary>
Public Class clDuPosInterface

    ''' <summary>
    ''' The listener binds to the first address that "localhost" resolves to, so only clients on
    ''' this machine can connect.
    ''' </summary>
    Private ListenAddress As IPAddress = System.Net.Dns.Resolve("localhost").AddressList(0)
    Private DuPosListener As TcpListener
    Private DuPosClient As TcpClient
    Private DuPosStream As NetworkStream
    Private IsClientConnected As Boolean
    ''' <summary>
    ''' Frame layout, both ways: byte 0 marker (255 in replies), bytes 1-2 total frame length low
    ''' byte first including this 5-byte header, bytes 3-4 command code low byte first, then the
    ''' payload. Every frame must fit in these 1024 bytes.
    ''' </summary>
    Private RecFrame(1023) As Byte
    Private Response(1023) As Byte
    Private ResponseLen As Integer
    Private RecIdx As Integer
    Private CurrentCmdCode As Integer
    Public IsTVserverRunning As Boolean
    Public TvserverPort As Integer

    Private params(1023) As Byte
    Private leng As Integer
    Private Enum eCmdCode
        NoClient = -1
        NoCmd = 0
        OpenSource = 1
        GetPowerInformation = 2
        GetSensors = 3
        GetValues = 4
    End Enum
    Public Structure tLastTiltMeasures
        Dim TiltAroundX As Single
        Dim TiltAroundY As Single
    End Structure

    ''' <summary>
    ''' Indices 0 to 10 are valid (11 entries); a SensorIndex outside that range throws in Update
    ''' and in the GetValues reply.
    ''' </summary>
    Private LastTiltMeasures(10) As tLastTiltMeasures
    Private SensorIndex As Integer

    '======================================================================================
    ' Funktion: Datenvorschub (Fie) vorbereiten, um Datenbytes durch floats zu schieben    '
    '======================================================================================
    <StructLayout(LayoutKind.Explicit)> Structure tCnvSingleToByteField
        ''' <summary>
        ''' All four bytes overlay the Single, so b0..b3 hold its bytes in host memory order, least
        ''' significant first on x86 and x64.
        ''' </summary>
        <FieldOffset(0)> Dim s As Single
        <FieldOffset(0)> Dim b0 As Byte
        <FieldOffset(1)> Dim b1 As Byte
        <FieldOffset(2)> Dim b2 As Byte
        <FieldOffset(3)> Dim b3 As Byte
    End Structure
    Private CnvSingleToBytes As tCnvSingleToByteField
    ' ======================================================================================
    ' Memberfunktion: Ermittele den Port, auf dem wir den TCP socket für tiltview öffnen sollen
    ' ======================================================================================
    Public Function ReadPortSetting() As Integer
        Dim p As Integer
        ' Default port &H5DB (1499). It is only replaced after Integer.Parse succeeds.
        Dim Port As Integer = &H5DB
        Dim servstr As String

        Try
            ' A missing file, no matching line, a line without "/" or a non-numeric port all end
            ' in the Catch, so the default port is returned.
            Using fichier As New StreamReader("c:\Windows\system32\drivers\etc\services.")
                Do
                    servstr = fichier.ReadLine()
                    ' A matching line looks like "tiltview   1499/tcp": the spaces after the name are
                    ' trimmed and the text up to "/" is the port.
                    If servstr.Length > 13 Then
                        If servstr.Substring(0, 8) = "tiltview" Then
                            servstr = servstr.Substring(8)
                            servstr = servstr.TrimStart(" "c)
                            p = servstr.IndexOf("/")
                            servstr = servstr.Substring(0, p)
                            Port = Integer.Parse(servstr)
                            Exit Try
                        End If
                    End If
                Loop While servstr IsNot Nothing
            End Using
        Catch ie As Exception
            Debug.WriteLine("Fehler: " + ie.Message)
        End Try

        Return Port
    End Function
    ' ======================================================================================
    ' Memberfunktion: Socket zu tiltview öffnen
    ' ======================================================================================
    Public Function Open(ByVal portnum As Integer) As Boolean
        Dim result As Boolean = False

        ' A new Open forgets any earlier client and any partly received frame.
        IsClientConnected = False
        RecIdx = 0

        ' Any exception from creating or starting the listener, such as the port already being
        ' bound, gives False.
        Try
            DuPosListener = New TcpListener(ListenAddress, portnum)
            DuPosListener.Start()
            result = True
        Catch
            result = False
        End Try

        Return result
    End Function

    ' ======================================================================================
    ' Memberfunktion: Verbindung zu tiltview schliessen
    ' ======================================================================================
    Public Sub Close()
        ' Safe to call before Open: the client is closed only when connected, and the listener
        ' only when it exists.
        If IsClientConnected Then
            DuPosClient.Close()
        End If
        IsClientConnected = False

        If Not DuPosListener Is Nothing Then
            DuPosListener.Stop()
        End If
    End Sub

    ' ======================================================================================
    ' Memberfunktion: Datenpaket von tiltview abholen
    ' ======================================================================================
    Public Function AcceptCmd(ByRef params() As Byte, ByRef len As Integer) As Integer
        ' Returns -1 while no client is connected (including the call that accepts one), 0 when no
        ' complete frame is buffered yet, otherwise the command code. At most one frame is taken
        ' per call.
        Dim cmdcode As Integer                           ' Erkannter tiltview Befehlscode
        Dim i As Integer
        Dim idxEndOfPacket As Integer

        ' Readable with nothing to read means the client has closed its end: it is dropped with
        ' any partly received frame, so the Else below can accept the next client.
        If IsClientConnected AndAlso DuPosClient.Client.Poll(0, SelectMode.SelectRead) AndAlso DuPosClient.Available = 0 Then
            DuPosClient.Close()
            IsClientConnected = False
            RecIdx = 0
        End If
        ' Reads only bytes that have already arrived and stops when the buffer is full, so this
        ' never waits on the network.
        If IsClientConnected Then
            ' Wenn wir verbunden sind, dann alle anstehenden Bytes im Lesepuffer sammeln
            While DuPosStream.DataAvailable AndAlso RecIdx < RecFrame.Length ' Ziehe alle bisher angekommen Byte
                DuPosStream.Read(RecFrame, RecIdx, 1)           ' aus dem Netzwerkstream ab,
                RecIdx += 1                                     ' und stapel sie in den Lesepuffer
            End While   ' Is data available

            ' Wir haben jedenfalls soviel im Lesebuffer, dass wir nach einem vollständigem Paket Ausschauhalten können...
            If RecIdx > 4 Then
                ' Bytes 1-2 give the total frame length; for example 09 00 means 9 bytes, so the
                ' payload is 4 bytes at RecFrame(5) to RecFrame(8).
                idxEndOfPacket = RecFrame(1) + 256 * RecFrame(2)
                ' With a length that can never fit, all buffered bytes are dropped rather than
                ' waiting forever for a frame that can't complete.
                If idxEndOfPacket < 5 OrElse idxEndOfPacket > RecFrame.Length OrElse idxEndOfPacket - 5 > params.Length Then
                    ' Ungültige Paketlänge: Empfangspuffer verwerfen
                    RecIdx = 0
                ElseIf RecIdx >= idxEndOfPacket Then
                    ' Wir sind über einen VOLLSTÄNDIGEN Befehl gestolpert...
                    ' Dann diesen zunächst heraus kopieren
                    cmdcode = RecFrame(3) + 256 * RecFrame(4)
                    len = idxEndOfPacket - 5
                    For i = 5 To idxEndOfPacket - 1
                        params(i - 5) = RecFrame(i)
                    Next
                    ' Dann kann das Packet aus dem Empfangspuffer entfernt werden,
                    ' und wir das Ergebnispaket verarbeiten
                    If RecIdx > idxEndOfPacket Then
                        ' Bytes of the next frame are moved to the front so the next call starts
                        ' at a frame boundary.
                        For i = idxEndOfPacket To RecIdx - 1
                            RecFrame(i - idxEndOfPacket) = RecFrame(i)
                        Next
                        RecIdx -= idxEndOfPacket
                    Else
                        RecIdx = 0
                    End If
                End If  ' Packet complete
            End If  ' RecIdx > 4
        Else
            ' Wenn keine Verbindung aufgebaut ist, dann schauen wir, ob wir jetzt eine vorliegen haben...
            ' So any connection at the moment ?
            cmdcode = -1
            ' Pending is checked first so that AcceptTcpClient doesn't block when no client is
            ' waiting.
            If DuPosListener.Pending() Then
                DuPosClient = DuPosListener.AcceptTcpClient()
                DuPosStream = DuPosClient.GetStream
                IsClientConnected = True
            End If
        End If

        AcceptCmd = cmdcode
    End Function

    ' ======================================================================================
    ' Memberfunktion: Das TVserver objekt starten
    ' ======================================================================================
    Public Sub StartServer()
        TvserverPort = ReadPortSetting()
        If Open(TvserverPort) Then
            IsTVserverRunning = True
        Else
            IsTVserverRunning = False
        End If
    End Sub

    ' ======================================================================================
    '                                             DuPos Service Behaviour
    ' ======================================================================================

    ' ======================================================================================
    ' Memberfunktion: Statuswerte aktualisieren
    ' ======================================================================================
    Public Sub Update(ByVal SensorIndex As Integer, ByVal TiltByX As Single, ByVal TiltByY As Single, ByVal Temperature As Single)
        ' SensorIndex must be 0 to 10. GetValues replies with whatever was stored here last.
        LastTiltMeasures(SensorIndex).TiltAroundX = TiltByX
        LastTiltMeasures(SensorIndex).TiltAroundY = TiltByY

        ServiceDuPos()
    End Sub

    ' ======================================================================================
    ' Memberfunktion: DuPos Service bedienen
    ' ======================================================================================
    Public Sub ServiceDuPos()
        ' Kommandopuffer auffüllen und sehen, ob wir einen Befehl empfangen haben.
        ' Wenn ja, diese Befehl näher auswerten.
        CurrentCmdCode = AcceptCmd(params, leng)
        ' Unknown codes, and calls without a complete frame, send no reply.
        Select Case CurrentCmdCode
            Case eCmdCode.NoClient
            Case eCmdCode.NoCmd
            Case eCmdCode.OpenSource
                Debug.WriteLine("CMD=OpenSource" + vbCrLf)
                BeginResponse(CurrentCmdCode)
                AddResponseByte(0)
                EndResponse()
            Case eCmdCode.GetPowerInformation
                Debug.WriteLine("CMD=GetPowerInformation" + vbCrLf)
                ' DuPos bedeutet, nach dem Auslesen der Maßwerte einen Ergebnisstrom aufzuziehen.
                BeginResponse(CurrentCmdCode)
                AddResponseByte(0)
                AddResponseByte(1)
                AddResponseByte(100)
                EndResponse()
            Case eCmdCode.GetSensors
                Debug.WriteLine("CMD=GetSensors" + vbCrLf)
                ' DuPos bedeutet, nach dem Auslesen der Maßwerte einen Ergebnisstrom aufzuziehen.
                BeginResponse(CurrentCmdCode)
                ' Status byte: 0 when at least one IXRARIX1401AT or IXRARIX1402 sensor is present, 4
                ' otherwise.
                If (clIXRARIX1400Core.NumSensors.IXRARIX1401AT + clIXRARIX1400Core.NumSensors.IXRARIX1402) > 0 Then
                    AddResponseByte(0)
                Else : AddResponseByte(4)
                End If
                For i As Int16 = 0 To clIXRARIX1400Core.NumSensors.Total - 1
                    If clIXRARIX1400Core.ScannedSensors(i).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1401AT Or clIXRARIX1400Core.ScannedSensors(i).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1402 Then
                        ' The count of tilt sensors is written again in front of each sensor
                        ' entry, followed by its serial and its X and Y channel names.
                        AddResponseByte(CByte(clIXRARIX1400Core.NumSensors.IXRARIX1401AT + clIXRARIX1400Core.NumSensors.IXRARIX1402))
                        AddResponseString(clIXRARIX1400Core.ScannedSensors(i).Sensor.BaseTeds.Serial)
                        AddResponseString(clIXRARIX1400Core.ScannedSensors(i).Sensor.BaseTeds.Location + "X")
                        AddResponseString(clIXRARIX1400Core.ScannedSensors(i).Sensor.BaseTeds.Location + "Y")
                    End If
                Next
                EndResponse()
            Case eCmdCode.GetValues
                Debug.WriteLine("CMD=GetValues")
                ' DuPos bedeutet, nach dem Auslesen der Maßwerte einen Ergebnisstrom aufzuziehen.
                BeginResponse(CurrentCmdCode)
                If (clIXRARIX1400Core.NumSensors.IXRARIX1401AT + clIXRARIX1400Core.NumSensors.IXRARIX1402) > 0 Then
                    AddResponseByte(0)
                Else : AddResponseByte(4)
                End If
                ' Same loop and filter as GetSensors, so the values come in the same order as the
                ' sensors listed there, X then Y, 4 bytes each.
                For i As Int16 = 0 To clIXRARIX1400Core.NumSensors.Total - 1
                    If clIXRARIX1400Core.ScannedSensors(i).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1401AT Or clIXRARIX1400Core.ScannedSensors(i).Type = clIXRARIX1400Core.eSensorTypes.IXRARIX1402 Then
                        SensorIndex = clIXRARIX1400Core.ScannedSensors(i).Sensor.SensorIndex
                        AddResponseSingle(LastTiltMeasures(SensorIndex).TiltAroundX)
                        AddResponseSingle(LastTiltMeasures(SensorIndex).TiltAroundY)
                    End If
                Next
                EndResponse()
            Case 5
                Debug.WriteLine("CMD=GetDistance" + vbCrLf)
                ' DuPos bedeutet, nach dem Auslesen der Maßwerte einen Ergebnisstrom aufzuziehen.
                BeginResponse(CurrentCmdCode)
                AddResponseByte(0)
                AddResponseString("Pelvis-Door")
                ' Rnd returns a value in [0, 1), so the reply is in [0, 300).
                AddResponseSingle(300 * Rnd())
                EndResponse()
        End Select
    End Sub

    ' ======================================================================================
    '                                     Kommunikationsaktivität als Services bereitstellen
    ' ======================================================================================
    Public Function BeginResponse(ByVal cmdcode As Integer)
        ' Bytes 1-2 stay open until EndResponse, because the total length is only known once the
        ' payload is complete.
        ResponseLen = 0
        Response(0) = 255
        Response(3) = cmdcode Mod 256
        Response(4) = cmdcode \ 256
        ResponseLen += 5
    End Function
    Public Function AddResponseByte(ByVal b As Byte)
        Response(ResponseLen) = b
        ResponseLen += 1
    End Function
    Public Function AddResponseInteger(ByVal i As Integer)
        ' i must be 0 to 65535; outside that range the assignment to a Byte throws
        ' OverflowException.
        Response(ResponseLen) = i Mod 256
        Response(ResponseLen + 1) = i \ 256
        ResponseLen += 2
    End Function
    Public Function AddResponseSingle(ByVal x As Single)
        ' The bytes go out in host memory order (see tCnvSingleToByteField).
        CnvSingleToBytes.s = x
        Response(ResponseLen + 0) = CnvSingleToBytes.b0
        Response(ResponseLen + 1) = CnvSingleToBytes.b1
        Response(ResponseLen + 2) = CnvSingleToBytes.b2
        Response(ResponseLen + 3) = CnvSingleToBytes.b3
        ResponseLen += 4
    End Function
    Public Function AddResponseString(ByVal s As String)
        Dim transc As Encoding = Encoding.ASCII
        ' Length prefix of 2 bytes, low first, then one ASCII byte per character; "AB" becomes 02
        ' 00 41 42. Non-ASCII characters are sent as "?".
        Dim l As Integer = s.Length
        Response(ResponseLen) = l Mod 256
        Response(ResponseLen + 1) = l \ 256
        transc.GetBytes(s, 0, l, Response, ResponseLen + 2)
        ResponseLen += l + 2
    End Function
    Public Function EndResponse()
        ' The length includes the header; the OpenSource reply is 6 bytes: FF 06 00 01 00 00.
        Response(1) = ResponseLen Mod 256
        Response(2) = ResponseLen \ 256
        ' A client that has dropped the connection gets no reply; the next AcceptCmd drops it.
        Try
            DuPosStream.Write(Response, 0, ResponseLen)
        Catch ex As IOException
        End Try
    End Function
    '======================================================================================
End Class
