Public Class fBeltSetup
    Inherits System.Windows.Forms.Form

    Private Sensor As clIXRARIX1403

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ' # Read the TEDS from the sensor and show it for editing ...
    Public Overloads Function ShowDialog(ByVal owner As IWin32Window, ByVal Sensor As clIXRARIX1403) As DialogResult
        Me.Sensor = Sensor
        Sensor.ReadTedsFromSensor()
        LabelInfo.Text = "Serial " & Sensor.BaseTeds.Serial & ", calibrated " & Sensor.BaseTeds.CalDate.ToString("yyyy-MM-dd")
        TextBoxLocation.Text = Sensor.BaseTeds.Location
        TextBoxUserStr.Text = Sensor.BaseTeds.UserStr
        Return MyBase.ShowDialog(owner)
    End Function

    ' # Write the edited values to the sensor; a failed write keeps the dialog open ...
    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Try
            Sensor.BaseTeds.Location = TextBoxLocation.Text
            Sensor.BaseTeds.UserStr = TextBoxUserStr.Text
            Sensor.WriteTedsToSensor()
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Belt Sensor Setup")
        End Try
    End Sub
End Class
