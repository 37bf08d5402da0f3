Partial Class fBeltSetup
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
    Friend WithEvents LabelInfo As System.Windows.Forms.Label
    Friend WithEvents LabelLocation As System.Windows.Forms.Label
    Friend WithEvents TextBoxLocation As System.Windows.Forms.TextBox
    Friend WithEvents LabelUserStr As System.Windows.Forms.Label
    Friend WithEvents TextBoxUserStr As System.Windows.Forms.TextBox
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.LabelInfo = New System.Windows.Forms.Label
        Me.LabelLocation = New System.Windows.Forms.Label
        Me.TextBoxLocation = New System.Windows.Forms.TextBox
        Me.LabelUserStr = New System.Windows.Forms.Label
        Me.TextBoxUserStr = New System.Windows.Forms.TextBox
        Me.ButtonOK = New System.Windows.Forms.Button
        Me.ButtonCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'LabelInfo
        '
        Me.LabelInfo.Location = New System.Drawing.Point(8, 8)
        Me.LabelInfo.Name = "LabelInfo"
        Me.LabelInfo.Size = New System.Drawing.Size(232, 16)
        Me.LabelInfo.TabIndex = 0
        '
        'LabelLocation
        '
        Me.LabelLocation.Location = New System.Drawing.Point(8, 35)
        Me.LabelLocation.Name = "LabelLocation"
        Me.LabelLocation.Size = New System.Drawing.Size(104, 16)
        Me.LabelLocation.TabIndex = 1
        Me.LabelLocation.Text = "Location"
        '
        'TextBoxLocation
        '
        Me.TextBoxLocation.Location = New System.Drawing.Point(112, 32)
        Me.TextBoxLocation.Name = "TextBoxLocation"
        Me.TextBoxLocation.Size = New System.Drawing.Size(128, 20)
        Me.TextBoxLocation.TabIndex = 2
        '
        'LabelUserStr
        '
        Me.LabelUserStr.Location = New System.Drawing.Point(8, 63)
        Me.LabelUserStr.Name = "LabelUserStr"
        Me.LabelUserStr.Size = New System.Drawing.Size(104, 16)
        Me.LabelUserStr.TabIndex = 3
        Me.LabelUserStr.Text = "User text"
        '
        'TextBoxUserStr
        '
        Me.TextBoxUserStr.Location = New System.Drawing.Point(112, 60)
        Me.TextBoxUserStr.Name = "TextBoxUserStr"
        Me.TextBoxUserStr.Size = New System.Drawing.Size(128, 20)
        Me.TextBoxUserStr.TabIndex = 4
        '
        'ButtonOK
        '
        Me.ButtonOK.Location = New System.Drawing.Point(84, 92)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 5
        Me.ButtonOK.Text = "OK"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(165, 92)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 6
        Me.ButtonCancel.Text = "Cancel"
        '
        'fBeltSetup
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(248, 123)
        Me.Controls.Add(Me.LabelInfo)
        Me.Controls.Add(Me.LabelLocation)
        Me.Controls.Add(Me.TextBoxLocation)
        Me.Controls.Add(Me.LabelUserStr)
        Me.Controls.Add(Me.TextBoxUserStr)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.ButtonCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fBeltSetup"
        Me.Text = "Belt Sensor Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
