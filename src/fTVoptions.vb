Public Class fTVoptions
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Settings As clSettings
    Public Core As clIXRARIX1400Core
    Public Bif As clIXRARIX1400Bif

    ' # Each time the dialog is shown: the settings the program reads, with the defaults it uses for missing keys ...
    Private Sub fTVoptions_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Not Visible Then Exit Sub
        ComboBoxPort.Text = Settings.GetItem("BUSIF", "PORT", "COM1")
        TextBoxBusScanMax.Text = Settings.GetItem("BUSIF", "BUSSCANMAX", "9")
        TextBoxRootDir.Text = Settings.GetItem("TILTVIEW", "ROOTDIR", Application.StartupPath)
        TextBoxTestTemplate.Text = Settings.GetItem("TILTVIEW", "TESTTEMPLATE", "???")
        TextBoxDefaultReadTime.Text = Settings.GetItem("TEMP/HUMI", "DEFAULTREADTIME", "4 h")
        TextBoxCalWarnInterval.Text = Settings.GetItem("TEMP/HUMI", "CALWARNINTERVAL", "1")
        TextBoxRoundStyle.Text = Settings.GetItem("BUBBLE", "ROUNDSTYLE", "0.1")
        CheckBoxQuickLook.Checked = Settings.GetItem("TEMP/HUMI", "QUICKLOOK", "ON") = "ON"
        CheckBoxServer.Checked = Settings.GetItem("DUPOS", "SERVER", "OFF") = "ON"
    End Sub

    ' # OK: a changed port is opened first, then everything goes into Settings ...
    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Dim ScanLimit As Integer
        ' On a bad scan limit or a port that does not open, the dialog stays open and nothing is
        ' stored. The old port is closed by then.
        Try
            ScanLimit = Integer.Parse(TextBoxBusScanMax.Text)
            If ComboBoxPort.Text <> Settings.GetItem("BUSIF", "PORT", "COM1") Then
                Bif.Close()
                Bif.Open(ComboBoxPort.Text)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Options")
            Exit Sub
        End Try
        Settings.PutItem("BUSIF", "PORT", ComboBoxPort.Text)
        Settings.PutItem("BUSIF", "BUSSCANMAX", TextBoxBusScanMax.Text)
        Settings.PutItem("TILTVIEW", "ROOTDIR", TextBoxRootDir.Text)
        Settings.PutItem("TILTVIEW", "TESTTEMPLATE", TextBoxTestTemplate.Text)
        Settings.PutItem("TEMP/HUMI", "QUICKLOOK", IIf(CheckBoxQuickLook.Checked, "ON", "OFF"))
        Settings.PutItem("TEMP/HUMI", "DEFAULTREADTIME", TextBoxDefaultReadTime.Text)
        Settings.PutItem("TEMP/HUMI", "CALWARNINTERVAL", TextBoxCalWarnInterval.Text)
        Settings.PutItem("BUBBLE", "ROUNDSTYLE", TextBoxRoundStyle.Text)
        Settings.PutItem("DUPOS", "SERVER", IIf(CheckBoxServer.Checked, "ON", "OFF"))
        Core.BusScanUpperLimit = ScanLimit
        DialogResult = DialogResult.OK
    End Sub
End Class
