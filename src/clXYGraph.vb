''' <summary>
''' A plain x/y chart drawn into a PictureBox's image: one x axis, y axes on the left and right in
''' turn, curves scaled on their own y axis, and horizontal cursor lines.
''' </summary>
Public Class clXYGraph
    Public Class clAxis
        Public Min, Max As Single
        ' Number of labelled divisions; -1 lets Draw choose 5.
        Public NumDivs As Integer
        ' Dots drawn between two labelled ticks.
        Public NumSubDivs As Integer
        Public UnitStr, Name As String
        Public AxBrush As Brush = Brushes.Black
    End Class

    Public Class clCurve
        Public Axis As Integer
        Public CurvePen As Pen
        Public Name As String
        Public DataPoints() As PointF
    End Class

    Public Class clCursor
        Public Axis As Integer
        Public Y As Single
    End Class

    Public XAxis As New clAxis
    Public YAxis As New List(Of clAxis)
    Public Curves As New List(Of clCurve)
    Public YCursors As New List(Of clCursor)
    Public Visible As Boolean
    Private Plot As Rectangle
    Private Box As PictureBox
    Private LabelFont As New Font("Arial", 7)

    Public Sub New(ByVal Target As PictureBox, ByVal PlotRectangle As Rectangle)
        Box = Target
        ' Room for the top tick label above the plot and the tick labels below it.
        Plot = New Rectangle(PlotRectangle.X, PlotRectangle.Y + 7, PlotRectangle.Width, PlotRectangle.Height - 22)
        If Box.Image Is Nothing Then Box.Image = New Bitmap(Math.Max(Box.Width, 1), Math.Max(Box.Height, 1))
    End Sub

    Public Sub InitXAxis(ByVal Min As Single, ByVal Max As Single, ByVal NumDivs As Integer, ByVal UnitStr As String, ByVal Name As String)
        XAxis = NewAxis(Min, Max, NumDivs, UnitStr, Name)
    End Sub

    Public Function AddYAxis(ByVal Min As Single, ByVal Max As Single, ByVal NumDivs As Integer, ByVal UnitStr As String, ByVal Name As String) As Integer
        YAxis.Add(NewAxis(Min, Max, NumDivs, UnitStr, Name))
        Return YAxis.Count - 1
    End Function

    Public Function AddCurve(ByVal Axis As Integer, ByVal CurvePen As Pen, ByVal Name As String) As Integer
        Dim c As New clCurve
        c.Axis = Axis
        c.CurvePen = CurvePen
        c.Name = Name
        c.DataPoints = New PointF() {}
        Curves.Add(c)
        Return Curves.Count - 1
    End Function

    Public Function AddYCursor(ByVal Axis As Integer, ByVal Y As Single) As Integer
        Dim c As New clCursor
        c.Axis = Axis
        c.Y = Y
        YCursors.Add(c)
        Return YCursors.Count - 1
    End Function

    Private Function NewAxis(ByVal Min As Single, ByVal Max As Single, ByVal NumDivs As Integer, ByVal UnitStr As String, ByVal Name As String) As clAxis
        Dim a As New clAxis
        a.Min = Min
        a.Max = Max
        a.NumDivs = NumDivs
        a.UnitStr = UnitStr
        a.Name = Name
        Return a
    End Function

    Private Function PixelX(ByVal x As Single) As Single
        Return Plot.Left + (x - XAxis.Min) * Plot.Width / (XAxis.Max - XAxis.Min)
    End Function

    Private Function PixelY(ByVal Axis As Integer, ByVal y As Single) As Single
        Dim a As clAxis = YAxis(Axis)
        Return Plot.Bottom - (y - a.Min) * Plot.Height / (a.Max - a.Min)
    End Function

    Public Sub Draw(ByVal g As Graphics)
        Dim i, k, divs As Integer
        Dim v, p As Single
        If Not Visible Then Exit Sub
        g.DrawRectangle(Pens.Black, Plot)
        ' X axis: ticks and values below the plot, the unit at the right end.
        divs = IIf(XAxis.NumDivs > 0, XAxis.NumDivs, 5)
        For i = 0 To divs
            v = XAxis.Min + i * (XAxis.Max - XAxis.Min) / divs
            p = PixelX(v)
            g.DrawLine(Pens.Black, p, Plot.Bottom, p, Plot.Bottom + 3)
            g.DrawString(v.ToString("0.##"), LabelFont, Brushes.Black, p - 8, Plot.Bottom + 3)
        Next
        g.DrawString(XAxis.UnitStr, LabelFont, Brushes.Black, Plot.Right - 10, Plot.Bottom - 12)
        ' Y axes: even ones on the left edge, labelled outside; odd ones on the right edge, labelled
        ' inside, as the displays leave only 10 px right of the plot.
        For k = 0 To YAxis.Count - 1
            Dim a As clAxis = YAxis(k)
            Dim x As Single = IIf(k Mod 2 = 0, Plot.Left, Plot.Right)
            Dim side As Single = IIf(k Mod 2 = 0, -1, 1)
            divs = IIf(a.NumDivs > 0, a.NumDivs, 5)
            For i = 0 To divs
                v = a.Min + i * (a.Max - a.Min) / divs
                p = PixelY(k, v)
                g.DrawLine(Pens.Black, x, p, x + 4 * side, p)
                g.DrawString(v.ToString("0.#"), LabelFont, a.AxBrush, IIf(side < 0, x - 28, x - 22), p - 6)
                If i < divs Then
                    For j As Integer = 1 To a.NumSubDivs
                        g.FillRectangle(a.AxBrush, x + side, CSng(p - j * (Plot.Height / divs) / (a.NumSubDivs + 1)), 1.0F, 1.0F)
                    Next
                End If
            Next
            g.DrawString(a.UnitStr, LabelFont, a.AxBrush, IIf(side < 0, x + 2, x - 24), Plot.Top + IIf(side < 0, 0, 10))
        Next
        ' Curves, each on its own axis, clipped to the plot.
        g.SetClip(Plot)
        For Each c As clCurve In Curves
            If c.DataPoints IsNot Nothing AndAlso c.DataPoints.Length > 1 Then
                Dim pts(c.DataPoints.Length - 1) As PointF
                For i = 0 To pts.Length - 1
                    pts(i) = New PointF(PixelX(c.DataPoints(i).X), PixelY(c.Axis, c.DataPoints(i).Y))
                Next
                g.DrawLines(c.CurvePen, pts)
            End If
        Next
        ' Cursors as dashed lines across the plot, drawn only inside it.
        Using CursorPen As New Pen(Color.Red)
            CursorPen.DashStyle = Drawing2D.DashStyle.Dash
            For Each c As clCursor In YCursors
                p = PixelY(c.Axis, c.Y)
                If p >= Plot.Top And p <= Plot.Bottom Then g.DrawLine(CursorPen, Plot.Left, p, Plot.Right, p)
            Next
        End Using
        g.ResetClip()
    End Sub
End Class
