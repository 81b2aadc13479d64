' The drives share WriterMgr's cache and the process's environment, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plugs in one simulated drive, the folder e that its stand-in's variable names, with the given
''' sub-folders, and unplugs the other drive. The drive is removed after each test.
''' </summary>
Public MustInherit Class DriveTest
    Implements IDisposable

    Private ReadOnly mRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
    Protected ReadOnly mDrive As String = IO.Path.Combine(mRoot, "e")
    Protected sErr As String = ""

    Protected Sub New(ByVal sVariable As String, ByVal sOtherVariable As String, ByVal ParamArray sFolders() As String)
        IO.Directory.CreateDirectory(mDrive)
        For Each sFolder As String In sFolders
            IO.Directory.CreateDirectory(IO.Path.Combine(mDrive, sFolder))
        Next
        Environment.SetEnvironmentVariable(sOtherVariable, Nothing)
        Environment.SetEnvironmentVariable(sVariable, mDrive)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(mRoot, True)
    End Sub

    <Fact>
    Public Sub FindsAndChecksThePluggedDrive()
        FoundWriter()
    End Sub

    ''' <summary>Asserts that the drive is found and that the writer found checks it.</summary>
    Protected Function FoundWriter() As IWriter
        Assert.True(WriterMgr.ExistsWriter())
        Dim writer As IWriter = WriterMgr.GetWriter()
        Assert.True(writer.CheckKeyDisk(sErr))
        Return writer
    End Function

    ''' <summary>Unplugs the drive and asserts that the cached writer notices.</summary>
    Protected Sub AssertRemovalNoticed(ByVal writer As IWriter)
        IO.Directory.Delete(mDrive, True)
        Assert.False(writer.CheckKeyDisk(sErr))
        Assert.Equal("请插入指定的U盘 ！", sErr)
    End Sub
End Class
