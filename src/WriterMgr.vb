Imports System.Reflection
' 枚举所有实现了 IWriter 接口的类，获取第一个有效的 U 盘写入工具，并缓存，提供一个 GetWriter 函数，供外部调用获取 U 盘写入工具对象
''' <summary>
''' Picks, from the IWriter types in this assembly, the first one whose CheckKeyDisk succeeds, and
''' caches it.
''' </summary>
Public Class WriterMgr

    Private Shared mWriter As IWriter

    Private Shared Function Init() As String
        Dim l_type As Type
        Dim l_writer As IWriter
        Dim l_assembly As Assembly
        Dim l_types() As Type
        Dim i As Int32
        Dim l_msg As String = ""
        Dim l_sErr As String = ""
        ' 获取当前程序集引用
        l_assembly = Assembly.GetExecutingAssembly()
        ' 获取所有类型定义
        l_types = l_assembly.GetTypes()
        i = 0
        Do While i < l_types.Length

            l_type = l_types(i)

            ' 判断当前类型是否实现了 IWriter 接口
            If l_type.GetInterface(GetType(IWriter).Name) Is Nothing Then
                ' 跳过未继承接口的类
                i = i + 1
                Continue Do
            End If

            ' Needs a parameterless constructor. The probe order follows GetTypes, whose order is
            ' not fixed.
            l_writer = Activator.CreateInstance(l_type) '实例化并类
            If l_writer Is Nothing Then
                i = i + 1
                Continue Do
            End If
            If l_writer.CheckKeyDisk(l_sErr) Then
                ' 第一次初始化之后缓存当前的
                mWriter = l_writer
                Exit Do
            End If

            i = i + 1
        Loop
        If mWriter Is Nothing Then l_msg = l_sErr
        Return l_msg
    End Function
    Public Shared Function ExistsWriter() As Boolean
        ' Clearing the cache first forces a fresh probe, so a removed drive is noticed.
        mWriter = Nothing
        Init()
        Return Not (mWriter Is Nothing)
    End Function
    Public Shared Function GetWriter() As IWriter
        ' Reuses the cached writer without rechecking that its drive is still present.
        If mWriter Is Nothing Then
            Init()
        End If
        If mWriter Is Nothing Then
            Throw New Exception("当前未注册任何U盘读写程序!")
        End If
        Return mWriter
    End Function

End Class
