Partial Class IfcCrypt

    ''' <summary>
    ''' Padding chosen by the piIfcPadding argument of the IfcCryptClass wrappers, which default to
    ''' 0. DEFAULT gives OAEP for RSA and PKCS7 for AES and Triple DES.
    ''' </summary>
    Public Enum IfcPadding As Short
        [DEFAULT] = 0
        PKCS7 = 1
        ZERO = 2
        OAEP = 3
        PKCS1v15 = 4
    End Enum
End Class
