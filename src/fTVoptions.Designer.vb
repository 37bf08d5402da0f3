Partial Class fTVoptions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxPort As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TextBoxBusScanMax As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBoxRootDir As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TextBoxTestTemplate As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TextBoxDefaultReadTime As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TextBoxCalWarnInterval As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TextBoxRoundStyle As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxQuickLook As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxServer As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.ComboBoxPort = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.TextBoxBusScanMax = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.TextBoxRootDir = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.TextBoxTestTemplate = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.TextBoxDefaultReadTime = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.TextBoxCalWarnInterval = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.TextBoxRoundStyle = New System.Windows.Forms.TextBox
        Me.CheckBoxQuickLook = New System.Windows.Forms.CheckBox
        Me.CheckBoxServer = New System.Windows.Forms.CheckBox
        Me.ButtonOK = New System.Windows.Forms.Button
        Me.ButtonCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Bus port:"
        '
        'ComboBoxPort
        '
        Me.ComboBoxPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxPort.Items.AddRange(New Object() {"COM1", "COM2", "USB", "HID", "WLU4"})
        Me.ComboBoxPort.Location = New System.Drawing.Point(136, 12)
        Me.ComboBoxPort.Name = "ComboBoxPort"
        Me.ComboBoxPort.Size = New System.Drawing.Size(240, 20)
        Me.ComboBoxPort.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(120, 16)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Bus scan max:"
        '
        'TextBoxBusScanMax
        '
        Me.TextBoxBusScanMax.Location = New System.Drawing.Point(136, 40)
        Me.TextBoxBusScanMax.Name = "TextBoxBusScanMax"
        Me.TextBoxBusScanMax.Size = New System.Drawing.Size(240, 20)
        Me.TextBoxBusScanMax.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 71)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(120, 16)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Root directory:"
        '
        'TextBoxRootDir
        '
        Me.TextBoxRootDir.Location = New System.Drawing.Point(136, 68)
        Me.TextBoxRootDir.Name = "TextBoxRootDir"
        Me.TextBoxRootDir.Size = New System.Drawing.Size(240, 20)
        Me.TextBoxRootDir.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 99)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(120, 16)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Test name template:"
        '
        'TextBoxTestTemplate
        '
        Me.TextBoxTestTemplate.Location = New System.Drawing.Point(136, 96)
        Me.TextBoxTestTemplate.Name = "TextBoxTestTemplate"
        Me.TextBoxTestTemplate.Size = New System.Drawing.Size(240, 20)
        Me.TextBoxTestTemplate.TabIndex = 7
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 127)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(120, 16)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Default read time:"
        '
        'TextBoxDefaultReadTime
        '
        Me.TextBoxDefaultReadTime.Location = New System.Drawing.Point(136, 124)
        Me.TextBoxDefaultReadTime.Name = "TextBoxDefaultReadTime"
        Me.TextBoxDefaultReadTime.Size = New System.Drawing.Size(240, 20)
        Me.TextBoxDefaultReadTime.TabIndex = 9
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 155)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(120, 16)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Cal. warn interval:"
        '
        'TextBoxCalWarnInterval
        '
        Me.TextBoxCalWarnInterval.Location = New System.Drawing.Point(136, 152)
        Me.TextBoxCalWarnInterval.Name = "TextBoxCalWarnInterval"
        Me.TextBoxCalWarnInterval.Size = New System.Drawing.Size(240, 20)
        Me.TextBoxCalWarnInterval.TabIndex = 11
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(8, 183)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(120, 16)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "Bubble round style:"
        '
        'TextBoxRoundStyle
        '
        Me.TextBoxRoundStyle.Location = New System.Drawing.Point(136, 180)
        Me.TextBoxRoundStyle.Name = "TextBoxRoundStyle"
        Me.TextBoxRoundStyle.Size = New System.Drawing.Size(240, 20)
        Me.TextBoxRoundStyle.TabIndex = 13
        '
        'CheckBoxQuickLook
        '
        Me.CheckBoxQuickLook.Location = New System.Drawing.Point(136, 208)
        Me.CheckBoxQuickLook.Name = "CheckBoxQuickLook"
        Me.CheckBoxQuickLook.Size = New System.Drawing.Size(240, 20)
        Me.CheckBoxQuickLook.TabIndex = 14
        Me.CheckBoxQuickLook.Text = "Quick look after readout"
        '
        'CheckBoxServer
        '
        Me.CheckBoxServer.Location = New System.Drawing.Point(136, 236)
        Me.CheckBoxServer.Name = "CheckBoxServer"
        Me.CheckBoxServer.Size = New System.Drawing.Size(240, 20)
        Me.CheckBoxServer.TabIndex = 15
        Me.CheckBoxServer.Text = "TVserver"
        '
        'ButtonOK
        '
        Me.ButtonOK.Location = New System.Drawing.Point(216, 272)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(76, 24)
        Me.ButtonOK.TabIndex = 16
        Me.ButtonOK.Text = "OK"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(300, 272)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(76, 24)
        Me.ButtonCancel.TabIndex = 17
        Me.ButtonCancel.Text = "Cancel"
        '
        'fTVoptions
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(384, 304)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ComboBoxPort)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TextBoxBusScanMax)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextBoxRootDir)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TextBoxTestTemplate)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TextBoxDefaultReadTime)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.TextBoxCalWarnInterval)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.TextBoxRoundStyle)
        Me.Controls.Add(Me.CheckBoxQuickLook)
        Me.Controls.Add(Me.CheckBoxServer)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.ButtonCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fTVoptions"
        Me.Text = "Options"
        Me.ResumeLayout(False)

    End Sub

End Class
