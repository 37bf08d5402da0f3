''' <summary>
''' Shows a two-axis tilt reading as a spirit-level bubble inside a circular border, with optional
''' big X/Y readouts, caption text and a status bar. UpdateDisplay rounds or averages each reading
''' according to RoundStyle and turns its offset from CenterX/CenterY, scaled by Tolerance, into a
''' bubble position and colour, then invalidates. The Paint handler draws only from those stored
''' fields and strings. Resize keeps the client area square above the status bar and creates the
''' scale f and fonts that Paint uses, so it must run before the first paint. Clicking the picture
''' box only raises ViewPointChanged; the view flips once a handler sets IsViewFromDriverside.
''' </summary>
Public Class fTiltBubble

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        LevelBorderPen = New Pen(Color.Black, 2)
        BlackPen = New Pen(Color.Black)
        GrayPen = New Pen(Color.Gray)
        GrayBrush = New SolidBrush(Color.Gray)
        BlackBrush = New SolidBrush(Color.Black)
        BubbleRedBrush = New SolidBrush(Color.Red)
        BubbleGreenBrush = New SolidBrush(Color.LimeGreen)
        ' Both arrays start as MeanCount zeros, so the 0.01 moving average begins pulled toward
        ' zero.
        ReDim MeanTiltX(MeanCount - 1)
        ReDim MeanTiltY(MeanCount - 1)
    End Sub

#Region "  WinForm DesignView interface "
    ''' <summary>
    ''' Because the event is Shared, one subscription hears clicks from every instance; the argument
    ''' is the requested view, not the current one.
    ''' </summary>
    Public Delegate Sub ViewPointChangedEventHandler(ByVal IsViewFromDriverside As Boolean)
    Public Shared Event ViewPointChanged As ViewPointChangedEventHandler
#End Region

#Region "  constant  "
    ''' <summary>
    ''' Bubble positions and radii are in display units: one unit is the border circle's radius,
    ''' drawn as f pixels.
    ''' </summary>
    Private Const BubbleCenterLimit As Single = 1.5
    Private Const BubbleDefaultRadius As Single = 0.55
    Private Const BubbleMinRadius As Single = 0.2
    ''' <summary>
    ''' The form's outer Width spans this many units, so Resize sets f = Width / 4.
    ''' </summary>
    Private Const DisplayWidth As Single = 4
    ''' <summary>
    ''' Font sizes are base size × f × 3/225.
    ''' </summary>
    Private Const FontDefaultScale As Single = 3 / 225
    ''' <summary>
    ''' Window length of the moving average used for RoundStyle "0.01".
    ''' </summary>
    Private Const MeanCount As Integer = 32
#End Region

#Region "  member variables  "
    Private mViewFromDriverside As Boolean
    '-----------------  position at screen [X,Y], unit degree  -----------------
    Private TiltX As Single
    Private TiltY As Single
    Private Tempr As Single
    Private TiltXstr As String
    Private TiltYstr As String '---- string expression of TiltX/Y
    Private CenterXstr As String
    Private CenterYstr As String   '---- string expression of CenterX/Y
    Private IsBubbleInside As Boolean  '---- if bubble is drawn within the tolerance circle
    '---------------  bubble position values ---------------
    ''  X and Y of the bubble giving display.  It is computed by the actual
    ''  tilt-values and center values (offset), divided by the tolerance-value
    ''  and multiplied by the fixed maximum bubble radius.  This value should
    ''  never be changed, but compared with its limits.  If its magnitude exceeds
    ''  some limit then both X and Y are scaled down to equal to it keeping
    ''  the bubbles relative position.
    Private BubbleCenter As PointF
    Private BubbleRadius As Single
    ''' <summary>
    ''' Pixels per display unit, set in Resize; zero until the first resize.
    ''' </summary>
    Private f As Single
    '-----------------mean values-----------------
    Private MeanTiltX() As Single   ' when RoundStyle = 0.01
    Private MeanTiltY() As Single   ' when RoundStyle = 0.01

    Private LevelBorderPen As Pen
    Private BlackPen As Pen
    Private GrayPen As Pen
    Private GrayBrush As SolidBrush
    Private BlackBrush As SolidBrush
    Private BubbleRedBrush As SolidBrush
    Private BubbleGreenBrush As SolidBrush
    Private BubbleBrush As SolidBrush
    Private LocFont As Font
    Private AxFont As Font
    Private UsrFont As Font
    Private DigitsFont As Font

#End Region

#Region "  WinForm access interface  "

    Public SensorIndex As Integer

    Public LocationString As String
    Public LocationVisible As Boolean
    Public UserString As String
    Public UserStrVisible As Boolean
    Public RoundStyle As String

    Public BigDigitsVisible As Boolean
    Public StatusBarVisible As Boolean

    Public SensorTypeSerial As String
    Public SensorCalDate As String

    Public CenterX As Single
    Public CenterY As Single
    Public Tolerance As Single

#End Region

#Region "  Properties  "
    ''' <summary>
    ''' The setter shows image 0 of ImageList1 for the driver-side view and image 1 otherwise, then
    ''' repaints.
    ''' </summary>
    Public Property IsViewFromDriverside() As Boolean
        Get
            IsViewFromDriverside = mViewFromDriverside
        End Get
        Set(ByVal NewValue As Boolean)
            mViewFromDriverside = NewValue
            If mViewFromDriverside Then
                Me.PictureBox1.Image = ImageList1.Images(0)
            Else
                Me.PictureBox1.Image = ImageList1.Images(1)
            End If
            Invalidate()
        End Set
    End Property
 
#End Region

#Region "  Methods  "
    ''' <summary>
    ''' RoundStyle is matched as an exact string. Any other value takes the last branch. The
    ''' Tolerance field is changed in place when below 0.1.
    ''' </summary>
    Public Sub UpdateDisplay(ByVal SensorIndex As Integer, ByVal TiltByX As Single, ByVal TiltByY As Single, ByVal Temperature As Single)
    Dim R As Single, i As Integer, RadialFactor As Single
        '---- 'TiltX/Ystr' is string expression of 'Tilt' value, which keeps UPDATE and REFRESH consistent.
        '---- 'TiltX/Y' used to determine if bubble is within the tolerance circle.
        If RoundStyle = "1.0" Then
            ' Half rounds away from zero: 1.5 gives 2 and -1.5 gives -2.
            TiltX = RoundNearest(TiltByX, 0)
            TiltY = RoundNearest(TiltByY, 0)
            TiltXstr = TiltX.ToString("F0") & "°"
            TiltYstr = TiltY.ToString("F0") & "°"
        ElseIf RoundStyle = "0.5" Then
            ' Rounds to the nearest half degree: 1.3 → 2.6 → 3 → 1.5.
            TiltX = RoundNearest(TiltByX * 2, 0) / 2
            TiltY = RoundNearest(TiltByY * 2, 0) / 2
            TiltXstr = TiltX.ToString("F1") & "°"
            TiltYstr = TiltY.ToString("F1") & "°"
        ElseIf RoundStyle = "0.1" Then
            ' Only the text is rounded here; the bubble position uses the raw reading.
            TiltX = TiltByX
            TiltY = TiltByY
            TiltXstr = TiltX.ToString("F1") & "°"
            TiltYstr = TiltY.ToString("F1") & "°"
        ElseIf RoundStyle = "0.01" Then
            ' Shifts the window one slot left, dropping the oldest reading, so the newest can go
            ' in the last slot.
            For i = 1 To MeanCount - 1
                MeanTiltX(i - 1) = MeanTiltX(i)
                MeanTiltY(i - 1) = MeanTiltY(i)
            Next
            MeanTiltX(MeanCount - 1) = TiltByX
            MeanTiltY(MeanCount - 1) = TiltByY
            TiltX = 0
            TiltY = 0
            For i = 0 To MeanCount - 1
                TiltX = TiltX + MeanTiltX(i)
                TiltY = TiltY + MeanTiltY(i)
            Next
            ' After the first reading of 1.6 into a zero-filled window, the average is 1.6 / 32 =
            ' 0.05.
            TiltX = RoundNearest(TiltX / MeanCount, 2)
            TiltY = RoundNearest(TiltY / MeanCount, 2)
            TiltXstr = TiltX.ToString("F2") & "°"
            TiltYstr = TiltY.ToString("F2") & "°"
        Else ' for debug use
            TiltX = TiltByX
            TiltY = TiltByY
            TiltXstr = TiltX.ToString("F1") & "°"
            TiltYstr = TiltY.ToString("F1") & "°"
        End If
        '---- 'Center(X,Y)str' is center offset string,
        '---- 'CenterX/Y' is center offset.
        CenterXstr = CenterX.ToString("F1")
        CenterYstr = CenterY.ToString("F1")
        ' Reset on each call, because the shrink below only scales down from the default.
        BubbleRadius = BubbleDefaultRadius
        ' A tilt offset equal to Tolerance lands at 0.45 units. With radius 0.55, the bubble's
        ' edge then just meets the border at 1.0.
        RadialFactor = 0.45     ' resulting relative radius limit, common for panel width x,y
        ' Keeps the division below finite and is also what the status bar shows.
        If Tolerance < 0.1 Then Tolerance = 0.1
        ' Tilt 0.5, centre 0, tolerance 1 gives 0.5 × 0.45 / 1 = 0.225 units.
        BubbleCenter.X = (TiltX - CenterX) * RadialFactor / Tolerance
        BubbleCenter.Y = (TiltY - CenterY) * RadialFactor / Tolerance
        R = CSng(Math.Sqrt(Math.Pow(BubbleCenter.X, 2) + Math.Pow(BubbleCenter.Y, 2)))
        ' 0.01 units of slack. An offset of exactly Tolerance gives R = 0.45 and stays green;
        ' twice Tolerance gives 0.9 and turns red.
        If R > (RadialFactor + 0.01) Then   ' (some tolerance) then
            IsBubbleInside = False
        Else
            IsBubbleInside = True
        End If
        ' R is taken before the axes are clipped. R = 3 halves the radius to 0.275.
        If R > BubbleCenterLimit Then
            'Shrinking the bubble radius
            BubbleRadius = BubbleRadius * (BubbleCenterLimit / R)
        End If
        ' R = 5 would give 0.165, so the radius is held at 0.2.
        If (BubbleRadius < BubbleMinRadius) Then BubbleRadius = BubbleMinRadius
        ' Each axis is clipped to ±1.5 on its own, so (3, 0.6) becomes (1.5, 0.6).
        If (BubbleCenter.X > BubbleCenterLimit) Then
            BubbleCenter.X = BubbleCenterLimit
        ElseIf (BubbleCenter.X < -BubbleCenterLimit) Then
            BubbleCenter.X = -BubbleCenterLimit
        End If
        If (BubbleCenter.Y > BubbleCenterLimit) Then
            BubbleCenter.Y = BubbleCenterLimit
        ElseIf (BubbleCenter.Y < -BubbleCenterLimit) Then
            BubbleCenter.Y = -BubbleCenterLimit
        End If
        Tempr = Temperature
        ' Panels show temperature, calibration date, effective tolerance and sensor type/serial,
        ' in that order.
        If StatusBarVisible Then
            StatusBar1.Panels(0).Text = Tempr.ToString("F1") & "°C"
            StatusBar1.Panels(1).Text = SensorCalDate
            StatusBar1.Panels(2).Text = Tolerance.ToString("F1") & "°"
            StatusBar1.Panels(3).Text = SensorTypeSerial
        Else
            StatusBar1.Visible = False
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' Rebuilds the caption and redraws the readouts, rulers, border and bubble around the centre
    ''' of the area above the status bar.
    ''' </summary>
    Private Sub TiltBubble_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
    Dim g As Graphics : g = e.Graphics
    Dim StrSize As SizeF, TemplateSize As SizeF
    Dim BorderPen As Pen, LinePen As Pen
    Dim x0 As Single, y0 As Single, w As Single
    'Drawing offset location for big bubble
    Dim r As Single, cX As Single, cY As Single
    Dim StartPt As Point, TxtPt As PointF
        StartPt = New Point
        TxtPt = New PointF
        StrSize = New SizeF
        ' When the status bar is shown, cY leaves out its height so the drawing stays centred
        ' above it.
        cX = CSng(ClientSize.Width / 2)
        If StatusBarVisible Then
            cY = CSng((ClientSize.Height - StatusBar1.Height) / 2)
        Else
            cY = CSng(ClientSize.Height / 2)
        End If
        ' The form's caption is rebuilt on each paint: user string and " - " when shown, then the
        ' location.
        Text = " "
        If UserStrVisible Then
            Text = UserString & " - "
            '---------  draw user string in gray  ----------
            StrSize = g.MeasureString(LocationString, LocFont)
            ' Placed one pixel below the measured height of the location line, whether or not that
            ' line is drawn.
            g.DrawString(UserString, UsrFont, GrayBrush, 5, 5 + StrSize.Height + 1)
        End If
        Text = Text & LocationString
        If LocationVisible Then
            '-----------------  draw location name in dark  ------------------
            g.DrawString(LocationString, LocFont, BlackBrush, 5, 3)
        End If
        ' TemplateSize measures a fixed widest sample. The gray "X:"/"Y:" prefixes therefore sit
        ' at the same x on every paint, while the numbers are right-aligned 3 pixels from the
        ' edge.
        If BigDigitsVisible Then
            '----------  'TemplateSize' is the size of a full reading; align purpose  ----------
            If RoundStyle = "0.01" Then
                TemplateSize = g.MeasureString("X:-55,55°", DigitsFont)
            Else
                TemplateSize = g.MeasureString("X:-55,5°", DigitsFont)
            End If
            StrSize = g.MeasureString(TiltXstr, DigitsFont)
            TxtPt.X = ClientSize.Width - StrSize.Width - 3
            TxtPt.Y = 3
            '---------------  draw number in black  ---------------
            g.DrawString(TiltXstr, DigitsFont, BlackBrush, TxtPt)
            TxtPt.X = ClientSize.Width - TemplateSize.Width - 3
            '-------------------  draw prefix in gray  -------------------
            g.DrawString("X:", DigitsFont, GrayBrush, TxtPt)
            ' The Y line starts one text height below the X line.
            TxtPt.Y = TxtPt.Y + StrSize.Height

            StrSize = g.MeasureString(TiltYstr, DigitsFont)
            TxtPt.X = ClientSize.Width - StrSize.Width - 3
            g.DrawString(TiltYstr, DigitsFont, BlackBrush, TxtPt)
            TxtPt.X = ClientSize.Width - TemplateSize.Width - 3
            g.DrawString("Y:", DigitsFont, GrayBrush, TxtPt)
        Else
            ' With the big digits off, the readings are appended to the caption instead.
            Me.Text = Text & " (" & TiltXstr & " " & TiltYstr & ")"
        End If
        '------------------  draw center X/Y ruler  ------------------
        LinePen = GrayPen
        ' Rulers run 1.1 units each side of centre. The second DrawLine swaps the offsets to draw
        ' the vertical arm.
        x0 = -CSng(1.1 * f)
        y0 = 0
        g.DrawLine(LinePen, cX + x0, cY + y0, cX - x0, cY + y0)
        g.DrawLine(LinePen, cX + y0, cY + x0, cX + y0, cY - x0)
        '--------  ruler number (centerY)  --------
        StrSize = g.MeasureString(CenterYstr, AxFont)
        ' CenterY's label is centred just below the vertical ruler, at 1.15 units.
        g.DrawString(CenterYstr, AxFont, GrayBrush, cX - StrSize.Width / 2, CSng(cY + 1.15 * f))
        StrSize = g.MeasureString(CenterXstr, AxFont)
        ' The picture box and CenterX's label sit at opposite ends of the horizontal ruler and
        ' swap sides when the view flips.
        If mViewFromDriverside Then
            StartPt.X = CInt(cX - 1.15 * f - 32)
            TxtPt.X = cX + 1.15 * f
        Else
            StartPt.X = CInt(cX + 1.15 * f)
            TxtPt.X = cX - 1.15 * f - StrSize.Width
        End If
        StartPt.Y = CInt(cY - 16)
        TxtPt.Y = cY - StrSize.Height / 2
        PictureBox1.Location = StartPt
        '----------  ruler number (centerX)  ----------
        g.DrawString(CenterXstr, AxFont, GrayBrush, TxtPt)

        '-----------------  draw bubble level borders  -----------------
        BorderPen = LevelBorderPen
        w = f
        ' The border circle has radius f, which is one display unit.
        g.DrawEllipse(BorderPen, cX - w, cY - w, 2 * w, 2 * w)
        '--------------------  draw the bubble  --------------------
        If IsBubbleInside Then
            BubbleBrush = BubbleGreenBrush
        Else
            BubbleBrush = BubbleRedBrush
        End If
        ' Tilt X moves the bubble vertically and tilt Y horizontally. The other view mirrors both,
        ' e.g. f = 100 and X = 0.225 puts the bubble 22.5 px above centre from the driver side and
        ' 22.5 px below otherwise.
        If mViewFromDriverside Then
            x0 = cX + f * BubbleCenter.Y
            y0 = cY - f * BubbleCenter.X
        Else
            x0 = cX - f * BubbleCenter.Y
            y0 = cY + f * BubbleCenter.X
        End If
        r = BubbleRadius * f
        g.FillEllipse(BubbleBrush, x0 - r, y0 - r, 2 * r, 2 * r)
        '--------------------  draw the bubble outline  --------------------
        g.DrawEllipse(BlackPen, x0 - r, y0 - r, 2 * r, 2 * r)
    End Sub

    ''' <summary>
    ''' Rounds half away from zero to the given decimal places; calls here use 0 and 2.
    ''' </summary>
    Private Function RoundNearest(ByVal x As Double, ByVal digits As Integer) As Double
    Dim scale As Integer, s As String
        s = "1000000000000000"
        ' The substring is "1" followed by digits zeros: digits 2 gives scale 100.
        scale = Integer.Parse(s.Substring(0, digits + 1))
        x = x * scale
        ' Fix truncates toward zero, so ±0.5 rounds outward: 2.345 → 234.5 → 235 → 2.35, and -0.5
        ' → -1.
        If (x >= 0) Then x = Fix(x + 0.5) Else x = Fix(x - 0.5)
        RoundNearest = x / scale
    End Function

    ''' <summary>
    ''' Resizing the width also sets the height, so the client area below the caption stays square
    ''' plus any status bar.
    ''' </summary>
    Private Sub fTiltBubble_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If (StatusBarVisible) Then
            Height = ClientSize.Width + (Height - ClientSize.Height) + StatusBar1.Height
        Else
            Height = ClientSize.Width + (Height - ClientSize.Height)
        End If
        ' A Width of 400 gives f = 100, a border 200 px across and rulers 220 px long.
        f = Width / DisplayWidth
        ' The fonts of the previous size are released before the new ones replace them.
        If Not LocFont Is Nothing Then
            LocFont.Dispose()
            DigitsFont.Dispose()
            AxFont.Dispose()
            UsrFont.Dispose()
        End If
        ' With f = 100, the sizes are 24, 24, 16 and 20 points.
        LocFont = New Font("Microsoft Sans Serif", 18 * f * FontDefaultScale, FontStyle.Underline Or FontStyle.Bold)
        DigitsFont = New Font("Microsoft Sans Serif", 18 * f * FontDefaultScale, FontStyle.Regular)
        AxFont = New Font("Microsoft Sans Serif", 12 * f * FontDefaultScale, FontStyle.Regular)
        UsrFont = New Font("Microsoft Sans Serif", 15 * f * FontDefaultScale, FontStyle.Regular)

        Invalidate()
    End Sub

    ''' <summary>
    ''' Asks for the opposite view without changing it here; the picture and drawing flip only when
    ''' IsViewFromDriverside is set.
    ''' </summary>
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        RaiseEvent ViewPointChanged(Not mViewFromDriverside)
    End Sub

#End Region

End Class
