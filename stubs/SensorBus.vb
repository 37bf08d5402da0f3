' Stand-in for the IXRARIX sensors and the bus interface on Linux: answers the bus queries from the bus file named by TV_SENSORBUS (see SensorBus.ini).

''' <summary>
''' The simulated bus behind stubs/Win32.vb. Every byte written is echoed. The text written
''' since the last read is one query; the first read after it answers it, after the echo, with a
''' line ending in LF. What an address answers comes from its section of the bus file, one key per
''' query as the program sends it (i, e, m, e07, s05, M03, ...); an address without an "i" key,
''' or a query without a key, stays silent. Writes change what later reads answer, in memory only.
''' </summary>
Friend Class SensorBus

    ''' <summary>
    ''' Records a 1404 answers to one "l" query.
    ''' </summary>
    Private Const RecordsPerBlock As Integer = 32

    Private Settings As clSettings
    Private IsRadio As Boolean
    Private ReadyBytes As New List(Of Byte)
    Private Written As New System.Text.StringBuilder
    ' 1404: the channel mask of the record format set by "L", by address; none set means the
    ' channels the logger logs.
    Private RecordFormat As New Dictionary(Of Char, Integer)

    ''' <summary>
    ''' The bus of the file named by TV_SENSORBUS, or Nothing when there is no such file.
    ''' PortName "COM4" is the radio (WLU4) port, which also answers AT+OPCHAN.
    ''' </summary>
    Friend Shared Function Load(ByVal PortName As String) As SensorBus
        Dim FileName As String = Environment.GetEnvironmentVariable("TV_SENSORBUS")
        If FileName = "" OrElse Not System.IO.File.Exists(FileName) Then Return Nothing
        Dim b As New SensorBus
        b.Settings = New clSettings(clSettings.eStorageMethod.INI, FileName)
        b.Settings.Load()
        b.IsRadio = (PortName = "COM4")
        Return b
    End Function

    Friend Sub Write(ByVal Buffer() As Byte, ByVal Count As Integer)
        For i As Integer = 0 To Count - 1
            ReadyBytes.Add(Buffer(i))
            Written.Append(Chr(Buffer(i)))
        Next
    End Sub

    Friend Function BytesReady() As Integer
        AnswerWritten()
        Return ReadyBytes.Count
    End Function

    ''' <summary>
    ''' Moves up to Count ready bytes into Buffer and returns how many.
    ''' </summary>
    Friend Function Read(ByVal Buffer() As Byte, ByVal Count As Integer) As Integer
        AnswerWritten()
        If Count > ReadyBytes.Count Then Count = ReadyBytes.Count
        ReadyBytes.CopyTo(0, Buffer, 0, Count)
        ReadyBytes.RemoveRange(0, Count)
        Return Count
    End Function

    Private Sub AnswerWritten()
        If Written.Length = 0 Then Exit Sub
        Dim q As String = Written.ToString
        Written.Length = 0
        Dim Answer As String = Nothing

        If IsRadio And q.Contains("AT+OPCHAN:") Then
            Answer = "OPEN" & vbCr
        Else
            ' Spaces before "#" are dropped, and the LF or CR at the end.
            q = q.TrimStart(" "c).TrimEnd(vbLf(0), vbCr(0))
            If q.Length >= 3 AndAlso q(0) = "#"c Then Answer = Ask(q(1), q.Substring(2))
        End If
        If Answer IsNot Nothing Then
            For Each c As Char In Answer & vbLf
                ReadyBytes.Add(CByte(AscW(c) And &HFF))
            Next
        End If
    End Sub

    ''' <summary>
    ''' The answer of address Adr to Cmd (command letter and arguments), Nothing for silence.
    ''' </summary>
    Private Function Ask(ByVal Adr As Char, ByVal Cmd As String) As String
        Dim Section As String = Adr.ToString
        Dim Ident As String = Settings.GetItem(Section, "i", "")
        If Ident = "" Then Return Nothing
        Dim Arg As String = Cmd.Substring(1)

        Select Case Cmd(0)
            Case "$"c
                ' TEDS record. 1401H: characters 10 to 35 of "e"; 1404: everything after the 14
                ' characters the logger keeps itself (events, uptime, consumption, battery), an
                ' interval unit "00" keeping the stored one; 1402 and 1403: the whole record.
                Dim Teds As String = Settings.GetItem(Section, "e", "")
                If Arg.StartsWith("!") Then Arg = Arg.Substring(1)
                If Ident.StartsWith("1401H") Then
                    If Teds.Length < 10 Then Return Nothing
                    Teds = Teds.Substring(0, 10) & Arg
                ElseIf Ident.StartsWith("1404") Then
                    If Teds.Length < 16 Or Arg.Length < 2 Then Return Nothing
                    If Arg.StartsWith("00") Then Arg = Teds.Substring(14, 2) & Arg.Substring(2)
                    Teds = Teds.Substring(0, 14) & Arg
                Else
                    Teds = Arg
                End If
                Settings.PutItem(Section, "e", Teds)
                Return "OK"
            Case "S"c
                ' 1401AT: "SXXtext" sets string XX; otherwise the text part of the TEDS.
                If Ident.StartsWith("1401AT") Then
                    If Arg.Length < 2 Then Return Nothing
                    Settings.PutItem(Section, "s" & Arg.Substring(0, 2), Arg.Substring(2))
                Else
                    Settings.PutItem(Section, "s", Arg)
                End If
                Return "OK"
            Case "E"c
                ' 1401AT: "EXXvvvv" sets word XX.
                If Arg.Length <> 6 Then Return Nothing
                Settings.PutItem(Section, "e" & Arg.Substring(0, 2), Arg.Substring(2))
                Return "OK"
            Case "L"c
                ' 1404: record format; its first two hex digits are the channel mask.
                Dim Mask As Integer
                If Arg.Length < 2 OrElse Not Integer.TryParse(Arg.Substring(0, 2), _
                        Globalization.NumberStyles.AllowHexSpecifier, Nothing, Mask) Then Return Nothing
                RecordFormat(Adr) = Mask
                Return Arg & "OK"
            Case "l"c
                Dim Index As Integer
                If Not Integer.TryParse(Arg, Globalization.NumberStyles.AllowHexSpecifier, Nothing, Index) Then Return Nothing
                If Ident.StartsWith("1401H") Then Return Records1401H(Section, Index)
                If Ident.StartsWith("1404") Then Return Records1404(Adr, Index)
        End Select

        If Cmd = "><" Or Cmd = "<<>>" Then Return "OK"
        Return Settings.GetItem(Section, Cmd, Nothing)
    End Function

    ''' <summary>
    ''' The samples key: raw samples, newest first, separated by commas.
    ''' </summary>
    Private Function Samples(ByVal Section As String) As String()
        Dim s As String = Settings.GetItem(Section, "samples", "")
        If s.Trim = "" Then Return New String() {}
        Return s.Split(","c)
    End Function

    ''' <summary>
    ''' 1401H page Page: samples 32 * Page to 32 * Page + 31, each ":" and the sample
    ''' ("TTTT HH" or, with aux, "TTTT HH AAAA"). Past the end of the samples the page is short
    ''' or empty.
    ''' </summary>
    Private Function Records1401H(ByVal Section As String, ByVal Page As Integer) As String
        Dim all() As String = Samples(Section)
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 32 * Page To Math.Min(32 * Page + 31, all.Length - 1)
            sb.Append(":").Append(all(i).Trim)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' 1404 records from sample Index on, at most RecordsPerBlock. A sample lists, in hex and
    ''' separated by spaces, one value for each channel the logger logs (mask at characters
    ''' 18-19 of "e"), in the order temperature, humidity, Aux1 to Aux4. A record holds the
    ''' channels of the record format, temperature and Aux as 4 hex digits, humidity as 2, then a
    ''' checksum byte bringing the record's byte sum to 0 mod 256.
    ''' </summary>
    Private Function Records1404(ByVal Adr As Char, ByVal Index As Integer) As String
        Dim Section As String = Adr.ToString
        Dim all() As String = Samples(Section)
        Dim Logged As Integer = &H3F
        Dim Teds As String = Settings.GetItem(Section, "e", "")
        If Teds.Length >= 20 Then Integer.TryParse(Teds.Substring(18, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, Logged)
        Dim Requested As Integer = Logged
        If RecordFormat.ContainsKey(Adr) Then Requested = RecordFormat(Adr)

        Dim sb As New System.Text.StringBuilder
        For i As Integer = Index To Math.Min(Index + RecordsPerBlock - 1, all.Length - 1)
            Dim Fields() As String = all(i).Trim.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Record As New System.Text.StringBuilder
            Dim Sum As Integer = 0
            Dim f As Integer = 0
            For Bit As Integer = 0 To 5
                If (Logged And (1 << Bit)) = 0 Then Continue For
                Dim Value As Integer = 0
                If f >= Fields.Length OrElse Not Integer.TryParse(Fields(f), _
                        Globalization.NumberStyles.AllowHexSpecifier, Nothing, Value) Then Return sb.ToString
                f += 1
                If (Requested And (1 << Bit)) = 0 Then Continue For
                If Bit = 1 Then
                    Value = Value And &HFF
                    Record.Append(Value.ToString("X2"))
                Else
                    Value = Value And &HFFFF
                    Record.Append(Value.ToString("X4"))
                End If
                Sum += Value \ 256 + Value Mod 256
            Next
            ' A channel asked for that the logger does not log ends the answer.
            If (Requested And Not Logged And &H3F) <> 0 Then Return sb.ToString
            Record.Append(((256 - Sum Mod 256) Mod 256).ToString("X2"))
            sb.Append(Record.ToString)
        Next
        Return sb.ToString
    End Function

End Class
