' Sends a mail through CoreUt: SendMailExample.exe user password from to [cc] [bcc] [subject] [body] [attachment1] [attachment2]
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim a(9) As String
        For i As Integer = 0 To 9
            a(i) = If(i < args.Length, args(i), "")
        Next
        Dim eMsg As String = ""
        Dim utils As ICoreUtils = New CoreUtils()
        Try
            Console.WriteLine(utils.SendMail(a(0), a(1), a(2), a(3), a(4), a(5), a(6), a(7), a(8), a(9), eMsg))
            Console.WriteLine(eMsg)
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
