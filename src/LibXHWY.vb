''' <summary>
''' Implements IWriter on top of the native XHWY USB library. Each public method opens a device
''' handle with the same fixed four-byte key, does one operation, and closes the handle again under
''' its cleanup label. Failures come back as sErr text and a False or empty result, not as
''' exceptions. The key is stored in one 512-byte private user sector. WriteKey stores it with the
''' library's encrypting write, and ReadKey reads it back with the matching decrypting read.
''' </summary>
Friend Class LibXHWY
    Implements IWriter

    Private Declare Function xhwy_OpenUDisk Lib "XHWYSafeUSBapi.dll" (ByVal key As Byte()) As IntPtr
    Private Declare Sub xhwy_CloseUDisk Lib "XHWYSafeUSBapi.dll" (ByVal hwd As IntPtr)
    Private Declare Function xhwy_GetUSBLabel Lib "XHWYSafeUSBapi.dll" (ByVal hwd As IntPtr) As IntPtr
    Private Declare Function xhwy_IsCdrom Lib "XHWYSafeUSBapi.dll" (ByVal hwd As IntPtr, ByVal c As Char) As Boolean
    Private Declare Function xhwy_IsReadProtect Lib "XHWYSafeUSBapi.dll" (ByVal hwd As IntPtr, ByVal b As Byte) As Boolean
    Private Declare Function xhwy_IsWriteProtect Lib "XHWYSafeUSBapi.dll" (ByVal hwd As IntPtr, ByVal b As Byte) As Boolean
    Private Declare Function xhwy_SetDiskProtect Lib "XHWYSafeUSBapi.dll" (ByVal hwd As IntPtr, ByVal b As Byte, ByVal bRead As Boolean, ByVal bWrite As Boolean) As Boolean
    Private Declare Function xhwy_WritePrivateUserSectorEncrypt Lib "XHWYSafeUSBapi.dll" (ByVal hwd As IntPtr, ByVal SectoroffsetInBuf As Byte, ByVal buffer() As Byte, ByVal SectorNumber As Byte) As Boolean
    Private Declare Function xhwy_ReadPrivateUserSectorDecrypt Lib "XHWYSafeUSBapi.dll" (ByVal hwd As IntPtr, ByVal SectoroffsetInBuf As Byte, ByVal buffer() As Byte, ByVal SectorNumber As Byte) As Boolean
    Private Declare Function xhwy_WritePrivateUserSector Lib "XHWYSafeUSBapi.dll" (ByVal hwd As IntPtr, ByVal SectoroffsetInBuf As Byte, ByVal buffer() As Byte, ByVal SectorNumber As Byte) As Boolean
    Private Declare Function xhwy_ReadPrivateUserSector Lib "XHWYSafeUSBapi.dll" (ByVal hwd As IntPtr, ByVal SectoroffsetInBuf As Byte, ByVal buffer() As Byte, ByVal SectorNumber As Byte) As Boolean
    Private Declare Function xhwy_GetLunLabel Lib "XHWYSafeUSBapi.dll" (ByVal hwd As IntPtr, ByVal SectoroffsetInBuf As Byte) As Byte

    ''' <summary>
    ''' This throws instead of returning a zero handle. The caller's On Error handler then turns a
    ''' missing device into sErr and skips the operation.
    ''' </summary>
    Private Function GetHandler() As IntPtr
        Dim h As IntPtr
        Dim tk(3) As Byte
        tk(0) = 1 : tk(1) = 1 : tk(2) = 1 : tk(3) = 1
        h = xhwy_OpenUDisk(tk) '密钥可取任意值，也可以任意修改tk的组合
        If h = IntPtr.Zero Then Throw New Exception("请插入指定的U盘 ！")
        Return h
    End Function
    ''' <summary>
    ''' This scans LUNs 0 to 3 and returns the first one that is write-protected. It returns 0 when
    ''' none is protected or when a call fails, so a result of 0 is ambiguous.
    ''' </summary>
    Private Function GetProtectLun(ByVal mHwd As IntPtr) As Byte
        On Error GoTo l_end
        GetProtectLun = 0
        For idx As Byte = 0 To 3
            If xhwy_IsWriteProtect(mHwd, idx) Then
                Return idx
            End If
        Next
l_end:
    End Function
    ''' <summary>
    ''' This method does not use GetHandler, so a missing device gives False and a message rather
    ''' than an exception. The close call still runs on a zero handle, and any error from it is
    ''' ignored.
    ''' </summary>
    Public Function CheckKeyDisk(ByRef sErr As String) As Boolean Implements IWriter.CheckKeyDisk
        On Error GoTo err_
        CheckKeyDisk = False
        Dim h As IntPtr
        Dim tk(3) As Byte
        tk(0) = 1 : tk(1) = 1 : tk(2) = 1 : tk(3) = 1
        h = xhwy_OpenUDisk(tk) '密钥可取任意值，也可以任意修改tk的组合
        If h <> IntPtr.Zero Then
            CheckKeyDisk = True
        Else
            sErr = "请插入指定的U盘 ！"
        End If
        GoTo l_end
err_:     '产生错误时显示
        sErr = Err.Description
l_end:
        On Error Resume Next
        xhwy_CloseUDisk(h)
    End Function

    ''' <summary>
    ''' This returns the label byte of the first LUN from 0 to 3 that is not write-protected, as one
    ''' character; for example, byte 69 gives "E". It returns an empty string when all four are
    ''' protected.
    ''' </summary>
    Public Function GetManualDisk(ByRef sErr As String) As String Implements IWriter.GetManualDisk
        On Error GoTo err_
        GetManualDisk = ""
        ' If GetHandler throws, mHwd keeps its default IntPtr.Zero, and that is the value the
        ' cleanup passes to xhwy_CloseUDisk.
        Dim mHwd As IntPtr = GetHandler()
        For mIdx As Byte = 0 To 3
            If xhwy_IsWriteProtect(mHwd, mIdx) = False Then
                GetManualDisk = Chr(xhwy_GetLunLabel(mHwd, mIdx))
                Exit For
            End If
        Next
        GoTo l_end
err_:     '产生错误时显示
        sErr = Err.Description
l_end:
        On Error Resume Next
        xhwy_CloseUDisk(mHwd)
    End Function
    Public Function ReadKey(ByRef sErr As String) As String Implements IWriter.ReadKey
        On Error GoTo err_
        Dim bRtn As Boolean
        Dim mBuffer(511) As Byte
        Dim mHwd As IntPtr = GetHandler()
        ReadKey = ""
        ' This reads one sector into the buffer at offset 0. The offset and count match the
        ' encrypting write in WriteKey.
        bRtn = xhwy_ReadPrivateUserSectorDecrypt(mHwd, 0, mBuffer, 1)
        If bRtn = True Then
            ' The sector's zero padding after the key is trimmed.
            ReadKey = System.Text.Encoding.Default.GetString(mBuffer).TrimEnd(Chr(0))
        Else
            sErr = "获取密码错误,请重新插拔U盘试试 ！ "
        End If
        GoTo l_end
err_:     '产生错误时显示
        sErr = Err.Description
l_end:
        On Error Resume Next
        xhwy_CloseUDisk(mHwd)
    End Function
    Public Function WriteKey(ByVal sKey As String, ByRef sErr As String) As Boolean Implements IWriter.WriteKey
        On Error GoTo err_
        ' One zero-filled 512-byte sector, which the key is copied into. A key longer than 512
        ' encoded bytes makes Array.Copy throw, and the error is reported through sErr.
        Dim mBuffer(511) As Byte
        Dim mHwd As IntPtr = GetHandler()
        WriteKey = False
        ' Only the encoded bytes are copied, and the rest of the sector stays zero, which ReadKey
        ' trims off.
        Array.Copy(System.Text.Encoding.Default.GetBytes(sKey), mBuffer, System.Text.Encoding.Default.GetByteCount(sKey))
        WriteKey = xhwy_WritePrivateUserSectorEncrypt(mHwd, 0, mBuffer, 1)
        If WriteKey = False Then sErr = "密码设置失败 ！ "
        GoTo l_end
err_:     '产生错误时显示
        sErr = Err.Description
l_end:
        On Error Resume Next
        xhwy_CloseUDisk(mHwd)
    End Function
    Public Function SetProtect(ByVal iProtect As Integer, ByRef sErr As String) As Boolean Implements IWriter.SetProtect
        On Error GoTo err_
        Dim mHwd As IntPtr = GetHandler()
        ' The target is the LUN that GetProtectLun finds. Read protection is always requested, and
        ' write protection is requested only when iProtect is 0. A False result from the library
        ' leaves sErr unset.
        SetProtect = xhwy_SetDiskProtect(mHwd, GetProtectLun(mHwd), True, iProtect = 0)
        GoTo l_end
err_:     '产生错误时显示
        sErr = Err.Description
l_end:
        On Error Resume Next
        xhwy_CloseUDisk(mHwd)
    End Function
End Class
