Public Class fTiltSetup
    Inherits System.Windows.Forms.Form

    Public Overloads Function ShowDialog(ByVal owner As IWin32Window, ByVal Sensor As clIXRARIXTiltSensor) As DialogResult
        Return MyBase.ShowDialog(owner)
    End Function
End Class
