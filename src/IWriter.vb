''' <summary>
''' Declares the operations every key-disk backend provides, each reporting failure text through the
''' ByRef sErr argument.
''' </summary>
Public Interface IWriter
    Function CheckKeyDisk(ByRef sErr As String) As Boolean
    Function GetManualDisk(ByRef sErr As String) As String
    Function SetProtect(ByVal iProtect As Integer, ByRef sErr As String) As Boolean
    Function WriteKey(ByVal sKey As String, ByRef sErr As String) As Boolean
    Function ReadKey(ByRef sErr As String) As String
End Interface
