''' <summary>
''' Runs the shared drive tests on a drive named by XHWY_DRIVE, with sub-folders E and F and
''' KEYDISK_DRIVE cleared.
''' </summary>
Public Class XhwyTests
    Inherits DriveTest

    Public Sub New()
        MyBase.New("XHWY_DRIVE", "KEYDISK_DRIVE", "E", "F")
    End Sub

    <Fact>
    Public Sub GivesTheFirstLunThatSetProtectLeftWritable()
        Dim writer As IWriter = FoundWriter()
        Assert.Equal("E", writer.GetManualDisk(sErr))
        ' After SetProtect(0) the answer moves from E to F, and SetProtect(1) brings it back to E.
        Assert.True(writer.SetProtect(0, sErr))
        Assert.Equal("F", writer.GetManualDisk(sErr))
        Assert.True(writer.SetProtect(1, sErr))
        Assert.Equal("E", writer.GetManualDisk(sErr))
    End Sub

    <Fact>
    Public Sub ReadsBackTheWrittenKey()
        Dim writer As IWriter = FoundWriter()
        Assert.True(writer.WriteKey("secret", sErr))
        Assert.Equal("secret", writer.ReadKey(sErr))
    End Sub

    <Fact>
    Public Sub ReportsAFailedSectorRead()
        ' A folder in place of the private area's file makes the stand-in's read fail.
        IO.Directory.CreateDirectory(IO.Path.Combine(mDrive, "private"))
        ' A failed read yields an empty key, with the reason in sErr.
        Assert.Equal("", FoundWriter().ReadKey(sErr))
        Assert.Equal("获取密码错误,请重新插拔U盘试试 ！ ", sErr)
    End Sub

    <Fact>
    Public Sub RefusesAKeyLongerThanASector()
        ' 513 characters, one more than 512.
        Assert.False(FoundWriter().WriteKey(New String("k"c, 513), sErr))
        Assert.NotEqual("", sErr)
    End Sub

    <Fact>
    Public Sub NoticesTheDriveIsRemoved()
        Dim writer As IWriter = FoundWriter()
        AssertRemovalNoticed(writer)
        ' Cleared so the message checked next can only have come from ReadKey, not the earlier
        ' CheckKeyDisk.
        sErr = ""
        Assert.True(String.IsNullOrEmpty(writer.ReadKey(sErr)))
        Assert.Equal("请插入指定的U盘 ！", sErr)
    End Sub
End Class
