' A COM client's part: prints the library version, this machine's IPv4 addresses, the SHA-256
' hash of the text given on the command line, and that text after an AES encrypt and decrypt.
Imports Ifc8ComEx

Module Example
    Sub Main(ByVal args As String())
        Dim lsText As String = String.Join(" ", args)
        Dim loUtil As New IfcUtilClass
        Dim loCrypt As New IfcCryptClass

        Console.WriteLine("Version: " & loUtil.GetVersion())
        Console.WriteLine("Local IPs: " & String.Join(", ", loUtil.GetLocalIPs()))
        Console.WriteLine("SHA-256: " & loCrypt.Sha256GetHash(lsText))

        Dim lyKey As Byte() = loCrypt.AesGetKey(256)
        Dim lyIv As Byte() = New Byte(15) {}
        Dim lyCipher As Byte() = loCrypt.AesEnCrypt(loCrypt.StrToArr(lsText), lyKey, lyIv)
        Console.WriteLine("AES round trip: " & loCrypt.ArrToStr(loCrypt.AesDeCrypt(lyCipher, lyKey, lyIv)))
    End Sub
End Module
