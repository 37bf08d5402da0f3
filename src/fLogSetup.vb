Public Class fLogSetup
    Inherits System.Windows.Forms.Form

    Private Sensor As clIXRARIX1401H

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ' # Read the TEDS from the logger and show it for editing; the unit list is in the order of eLogIntervalUnits ...
    Public Overloads Function ShowDialog(ByVal owner As IWin32Window, ByVal Sensor As clIXRARIX1401H) As DialogResult
        Me.Sensor = Sensor
        Sensor.ReadTedsFromSensor()
        LabelInfo.Text = "Serial " & Sensor.BaseTeds.Serial & ", calibrated " & Sensor.BaseTeds.CalDate.ToString("yyyy-MM-dd")
        TextBoxLocation.Text = Sensor.BaseTeds.Location
        TextBoxUserStr.Text = Sensor.BaseTeds.UserStr
        TextBoxInterval.Text = Sensor.Teds1401H.LogIntervalValue.ToString
        ComboBoxUnit.SelectedIndex = Sensor.Teds1401H.LogIntervalUnit
        Return MyBase.ShowDialog(owner)
    End Function

    ' # Write the edited values to the logger; a number that does not parse or a failed write keeps the dialog open ...
    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Try
            Sensor.Teds1401H.LogIntervalValue = Integer.Parse(TextBoxInterval.Text)
            Sensor.Teds1401H.LogIntervalUnit = ComboBoxUnit.SelectedIndex
            Sensor.BaseTeds.Location = TextBoxLocation.Text
            Sensor.BaseTeds.UserStr = TextBoxUserStr.Text
            Sensor.WriteTedsToSensor()
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Logger Setup")
        End Try
    End Sub
End Class
