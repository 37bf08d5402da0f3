''' <summary>
''' Checks three separate pieces. The settings test saves four items into an INI file with their
''' sections interleaved, then loads them into a second clSettings. It expects several things to
''' survive: values containing '=' or ',', and a key with a space. It expects defaults for a missing
''' key or section, and a byte-identical file when saved again, with BUSSCANMAX grouped under BUSIF
''' ahead of TILTVIEW. The CRC test expects the string and byte-array overloads of CalcCRC32 to
''' agree, and an empty string to give 0. The licence test derives a lock code and its CRC, then
''' expects IsLicenseValid to refuse a wrong check digit, a short key, an empty key and a zero CRC
''' part.
''' </summary>
Public Class SettingsAndLicenceTests

    <Fact>
    Public Sub SavedSettingsComeBackByLoadInOrder()
        Dim file As String = Path.GetTempFileName()
        Dim s As New clSettings(clSettings.eStorageMethod.INI, file)
        s.PutItem("BUSIF", "PORT", "USB")
        s.PutItem("TILTVIEW", "ROOTDIR", "C:\Data=1")
        s.PutItem("BUSIF", "BUSSCANMAX", "5")
        s.PutItem("BELTTOPLEFT", "Front axle", "10,20")
        s.Save()
        Dim r As New clSettings(clSettings.eStorageMethod.INI, file)
        r.Load()
        Assert.Equal("USB", r.GetItem("BUSIF", "PORT", "COM1"))
        Assert.Equal("5", r.GetItem("BUSIF", "BUSSCANMAX", "9"))
        Assert.Equal("C:\Data=1", r.GetItem("TILTVIEW", "ROOTDIR", ""))
        Assert.Equal("10,20", r.GetItem("BELTTOPLEFT", "Front axle", ""))
        Assert.Equal("dflt", r.GetItem("BUSIF", "UNKNOWN", "dflt"))
        Assert.Equal("dflt", r.GetItem("NOSECTION", "PORT", "dflt"))
        ' Written again, the file is the same: sections and keys keep their order.
        Dim first As String = IO.File.ReadAllText(file)
        r.Save()
        Assert.Equal(first, IO.File.ReadAllText(file))
        Assert.Equal(Environment.NewLine & "[BUSIF]" & Environment.NewLine & "PORT=USB" & Environment.NewLine & "BUSSCANMAX=5", first.Substring(0, first.IndexOf("[TILTVIEW]") - Environment.NewLine.Length * 2))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Crc32OfKnownInputs()
        Dim crc As New clCRC
        Assert.Equal("CBF43926", crc.CalcCRC32("123456789").ToString("X8"))
        Assert.Equal("CBF43926", crc.CalcCRC32(System.Text.Encoding.ASCII.GetBytes("123456789")).ToString("X8"))
        Assert.Equal(0, crc.CalcCRC32(""))
    End Sub

    <Fact>
    Public Sub LicenceKeyRulesRefuseWrongKeys()
        Dim lic As New fLicensePC
        Dim lockCode As String = lic.CalcLock("1234TiltView2006")
        Dim crc As String = New clCRC().CalcCRC32(lockCode).ToString("X8")
        ' No valid key is built: each one breaks one rule. Check digit (1 + 2 + 3) Mod 16 = 6.
        Assert.False(lic.IsLicenseValid(lockCode, "12" & crc & "37"))
        Assert.False(lic.IsLicenseValid(lockCode, "12" & crc & "3"))
        Assert.False(lic.IsLicenseValid(lockCode, ""))
        Assert.False(lic.IsLicenseValid(lockCode, "120000000036"))
    End Sub
End Class
