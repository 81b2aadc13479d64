Public Class XhwyTests
    Inherits DriveTest

    Public Sub New()
        MyBase.New("XHWY_DRIVE", "KEYDISK_DRIVE", "E", "F")
    End Sub

    <Fact>
    Public Sub GivesTheFirstLunThatSetProtectLeftWritable()
        Dim writer As IWriter = FoundWriter()
        Assert.Equal("E", writer.GetManualDisk(sErr))
        Assert.True(writer.SetProtect(0, sErr))
        Assert.Equal("F", writer.GetManualDisk(sErr))
        Assert.True(writer.SetProtect(1, sErr))
        Assert.Equal("E", writer.GetManualDisk(sErr))
    End Sub

    <Fact>
    Public Sub ReadsBackTheWrittenKey()
        Dim writer As IWriter = FoundWriter()
        Assert.True(writer.WriteKey("secret", sErr))
        ' ReadKey gives the whole 512-byte sector, padding included.
        Assert.Equal("secret" & New String(Chr(0), 506), writer.ReadKey(sErr))
    End Sub

    <Fact>
    Public Sub RefusesAKeyLongerThanASector()
        Assert.False(FoundWriter().WriteKey(New String("k"c, 513), sErr))
        Assert.NotEqual("", sErr)
    End Sub

    <Fact>
    Public Sub NoticesTheDriveIsRemoved()
        Dim writer As IWriter = FoundWriter()
        AssertRemovalNoticed(writer)
        sErr = ""
        Assert.True(String.IsNullOrEmpty(writer.ReadKey(sErr)))
        Assert.Equal("请插入指定的U盘 ！", sErr)
    End Sub
End Class
