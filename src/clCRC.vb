''' <summary>
''' CRC-32 (polynomial EDB88320, start and final XOR FFFFFFFF) of a byte array or of a string's
''' character codes. The result is the 32 bits as Integer; callers format it as hex.
''' </summary>
Public Class clCRC
    Private Shared Table() As UInteger

    Public Function CalcCRC32(ByVal Data() As Byte) As Integer
        Dim crc As UInteger = &HFFFFFFFFUI
        If Table Is Nothing Then MakeTable()
        For Each b As Byte In Data
            crc = (crc >> 8) Xor Table(CInt((crc Xor b) And &HFFUI))
        Next
        Return BitConverter.ToInt32(BitConverter.GetBytes(crc Xor &HFFFFFFFFUI), 0)
    End Function

    Public Function CalcCRC32(ByVal Text As String) As Integer
        Dim Data(Text.Length - 1) As Byte
        For i As Integer = 0 To Text.Length - 1
            Data(i) = CByte(Asc(Text.Chars(i)) And &HFF)
        Next
        Return CalcCRC32(Data)
    End Function

    Private Shared Sub MakeTable()
        Dim t(255) As UInteger
        For n As Integer = 0 To 255
            Dim c As UInteger = CUInt(n)
            For k As Integer = 0 To 7
                If (c And 1UI) <> 0 Then
                    c = &HEDB88320UI Xor (c >> 1)
                Else
                    c = c >> 1
                End If
            Next
            t(n) = c
        Next
        Table = t
    End Sub
End Class
