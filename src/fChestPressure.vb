''' <summary>
''' Polls a device through Bif twice a second and shows four pressure readings as colored blocks.
''' The first Activated event starts ChestTimer. Each tick queries Bif with "#0m" and splits the
''' 16-character answer into four hex values. It turns each value into a level from 0 to 15, stores
''' it in the LinMeas fields and invalidates PictureBox1 so that Paint redraws the blocks. Bif must
''' be assigned before the first tick, and Closing stops the timer.
''' </summary>
Public Class fChestPressure
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Activated fires each time the form regains focus, so this flag makes the timer setup run
    ''' only once; Closing clears it.
    ''' </summary>
    Private IsFormInitialised As Boolean = False
    Public Bif As clIXRARIX1400Bif

    Private WithEvents ChestTimer As New Timer()
    Private x As Integer
    ''' <summary>
    ''' Holds the levels from 0 to 15 set by the latest tick and read by the Paint handler.
    ''' </summary>
    Private LinMeas1 As Integer
    Private LinMeas2 As Integer
    Private LinMeas3 As Integer
    Private LinMeas4 As Integer

    Private Sub fChestPressure_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If IsFormInitialised Then Exit Sub
        Debug.WriteLine("Initialize")
        ChestTimer.Interval = 500
        ChestTimer.Start()
        IsFormInitialised = True
    End Sub

    Private Sub ChestTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChestTimer.Tick
        ' Stopping here makes the next 500 ms interval count from the end of the query, so ticks
        ' never queue up behind a slow answer.
        ChestTimer.Stop()
        Dim Answer As String
        Dim Meas1 As Integer
        Dim Meas2 As Integer
        Dim Meas3 As Integer
        Dim Meas4 As Integer
        Bif.Query("#0m", Answer, 1000)
        If ParseChestAnswer(Answer, Meas1, Meas2, Meas3, Meas4) Then
            LinMeas1 = LinPressure(Meas1)
            LinMeas2 = LinPressure(Meas2)
            LinMeas3 = LinPressure(Meas3)
            LinMeas4 = LinPressure(Meas4)
        Else
            ' A bad answer shows all four blocks at level 0, which is black.
            LinMeas1 = 0
            LinMeas2 = 0
            LinMeas3 = 0
            LinMeas4 = 0
        End If
        Debug.WriteLine("***" & Answer)
        ' Causes PictureBox1_Paint to run and draw the new levels.
        PictureBox1.Invalidate()
        ChestTimer.Start()
    End Sub

    Private Sub fChestPressure_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ChestTimer.Stop()
        IsFormInitialised = False
    End Sub

    Private Sub PictureBox1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        Dim g As Graphics = e.Graphics

        Using b1 As New SolidBrush(ColorFromPressVal(LinMeas1)), b2 As New SolidBrush(ColorFromPressVal(LinMeas2)), _
              b3 As New SolidBrush(ColorFromPressVal(LinMeas3)), b4 As New SolidBrush(ColorFromPressVal(LinMeas4))
            ' Four 65 by 55 blocks are stacked downward from y 260, with the first reading on top.
            g.FillRectangle(b1, 206, 260, 65, 55)
            g.FillRectangle(b2, 206, 315, 65, 55)
            g.FillRectangle(b3, 206, 370, 65, 55)
            g.FillRectangle(b4, 206, 425, 65, 55)
        End Using
    End Sub

    Private Function ParseChestAnswer(ByVal ans As String, ByRef Meas1 As Integer, ByRef Meas2 As Integer, ByRef Meas3 As Integer, ByRef Meas4 As Integer) As Boolean
        ' The answer must be exactly four groups of four hex digits; for example,
        ' "01F4002A00000226" gives 500, 42, 0 and 550.
        If ans.Length <> 4 * 4 Then Return False
        Try
            Dim s As String
            s = ans.Substring(0, 4)
            Meas1 = Int32.Parse(s, Globalization.NumberStyles.AllowHexSpecifier)
            s = ans.Substring(4, 4)
            Meas2 = Int32.Parse(s, Globalization.NumberStyles.AllowHexSpecifier)
            s = ans.Substring(8, 4)
            Meas3 = Int32.Parse(s, Globalization.NumberStyles.AllowHexSpecifier)
            s = ans.Substring(12, 4)
            Meas4 = Int32.Parse(s, Globalization.NumberStyles.AllowHexSpecifier)
            Return True
        Catch ex As Exception
            Debug.WriteLine("Parse Exception")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The thresholds fall from 550 to 0, and the first one the raw value reaches gives the level,
    ''' so higher readings give lower levels. For raw 300, 550 and 450 are missed and 280 is met,
    ''' which gives 2.
    ''' </summary>
    Private Function LinPressure(ByVal raw As Integer) As Integer
        Dim LevelThresholds As Integer() = {550, 450, 280, 200, 150, 120, 100, 80, 60, 48, 41, 39, 35, 32, 30, 0}
        Dim i As Integer
        For i = 0 To 15
            If raw >= LevelThresholds(i) Then Return i
        Next
    End Function

    ''' <summary>
    ''' Clamps x to 15, sets blue to 64 per level capped at 255, and raises red and green by 20 per
    ''' level above 1; for x 5 this gives (60, 60, 255).
    ''' </summary>
    Private Function Old3_ColorFromPressVal(ByVal x As Integer) As Color
        If x > 15 Then x = 15

        Dim r As Integer = 64 * x
        If r > 255 Then r = 255
        Dim g As Integer
        If x >= 2 Then g = (x - 2) * 20 Else g = 0
        If g > 255 Then g = 255
        Return Color.FromArgb(g, g, r)
    End Function
    Private Function Old2_ColorFromPressVal(ByVal x As Integer) As Color
        If x > 15 Then x = 15

        Dim r As Integer = 64 * x
        If r > 255 Then r = 255
        Dim g As Integer
        If x >= 2 Then g = (x - 2) * 20 Else g = 0
        If g > 255 Then g = 255
        Return Color.FromArgb(g, g, r)
    End Function
    ''' <summary>
    ''' Level 0 is black, levels 1 to 6 are blues that get lighter, 7 is white, and 8 to 15 are
    ''' oranges that get darker.
    ''' </summary>
    Private Function ColorFromPressVal(ByVal x As Integer) As Color
        Select Case x
            Case 0  ' undruckbar
                Return Color.Black
            Case 1
                Return Color.FromArgb(0, 94, 187)
            Case 2
                Return Color.FromArgb(0, 118, 236)

            Case 3
                Return Color.FromArgb(70, 163, 255)
            Case 4
                Return Color.FromArgb(111, 183, 255)
            Case 5
                Return Color.FromArgb(159, 207, 255)
            Case 6
                Return Color.FromArgb(221, 238, 255)
            Case 7  ' mittlerer Druck
                Return Color.FromArgb(255, 255, 255)

            Case 8
                Return Color.FromArgb(255, 217, 193)
            Case 9
                Return Color.FromArgb(255, 192, 155)
            Case 10
                Return Color.FromArgb(255, 165, 105)
            Case 11
                Return Color.FromArgb(255, 131, 55)
            Case 12
                Return Color.FromArgb(255, 109, 21)

            Case 13
                Return Color.FromArgb(244, 91, 0)
            Case 14
                Return Color.FromArgb(217, 82, 0)
            Case 15
                Return Color.FromArgb(202, 75, 0)
        End Select

    End Function

End Class
