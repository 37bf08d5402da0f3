Public Class fBeltSetup
    Inherits System.Windows.Forms.Form

    Public Overloads Function ShowDialog(ByVal owner As IWin32Window, ByVal Sensor As clIXRARIX1403) As DialogResult
        Return MyBase.ShowDialog(owner)
    End Function
End Class
