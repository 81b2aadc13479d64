' Example: finds the plugged-in drive through WriterMgr and runs each IWriter job on it.
' Arguments: the key to write, and the write protection option for SetProtect.
Module Program
    Sub Main(ByVal args() As String)
        Dim sErr As String = ""
        Console.WriteLine("ExistsWriter: " & WriterMgr.ExistsWriter())
        Try
            Dim writer As IWriter = WriterMgr.GetWriter()
            Show("CheckKeyDisk", writer.CheckKeyDisk(sErr), sErr)
            Show("GetManualDisk", writer.GetManualDisk(sErr), sErr)
            Show("WriteKey", writer.WriteKey(args(0), sErr), sErr)
            Show("ReadKey", writer.ReadKey(sErr), sErr)
            Show("SetProtect", writer.SetProtect(CInt(args(1)), sErr), sErr)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ' Prints a job's result and the error it reported, then clears the error for the next job.
    Sub Show(ByVal job As String, ByVal result As Object, ByRef sErr As String)
        Console.WriteLine(job & ": " & CStr(result) & If(sErr = "", "", " (" & sErr & ")"))
        sErr = ""
    End Sub
End Module
