''' <summary>
''' Drive model reached through KeydiskLib.dll. Every public method opens its own handle and closes
''' it before returning, so no handle outlives a call.
''' </summary>
Friend Class LibKeydisk
    Implements IWriter
    '2.	Function KEYDISK_Open(Psword As Integer) As IntPtr //打开U盘句柄   Psword 可随机
    '4.	Function KEYDISK_Read(ByVal hHandler As IntPtr, ByVal buffer() As Byte) As Boolean 	″ByVal buffer() As Byte″ 最后数组为1024 读出数据到 buffer 
    'Function KEYDISK_Write(ByVal hHandler As IntPtr, ByVal buffer() As Byte) As Boolean //写数据到 buffer 最后数组为1024
    '3.	Sub KEYDISK_Close(ByVal hHandler As IntPtr) //关闭U盘句柄
    '1.	Function KEYDISK_VER() As Integer //判断 是否是指定U盘  判断此函数 返回 0 不是 其他 是 
    '8.	Function KEYDISK_wProtect(ByVal hHandler As IntPtr, ByVal ptn As Integer, ByVal iVer As Integer, ByVal wProtect As Boolean) As Boolean //设置写保护 	 ByVal Ptn As Long 选项 为 0 是用户写保护  为1 是管理者写保护  
    '		Function KEYDISK_SecondDrive(hHandler As IntPtr) As Char  “手工 盘符获取 ”

    Private iKey As Integer = 0
    Private Declare Auto Function KEYDISK_SecondDrive Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr) As Byte
    Private Declare Auto Function KEYDISK_Open Lib "KeydiskLib.dll" (ByVal Psword As Integer) As IntPtr
    Private Declare Auto Function KEYDISK_Read Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr, ByVal buffer As Byte()) As Boolean
    Private Declare Auto Function KEYDISK_Write Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr, ByVal buffer As Byte()) As Boolean
    Private Declare Auto Sub KEYDISK_Close Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr)
    Private Declare Auto Function KEYDISK_VER Lib "KeydiskLib.dll" () As Integer
    Private Declare Auto Function KEYDISK_StopDevice Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr) As Boolean
    Private Declare Function KEYDISK_VER Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr) As Boolean
    Private Declare Function KEYDISK_wProtect Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr, ByVal ptn As Int32, ByVal iVer As Integer, ByVal wProtect As Boolean) As Boolean
    ''' <summary>
    ''' Tries the open up to 101 times (0 to 100), each with a fresh time-based code, and pumps UI
    ''' messages between tries so the form keeps responding. Returns IntPtr.Zero when every try
    ''' fails.
    ''' </summary>
    Private Function KeyDiskHandler() As IntPtr
        On Error GoTo err_

        Dim k As Integer
        KeyDiskHandler = IntPtr.Zero

        For k = 0 To 100
            KeyDiskHandler = KEYDISK_Open(OnGetkey())
            If KeyDiskHandler <> IntPtr.Zero Then Exit For
            System.Windows.Forms.Application.DoEvents()
        Next
        Exit Function
err_:
        Debug.WriteLine("get KeyDiskHandler/" & Err.Description)
    End Function
    Public Function GetManualDisk(ByRef sErr As String) As String Implements IWriter.GetManualDisk
        On Error GoTo err_
        GetManualDisk = ""
        Dim h As IntPtr
        ' CheckKeyDisk opens and closes its own handle, so a second handle is opened here for the
        ' actual call.
        If CheckKeyDisk(sErr) = False Then Exit Function
        h = KeyDiskHandler()
        ' The drive letter comes back as a single ASCII byte. ToUpper and ":" turn it into the
        ' form "E:".
        GetManualDisk = System.Text.Encoding.ASCII.GetString(New Byte() {KEYDISK_SecondDrive(h)}).ToUpper & ":"
        GoTo ON_END
err_:
        sErr = Err.Description
ON_END:
        On Error Resume Next
        ' Reached on both the success and the error path, so the handle opened above is always
        ' passed to close.
        KEYDISK_Close(h)
    End Function

    ''' <summary>
    ''' Builds the open code from the current local time, so it changes every second. Example: at
    ''' second 30, minute 5, hour 14, month 3, day 7, iTimeMinute is 30*1000000 + 5*10000 + year =
    ''' 30,050,000 + year and iTimeHour is 14*10000 + 3*100 + 7 = 140,307. Both are then XORed with
    ''' iKey. The largest iTimeMinute is about 59.6 million, which stays within Integer range.
    ''' </summary>
    Private Function OnGetkey() As Integer
        Dim mNow As Date
        Dim iKey As Integer
        Dim mYear, mMonth, mDay, mHour, mMinute, mSecond As Integer
        Dim iTimeMinute As Integer
        Dim iTimeHour As Integer

        mNow = Now
        mYear = mNow.Year
        mMonth = mNow.Month
        mDay = mNow.Day
        mHour = mNow.Hour
        mMinute = mNow.Minute
        mSecond = mNow.Second

        ' This local iKey shadows the class field of the same name.
        iKey = 30116837
        iTimeMinute = mSecond * 1000000 + mMinute * 10000 + mYear
        iTimeHour = mHour * 10000 + mMonth * 100 + mDay

        Return iKey Xor (iTimeMinute Xor iTimeHour)
    End Function
    Public Function ReadKey(ByRef sErr As String) As String Implements IWriter.ReadKey
        ' A VB array bound is the upper index, so this buffer holds 1025 bytes.
        Dim iRead(1024) As Byte
        Dim bRtn As Boolean = False
        On Error GoTo err_
        Dim h As IntPtr
        ReadKey = ""
        If CheckKeyDisk(sErr) = False Then Exit Function
        h = KeyDiskHandler()
        bRtn = KEYDISK_Read(h, iRead)
        If bRtn = False Then
            sErr = "获取密码错误,请重新插拔U盘试试 ！ "
        Else
            ' Decoded with the ANSI code page that WriteKey encodes with, and the zero padding
            ' after the key is trimmed.
            ReadKey = System.Text.Encoding.Default.GetString(iRead, 0, iRead.Length).TrimEnd(Chr(0)).Trim
        End If
        GoTo onEnd
err_:
        sErr = Err.Description
onEnd:
        On Error Resume Next
        KEYDISK_Close(h)
    End Function
    Public Function WriteKey(ByVal sKey As String, ByRef sErr As String) As Boolean Implements IWriter.WriteKey
        Dim bRtn As Boolean = False
        On Error GoTo err_
        Dim mBytes() As Byte
        Dim h As IntPtr
        WriteKey = False
        If CheckKeyDisk(sErr) = False Then Exit Function
        h = KeyDiskHandler()
        ' Encoded with the system ANSI code page, then padded with zeros to the 1024 bytes that
        ' KEYDISK_Write takes.
        mBytes = System.Text.Encoding.Default.GetBytes(sKey)
        ReDim Preserve mBytes(1023)
        bRtn = KEYDISK_Write(h, mBytes)
        If bRtn = False Then
            sErr = "密码设置失败 ！ "
            WriteKey = False
        Else
            WriteKey = True
        End If
        GoTo ON_END
err_:
        sErr = Err.Description
ON_END:
        On Error Resume Next
        KEYDISK_Close(h)
    End Function
    Public Function SetProtect(ByVal iProtect As Integer, ByRef sErr As String) As Boolean Implements IWriter.SetProtect
        Dim bRtn As Boolean = False
        On Error GoTo err_
        Dim h As IntPtr
        Dim iVersion As Integer
        SetProtect = False
        If CheckKeyDisk(sErr) = False Then Exit Function
        h = KeyDiskHandler()
        iVersion = KEYDISK_VER()
        ' iProtect is passed straight through as the ptn option, together with the version read
        ' just before.
        bRtn = KEYDISK_wProtect(h, iProtect, iVersion, False)
        If bRtn = False Then
            sErr = "设置写保护属性出错 ！ "
        Else
            SetProtect = True
        End If
        GoTo ON_END
err_:
        sErr = Err.Description
ON_END:
        On Error Resume Next
        KEYDISK_Close(h)
    End Function
    Public Function CheckKeyDisk(ByRef sErr As String) As Boolean Implements IWriter.CheckKeyDisk
        On Error GoTo err_
        Dim hd As IntPtr
        CheckKeyDisk = False

        hd = KeyDiskHandler()
        ' Both zero and -1, the value Windows uses for an invalid handle, count as no drive.
        If hd = IntPtr.Zero OrElse hd = New IntPtr(-1) Then
            sErr = "请插入指定的U盘 ！"
        Else
            ' An open handle alone is not enough. The model check must also be nonzero.
            If KEYDISK_VER() = 0 Then
                sErr = "请插入指定的U盘 ！"
            Else
                CheckKeyDisk = True
            End If
        End If
        GoTo ON_END
err_:
        sErr = Err.Description
ON_END:
        On Error Resume Next
        KEYDISK_Close(hd)
    End Function
End Class
