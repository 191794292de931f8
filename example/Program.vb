Imports T = TurboTools.TurboTools

' Prints the page at the URL given on the command line, then a spun text and an AES round trip.
Module Program
    Sub Main(args As String())
        Console.WriteLine(T.GetSource(If(args.Length > 0, args(0), "")))
        Console.WriteLine(T.SpinText("{Hello|Hi} {world|there}!"))
        Dim cipher As String = T.AES_Encrypt("a secret", "password")
        Console.WriteLine(cipher & " -> " & T.AES_Decrypt(cipher, "password"))
    End Sub
End Module
