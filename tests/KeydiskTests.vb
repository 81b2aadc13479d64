Public Class KeydiskTests
    Inherits DriveTest

    Public Sub New()
        MyBase.New("KEYDISK_DRIVE", "XHWY_DRIVE")
    End Sub

    <Fact>
    Public Sub GivesTheDriveLetter()
        Assert.Equal("E:", FoundWriter().GetManualDisk(sErr))
    End Sub

    <Fact>
    Public Sub ReadsBackTheWrittenKey()
        Dim writer As IWriter = FoundWriter()
        Assert.True(writer.WriteKey("secret", sErr))
        ' ReadKey's 1025-byte buffer keeps the key area's zero padding.
        Assert.Equal("secret" & New String(Chr(0), 1019), writer.ReadKey(sErr))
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
