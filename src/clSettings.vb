' Keeps settings as named sections of key/value string pairs held in growing arrays, where
' SectionCount and each section's ItemCount give how many entries are in use. PutItem overwrites
' or appends entries and marks the set dirty. GetItem looks entries up and falls back to a
' default. Save writes everything out as INI text and clears the dirty flag. Load and Save act
' only when the storage method is INI and do nothing for XML or REGISTRY.
Partial Public Class clSettings
    ''' <summary>
    ''' Set by every PutItem call and cleared only after SaveToIni has written the file.
    ''' </summary>
    Private IsDirty As Boolean
    Private FileName As String
    Private mStorageMethod As eStorageMethod
    Private SectionCount As Integer

    Private Structure tItem
        Dim Key As String
        Dim Value As String
    End Structure

    Private Structure tSection
        Dim SectionName As String
        Dim ItemCount As Integer
        Dim Item() As tItem
    End Structure

    Private Section() As tSection

    Public Sub New(ByVal StorageMethod As eStorageMethod, ByVal FileNameOrRootKey As String)
        mStorageMethod = StorageMethod
        ' For REGISTRY the second argument is not kept, so FileName stays Nothing.
        If StorageMethod <> eStorageMethod.REGISTRY Then
            FileName = FileNameOrRootKey
        End If
        SectionCount = 0
    End Sub

    Public Enum eStorageMethod
        INI
        XML
        REGISTRY
    End Enum

    Public Function Load()
        If mStorageMethod = eStorageMethod.INI Then
            LoadFromIni()
        End If
    End Function

    Public Function Save()
        If mStorageMethod = eStorageMethod.INI Then
            SaveToIni()
        End If
    End Function

    Private Function SaveToIni()
        Dim i, j As Integer
        ' Opening with append False replaces the whole file. Each section is preceded by a blank
        ' line, so section "Port" holding Baud=4800 is written as an empty line, "[Port]", then
        ' "Baud=4800".
        Dim myWriter As New System.IO.StreamWriter(FileName, False)
        For i = 0 To SectionCount - 1
            myWriter.WriteLine()
            myWriter.WriteLine("[" & Section(i).SectionName & "]")
            For j = 0 To Section(i).ItemCount - 1
                myWriter.WriteLine(Section(i).Item(j).Key & "=" & Section(i).Item(j).Value)
            Next
        Next
        myWriter.Close()

        IsDirty = False
    End Function

    Public Function GetItem(ByVal SectionName As String, _
                            ByVal Key As String, _
                            ByVal DefaultValue As String) As String
        Dim i, j As Integer
        For i = 0 To SectionCount - 1
            ' Only the first section with a matching name is searched. A missing key in that
            ' section returns the default at once, without looking at later sections.
            If Section(i).SectionName = SectionName Then
                For j = 0 To Section(i).ItemCount - 1
                    If Section(i).Item(j).Key = Key Then
                        Return Section(i).Item(j).Value
                    End If
                Next
                Return DefaultValue
            End If
        Next
        Return DefaultValue
    End Function

    Public Sub PutItem(ByVal SectionName As String, _
                       ByVal Key As String, _
                       ByVal Value As String)
        Dim i, j As Integer
        For i = 0 To SectionCount - 1
            If Section(i).SectionName = SectionName Then
                For j = 0 To Section(i).ItemCount - 1
                    If Section(i).Item(j).Key = Key Then
                        Section(i).Item(j).Value = Value
                        IsDirty = True
                        Exit Sub
                    End If
                Next
                ' The key was not found in the section, so it is appended: the count grows by one
                ' and Preserve keeps the earlier items.
                Section(i).ItemCount += 1
                ReDim Preserve Section(i).Item(Section(i).ItemCount - 1)
                Section(i).Item(Section(i).ItemCount - 1).Key = Key
                Section(i).Item(Section(i).ItemCount - 1).Value = Value
                IsDirty = True
                Exit Sub
            End If
        Next

        ' No section matched, so a new section is appended holding this one item.
        SectionCount += 1

        ReDim Preserve Section(SectionCount - 1)
        Section(SectionCount - 1).SectionName = SectionName
        Section(SectionCount - 1).ItemCount = 1
        ReDim Section(SectionCount - 1).Item(0)
        Section(SectionCount - 1).Item(0).Key = Key
        Section(SectionCount - 1).Item(0).Value = Value
        IsDirty = True
    End Sub
End Class
