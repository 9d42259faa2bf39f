Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports Xunit

''' <summary>
''' Checks that every wrapper class reports one version, taken from the assembly file.
''' </summary>
Public Class UtilTests

    <Fact>
    Public Sub EveryClassGivesTheLibraryVersion()
        Dim lsVersion As String = New IfcUtilClass().GetVersion()
        ' Exactly three dot-separated numbers: the file's major, minor and build parts, with no
        ' revision.
        Assert.Matches("^\d+\.\d+\.\d+$", lsVersion)
        Dim loFile = FileVersionInfo.GetVersionInfo(GetType(IfcUtilClass).Assembly.Location)
        Assert.Equal(loFile.FileMajorPart & "." & loFile.FileMinorPart & "." & loFile.FileBuildPart, lsVersion)
        ' The six other classes must each return the same string as IfcUtilClass.
        For Each lsOther As String In {New IfcCryptClass().GetVersion(), New IfcWinAuthClass().GetVersion(), New Ifc8ComExClass().GetVersion(),
                                       New Ifc8WcfServClass().GetVersion(), New Ifc8WcfClienClass().GetVersion(), New Ifc8HttpClien().GetVersion()}
            Assert.Equal(lsVersion, lsOther)
        Next
    End Sub

    <Fact>
    Public Sub LocalIPsAreThisMachinesIPv4Addresses()
        Dim loUtil As New IfcUtilClass
        Dim laIPs As String() = loUtil.GetLocalIPs()
        ' The expected list comes from the DNS entry for the host name, IPv4 only, in DNS order,
        ' so the order of GetLocalIPs is checked too.
        Dim laExpected = Net.Dns.GetHostEntry(Net.Dns.GetHostName()).AddressList.
            Where(Function(a) a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork).Select(Function(a) a.ToString())
        Assert.NotEmpty(laIPs)
        Assert.Equal(laExpected, laIPs)
        ' GetLocalIP indexes the same list; an index equal to the length, one past the end, yields
        ' an empty string rather than an exception.
        Assert.Equal(laIPs(0), loUtil.GetLocalIP(0))
        Assert.Equal("", loUtil.GetLocalIP(CShort(laIPs.Length)))
    End Sub
End Class

Public Class CryptTests

    Private ReadOnly moCrypt As New IfcCryptClass

    <Fact>
    Public Sub Base64AndCodePagesConvert()
        ' These bytes cover both ends of the byte range and give a Base64 text with + and / in it.
        Dim lyData As Byte() = {0, 1, 254, 255}
        Assert.Equal("AAH+/w==", moCrypt.ArrToB64(lyData))
        Assert.Equal(lyData, moCrypt.B64ToArr("AAH+/w=="))

        ' The second argument names a code page either as a number in text or as a name; in 1252 é
        ' is the single byte E9 hex.
        Assert.Equal(New Byte() {&HE9}, moCrypt.StrToArr("é", "1252"))
        Assert.Equal("é", moCrypt.ArrToStr(New Byte() {&HE9}, "1252"))
        Assert.Equal(New Byte() {&H86}, moCrypt.StrToArr("Ж", "ibm866"))
        Assert.Equal("Ж", moCrypt.ArrToStr(New Byte() {&H86}, "ibm866"))
        ' With "-1" é comes out as the two bytes C3 A9, its UTF-8 form; with no argument the
        ' platform default encoding applies.
        Assert.Equal(New Byte() {&HC3, &HA9}, moCrypt.StrToArr("é", "-1"))
        Assert.Equal(Encoding.Default.GetBytes("é"), moCrypt.StrToArr("é"))
        Assert.Equal("é", moCrypt.ArrToStr(Encoding.Default.GetBytes("é")))
        ' An unknown name falls back to the default encoding.
        Assert.Equal(Encoding.Default.GetBytes("é"), moCrypt.StrToArr("é", "no-such-encoding"))
    End Sub

    <Fact>
    Public Sub HashesAreBase64Digests()
        ' Digests are taken over the default-encoded bytes of the text and returned as Base64, as
        ' the SHA-384 and SHA-512 checks rebuild with framework classes.
        Assert.Equal("ungWv48Bz+pBQUDeXa4iI7ADYaOWF3qctBD/YfIAFa0=", moCrypt.Sha256GetHash("abc"))
        Assert.Equal("kAFQmDzST7DWlj99KOF/cg==", moCrypt.Md5GetHash("abc"))
        Assert.Equal(Convert.ToBase64String(SHA384.Create().ComputeHash(Encoding.Default.GetBytes("abc"))), moCrypt.Sha384GetHash("abc"))
        Assert.Equal(Convert.ToBase64String(SHA512.Create().ComputeHash(Encoding.Default.GetBytes("abc"))), moCrypt.Sha512GetHash("abc"))
    End Sub

    <Fact>
    Public Sub DpapiRoundTripsInBothScopesAndNeedsTheKey()
        Dim lyInput As Byte() = Encoding.UTF8.GetBytes("secret")
        Dim lyKey As Byte() = moCrypt.DpapiGetKey(16)
        Assert.Equal(16, lyKey.Length)
        For Each lbUser As Boolean In {True, False}
            Dim lyCipher As Byte() = moCrypt.DpapiEnCrypt(lyInput, lyKey, lbUser)
            Assert.Equal(lyInput, moCrypt.DpapiDeCrypt(lyCipher, lyKey, lbUser))
            Dim lyOtherKey As Byte() = moCrypt.DpapiGetKey(16)
            ' A second, freshly generated key must make decryption throw a CryptographicException
            ' in both scopes, not return wrong bytes.
            Assert.ThrowsAny(Of CryptographicException)(Function() moCrypt.DpapiDeCrypt(lyCipher, lyOtherKey, lbUser))
        Next
    End Sub

    <Fact>
    Public Sub RsaRoundTripsWithOaepAndPkcs1()
        ' RsaGetKey returns two Base64 strings, public blob first and private blob second; the
        ' private one must be longer.
        Dim laKey As String() = moCrypt.RsaGetKey(1024)
        Dim lyPubl As Byte() = moCrypt.B64ToArr(laKey(0))
        Dim lyPriv As Byte() = moCrypt.B64ToArr(laKey(1))
        Assert.True(lyPriv.Length > lyPubl.Length)
        Dim lyInput As Byte() = Encoding.UTF8.GetBytes("hello")

        Assert.Equal(lyInput, moCrypt.RsaDeCrypt(moCrypt.RsaEnCrypt(lyInput, lyPubl), lyPriv))
        ' Padding 4 is PKCS1v15; the call above uses the default, which is OAEP for RSA.
        Assert.Equal(lyInput, moCrypt.RsaDeCrypt(moCrypt.RsaEnCrypt(lyInput, lyPubl, 4), lyPriv, 4))
        ' PKCS1v15 takes up to 117 bytes with 1024 bits; a longer text is refused, not cut.
        Dim lyLong As Byte() = New Byte(117) {}
        ' New Byte(117) holds 118 bytes, one past the 117-byte limit.
        Assert.ThrowsAny(Of CryptographicException)(Function() moCrypt.RsaEnCrypt(lyLong, lyPubl, 4))
    End Sub

    <Fact>
    Public Sub RsaPublicKeyConvertsToOpenSshAndBack()
        Dim lyPubl As Byte() = moCrypt.B64ToArr(moCrypt.RsaGetKey(1024)(0))
        Dim lsOpenSsl As String = moCrypt.RsaPublKeyCsbBlobToOpenSslKey(lyPubl)
        Assert.StartsWith("AAAAB3NzaC1yc2", lsOpenSsl)
        ' The third field, the modulus, is an mpint: a leading zero byte keeps it positive.
        Dim lyKey As Byte() = Convert.FromBase64String(lsOpenSsl)
        ' Each wire field starts with a 4-byte big-endian length; only the low byte is read for
        ' the short type name and exponent, which moves the offset onto the modulus length.
        Dim liModuOffset As Integer = 4 + lyKey(3)
        liModuOffset += 4 + lyKey(liModuOffset + 3)
        ' 129 is the 128 bytes of a 1024-bit modulus plus the leading zero, and the modulus is the
        ' last field, ending the buffer.
        Assert.Equal(129, CInt(lyKey(liModuOffset + 2)) * 256 + lyKey(liModuOffset + 3))
        Assert.Equal(0, CInt(lyKey(liModuOffset + 4)))
        Assert.Equal(liModuOffset + 4 + 129, lyKey.Length)
        Assert.Equal(lyPubl, moCrypt.RsaPublKeyOpenSslToCspBlob(lsOpenSsl))

        ' The key is split over two lines between armour markers; the next check drops the END
        ' line, and both forms must give the same blob.
        Dim lsArmoured As String = String.Join(Environment.NewLine, "---- BEGIN SSH2 PUBLIC KEY ----", lsOpenSsl.Substring(0, 40), lsOpenSsl.Substring(40), "---- END SSH2 PUBLIC KEY ----")
        Assert.Equal(lyPubl, moCrypt.RsaPublKeyOpenSslToCspBlob(lsArmoured))
        Assert.Equal(lyPubl, moCrypt.RsaPublKeyOpenSslToCspBlob(lsArmoured.Substring(0, lsArmoured.LastIndexOf(Environment.NewLine))))

        ' Forty zero bytes are no valid key; the converter reports that as a COMException carrying
        ' this error code.
        Dim loErr = Assert.Throws(Of COMException)(Function() moCrypt.RsaPublKeyOpenSslToCspBlob(Convert.ToBase64String(New Byte(39) {})))
        Assert.Equal(&H80040004, loErr.ErrorCode)
    End Sub

    <Fact>
    Public Sub AesRoundTripsInCbcAndEcbWithBothPaddings()
        Dim lyKey As Byte() = moCrypt.AesGetKey(256)
        Assert.Equal(32, lyKey.Length)
        ' 17 bytes is one over a 16-byte block, so each padding yields two blocks, 32 bytes.
        Dim lyInput As Byte() = Encoding.UTF8.GetBytes("seventeen bytes!!")

        For Each liPadding As Short In {0, 1, 2}
            ' CBC: the IV comes back through pyCbcIv.
            Dim lyIv As Byte() = New Byte(15) {}
            ' In CBC mode AesEnCrypt writes a newly generated IV into the array passed in, which
            ' the NotEqual check confirms.
            Dim lyCipher As Byte() = moCrypt.AesEnCrypt(lyInput, lyKey, lyIv, liPadding)
            Assert.Equal(32, lyCipher.Length)
            Assert.NotEqual(New Byte(15) {}, lyIv)
            Assert.Equal(lyInput, moCrypt.AesDeCrypt(lyCipher, lyKey, lyIv, liPadding))
            ' AesDeCryptB64 takes the Base64 IV and the Base64 ciphertext joined into one string.
            Assert.Equal(lyInput, moCrypt.AesDeCryptB64(Convert.ToBase64String(lyIv) & Convert.ToBase64String(lyCipher), lyKey, liPadding))

            ' ECB: an empty IV.
            Dim lyNoIv As Byte() = New Byte() {}
            ' False with an empty IV array gives ECB: the array stays empty and the same input
            ' encrypts to the same bytes twice.
            lyCipher = moCrypt.AesEnCrypt(lyInput, lyKey, lyNoIv, liPadding, False)
            Assert.Empty(lyNoIv)
            Assert.Equal(lyCipher, moCrypt.AesEnCrypt(lyInput, lyKey, lyNoIv, liPadding, False))
            Assert.Equal(lyInput, moCrypt.AesDeCrypt(lyCipher, lyKey, lyNoIv, liPadding))
            Assert.Equal(lyInput, moCrypt.AesDeCryptB64(Convert.ToBase64String(lyCipher), lyKey, liPadding, False))
        Next
        ' With pbCbcIv False the caller's own IV is used, and the caller keeps it.
        Dim lyOwnIv As Byte() = moCrypt.AesGetKey(128)
        ' A 16-byte value from AesGetKey(128) serves as the caller's IV here.
        Dim lyOwnCipher As Byte() = moCrypt.AesEnCrypt(lyInput, lyKey, lyOwnIv, 1, False)
        Assert.Equal(lyInput, moCrypt.AesDeCrypt(lyOwnCipher, lyKey, lyOwnIv, 1))

        ' Callers on several threads each get their own key and IV.
        Assert.True(Enumerable.Range(0, 8).AsParallel().WithDegreeOfParallelism(4).All(
            Function(t) Enumerable.Range(0, 200).All(
                Function(i)
                    ' Runs inside 8 tasks, four at a time, each doing 200 round trips with its own
                    ' key and IV on one shared IfcCryptClass instance.
                    Dim lyOwnKey As Byte() = moCrypt.AesGetKey(128)
                    Dim lyIv As Byte() = New Byte(15) {}
                    Dim lyCipher As Byte() = moCrypt.AesEnCrypt(lyInput, lyOwnKey, lyIv)
                    Return moCrypt.AesDeCrypt(lyCipher, lyOwnKey, lyIv).SequenceEqual(lyInput)
                End Function)))
        ' PKCS7 pads a full block, zero padding none.
        Assert.Equal(32, moCrypt.AesEnCrypt(Encoding.UTF8.GetBytes("sixteen  bytes!!"), lyKey, New Byte() {}, 1, False).Length)
        ' Sixteen bytes fill one block exactly, so PKCS7 adds a whole block to make 32 while zero
        ' padding adds nothing.
        Assert.Equal(16, moCrypt.AesEnCrypt(Encoding.UTF8.GetBytes("sixteen  bytes!!"), lyKey, New Byte() {}, 2, False).Length)
    End Sub

    <Fact>
    Public Sub Des3RoundTripsWithBothPaddings()
        ' 192 bits give a 24-byte key.
        Dim lyKey As Byte() = moCrypt.Des3GetKey(192)
        Assert.Equal(24, lyKey.Length)
        Dim lyInput As Byte() = Encoding.UTF8.GetBytes("sixteen  bytes!!")
        ' Triple DES uses 8-byte blocks: 16 input bytes grow to 24 with PKCS7 and stay 16 with
        ' zero padding.
        Assert.Equal(24, moCrypt.Des3EnCrypt(lyInput, lyKey, 1).Length)
        Assert.Equal(16, moCrypt.Des3EnCrypt(lyInput, lyKey, 2).Length)
        For Each liPadding As Short In {0, 1, 2}
            Assert.Equal(lyInput, moCrypt.Des3DeCrypt(moCrypt.Des3EnCrypt(lyInput, lyKey, liPadding), lyKey, liPadding))
        Next
    End Sub
End Class
