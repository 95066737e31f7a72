' The start of ZENLATO: calls the method of ZENLATO.COC named first on the command line with the
' arguments that follow, in order (True and False for the Boolean ones), and prints the text that
' it returns between brackets, so that "[]" is success.
Module Example
    Sub Main(Args As String())
        Dim Arguments(Args.Length - 2) As Object
        Array.Copy(Args, 1, Arguments, 0, Args.Length - 1)
        Console.WriteLine("[" & CallByName(New ZENLATO.COC(), Args(0), CallType.Method, Arguments) & "]")
    End Sub
End Module
