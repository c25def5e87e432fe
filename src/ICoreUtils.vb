''' <summary>
''' Contract for sending one mail with up to two attachment paths, returning success and error text
''' through eMsg.
''' </summary>
Public Interface ICoreUtils
    Function SendMail(ByVal sUserName As String, ByVal sPassword As String, ByVal sFrom As String, ByVal sTo As String, ByVal sCC As String, ByVal sBCC As String, ByVal sSubject As String, ByVal sBody As String, ByVal at1FilePath As String, ByVal at2FilePath As String, ByRef eMsg As String) As Boolean
End Interface
