Public Class fLog1404Setup
    Inherits System.Windows.Forms.Form

    Private Sensor As clIXRARIX1404

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ' # Read the TEDS from the logger and show it for editing, with the channels it has to choose the logged ones from ...
    ' # The unit list holds seconds and minutes, in the order of eLogIntervalUnits, the units the 1404 can store.
    Public Overloads Function ShowDialog(ByVal owner As IWin32Window, ByVal Sensor As clIXRARIX1404) As DialogResult
        Me.Sensor = Sensor
        Sensor.ReadTedsFromSensor()
        LabelInfo.Text = "Serial " & Sensor.BaseTeds.Serial & ", calibrated " & Sensor.BaseTeds.CalDate.ToString("yyyy-MM-dd")
        TextBoxLocation.Text = Sensor.BaseTeds.Location
        TextBoxUserStr.Text = Sensor.BaseTeds.UserStr
        TextBoxInterval.Text = Sensor.LoggerTeds.LogIntervalValue.ToString
        ComboBoxUnit.SelectedIndex = Sensor.LoggerTeds.LogIntervalUnit
        CheckedListBoxChannels.Items.Clear()
        For Each Channel As clIXRARIXLogger.eLogSensor In [Enum].GetValues(GetType(clIXRARIXLogger.eLogSensor))
            If (Sensor.LoggerTeds.ChannelsAvail And Channel) <> 0 Then CheckedListBoxChannels.Items.Add(Channel, (Sensor.LoggerTeds.LogSensors And Channel) <> 0)
        Next
        Return MyBase.ShowDialog(owner)
    End Function

    ' # Write the edited values to the logger; a number that does not parse or a failed write keeps the dialog open ...
    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Dim Channels As clIXRARIXLogger.eLogSensor = 0
        For Each Channel As clIXRARIXLogger.eLogSensor In CheckedListBoxChannels.CheckedItems
            Channels = Channels Or Channel
        Next
        Try
            Sensor.LoggerTeds.LogIntervalValue = Integer.Parse(TextBoxInterval.Text)
            Sensor.LoggerTeds.LogIntervalUnit = ComboBoxUnit.SelectedIndex
            Sensor.LoggerTeds.LogSensors = Channels
            Sensor.BaseTeds.Location = TextBoxLocation.Text
            Sensor.BaseTeds.UserStr = TextBoxUserStr.Text
            Sensor.WriteTedsToSensor()
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Logger Setup")
        End Try
    End Sub
End Class
