''' <summary>
''' Clears both drive variables, then expects no writer and a GetWriter exception carrying the given
''' message.
''' </summary>
Public Class WriterMgrTests
    <Fact>
    Public Sub FindsNoWriterWithoutADrive()
        Environment.SetEnvironmentVariable("KEYDISK_DRIVE", Nothing)
        Environment.SetEnvironmentVariable("XHWY_DRIVE", Nothing)
        Assert.False(WriterMgr.ExistsWriter())
        Assert.Equal("当前未注册任何U盘读写程序!", Assert.Throws(Of Exception)(Function() WriterMgr.GetWriter()).Message)
    End Sub
End Class
