Public Class fLog1404Setup
    Inherits System.Windows.Forms.Form

    Public Overloads Function ShowDialog(ByVal owner As IWin32Window, ByVal Sensor As clIXRARIX1404) As DialogResult
        Return MyBase.ShowDialog(owner)
    End Function
End Class
