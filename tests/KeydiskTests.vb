''' <summary>
''' Runs the shared drive tests on a drive named by KEYDISK_DRIVE, with XHWY_DRIVE cleared, and
''' checks the drive letter, a key round trip, the protection options and removal.
''' </summary>
Public Class KeydiskTests
    Inherits DriveTest

    Public Sub New()
        MyBase.New("KEYDISK_DRIVE", "XHWY_DRIVE")
    End Sub

    <Fact>
    Public Sub GivesTheDriveLetter()
        ' The drive folder is named e, yet the letter comes back upper-case with a colon.
        Assert.Equal("E:", FoundWriter().GetManualDisk(sErr))
    End Sub

    <Fact>
    Public Sub ReadsBackTheWrittenKey()
        Dim writer As IWriter = FoundWriter()
        ' WriteKey pads the key with zeros to the whole key area, which ReadKey trims.
        Assert.True(writer.WriteKey("secret密钥", sErr))
        Assert.Equal("secret密钥", writer.ReadKey(sErr))
    End Sub

    <Fact>
    Public Sub SetsProtectionForTheUserAndManagerOptionsOnly()
        Dim writer As IWriter = FoundWriter()
        Assert.True(writer.SetProtect(1, sErr))
        Assert.False(writer.SetProtect(2, sErr))
        Assert.Equal("设置写保护属性出错 ！ ", sErr)
    End Sub

    <Fact>
    Public Sub NoticesTheDriveIsRemoved()
        AssertRemovalNoticed(FoundWriter())
    End Sub
End Class
