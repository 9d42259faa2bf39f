' Exposes text conversion, DPAPI, RSA, AES, hash and Triple DES operations to COM clients, and
' each method hands its work to a shared IfcCrypt member of the same purpose. The class has no
' fields, only constant GUIDs, so no state carries between calls and the methods can be called in
' any order. Key material passes back through the caller: the AES, DPAPI and Triple DES GetKey
' methods return byte arrays, and RsaGetKey returns Base64 strings. A caller turns those strings
' back into bytes with B64ToArr before RsaEnCrypt or RsaDeCrypt. Only the conversion, RSA key and
' AES encrypt methods change arguments or results on the way through.
Imports System
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Changing any GUID breaks registered COM clients.
''' </summary>
<ComClass(IfcCryptClass.ClassId, IfcCryptClass.InterfaceId, IfcCryptClass.EventsId)> _
Public Class IfcCryptClass
#Region "COM Registration Function"
    ''' <summary>
    ''' COM activation creates the object through a public constructor with no parameters; nothing
    ''' else is set up, because the class holds no instance state.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    ' These  routines perform the additional COM registration needed by .NET.
    Public Const ClassId As String = "1B6CD902-222C-4E68-B30C-91401874AD11"
    ''' <summary>
    ''' The ComClass attribute on the class reads these three values, so they must stay compile-time
    ''' constants.
    ''' </summary>
    Public Const InterfaceId As String = "7EDDFF62-68A5-46B5-BBE0-CC32E02D3AC9"
    Public Const EventsId As String = "831102AB-07D1-4696-AD66-24AB3D739BAB"
#End Region

    ''' <summary>
    ''' Assigning to the function name sets the return value. The text comes from
    ''' Utils.GetMyVersion, which the utility and Windows authentication classes also call.
    ''' </summary>
    <ComVisible(True)> _
    Public Function GetVersion() As String
        GetVersion = Utils.GetMyVersion()
    End Function
    '===================================================================================================
    '===================================================================================================
    '=================================== COMMON FUNCTIONS ==============================================
    '***************************************************************************************************
    ' Конвертация Base64-строки в байтовый массив
    <ComVisible(True)> _
    Public Function B64ToArr(ByVal psInput As String) As Byte()
        Return IfcCrypt.B64ToArr(psInput)
    End Function
    '***************************************************************************************************
    ' Конвертация байтового массива в Base64-строку
    <ComVisible(True)> _
    Public Function ArrToB64(ByRef pyInput() As Byte) As String
        Return IfcCrypt.ArrToB64(pyInput)
    End Function
    '**************************************************************************************************
    ' Конвертация байтового массива в строку заданной кодировки
    <ComVisible(True)> _
    Public Function ArrToStr(ByRef pyInput() As Byte, Optional ByVal psCodePage As String = "") As String
        ' When no code page is given, the system default ANSI code page number is used as text,
        ' for example "1251" on a Cyrillic Windows. IfcCrypt.GetEncoding then turns that text into
        ' an Encoding.
        If psCodePage = "" Then psCodePage = Encoding.Default.CodePage.ToString
        Return IfcCrypt.ArrToStr(pyInput, IfcCrypt.GetEncoding(psCodePage))
    End Function
    '**************************************************************************************************
    ' Convert string to byte array without BOM-header
    <ComVisible(True)> _
    Public Function StrToArr(ByVal psInput As String, Optional ByVal psCodePage As String = "") As Byte()
        ' This uses the same default as ArrToStr, so both directions pick the same encoding
        ' whenever no code page is given.
        If psCodePage = "" Then psCodePage = Encoding.Default.CodePage.ToString
        Return IfcCrypt.StrToArr(psInput, IfcCrypt.GetEncoding(psCodePage))
    End Function
    '===================================================================================================
    '===================================================================================================
    '=================================== WINDOWS CRYPTOGRAPHY API FUNCTIONS ==============================
    '***************************************************************************************************
    <ComVisible(True)> _
    Public Function DpapiGetKey(Optional ByVal piKeyBitLen As Short = 16) As Byte()
        ' The default of 16 is passed on unchanged, and IfcCrypt.DpapiGetKey decides how it sizes
        ' the key.
        Return IfcCrypt.DpapiGetKey(piKeyBitLen)
    End Function
    <ComVisible(True)> _
    Public Function DpapiDeCrypt(ByRef pyInput() As Byte, ByRef pyKey() As Byte, Optional ByVal pbUser As Boolean = False) As Byte()
        Return IfcCrypt.DpapiDeCrypt(pyInput, pyKey, pbUser)
    End Function
    <ComVisible(True)> _
    Public Function DpapiEnCrypt(ByRef pyInput() As Byte, ByRef pyKey() As Byte, Optional ByVal pbUser As Boolean = False) As Byte()
        Return IfcCrypt.DpapiEnCrypt(pyInput, pyKey, pbUser)
    End Function
    '===================================================================================================
    <ComVisible(True)> _
    Public Function RsaGetKey(ByVal piKeyBitLen As Short) As String()
        ' The public key comes first and the private key second, as IfcCrypt.RsaGetKey returns them.
        Dim lCspBlob As Byte()() = IfcCrypt.RsaGetKey(piKeyBitLen)
        ' Each CSP blob is encoded as Base64 so that COM clients get plain strings. Element 0 can
        ' be decoded with B64ToArr and passed to RsaEnCrypt or RsaPublKeyCsbBlobToOpenSslKey, and
        ' element 1 to RsaDeCrypt.
        Return New String() {IfcCrypt.ArrToB64(lCspBlob(0)), IfcCrypt.ArrToB64(lCspBlob(1))}
    End Function
    ''' <summary>
    ''' The COM-visible name is spelled with "Csb" while the IfcCrypt member it calls uses "Csp".
    ''' COM clients bind to this name, so renaming it changes the exposed interface.
    ''' </summary>
    <ComVisible(True)> _
    Public Function RsaPublKeyCsbBlobToOpenSslKey(ByRef pyPublCsbBlobKey() As Byte) As String
        Return IfcCrypt.RsaPublKeyCspBlobToOpenSslKey(pyPublCsbBlobKey)
    End Function
    ''' <summary>
    ''' The byte array returned here has the same type as the pyPubCsbBlobKey parameter of
    ''' RsaEnCrypt and can be passed to it directly.
    ''' </summary>
    <ComVisible(True)> _
    Public Function RsaPublKeyOpenSslToCspBlob(ByVal psPublKeyKeyStr As String) As Byte()
        Return IfcCrypt.RsaPublKeyOpenSslToCspBlob(psPublKeyKeyStr)
    End Function
    '------------------------------------------------------------------------------------------------------
    ' По размерности CspBlobPublKey можно легко определить размерность CspBlobPrivKey ( <= 4096); 
    ' Пример:
    '    RSA            1024       2048
    '    Приватный      546-554    1066-1074
    '    Публичный      162        290
    <ComVisible(True)> _
    Public Function RsaEnCrypt(ByRef pyInput() As Byte, ByRef pyPubCsbBlobKey() As Byte, Optional ByVal piIfcPadding As Short = 0) As Byte()
        Return IfcCrypt.RsaEnCrypt(pyInput, pyPubCsbBlobKey, piIfcPadding)
    End Function
    <ComVisible(True)> _
    Public Function RsaDeCrypt(ByRef pyInput() As Byte, ByRef pyPrivCsbBlobKey() As Byte, Optional ByVal piIfcPadding As Short = 0) As Byte()
        Return IfcCrypt.RsaDeCrypt(pyInput, pyPrivCsbBlobKey, piIfcPadding)
    End Function
    '===================================================================================================
    <ComVisible(True)> _
    Public Function AesGetKey(ByVal piKeyBitLen As Short) As Byte()
        Return IfcCrypt.AesGetKey(piKeyBitLen)
    End Function
    <ComVisible(True)> _
    Public Function AesEnCrypt(ByRef pyInput() As Byte, ByRef pyKey() As Byte, ByRef pyCbcIv() As Byte, Optional ByVal piIfcPadding As Short = 0, Optional ByVal pbCbcIv As Boolean = True) As Byte()
        ' pyCbcIv.Length is read whatever the value of pbCbcIv, so the caller must pass an array,
        ' which may be empty, and not Nothing. For example, with pbCbcIv True and a 16-byte array,
        ' IfcCrypt receives True and Nothing. With pbCbcIv False and an empty array, it receives
        ' False and that empty array.
        Dim lyRes As Byte()() = IfcCrypt.AesEnCrypt(pyInput, pyKey, piIfcPadding, pyCbcIv.Length > 0, If(pbCbcIv, Nothing, pyCbcIv))
        ' Because pyCbcIv is ByRef, the caller's array is replaced by the second result
        ' element, a fresh IV, when pbCbcIv is True. When it is False, the caller's own IV is
        ' used and the caller keeps the array it passed in. No other method in this class
        ' assigns to a ByRef parameter.
        If pbCbcIv Then pyCbcIv = lyRes(1)
        ' The first element of the pair is the encrypted output, and the second element is used
        ' only for the IV exchange above.
        Return lyRes(0)
    End Function
    <ComVisible(True)> _
    Public Function AesDeCrypt(ByRef pyInput() As Byte, ByRef pyKey() As Byte, ByRef pyCbcIv() As Byte, Optional ByVal piIfcPadding As Short = 0) As Byte()
        ' Decryption takes the IV explicitly, so the caller passes the array that AesEnCrypt wrote
        ' back into pyCbcIv.
        Return IfcCrypt.AesDeCrypt(pyInput, pyKey, pyCbcIv, piIfcPadding)
    End Function
    <ComVisible(True)> _
    Public Function AesDeCryptB64(ByVal psInputB64 As String, ByRef pyKey() As Byte, Optional ByVal piIfcPadding As Short = 0, Optional ByVal pbCbcIv As Boolean = True) As Byte()
        ' This calls the IfcCrypt.AesDeCrypt overload that takes a Base64 string and no IV array.
        ' Its pbCbcIv flag defaults to True, as it does in AesEnCrypt.
        Return IfcCrypt.AesDeCrypt(psInputB64, pyKey, piIfcPadding, pbCbcIv)
    End Function
    '===================================================================================================
    <ComVisible(True)> _
    Public Function Md5GetHash(ByVal psInput As String) As String
        ' Like the three SHA methods below, this takes and returns strings. No encoding is passed,
        ' so IfcCrypt chooses how the input text becomes bytes.
        Return IfcCrypt.Md5GetHash(psInput)
    End Function
    <ComVisible(True)> _
    Public Function Sha256GetHash(ByVal psInput As String) As String
        Return IfcCrypt.Sha256GetHash(psInput)
    End Function
    <ComVisible(True)> _
    Public Function Sha384GetHash(ByVal psInput As String) As String
        Return IfcCrypt.Sha384GetHash(psInput)
    End Function
    <ComVisible(True)> _
    Public Function Sha512GetHash(ByVal psInput As String) As String
        Return IfcCrypt.Sha512GetHash(psInput)
    End Function
    '===================================================================================================
    <ComVisible(True)> _
    Public Function Des3GetKey(ByVal piKeyBitLen As Short) As Byte()
        Return IfcCrypt.Des3GetKey(piKeyBitLen)
    End Function
    <ComVisible(True)> _
    Public Function Des3EnCrypt(ByRef pyInput() As Byte, ByRef pyKey() As Byte, Optional ByVal piIfcPadding As Short = 0) As Byte()
        ' Unlike the AES methods, the Triple DES methods pass no IV and return none, so a caller
        ' only has to keep the key.
        Return IfcCrypt.Des3EnCrypt(pyInput, pyKey, piIfcPadding)
    End Function
    <ComVisible(True)> _
    Public Function Des3DeCrypt(ByRef pyInput() As Byte, ByRef pyKey() As Byte, Optional ByVal piIfcPadding As Short = 0) As Byte()
        Return IfcCrypt.Des3DeCrypt(pyInput, pyKey, piIfcPadding)
    End Function

End Class
