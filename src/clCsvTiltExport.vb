''' <summary>
''' Writes the readings of one tilt sensor to its own CSV file under the root directory, with a few
''' header lines naming the sensor, then one "time;X;Y;temperature" row per reading.
''' </summary>
Public Class clCsvTiltExport
    Private sw As System.IO.StreamWriter

    Public Sub New(ByVal RootPath As String, ByVal TypeString As String, ByVal Sensor As clIXRARIXTiltSensor)
        Dim s As String = RootPath
        If Not s.EndsWith("\") Then s = s + "\"
        System.IO.Directory.CreateDirectory(s)
        ' One file per sensor and start, e.g. "1402A7F3_20260101-120000.csv".
        s = s + TypeString + Sensor.BaseTeds.Serial + "_" + Now.ToString("yyyyMMdd-HHmmss") + ".csv"
        sw = New System.IO.StreamWriter(s)
        sw.WriteLine("Sensor;" + TypeString + Sensor.BaseTeds.Serial + ";;")
        sw.WriteLine("Location;" + Sensor.BaseTeds.Location + ";;")
        sw.WriteLine("ID;" + Sensor.BaseTeds.UserStr + ";;")
        sw.WriteLine("Time;X Degree;Y Degree;Degree C")
    End Sub

    ' # One row per TiltMeasured event; numbers use the current culture's decimal separator.
    Public Sub WriteReading(ByVal SensorIndex As Integer, ByVal TiltByX As Single, ByVal TiltByY As Single, ByVal Temperature As Single)
        sw.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + ";" + TiltByX.ToString("F01") + ";" + TiltByY.ToString("F01") + ";" + Temperature.ToString("F01"))
    End Sub

    Public Sub Close()
        sw.Close()
    End Sub
End Class
