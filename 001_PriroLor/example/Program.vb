Imports PriroLor.Advance.Authentication
Imports PriroLor.Util.Json

''' <summary>
''' Authenticates with the key given on the command line, then builds a small JObj and prints it.
''' Without a valid key it prints the refusal and exits with 1.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim lia As New PrireLia(If(args.Length > 0, args(0), Nothing))
        Try
            Dim settings As New JObj()
            settings("Server")("Address").Set("http://127.0.0.1:8085/")
            settings("Server")("Timeout").Set(5000)
            Console.WriteLine(settings.Serialize(True))
            Return 0
        Catch ex As PrireLiaException
            Console.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
