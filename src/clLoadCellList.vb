''' <summary>
''' Holds a list of named load cells with their sensitivities, plus a set of center/tolerance
''' setpoints, and saves both to a line-based text file of name = value pairs. ReadFromIni fills the
''' list and the setpoints from such a file and falls back to two default setpoints. WriteToIni
''' writes them back in the format ReadFromIni accepts. Add, Delete and ChangeSens edit the array in
''' place and find names through IndexOf. The nested clMovingAverage keeps a fixed window of integer
''' readings for smoothing and spread figures and shares no state with the list.
''' </summary>
Public Class clLoadCellList
    ''' <summary>
    ''' Stays Nothing until an Add or a parsed file line creates it. Deleting the last item leaves a
    ''' zero-length array instead of Nothing, and Count and IndexOf handle both cases.
    ''' </summary>
    Private mItems() As tLoadCell
    ''' <summary>
    ''' Public and set directly by ReadFromIni. WriteToIni reads Setpoints(0) unconditionally, so it
    ''' must hold at least one entry before a write.
    ''' </summary>
    Public Setpoints() As tSetpoints

    ''' <summary>
    ''' Returns a copy of the structure, so changing the returned item's fields does not alter the
    ''' list; ChangeSens does that. An index outside 0 to Count-1 throws.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As tLoadCell
        Get
            Return mItems(Index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            If mItems Is Nothing Then
                Return 0
            Else
                Return mItems.Length
            End If
        End Get
    End Property


    Public Sub ReadFromIni(ByVal PathFileName As String)
        Dim tmp() As String
        Dim Sensitivity As Double
        Dim sl As System.IO.StreamReader
        Dim str As String
        Dim nfi As New System.Globalization.NumberFormatInfo
        Dim cnt As Integer

        'If No ',' number format is used
        nfi.NumberDecimalSeparator = "."

        Try
            sl = New System.IO.StreamReader(PathFileName)
        Catch e As Exception
            ' Nothing to read: the defaults below still apply.
            sl = System.IO.StreamReader.Null
        End Try

        cnt = 0
        Try
            Do
                ' ReadLine returns Nothing at the end of the file, which ends the loop;
                ' StreamReader.Null returns Nothing at once.
                str = sl.ReadLine
                If Not str Is Nothing Then
                    ' Text after the first ';' is dropped, then the rest is split at '='. A line
                    ' without '=' makes tmp(1) throw, and the inner Try turns that into a skipped
                    ' line.
                    tmp = str.Split(CChar(";"))
                    tmp = tmp(0).Split(CChar("="))
                    If tmp(0).Length > 0 Then
                        ' Only the prefix is tested, so the name part "Center/Tol " that
                        ' WriteToIni produces still matches.
                        If tmp(0).StartsWith("Center/Tol") Then
                            ' A malformed line is skipped like a bad load cell line; the defaults
                            ' below apply unless a later Center/Tol line parses.
                            Try
                                ParseCenterTolStr(tmp(1))
                            Catch e As Exception
                                Setpoints = Nothing
                            End Try
                        Else

                            Try
                                ' Accepting ',' as well as '.' makes "1,250" and "1.250" both read
                                ' as 1.25 whatever the current culture is. The spaces WriteToIni
                                ' puts around '=' are dropped from the name.
                                tmp(1) = tmp(1).Replace(",", ".")
                                Sensitivity = Double.Parse(tmp(1), nfi)

                                ' The count grows only after the value has parsed, so a bad line
                                ' leaves no gap. Parsed entries are stored from index 0 upward,
                                ' over any items the list already held.
                                cnt = cnt + 1
                                ReDim Preserve mItems(cnt - 1)
                                mItems(cnt - 1).Name = tmp(0).Trim
                                mItems(cnt - 1).Sensitivity = Sensitivity
                            Catch e As Exception
                            End Try
                        End If
                    End If
                End If
            Loop Until str Is Nothing
        Catch ex As Exception
        Finally
            ' Runs whether the loop ended normally or on an unexpected error, and closes either
            ' the file reader or the Null stream.
            sl.Close()
        End Try

        ' Defaults apply only when no Center/Tol line was ever read, also when the file cannot be
        ' opened.
        If Setpoints Is Nothing Then
            ReDim Setpoints(1)
            Setpoints(0).Center = 50
            Setpoints(0).Tolerance = 5
            Setpoints(1).Center = 75
            Setpoints(1).Tolerance = 5
        Else
            If Setpoints.Length = 0 Then
                ReDim Setpoints(1)
                Setpoints(0).Center = 50
                Setpoints(0).Tolerance = 5
                Setpoints(1).Center = 75
                Setpoints(1).Tolerance = 5
            End If
        End If
    End Sub

    Public Sub WriteToIni(ByVal PathFileName As String)
        Dim cnt As Integer, CenterTolStr As String
        Dim nfi As New System.Globalization.NumberFormatInfo
        'If No ',' number format is used
        nfi.NumberDecimalSeparator = "."

        ' With no load cells nothing is written, not even the setpoints, and an existing file
        ' keeps its content.
        If mItems Is Nothing Then
            Exit Sub
        End If

        Dim sl As System.IO.StreamWriter
        Try
            ' False makes the writer overwrite any existing file.
            sl = New System.IO.StreamWriter(PathFileName, False)
        Catch e As Exception
            MsgBox("The file " & vbCrLf & PathFileName & vbCrLf & "could not be written.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

        CenterTolStr = ""
        ' Setpoints 50/5 and 75/5 give "50/5, 75/5", which ParseCenterTolStr splits back at ','
        ' and '/'.
        CenterTolStr = CenterTolStr & Setpoints(0).Center.ToString & "/" & Setpoints(0).Tolerance.ToString
        For cnt = 1 To Setpoints.Length - 1
            CenterTolStr = CenterTolStr & ", "
            CenterTolStr = CenterTolStr & Setpoints(cnt).Center.ToString & "/" & Setpoints(cnt).Tolerance.ToString
        Next cnt
        sl.WriteLine("Center/Tol = " & CenterTolStr)

        For cnt = 0 To mItems.Length - 1
            ' "F03" with the '.' separator writes 1.25 as "1.250" in any culture. Values are
            ' rounded to three decimals, so a value read back can differ from the stored Double.
            sl.WriteLine(mItems(cnt).Name & " = " & mItems(cnt).Sensitivity.ToString("F03", nfi))
        Next cnt

        sl.Close()
    End Sub

    Private Sub ParseCenterTolStr(ByVal s As String)
        Dim str() As String, str2() As String, cnt As Integer

        ' Setpoints is replaced with one entry per comma-separated pair before any pair is parsed.
        ' CInt accepts the space that WriteToIni puts after each comma. An empty or malformed pair
        ' throws, and ReadFromIni then discards the partly filled array.
        str = s.Split(CChar(","))
        ReDim Setpoints(str.Length - 1)
        For cnt = 0 To str.Length - 1
            str2 = str(cnt).Split(CChar("/"))
            Setpoints(cnt).Center = CInt(str2(0))
            Setpoints(cnt).Tolerance = CInt(str2(1))
        Next cnt

    End Sub


    Public Sub Add(ByVal LoadCellName As String, ByVal Sensitivity As Double)
        Dim cnt As Integer

        ' Duplicate names are not checked, so IndexOf, Delete and ChangeSens only ever reach the
        ' first of them.
        If LoadCellName = "" Then
            Exit Sub
        End If


        If mItems Is Nothing Then
            cnt = 0
            ReDim mItems(cnt)
        Else
            cnt = mItems.Length
            ' cnt is the old length, so ReDim Preserve to cnt grows the array by exactly one slot.
            ReDim Preserve mItems(cnt)
        End If
        mItems(cnt).Name = LoadCellName
        mItems(cnt).Sensitivity = Sensitivity

    End Sub

    Public Sub Delete(ByVal LoadCellName As String)
        Dim idx As Integer, cnt As Integer

        idx = IndexOf(LoadCellName)

        If idx < 0 Then Exit Sub

        ' Later items shift down one place and the last slot is dropped. Removing the only item
        ' runs ReDim Preserve mItems(-1), which gives a zero-length array.
        For cnt = idx To mItems.Length - 2
            mItems(cnt) = mItems(cnt + 1)
        Next cnt
        ReDim Preserve mItems(mItems.Length - 2)

    End Sub

    Public Sub ChangeSens(ByVal LoadCellName As String, ByVal Sensitivity As Double)
        Dim Index As Integer

        Index = IndexOf(LoadCellName)
        ' Names that are not in the list are ignored without error.
        If Index >= 0 Then mItems(Index).Sensitivity = Sensitivity
    End Sub

    Public Function IndexOf(ByVal ItemName As String) As Integer
        Dim cnt As Integer

        If mItems Is Nothing Then
            Return -1
        End If

        For cnt = 0 To mItems.Length - 1
            ' Compares the stored name as a whole string; the first match wins.
            If mItems(cnt).Name = ItemName Then
                Return cnt
            End If
        Next cnt

        Return -1
    End Function

    Public Function CalcSensitivity(ByVal RawZero As Integer, ByVal RawFixed As Integer, ByVal RefFixed As Double) As Double
        ' Raw counts per reference unit: RawZero 1000, RawFixed 3500 and RefFixed 2.0 give 2500 /
        ' 2.0 = 1250. A RefFixed of 0 gives infinity or NaN instead of an exception.
        CalcSensitivity = CDbl(RawFixed - RawZero) / RefFixed
    End Function

    Public Structure tLoadCell
        Public Name As String
        Public Sensitivity As Double
    End Structure

    Public Structure tSetpoints
        Public Center As Integer
        Public Tolerance As Integer
    End Structure

    'Klasse um einen gleitenden Mittelwert zu berechnen:
    Public Class clMovingAverage
        ''' <summary>
        ''' Window of the most recent readings, with the oldest at index 0 and the newest at the
        ''' end.
        ''' </summary>
        Private mValues() As Integer
        Private mIsFilled As Boolean
        Private FillCount As Integer

        Public Sub New(ByVal NumValues As Integer)
            ReDim mValues(NumValues - 1)
            Me.Clear()
            FillCount = 0
            mIsFilled = False
        End Sub

        Public Sub AddValue(ByVal Value As Integer)
            Dim cnt As Integer

            'Schieberegisterprinzip:
            For cnt = 0 To mValues.Length - 2
                mValues(cnt) = mValues(cnt + 1)
            Next cnt
            ' Only the first Length additions are counted. After that, IsFilled stays true until
            ' Clear.
            mValues(mValues.Length - 1) = Value
            If mIsFilled = False Then
                FillCount += 1
                If FillCount >= mValues.Length Then mIsFilled = True
            End If
        End Sub

        Public ReadOnly Property Average() As Double
            Get
                Dim cnt As Integer
                Dim Sum As Double
                Sum = 0
                For cnt = 0 To mValues.Length - 1
                    Sum += mValues(cnt)
                Next cnt
                ' Divides by the whole window, so slots not yet filled count as zeros. A window of
                ' 4 after adding 8 and 8 gives (0+0+8+8)/4 = 4, so check IsFilled before relying
                ' on the value.
                Return Sum / mValues.Length
            End Get
        End Property

        Public ReadOnly Property SumOfAbsDifferences() As Double
            Get
                Dim cnt As Integer, MeanValue As Double, Sum As Double
                Sum = 0
                MeanValue = Average
                For cnt = 0 To mValues.Length - 1
                    ' Sums the absolute deviations from the same zero-padded average, so it grows
                    ' with the window length.
                    Sum += Math.Abs(mValues(cnt) - MeanValue)
                Next cnt
                Return Sum
            End Get
        End Property

        Public ReadOnly Property MaxMinSpan() As Integer
            Get
                Dim cnt As Integer
                ' These start values let the first element set both extremes.
                Dim MAX As Integer = Integer.MinValue, MIN As Integer = Integer.MaxValue

                For cnt = 0 To mValues.Length - 1
                    If mValues(cnt) > MAX Then MAX = mValues(cnt)
                    If mValues(cnt) < MIN Then MIN = mValues(cnt)
                Next
                ' Before the window is filled, the zero slots also count as readings.
                Return MAX - MIN
            End Get
        End Property

        Public ReadOnly Property IsFilled() As Boolean
            Get
                Return mIsFilled
            End Get
        End Property

        Public Sub Clear()
            Dim cnt As Integer
            For cnt = 0 To mValues.Length - 1
                mValues(cnt) = 0
            Next cnt
            ' Resets the fill state too, so IsFilled stays false until the window has been
            ' refilled.
            FillCount = 0
            mIsFilled = False
        End Sub
    End Class


End Class
