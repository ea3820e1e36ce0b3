Imports MangoCommonRuntime

' Example: MangoCommonRuntime.Example.exe TEXT KEY HOSTADDRESS USERNAME PASSWORD
Module Program
    ''' <summary>
    ''' Args must hold the five values in the order shown above, since each is read by a fixed
    ''' index.
    ''' </summary>
    Sub Main(ByVal Args() As String)
        Dim Secret As String = BasicFunction.Encrypt(Args(0), Args(1))
        Console.WriteLine("Encrypted: " & Secret)
        Console.WriteLine("Decrypted: " & BasicFunction.Decrypt(Secret, Args(1)))

        ' The credentials set here are used by both server calls on this one MangoDCS instance.
        Dim DCS As New MangoDCS(Args(2), "07") With {.Username = Args(3), .Password = Args(4)}
        Console.WriteLine("Registration check: " & DCS.ServerRequest())
        Console.WriteLine("Register: " & DCS.Register())
    End Sub
End Module
