Imports Microsoft.Win32
Imports System
Imports System.IO

Public Class fLicensePC
    Inherits System.Windows.Forms.Form

    Public ReadOnly Property WindowsProductId() As String
        Get
            Dim regkey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion")
            Return regkey.GetValue("ProductID")
        End Get
    End Property

    'Info du Hard dependant
    Private Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal RootPathName As String, ByVal VolumeNameBuffer As System.Text.StringBuilder, ByVal VolumeNameSize As Integer, ByRef VolumeSerialNumber As Integer, ByRef MaximumComponentLength As Integer, ByRef FileSystemFlags As Integer, ByVal FileSystemNameBuffer As System.Text.StringBuilder, ByVal FileSystemNameSize As Integer) As Boolean
    Public ReadOnly Property DiskSerial(ByVal Drive As String) As Integer
        Get
            Dim VolumeName As New System.Text.StringBuilder(256)
            Dim MaximumComponenlLenght, FileSystemFlags As Integer
            Dim FileSystemName As New System.Text.StringBuilder(256)
            Dim VolumeSerialNumber As Integer
            GetVolumeInformation(Drive, VolumeName, VolumeName.Capacity, VolumeSerialNumber, MaximumComponenlLenght, FileSystemFlags, FileSystemName, FileSystemName.Capacity)
            Return VolumeSerialNumber
        End Get
    End Property
    Public ReadOnly Property SysDirCreationDate() As DateTime
        Get
            Dim Di As New DirectoryInfo(Environment.SystemDirectory)
            Return Di.CreationTime
        End Get
    End Property


    ''' <summary>
    ''' Builds a lock from this machine's system-drive volume serial and the application name, then
    ''' accepts the key stored in the registry if it matches. Otherwise it asks the user once for a
    ''' key and saves it only if that key matches. With serial 1234 and AppName "Calc", the lock is
    ''' the CRC32 of "1234Calc" as 8 hex digits.
    ''' </summary>
    Public Function CheckLicense(ByVal AppName As String) As Boolean
        'Cree le lock
        Dim Lock As String
        Dim Key As String
        ' The Integer serial is joined with & as a decimal string, so the lock depends on both the
        ' drive and the name passed in.
        Lock = Me.CalcLock(Me.DiskSerial(Environment.SystemDirectory.Substring(0, 3) & "\") & AppName)
        'lit la clef stockee dans la base de registre
        Key = Me.LicenseKeyReadFromRegistry()

        If Not (Me.IsLicenseValid(Lock, Key)) Then
            'Si la clef n'est pas bonne alors demande de rentrer la bonne clef
            Key = Me.PromtLicense(Lock)
            If Not (Me.IsLicenseValid(Lock, Key)) Then
                'Si la nouvelle clef n'est toujours pas bonne alors retourner False
                Return False
            Else
                'sinon stocker la nouvelle clef dans le registre
                Me.LicenseKeyWriteToRegistry(Key)
            End If
        End If
        Return True
    End Function

    Public Sub LicenseKeyWriteToRegistry(ByVal key As String)
        ' CreateSubKey opens the per-product key or creates it, using the same path that
        ' LicenseKeyReadFromRegistry reads.
        Dim RegPicoKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\IXRARIX\" & Application.ProductName)
        RegPicoKey.SetValue("LicenseKey", key.ToString)
    End Sub

    Public Function LicenseKeyReadFromRegistry() As String
        Dim RegPicoKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\IXRARIX\" & Application.ProductName)
        If Not (RegPicoKey Is Nothing) Then
            ' If the value is missing, "" comes back, which IsLicenseValid rejects because its
            ' length is not 12.
            Return RegPicoKey.GetValue("LicenseKey", "")
        Else
            Return ""
        End If
    End Function

    Public Function CalcLock(ByVal SourceString As String) As String
        Dim CRC32 As New clCRC
        Dim Code As Integer
        Code = CRC32.CalcCRC32(SourceString)
        ' "X8" always gives 8 hex digits, including for negative CRC values. IsLicenseValid and
        ' PromtLicense depend on that fixed length.
        Return (Code.ToString("X8"))
    End Function

    ''' <summary>
    ''' A key is 12 hex characters: two free digits, the CRC32 of the lock in positions 2 to 9, one
    ''' free digit, and then a check digit.
    ''' </summary>
    Public Function IsLicenseValid(ByVal Lock As String, ByVal Key As String) As Boolean
        Dim CRC32 As New clCRC
        Dim Code As Integer
        Dim str_Code As String
        Dim Param As Integer

        'Verifie que la clef a une bonne longueur
        If Not (Key.Length = 12) Then Return False


        Code = CRC32.CalcCRC32(Lock)
        str_Code = Code.ToString("X8")
        'Verifie que le lock code match a la clef
        If Not (str_Code = Key.Substring(2, 8)) Then Return (False)

        Param = Integer.Parse(Key.Substring(0, 1), Globalization.NumberStyles.AllowHexSpecifier)
        Param = Param + Integer.Parse(Key.Substring(1, 1), Globalization.NumberStyles.AllowHexSpecifier)
        Param = Param + Integer.Parse(Key.Substring(10, 1), Globalization.NumberStyles.AllowHexSpecifier)
        ' The check digit is the sum of the three free digits mod 16. For free digits 3, A and 7:
        ' 3+10+7=20, and 20 mod 16 = 4, so the last character must be 4.
        Param = Param Mod 16
        If Not (Integer.Parse(Key.Substring(11, 1), Globalization.NumberStyles.AllowHexSpecifier) = Param) Then Return (False)

        Return (True)
    End Function

    ''' <summary>
    ''' Produces a key that passes IsLicenseValid for the same lock, with three random digits so
    ''' that one lock can have many valid keys.
    ''' </summary>
    Public Function MakeLicenseKey(ByVal Lock As String) As String
        Dim CRC32 As New clCRC
        Dim Code As Integer
        Dim Param As Integer
        Dim Result As String

        Randomize()
        ' Int(16 * Rnd()) yields 0 to 15, so each free digit is a single hex character.
        Code = CInt(Int(16 * Rnd()))
        Param = Code
        Result = Code.ToString("X1")

        Code = CInt(Int(16 * Rnd()))
        Param += Code
        Result &= Code.ToString("X1")

        Code = CRC32.CalcCRC32(Lock)
        Result &= Code.ToString("X8")

        Code = CInt(Int(16 * Rnd()))
        Param += Code
        Result &= Code.ToString("X1")

        Param = Param Mod 16
        Result &= Param.ToString("X1")

        Return (Result)
    End Function

    Public Function PromtLicense(ByVal lock As String) As String
        Me.TextBox1.Text = ""
        Me.TextBox2.Text = ""
        Me.TextBox3.Text = ""
        ' The 8-character lock is shown as two 4-character halves. The three entry boxes give
        ' 4+4+4 characters, matching the 12-character key length.
        Me.TextBox5.Text = lock.Substring(0, 4)
        Me.TextBox6.Text = lock.Substring(4, 4)
        If (Me.ShowDialog = DialogResult.OK) Then Return (Me.TextBox1.Text & Me.TextBox2.Text & Me.TextBox3.Text)
        Return ""
    End Function

    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        Dim res As Int16
        Try
            ' Four hex digits always fit an Int16 with AllowHexSpecifier, so an exception here
            ' means empty or non-hex text. That turns the box red.
            res = Short.Parse(Me.TextBox1.Text, Globalization.NumberStyles.AllowHexSpecifier)
            Me.TextBox1.BackColor = Color.White
            ' When the group is full, focus moves to the next box so the key can be typed in one
            ' pass.
            If Me.TextBox1.Text.Length = 4 Then Me.TextBox2.Focus()
        Catch
            Me.TextBox1.BackColor = Color.Red
        End Try
    End Sub

    Private Sub TextBox2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox2.TextChanged
        Dim res As Int16
        Try
            res = Short.Parse(Me.TextBox2.Text, Globalization.NumberStyles.AllowHexSpecifier)
            Me.TextBox2.BackColor = Color.White
            If Me.TextBox2.Text.Length = 4 Then Me.TextBox3.Focus()
        Catch
            Me.TextBox2.BackColor = Color.Red
        End Try
    End Sub

    Private Sub TextBox3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox3.TextChanged
        Dim res As Int16
        Try
            res = Short.Parse(Me.TextBox3.Text, Globalization.NumberStyles.AllowHexSpecifier)
            Me.TextBox3.BackColor = Color.White
            ' The last group moves focus to Button1 instead of another text box.
            If Me.TextBox3.Text.Length = 4 Then Me.Button1.Focus()
        Catch
            Me.TextBox3.BackColor = Color.Red
        End Try
    End Sub
    ''' <summary>
    ''' Writes each character of the prefixed string as two bytes, followed by a 4-byte CRC32 of
    ''' those bytes. ReadLockedString reverses this.
    ''' </summary>
    Public Sub MakeLockedBinFile(ByVal Filename As String, ByVal LockString As String)
        Dim lon1 As Integer
        Dim NotDoneString As String
        Dim StringData() As Byte
        Dim Crc32 As New clCRC
        Dim fs As New FileStream(Filename, FileMode.Create)
        Dim bw As New BinaryWriter(fs)

        NotDoneString = "wkRs3y#" & LockString
        ReDim StringData(2 * NotDoneString.Length - 1)
        For lon1 = 0 To NotDoneString.Length - 1
            ' The first byte holds code\3 and the second holds the remainder. For 'A' (65) that
            ' gives 21 and 44, which add back to 65.
            StringData((2 * lon1)) = Asc(NotDoneString.Chars(lon1)) \ 3
            StringData((2 * lon1 + 1)) = Asc(NotDoneString.Chars(lon1)) - StringData((2 * lon1))
        Next

        bw.Write(StringData)
        bw.Write(Crc32.CalcCRC32(StringData))

        bw.Close()
    End Sub

    Public Function ReadLockedString(ByVal Filename As String) As String
        Dim FileSize As Integer
        Dim lon1 As Integer
        Dim NotDoneString As String
        Dim StringData() As Byte
        Dim Crc32 As New clCRC
        Dim InCrc32 As Integer
        Dim fs As New FileStream(Filename, FileMode.Open)
        Dim br As New BinaryReader(fs)

        ' The last 4 bytes are the CRC written by MakeLockedBinFile. Everything before them is the
        ' encoded data.
        FileSize = fs.Length - 4
        ReDim StringData(FileSize)

        StringData = br.ReadBytes(FileSize)
        InCrc32 = br.ReadInt32()

        br.Close()

        ' Any change to the data bytes or the CRC yields "" instead of a string.
        If Not (Crc32.CalcCRC32(StringData) = InCrc32) Then
            Return ""
        End If

        NotDoneString = ""
        ' Starts at byte 14 to skip the 7-character prefix, which takes two bytes per character.
        ' Each pair is summed back into one character.
        For lon1 = 14 To FileSize - 1 Step 2
            NotDoneString += Chr(StringData((lon1)) + StringData((lon1 + 1)))
        Next
        Return NotDoneString
    End Function

End Class
