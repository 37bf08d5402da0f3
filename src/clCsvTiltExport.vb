Public Class clCsvTiltExport
End Class
