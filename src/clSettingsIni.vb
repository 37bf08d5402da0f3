Partial Public Class clSettings
    ''' <summary>
    ''' Reads what SaveToIni writes: "[Section]" lines open a section, "Key=Value" lines add an
    ''' item to it (the value is everything after the first "="). Blank lines are skipped.
    ''' </summary>
    Private Function LoadFromIni()
        Dim Line, SectionName As String
        Dim idx As Integer
        Dim myReader As New System.IO.StreamReader(FileName)
        SectionCount = 0
        Erase Section
        SectionName = ""
        Line = myReader.ReadLine()
        Do While Line IsNot Nothing
            If Line.StartsWith("[") And Line.EndsWith("]") Then
                SectionName = Line.Substring(1, Line.Length - 2)
            Else
                idx = Line.IndexOf("=")
                If idx > 0 Then PutItem(SectionName, Line.Substring(0, idx), Line.Substring(idx + 1))
            End If
            Line = myReader.ReadLine()
        Loop
        myReader.Close()
        IsDirty = False
    End Function
End Class
