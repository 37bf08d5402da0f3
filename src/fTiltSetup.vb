Public Class fTiltSetup
    Inherits System.Windows.Forms.Form

    Private Sensor As clIXRARIXTiltSensor

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ' # Read the TEDS from the sensor and show it for editing ...
    Public Overloads Function ShowDialog(ByVal owner As IWin32Window, ByVal Sensor As clIXRARIXTiltSensor) As DialogResult
        Me.Sensor = Sensor
        Sensor.ReadTedsFromSensor()
        LabelInfo.Text = "Serial " & Sensor.BaseTeds.Serial & ", calibrated " & Sensor.BaseTeds.CalDate.ToString("yyyy-MM-dd")
        TextBoxLocation.Text = Sensor.BaseTeds.Location
        TextBoxUserStr.Text = Sensor.BaseTeds.UserStr
        TextBoxCenterX.Text = Sensor.TiltTeds.CenterX.ToString
        TextBoxCenterY.Text = Sensor.TiltTeds.CenterY.ToString
        TextBoxTolerance.Text = Sensor.TiltTeds.LevelTol.ToString
        Return MyBase.ShowDialog(owner)
    End Function

    ' # Write the edited values to the sensor; a number that does not parse or a failed write keeps the dialog open ...
    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Try
            Dim CenterX As Single = Single.Parse(TextBoxCenterX.Text)
            Dim CenterY As Single = Single.Parse(TextBoxCenterY.Text)
            Sensor.TiltTeds.LevelTol = Single.Parse(TextBoxTolerance.Text)
            Sensor.TiltTeds.CenterX = CenterX
            Sensor.TiltTeds.CenterY = CenterY
            Sensor.BaseTeds.Location = TextBoxLocation.Text
            Sensor.BaseTeds.UserStr = TextBoxUserStr.Text
            Sensor.WriteTedsToSensor()
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Tilt Sensor Setup")
        End Try
    End Sub
End Class
