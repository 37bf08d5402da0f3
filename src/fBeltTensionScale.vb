' Shows belt tension as a triangular pointer over a horizontal newton scale, with the force as
' large digits above it. The list-based constructor starts in Setup mode: the user picks a load
' cell and a range, and the button confirms the choice. The fixed-sensitivity constructor goes
' straight to Measure. In Measure the button starts zeroing: UpdateDisplay turns microvolts into
' newtons, averages five readings into an offset, then sets the clamped pointer deviation and its
' colour. It then invalidates the form, and the Paint handler draws that state through
' DrawTensionScale. NewAll must run before any drawing, because it lays out the scale and fonts.
Option Strict Off
Option Explicit On
Public Class fBeltTensionScale

    ' Zero one scale in any one instance of fBeltTensionScale
    Private WithEvents ZeroButton As Button = Button1

    Private ZeroStatus As eZeroStatus
    ''' <summary>
    ''' Counts the readings taken since zeroing started; zeroing finishes on the fifth.
    ''' </summary>
    Private ZeroMeasuresCount As Integer
    ''' <summary>
    ''' Holds the running sum of raw readings while zeroing, then their mean in newtons, which is
    ''' subtracted from later readings.
    ''' </summary>
    Private ZeroComp As Single = 0
    ''' <summary>
    ''' Flips on every paint while not zeroed, so the location name and "not zeroed" take turns.
    ''' </summary>
    Private LocDispToggleFlag As Boolean = False
    ' Select load cell in connection with zero button
    Private WithEvents LoadCellCombo As ComboBox = ComboBox1
    Private CenterCombo As ComboBox = ComboBox2
    Private LoadCellLabel As Label = Label1
    Private SelCenterLabel As Label = Label2
    Private LoadCells As clLoadCellList
    ''' <summary>
    ''' Used as the divisor in UpdateDisplay. It stays 0 until a load cell is confirmed or the
    ''' fixed-sensitivity constructor sets it.
    ''' </summary>
    Private LoadCellSens As Double = 0

    Enum eDisplayMode
        Setup
        Measure
    End Enum

    Public Enum eZeroStatus
        NotZeroed = 0
        Zeroing = 1
        Zeroed = 2
    End Enum

    Private mDisplayMode As eDisplayMode
    ''' <summary>
    ''' The one button does double duty: in Setup it confirms the selection, in Measure it starts
    ''' zeroing. The setter therefore swaps its caption along with the selection controls.
    ''' </summary>
    Private Property DisplayMode() As eDisplayMode
        Get
            DisplayMode = mDisplayMode
        End Get
        Set(ByVal Value As eDisplayMode)
            mDisplayMode = Value
            If Value = eDisplayMode.Setup Then
                LoadCellCombo.Visible = True
                LoadCellLabel.Visible = True
                CenterCombo.Visible = True
                SelCenterLabel.Visible = True
                ZeroButton.Text = "Selection OK"
            Else
                LoadCellCombo.Visible = False
                LoadCellLabel.Visible = False
                CenterCombo.Visible = False
                SelCenterLabel.Visible = False
                ZeroButton.Text = "Zero"
            End If
        End Set
    End Property
    Private IsVisible As Boolean = False
    ''' <summary>
    ''' Newtons away from CenterTension, clamped to plus or minus two tolerances so the pointer
    ''' stays on the scale.
    ''' </summary>
    Private PointerDeviation As Single = 0
    Private CenterTension As Integer = 50
    Private TensionStr As String = "--"
    Private ScaleStr0 As String = "00" 'tension sc. CE-2tol
    Private ScaleStr1 As String = "00" 'tension sc. CE-tol
    Private ScaleStr2 As String = "00" 'tension sc. CE
    Private ScaleStr3 As String = "00" 'tension sc. CE+tol
    Private f As Single         'pixels per scale step, a fifth of the tolerance

    Private DisplayRect As Rectangle
    Private MyParent As Control
    Private BlackPen As New Pen(Color.Black)
    Private GrayPen As New Pen(Color.Gray)
    Private GrayBrush As New SolidBrush(Color.Gray)
    Private LightGrayBrush As New SolidBrush(Color.LightGray)
    Private BlackBrush As New SolidBrush(Color.Black)
    Private RedBrush As New SolidBrush(Color.OrangeRed)
    Private GreenBrush As New SolidBrush(Color.LimeGreen)
    Private TriBrush As SolidBrush = GrayBrush '(Enthaelt Tension-Status, Farbe usw.)
    Private ScaleRectL As Rectangle
    Private ScaleRectM As Rectangle
    Private ScaleRectR As Rectangle
    Private TriCorners(2) As Point

    Private LocFont As Font
    Private AxFont As Font
    Private DigitsFont As Font

    Public SensorIndex As Integer = -1
    Public LocationString As String = "unknown"
    Public BigDigitsVisible As Boolean = True


    ' End of variable declarations


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' In Measure this restarts zeroing, so the next five UpdateDisplay calls rebuild the offset.
    ''' In Setup it copies the chosen range into the centre value and labels. For example, centre 50
    ''' and tolerance 5 give 40, 45, 50, 55. It switches to Measure only if a real load cell is
    ''' chosen and its sensitivity exceeds 0.1 in magnitude; otherwise the form stays in Setup with
    ''' the new labels.
    ''' </summary>
    Private Sub ZeroButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZeroButton.Click
        Dim RangeIndex As Integer

        If DisplayMode = eDisplayMode.Measure Then
            ZeroStatus = eZeroStatus.Zeroing
            ZeroMeasuresCount = 0
            ZeroComp = 0
        Else
            RangeIndex = CenterCombo.SelectedIndex
            If LoadCells Is Nothing Then Exit Sub
            With LoadCells
                CenterTension = .Setpoints(RangeIndex).Center
                ScaleStr0 = (.Setpoints(RangeIndex).Center - (2 * .Setpoints(RangeIndex).Tolerance)).ToString
                ScaleStr1 = (.Setpoints(RangeIndex).Center - .Setpoints(RangeIndex).Tolerance).ToString
                ScaleStr2 = .Setpoints(RangeIndex).Center.ToString
                ScaleStr3 = (.Setpoints(RangeIndex).Center + .Setpoints(RangeIndex).Tolerance).ToString
            End With

            If LoadCellCombo.SelectedIndex > 0 Then
                Dim MyLoadCell As clLoadCellList.tLoadCell
                With LoadCells
                    ' The combo index is one ahead of the list index because "none" sits at
                    ' position 0.
                    MyLoadCell = .Item(LoadCellCombo.SelectedIndex - 1)
                    LoadCellSens = MyLoadCell.Sensitivity
                    If System.Math.Abs(LoadCellSens) > 0.1 Then
                        DisplayMode = eDisplayMode.Measure
                    End If
                End With 'LoadCells
            End If
        End If
    End Sub

    ''' <summary>
    ''' Choosing "none" leaves the earlier name and caption unchanged.
    ''' </summary>
    Private Sub LoadCellCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadCellCombo.SelectedIndexChanged
        LoadCellCombo.BackColor = Color.White
        LoadCellCombo.Refresh()
        If LoadCellCombo.SelectedIndex > 0 Then
            LocationString = LoadCells.Item(LoadCellCombo.SelectedIndex - 1).Name
            Me.Text = LocationString
        End If
    End Sub

    ''' <summary>
    ''' The load-cell combo gets "none" followed by the names in list order. The range combo gets
    ''' the centres in Setpoints order, so its SelectedIndex can index Setpoints directly in the
    ''' click handler, UpdateDisplay and DrawTensionScale.
    ''' </summary>
    Public Sub New(ByVal MyParent As Control, ByVal LoadCells As clLoadCellList)
        Me.New()
        NewAll()

        SelCenterLabel.Text = "Range"
        LoadCellLabel.Text = "Select Load Cell"
        LoadCellCombo.Items.Add("none")

        If Not LoadCells Is Nothing Then
            Dim i As Integer
            For i = 1 To LoadCells.Count
                LoadCellCombo.Items.Add(LoadCells.Item(i - 1).Name)
            Next
        End If
        ' This raises SelectedIndexChanged. With index 0 the handler does not touch LoadCells,
        ' which is still Nothing at this point.
        LoadCellCombo.SelectedIndex = 0

        With CenterCombo.Items
            Dim i As Integer
            Me.LoadCells = LoadCells
            If Not LoadCells Is Nothing Then
                For i = 0 To LoadCells.Setpoints.Length - 1
                    .Add(LoadCells.Setpoints(i).Center.ToString)
                Next
                CenterCombo.SelectedIndex = 0
            End If
        End With
        DisplayMode = eDisplayMode.Setup
    End Sub

    ''' <summary>
    ''' No combos are filled here, so drawing and UpdateDisplay fall back to a tolerance of 5 around
    ''' CenterTension 50, and the scale labels keep their "00" start values.
    ''' </summary>
    Public Sub New(ByVal MyParent As Control, ByVal FixedSens_mVperkN As Double)
        Me.New()
        NewAll()

        LoadCellSens = FixedSens_mVperkN
        LoadCells = Nothing
        DisplayMode = eDisplayMode.Measure
    End Sub

    ''' <summary>
    ''' Runs after InitializeComponent through Me.New(), then lays the scale out over the whole form
    ''' size with a border of 1 pixel.
    ''' </summary>
    Private Sub NewAll()
        ZeroStatus = eZeroStatus.NotZeroed
        Me.Text = LocationString
        ZeroButton = Button1
        LoadCellCombo = ComboBox1
        CenterCombo = ComboBox2
        LoadCellLabel = Label1
        SelCenterLabel = Label2
        ResizeTensionScale(New Rectangle(0, 0, Me.Width, Me.Height), 1)
    End Sub

    ' # Lay out the scale inside DisplayRect ...
    Private Sub ResizeTensionScale(ByVal DisplayRect As Rectangle, ByVal Border As Integer)
        ' For example, a width of 442 and a height of 200 give f = 20, a scale top at 100 and a
        ' scale 25 pixels high. The left, middle and right parts are then 100, 200 and 100 pixels
        ' wide, starting at x = 21.
        Dim ScaleTop As Integer = DisplayRect.Top + DisplayRect.Height \ 2
        Dim ScaleHeight As Integer = DisplayRect.Height \ 8

        Me.DisplayRect = DisplayRect
        ' 20 steps of f pixels span centre -2 to +2 tolerances, 5 steps per tolerance; 20 pixels
        ' either side are left for the labels.
        f = CSng((DisplayRect.Width - 2 * Border - 40) / 20)
        ScaleRectL = New Rectangle(DisplayRect.Left + Border + 20, ScaleTop, CInt(5 * f), ScaleHeight)
        ScaleRectM = New Rectangle(ScaleRectL.Right, ScaleTop, CInt(10 * f), ScaleHeight)
        ScaleRectR = New Rectangle(ScaleRectM.Right, ScaleTop, CInt(5 * f), ScaleHeight)
        ' The pointer's tip touches the scale from above, the digits stand over its base.
        TriCorners(0).Y = ScaleTop
        TriCorners(1).Y = ScaleTop - DisplayRect.Height \ 10
        TriCorners(2).Y = TriCorners(1).Y
        LocFont = New Font("Arial", 12, FontStyle.Bold)
        AxFont = New Font("Arial", 8)
        DigitsFont = New Font("Arial", 24, FontStyle.Bold)
        ' DrawTensionScale draws nothing until this is set, and HideAll clears it again.
        IsVisible = True
    End Sub

    Public Overloads Sub Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Microvolts divided by mV/kN gives newtons. For example, 1200 µV at 20 mV/kN is 60 N; with an
    ''' offset of 2, that shows 58. With centre 50 and tolerance 5 the deviation is 8, outside one
    ''' tolerance, so the pointer turns red.
    ''' </summary>
    Public Sub UpdateDisplay(ByVal SensorIndex As Integer, ByVal TensionMicroVolts As Double)
        Dim Tension As Single
        Dim Tolerance As Single
        Tension = CSng(TensionMicroVolts / LoadCellSens)
        With LoadCells
            ' Needs a range selected in CenterCombo. Without load cells (fixed sensitivity) the
            ' default range applies, 50 N +/- 5 N, which CenterTension starts with.
            Tolerance = 5
            ' CenterCombo must have a valid selection whenever a load-cell list exists, or this
            ' Setpoints lookup fails.
            If Not LoadCells Is Nothing Then Tolerance = .Setpoints(CenterCombo.SelectedIndex).Tolerance
            Select Case ZeroStatus
                Case eZeroStatus.Zeroed
                    Tension = Tension - ZeroComp
                    TensionStr = Tension.ToString("F0")
                    PointerDeviation = Tension - CenterTension
                    If PointerDeviation > 2 * Tolerance Then PointerDeviation = 2 * Tolerance
                    If PointerDeviation < -2 * Tolerance Then PointerDeviation = -2 * Tolerance
                    If System.Math.Abs(PointerDeviation) <= Tolerance Then
                        TriBrush = GreenBrush
                    Else
                        TriBrush = RedBrush
                    End If
                Case eZeroStatus.NotZeroed
                    ' Parks the pointer at the left end of the scale, grey, until zeroing is done.
                    PointerDeviation = -2 * Tolerance
                    TensionStr = "--"
                    TriBrush = GrayBrush
                Case eZeroStatus.Zeroing
                    ' The first four readings are summed. The fifth is added and the sum divided
                    ' by 5, so the offset is the mean of five raw readings. The value is shown
                    ' from the next call onward.
                    ZeroMeasuresCount = ZeroMeasuresCount + 1
                    If ZeroMeasuresCount = 5 Then
                        ZeroComp += Tension
                        ZeroComp = ZeroComp / 5
                        ZeroStatus = eZeroStatus.Zeroed
                    Else
                        ZeroComp += Tension
                    End If
                    TriBrush = GrayBrush
                    PointerDeviation = 0
                    TensionStr = "=="
            End Select
        End With 'LoadCells
        ' Repaints only the scale area, which raises Paint and so DrawTensionScale.
        Invalidate(DisplayRect)
    End Sub

    ''' <summary>
    ''' Drawing stops along with the controls, because DrawTensionScale exits while IsVisible is
    ''' False.
    ''' </summary>
    Public Sub HideAll()
        ZeroButton.Visible = False
        CenterCombo.Visible = False
        LoadCellCombo.Visible = False
        LoadCellLabel.Visible = False
        SelCenterLabel.Visible = False
        IsVisible = False
    End Sub

    Public Sub DrawTensionScale(ByVal g As Graphics)
        Dim i As Integer
        Dim TextSize As SizeF, Tolerance As Single

        TextSize = New SizeF
        Tolerance = 5
        ' Worked out the same way as in UpdateDisplay, so the pointer mapping below matches the
        ' clamping done there.
        If Not LoadCells Is Nothing Then Tolerance = LoadCells.Setpoints(CenterCombo.SelectedIndex).Tolerance

        If IsVisible = False Then Exit Sub

        If DisplayMode = eDisplayMode.Measure Then
            TextSize = g.MeasureString(LocationString, LocFont)
            ' Puts the bottom of the text level with the bottom of the button.
            Dim TextTop As Integer = CInt(ZeroButton.Top + ZeroButton.Height - TextSize.Height)
            Select Case ZeroStatus
                Case eZeroStatus.NotZeroed 'nicht zeroed, SmartMonitor hat gestartet, ist aber noch nicht zum ersten Mal gezeroed worden
                    If LocDispToggleFlag Then
                        g.DrawString(LocationString, LocFont, BlackBrush, 5, TextTop)
                    Else
                        g.DrawString("not zeroed", LocFont, RedBrush, 5, TextTop)
                    End If
                    LocDispToggleFlag = Not (LocDispToggleFlag) ' ZeroStatus = 0
                Case eZeroStatus.Zeroed
                    g.DrawString(LocationString, LocFont, BlackBrush, 5, TextTop) ' ZeroStatus = 2
                Case eZeroStatus.Zeroing 'zeroing...
                    g.DrawString("zeroing...", LocFont, GreenBrush, 5, TextTop) ' ZeroStatus = 1
            End Select

            ' Skala in Newton-Waage links-mitte-rechts
            '-----------------------------------------

            g.FillRectangle(LightGrayBrush, ScaleRectL)
            g.DrawRectangle(BlackPen, ScaleRectL)

            ' Toleranzbereich
            g.DrawRectangle(BlackPen, ScaleRectM)

            g.FillRectangle(LightGrayBrush, ScaleRectR)
            g.DrawRectangle(BlackPen, ScaleRectR)

            ' Eleven lines set f apart split the middle part into ten steps of a fifth of a
            ' tolerance each.
            For i = 0 To 10
                g.DrawLine(BlackPen, ScaleRectM.Left + CInt(i * f), ScaleRectM.Top, ScaleRectM.Left + CInt(i * f), ScaleRectM.Bottom)
            Next

            ' The width of "55" serves as a typical label width, so each label can be centred on
            ' its tick.
            TextSize = g.MeasureString("55", AxFont)

            ' Beschriftung

            ' Links
            g.DrawString(ScaleStr0, AxFont, GrayBrush, ScaleRectL.Left - TextSize.Width / 2, ScaleRectL.Bottom + 3)

            ' Mitte
            g.DrawString(ScaleStr1, AxFont, GrayBrush, ScaleRectM.Left - TextSize.Width / 2, ScaleRectM.Bottom + 3)
            g.DrawString(ScaleStr2, AxFont, GrayBrush, ScaleRectM.Left + 5 * f - TextSize.Width / 2, ScaleRectM.Bottom + 3)
            g.DrawString(ScaleStr3, AxFont, GrayBrush, ScaleRectR.Left - TextSize.Width / 2, ScaleRectR.Bottom + 3)
            ' The right end, at centre plus two tolerances, carries only the unit.
            g.DrawString(" N", AxFont, GrayBrush, ScaleRectR.Right - TextSize.Width / 2, ScaleRectR.Bottom + 3)

            ' Dreieck
            TriCorners(0).X = ScaleRectM.Left + CInt((Tolerance + PointerDeviation) * 5 / Tolerance * f)
            TriCorners(1).X = ScaleRectM.Left + CInt((Tolerance + PointerDeviation) * 5 / Tolerance * f) + 10
            TriCorners(2).X = ScaleRectM.Left + CInt((Tolerance + PointerDeviation) * 5 / Tolerance * f) - 10
            g.FillPolygon(TriBrush, TriCorners)
            If BigDigitsVisible = True Then
                ' Zahlenwert
                TextSize = g.MeasureString(TensionStr, DigitsFont)
                ' Centres the digits on the pointer, just above its base.
                g.DrawString(TensionStr, DigitsFont, BlackBrush, TriCorners(0).X - TextSize.Width / 2, TriCorners(1).Y - TextSize.Height - 2)
            End If
        ElseIf DisplayMode = eDisplayMode.Setup Then
            TextSize = g.MeasureString(LocationString, LocFont)
            g.DrawString(LocationString, LocFont, BlackBrush, 5, ZeroButton.Top + ZeroButton.Height - TextSize.Height)
        End If
        g.DrawLine(GrayPen, DisplayRect.Left, DisplayRect.Bottom, DisplayRect.Right, DisplayRect.Bottom)
    End Sub

    ''' <summary>
    ''' Multiplier is 10 to the power digits, taken as a prefix of the string, so digits must be
    ''' between 0 and 9 to fit in an Integer. Halves round away from zero: 1.25 with one digit
    ''' becomes 12.5, then 13, then 1.3; -1.25 becomes -1.3.
    ''' </summary>
    Private Function RoundNearest(ByVal x As Double, ByVal digits As Integer) As Double
        Dim temp As String, Multiplier As Integer
        temp = "1000000000000000"
        Multiplier = Integer.Parse(temp.Substring(0, digits + 1))
        x *= Multiplier
        If x >= 0.0 Then
            x = Fix(x + 0.5)
        Else
            x = Fix(x - 0.5)
        End If
        RoundNearest = x / Multiplier
    End Function

    Private Sub fBeltTensionScale_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        DrawTensionScale(e.Graphics)
    End Sub
End Class
