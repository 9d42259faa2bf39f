Imports System
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports System.Text


Partial Class IfcCrypt

    ''' <summary>
    ''' Padding used by AesInitCrypt when the padding code is neither PKCS7 nor ZERO, which includes
    ''' the DEFAULT code.
    ''' </summary>
    Private Const AES_PADDING_DEFAULT As PaddingMode = PaddingMode.PKCS7
    ''' <summary>
    ''' One AES instance is shared by all calls of the class. AesEnCrypt and AesDeCrypt lock it and
    ''' overwrite its key, padding, mode and IV each time, so the settings here matter only until
    ''' the first call.
    ''' </summary>
    Private Shared ReadOnly AesCrypt As Aes = _
        New AesCryptoServiceProvider() With {.Mode = CipherMode.ECB _
                                            , .BlockSize = 128 _
                                            , .Padding = PaddingMode.PKCS7 _
                                            , .KeySize = 128}

    ''' <summary>
    ''' Padding used by Des3InitCrypt when the padding code is neither PKCS7 nor ZERO.
    ''' </summary>
    Private Const DES3_PADDING_DEFAULT As PaddingMode = PaddingMode.PKCS7
    ''' <summary>
    ''' One TripleDES instance is shared and stays in ECB mode. Des3EnCrypt and Des3DeCrypt lock it
    ''' and reset its key and padding before each use, and its 192-bit KeySize fixes the 24-byte
    ''' length that keys are resized to.
    ''' </summary>
    Private Shared ReadOnly Des3Crypt As TripleDES = _
        New TripleDESCryptoServiceProvider() With {.Mode = CipherMode.ECB _
                                                    , .Padding = PaddingMode.PKCS7 _
                                                    , .KeySize = 192}

    ''' <summary>
    ''' Fallback that GetEncoding returns when the code page or name cannot be resolved.
    ''' </summary>
    Private Shared ReadOnly EncDefault As Text.Encoding = Text.Encoding.Default


    ''' <summary>
    ''' The 16-byte MD5 digest always becomes a 24-character Base64 string.
    ''' </summary>
    Public Shared Function Md5GetHash(ByVal psInput As String) As String
        Dim hashProvider As MD5 = New MD5CryptoServiceProvider
        Return GetHash(psInput, hashProvider)
    End Function

    ''' <summary>
    ''' The 32-byte SHA-256 digest becomes a 44-character Base64 string.
    ''' </summary>
    Public Shared Function Sha256GetHash(ByVal psInput As String) As String
        Dim hashProvider As SHA256 = New SHA256CryptoServiceProvider
        Return GetHash(psInput, hashProvider)
    End Function

    ''' <summary>
    ''' The 48-byte digest becomes 64 Base64 characters.
    ''' </summary>
    Public Shared Function Sha384GetHash(ByVal psInput As String) As String
        Dim hashProvider As SHA384 = New SHA384CryptoServiceProvider
        Return GetHash(psInput, hashProvider)
    End Function

    ''' <summary>
    ''' The 64-byte digest becomes 88 Base64 characters.
    ''' </summary>
    Public Shared Function Sha512GetHash(ByVal psInput As String) As String
        Dim hashProvider As SHA512 = New SHA512CryptoServiceProvider
        Return GetHash(psInput, hashProvider)
    End Function

    ''' <summary>
    ''' Shared by the four hash wrappers: it encodes the text, hashes the bytes with the given
    ''' provider and returns the digest in Base64.
    ''' </summary>
    Private Shared Function GetHash(ByVal psInput As String _
                    , ByVal poHashProvider As HashAlgorithm) As String
        Dim pyInput As Byte()
        Dim pyOutput As Byte()

        ' The bytes come from the system default encoding, so the same string can hash differently
        ' on a machine with another default, and characters that encoding cannot represent are
        ' substituted before hashing.
        pyInput = Text.Encoding.Default.GetBytes(psInput)
        pyOutput = poHashProvider.ComputeHash(pyInput)

        Return Convert.ToBase64String(pyOutput, 0, pyOutput.Length)
    End Function


    Public Shared Function B64ToArr(ByVal psInput As String) As Byte()
        Return Convert.FromBase64String(psInput)
    End Function

    Public Shared Function ArrToB64(ByVal pyInput As Byte()) As String
        Return Convert.ToBase64String(pyInput)
    End Function


    Public Shared Function ArrToStr(ByVal pyInput As Byte() _
                            , ByVal enc As Text.Encoding) As String
        Return enc.GetString(pyInput)
    End Function

    Public Shared Function StrToArr(ByVal psInput As String _
                            , ByVal enc As Text.Encoding) As Byte()
        Return enc.GetBytes(psInput)
    End Function

    ''' <summary>
    ''' Resolves an encoding from a code page number or an encoding name and does not throw: any
    ''' failure, including an unknown number or name, yields EncDefault.
    ''' </summary>
    Public Shared Function GetEncoding(ByVal psCodePage As String) As Text.Encoding
        Try
            Dim liCodePage As Integer

            ' The special value "-1" selects UTF-8 by its code page number, which then takes the
            ' numeric branch below.
            If psCodePage = "-1" Then
                psCodePage = Text.Encoding.UTF8.CodePage.ToString()
            End If

            ''конвертим собственно номер
            If Int32.TryParse(psCodePage, liCodePage) Then
                ''задан номер кодовой страницы
                GetEncoding = Text.Encoding.GetEncoding(liCodePage)
            Else
                ''задано наименование
                GetEncoding = Text.Encoding.GetEncoding(psCodePage)
            End If

        Catch
            Return EncDefault
        End Try
    End Function


    ''' <summary>
    ''' Fills a new array of exactly piKeyByteLen bytes from the cryptographic random generator, so
    ''' 16 gives 16 random bytes. The result suits the entropy argument of DpapiEnCrypt and
    ''' DpapiDeCrypt.
    ''' </summary>
    Public Shared Function DpapiGetKey(ByVal piKeyByteLen As Short) As Byte()
        Dim pyKey(piKeyByteLen - 1) As Byte
        Dim rnd As RNGCryptoServiceProvider = New RNGCryptoServiceProvider

        rnd.GetBytes(pyKey)
        Return pyKey
    End Function

    Public Shared Function DpapiEnCrypt(ByVal pyInput As Byte() _
                                        , ByVal pyKey As Byte() _
                                        , ByVal pbUser As Boolean) As Byte()
        ' pyKey is passed as additional entropy. DpapiDeCrypt succeeds only with the same entropy
        ' and the same scope, and for the user scope only under the same account.
        Return ProtectedData.Protect(pyInput, pyKey, DpapiGetScope(pbUser))
    End Function

    Public Shared Function DpapiDeCrypt(ByVal pyInput As Byte() _
                                        , ByVal pyKey As Byte() _
                                        , ByVal pbUser As Boolean) As Byte()
        Return ProtectedData.Unprotect(pyInput, pyKey, DpapiGetScope(pbUser))
    End Function

    ''' <summary>
    ''' True maps to the current-user scope and false to the machine scope.
    ''' </summary>
    Private Shared Function DpapiGetScope(ByVal pbUser As Boolean) As DataProtectionScope
        If pbUser Then
            Return DataProtectionScope.CurrentUser
        Else
            Return DataProtectionScope.LocalMachine
        End If
    End Function


    ''' <summary>
    ''' Generates a new key pair of piKeyBitLen bits and returns two CSP blobs. Element 0 holds only
    ''' the public key, for RsaEnCrypt; element 1 also holds the private key, for RsaDeCrypt.
    ''' </summary>
    Public Shared Function RsaGetKey(ByVal piKeyBitLen As Short) As Byte()()
        Using rsa As RSACryptoServiceProvider = New RSACryptoServiceProvider(piKeyBitLen)
            Return New Byte()() {rsa.ExportCspBlob(False), rsa.ExportCspBlob(True)}
        End Using
    End Function

    ''' <summary>Получение OpenSSL-ключа из открытого CSPBlob-ключа. См. RsaGetOpenSslKey()</summary>
    ''' 
    Public Shared Function RsaPublKeyCspBlobToOpenSslKey(ByVal pyPublCspBlobKey As Byte()) As String
        ' Only the public exponent and modulus are exported and passed on, so a private blob works
        ' here too.
        Dim rsa As RSACryptoServiceProvider = New RSACryptoServiceProvider
        rsa.ImportCspBlob(pyPublCspBlobKey)
        Return RsaGetOpenSslKey(rsa.ExportParameters(False))
    End Function

    ''' <summary>Возвращает RSA-ключ в ssh-rsa формате OpenSSL, упакованный в base64</summary>
    '''
    Private Shared Function RsaGetOpenSslKey(ByVal poRsaParam As RSAParameters) As String
        ' The buffer is laid out as a fixed 11-byte header, a 4-byte exponent length, the
        ' exponent, a 4-byte modulus length, an optional zero byte, then the modulus, with all
        ' lengths big-endian.
        Dim key As String
        ' Example for a 2048-bit key with a 3-byte exponent and a modulus whose first byte is at
        ' least 0x80: the exponent length sits at 11, the exponent at 15, the modulus length at
        ' 18, the zero byte at 22 and the modulus at 23, for 19 + 1 + 256 + 3 = 279 bytes.
        Dim iOidLenOffset As Short = 7 + 4
        Dim iExpOffset As Short = iOidLenOffset + 4
        Dim iModuOffset As Short = iExpOffset + poRsaParam.Exponent.Length
        Dim iModuZero As Short = If(poRsaParam.Modulus(0) >= &H80, 1, 0) 'mpint: старший бит требует ведущего нуля
        Dim iModuDataOffset As Short = iModuOffset + 4 + iModuZero
        ' Header bytes followed by four zero bytes; the next steps overwrite those zeros with the
        ' exponent length.
        Dim pyTemp As Byte() = {0, 0, 0, 7, &H73, &H73, &H68, &H2D, &H72, &H73, &H61, 0, 0, 0, 0}
        ' The 19 counts the 11 header bytes plus the two 4-byte length fields.
        Dim yKey(19 + iModuZero + poRsaParam.Modulus.Length + poRsaParam.Exponent.Length - 1) As Byte

        Array.Copy(pyTemp, yKey, pyTemp.Length)
        ' BitConverter gives the machine's byte order, little-endian on usual platforms, so
        ' reversing yields the big-endian length the format stores.
        pyTemp = BitConverter.GetBytes(poRsaParam.Exponent.Length)

        Array.Reverse(pyTemp)
        Array.Copy(pyTemp, 0, yKey, iOidLenOffset, pyTemp.Length)
        Array.Copy(poRsaParam.Exponent, 0, yKey, iExpOffset, poRsaParam.Exponent.Length)

        ' The stored length includes the added zero byte, for example 257 for a 256-byte modulus
        ' with its high bit set.
        pyTemp = BitConverter.GetBytes(poRsaParam.Modulus.Length + iModuZero) 'UInt32, 32bits
        Array.Reverse(pyTemp)
        Array.Copy(pyTemp, 0, yKey, iModuOffset, pyTemp.Length)
        Array.Copy(poRsaParam.Modulus, 0, yKey, iModuDataOffset, poRsaParam.Modulus.Length)

        ' Only the Base64 body is returned, with no key type prefix or trailing comment around it.
        key = ArrToB64(yKey)
        Return key
    End Function

    ''' <summary>Получение CSPBlob-ключа из открытого OpenSSL-ключа. См. RsaGetRsaParam()</summary>
    ''' 
    Public Shared Function RsaPublKeyOpenSslToCspBlob(ByVal psPublKeyKeyStr As String) As Byte()
        ' Only public parameters are imported, so the exported blob is a public key for
        ' RsaEnCrypt.
        Dim rsa As RSACryptoServiceProvider = New RSACryptoServiceProvider
        Dim rsaParam As RSAParameters = RsaGetRsaParam(psPublKeyKeyStr)

        rsa.ImportParameters(rsaParam)
        Return rsa.ExportCspBlob(False)
    End Function

    ''' <summary>Парсим массив байт в соответствии со стандартом "rsa-ssh" ~OpenSSL</summary>
    Private Shared Function RsaGetRsaParam(ByVal psRsaKeyB64 As String) As RSAParameters
        ' Accepts either plain Base64 or Base64 split into lines. With more than one line, a first
        ' or last line starting with "----" is dropped as an armor line and the remaining lines
        ' are joined with no separator.
        Dim ssRsaKeyB64 As String = psRsaKeyB64
        ' The split uses only the platform newline, and single-line input skips the block below
        ' and is decoded as it is.
        Dim arr As String() = psRsaKeyB64.Split(New String() {Environment.NewLine}, StringSplitOptions.None)

        If arr.Length > 1 Then
            Dim init As String = arr(0)
            Dim final As String = arr(arr.Length - 1)

            If init.StartsWith("----") And final.StartsWith("----") Then
                ' Example: header, two body lines and footer give four elements, and the join
                ' takes elements 1 and 2 (start 1, count 2).
                ssRsaKeyB64 = String.Join(String.Empty, arr, 1, arr.Length - 2)
            ElseIf init.StartsWith("----") Then
                ssRsaKeyB64 = String.Join(String.Empty, arr, 1, arr.Length - 1)
            ElseIf final.StartsWith("----") Then
                ssRsaKeyB64 = String.Join(String.Empty, arr, 0, arr.Length - 1)
            Else
                ssRsaKeyB64 = String.Join(String.Empty, arr)
            End If
        End If

        Return RsaGetRsaParam(B64ToArr(ssRsaKeyB64))
    End Function

    ''' <summary>Парсим массив байт в соответствии со стандартом "rsa-ssh" ~OpenSSL</summary>
    Private Shared Function RsaGetRsaParam(ByVal pyRsaKeyArr As Byte()) As RSAParameters
        ' Any failure, including a wrong header or an array too short to read, is rethrown as a
        ' COMException carrying the inner message. The format exception thrown in the Else is
        ' caught and wrapped again here as well.
        Try
            If RsaIsOpenSsl(pyRsaKeyArr) Then
                Return RsaOpenSslToRsaParam(pyRsaKeyArr)
            Else
                Throw New COMException("""OpenSSL rsa-ssh"" format not detected", &H80040004) With {.Source = System.Reflection.MethodBase.GetCurrentMethod.Name}
            End If

        Catch ex As Exception
            Throw New COMException("Unknown format in RSA key array (" & ex.Message & ")", &H80040004) With {.Source = System.Reflection.MethodBase.GetCurrentMethod.Name}
        End Try
    End Function

    ''' <summary>
    ''' Reads the two length-prefixed fields after the 11-byte header: first the exponent, then the
    ''' modulus with its leading zero bytes removed, so that a sign-padded 257-byte field yields a
    ''' 256-byte modulus.
    ''' </summary>
    Private Shared Function RsaOpenSslToRsaParam(ByVal pyRsaKeyArr As Byte()) As RSAParameters
        Dim i As Integer
        Dim rsaParam As RSAParameters = New RSAParameters
        
        Dim iExpStartOffset As Short = 7 + 4      ''7 байт OID + 4 байта длина OID
        Dim iExpDataOffset As Short = iExpStartOffset + 4   ''+ 4 байта длина exp

        Dim pyTemp As Byte() = New Byte(3) {}  ''под Length UInt32_32bit
        Array.Copy(pyRsaKeyArr, iExpStartOffset, pyTemp, 0, 4)

        Array.Reverse(pyTemp)
        ' The exponent array is sized from the big-endian length, so 3 gives indices 0 to 2.
        ReDim rsaParam.Exponent(BitConverter.ToInt32(pyTemp, 0) - 1)

        Array.Copy(pyRsaKeyArr, iExpDataOffset, rsaParam.Exponent, 0, rsaParam.Exponent.Length)
        Dim iModuStartOffset As Short = iExpDataOffset + rsaParam.Exponent.Length
        Dim iModuDataOffset As Short = iModuStartOffset + 4   ''+ 4 байта длина mod

        Array.Copy(pyRsaKeyArr, iModuStartOffset, pyTemp, 0, 4)
        Array.Reverse(pyTemp)

        ' Counts the zero bytes at the start of the modulus data; i ends at the index of the first
        ' non-zero byte.
        For i = 0 To pyRsaKeyArr.Length - 1
            If pyRsaKeyArr(iModuDataOffset + i) <> &H0 Then
                Exit For
            End If
        Next

        ' The declared length minus the skipped zeros: 257 with one leading zero gives 256 bytes.
        ReDim rsaParam.Modulus(BitConverter.ToInt32(pyTemp, 0) - 1 - i)
        Array.Copy(pyRsaKeyArr, iModuDataOffset + i, rsaParam.Modulus, 0, rsaParam.Modulus.Length)

        Return rsaParam
    End Function

    ''' <summary>
    ''' Compares the first 11 bytes with the fixed header. An array shorter than that throws, and
    ''' the caller turns this into a COMException.
    ''' </summary>
    Private Shared Function RsaIsOpenSsl(ByVal pyRsaKeyArr As Byte()) As Boolean
        Dim i As Short
        Dim yHeader As Byte() = {&H0, &H0, &H0, &H7, &H73, &H73, &H68, &H2D, &H72, &H73, &H61}
        
        For i = 0 To yHeader.Length - 1
            If yHeader(i) <> pyRsaKeyArr(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Encrypts with a public-key blob. The OAEP and DEFAULT codes select OAEP and any other code
    ''' selects PKCS#1 v1.5, so RsaDeCrypt needs a code that maps to the same scheme.
    ''' </summary>
    Public Shared Function RsaEnCrypt(ByVal pyInput As Byte() _
                                        , ByVal pyPubKey As Byte() _
                                        , ByVal piIfcPadding As Short) _
                                            As Byte()

        Using rsa As RSACryptoServiceProvider = New RSACryptoServiceProvider
            Dim pbOaepPadding As Boolean

            rsa.ImportCspBlob(pyPubKey)
            pbOaepPadding = ((piIfcPadding = IfcCrypt.IfcPadding.OAEP) Or (piIfcPadding = IfcCrypt.IfcPadding.DEFAULT))

            Return rsa.Encrypt(pyInput, pbOaepPadding)
        End Using
    End Function

    ''' <summary>
    ''' Mirrors RsaEnCrypt with a blob that holds the private key, using the same padding mapping.
    ''' </summary>
    Public Shared Function RsaDeCrypt(ByVal pyInput As Byte() _
                                        , ByVal pyPrivKey As Byte() _
                                        , ByVal piIfcPadding As Short) _
                                            As Byte()

        Using rsa As RSACryptoServiceProvider = New RSACryptoServiceProvider
            Dim pbOaepPadding As Boolean

            rsa.ImportCspBlob(pyPrivKey)
            pbOaepPadding = ((piIfcPadding = IfcCrypt.IfcPadding.OAEP) Or (piIfcPadding = IfcCrypt.IfcPadding.DEFAULT))

            Return rsa.Decrypt(pyInput, pbOaepPadding)
        End Using
    End Function


    ''' <summary>
    ''' Setting KeySize makes the new instance produce a random key of that size when Key is read,
    ''' so 256 gives 32 bytes; a size AES does not support throws.
    ''' </summary>
    Public Shared Function AesGetKey(ByVal piKeyBitLen As Short) As Byte()
        Dim aes As AesCryptoServiceProvider = _
                    New AesCryptoServiceProvider With {.KeySize = piKeyBitLen}

        Return aes.Key
    End Function


    ''' <summary>
    ''' Returns the ciphertext and the IV. By default it uses CBC with a generated IV. When pbCbcIv
    ''' is False it uses ECB, and the IV element is whatever the shared instance holds and plays no
    ''' part in the result.
    ''' </summary>
    Public Shared Function AesEnCrypt(ByVal pyInput As Byte() _
                                        , ByVal pyKey As Byte() _
                                        , ByVal piIfcPadding As Short _
                                        , Optional ByVal pbCbcIv As Boolean = True _
                                        , Optional ByVal pyOwnCbcIv As Byte() = Nothing) _
                                        As Byte()()

        ' The one shared instance serves a single call at a time.
        SyncLock AesCrypt
            ' Key and padding are reset on each call because the shared instance keeps the
            ' previous caller's settings.
            AesInitCrypt(AesCrypt, pyKey, piIfcPadding)

            ' The mode is reset to ECB first so that a CBC setting left by an earlier call does
            ' not carry over.
            AesCrypt.Mode = CipherMode.ECB
            If pbCbcIv Then
                AesCrypt.Mode = CipherMode.CBC
                ' A caller-supplied IV must match the 16-byte block; otherwise GenerateIV makes a
                ' new random IV, which is returned as the second element.
                If pyOwnCbcIv Is Nothing Then AesCrypt.GenerateIV() Else AesCrypt.IV = pyOwnCbcIv
            End If

            Dim pyOutput As Byte() = AesCrypt.CreateEncryptor().TransformFinalBlock(pyInput, 0, pyInput.Length)
            Return New Byte()() {pyOutput, AesCrypt.IV}
        End SyncLock
    End Function

    Public Shared Function AesDeCrypt(ByVal pyInput As Byte() _
                                        , ByVal pyKey As Byte() _
                                        , ByVal pyCbcIv As Byte() _
                                        , ByVal piIfcPadding As Short) _
                                        As Byte()

        SyncLock AesCrypt
            AesInitCrypt(AesCrypt, pyKey, piIfcPadding)

            ' An empty IV array selects ECB and a non-empty one selects CBC with that IV.
            Dim pbCbcMode As Boolean = (pyCbcIv.Length > 0)

            AesCrypt.Mode = CipherMode.ECB
            If pbCbcMode Then
                AesCrypt.IV = pyCbcIv
                AesCrypt.Mode = CipherMode.CBC
            End If

            Dim pyOutput As Byte() = AesCrypt.CreateDecryptor().TransformFinalBlock(pyInput, 0, pyInput.Length)
            
            ' With zero padding the decryptor cannot know the real length, so every trailing zero
            ' byte is stripped. Plaintext that ends in zeros loses them too, and an all-zero
            ' result becomes an empty array.
            If AesCrypt.Padding = PaddingMode.Zeros Then
                Dim i As Integer = pyOutput.Length - 1
                While i >= 0 AndAlso pyOutput(i) = 0
                    i -= 1
                End While

                Dim temp As Byte() = New Byte(i) {}
                Array.Copy(pyOutput, temp, (i + 1))
                pyOutput = temp
            End If

            Return pyOutput
        End SyncLock
    End Function

    ''' <summary>
    ''' In CBC mode the text is the Base64 of the IV followed directly by the Base64 of the
    ''' ciphertext, each encoded separately.
    ''' </summary>
    Public Shared Function AesDeCrypt(ByVal psInputB64 As String _
                                        , ByVal pyKey As Byte() _
                                        , ByVal piIfcPadding As Short _
                                        , ByVal pbCbcIv As Boolean) _
                                        As Byte()
        ' If this stays empty, the byte overload runs in ECB mode.
        Dim pyCbcIv As Byte() = New Byte() {}
        Dim pyInput As Byte()

        If pbCbcIv Then
            ' A 128-bit block is 16 bytes, and 16 bytes encode to 24 Base64 characters (16 × 1.5),
            ' so the first 24 characters hold the IV.
            Dim cbCbcIvOffset As Short = CShort((AesCrypt.BlockSize / 8) * 1.5)
            
            pyCbcIv = B64ToArr(psInputB64.Substring(0, cbCbcIvOffset))
            pyInput = B64ToArr(psInputB64.Substring(cbCbcIvOffset))
        Else
            pyInput = B64ToArr(psInputB64)
        End If

        Return AesDeCrypt(pyInput, pyKey, pyCbcIv, piIfcPadding)
    End Function

    Private Shared Sub AesInitCrypt(ByVal poAesCrypt As Aes _
                                    , ByVal pyKey As Byte() _
                                    , ByVal piIfcPadding As Short)
        ' Keys of 16, 24 or 32 bytes are used as given. Other lengths are zero-padded to the next
        ' valid size or cut to 32, so 10 bytes become 16, 20 become 24 and 40 become 32.
        ' Array.Resize replaces only the local reference, leaving the caller's array unchanged.
        If (pyKey.Length <> (128 \ 8)) And (pyKey.Length <> (192 \ 8)) And (pyKey.Length <> (256 \ 8)) Then
            If pyKey.Length < (128 \ 8) Then
                Array.Resize(pyKey, (128 \ 8))
            ElseIf pyKey.Length < (192 \ 8) Then
                Array.Resize(pyKey, (192 \ 8))
            Else
                Array.Resize(pyKey, (256 \ 8))
            End If
        End If

        poAesCrypt.Key = pyKey

        ' PKCS7 and ZERO map directly, and every other code, DEFAULT included, falls back to
        ' AES_PADDING_DEFAULT.
        If piIfcPadding = IfcCrypt.IfcPadding.PKCS7 Then
            poAesCrypt.Padding = PaddingMode.PKCS7
        ElseIf piIfcPadding = IfcCrypt.IfcPadding.ZERO Then
            poAesCrypt.Padding = PaddingMode.Zeros
        Else
            poAesCrypt.Padding = AES_PADDING_DEFAULT
        End If
    End Sub


    ''' <summary>
    ''' As in AesGetKey, the instance creates a random key of the requested size, so 128 bits gives
    ''' 16 bytes and 192 bits gives 24.
    ''' </summary>
    Public Shared Function Des3GetKey(ByVal piKeyBitLen As Short) As Byte()
        Dim des3 As TripleDESCryptoServiceProvider = _
                    New TripleDESCryptoServiceProvider With {.KeySize = piKeyBitLen}

        Return des3.Key
    End Function


    Public Shared Function Des3EnCrypt(ByVal pyInput As Byte() _
                                        , ByVal pyKey As Byte() _
                                        , ByVal piIfcPadding As Short) _
                                        As Byte()

        SyncLock Des3Crypt
            Des3InitCrypt(Des3Crypt, pyKey, piIfcPadding)

            ' Des3Crypt is only ever in ECB mode, so no IV is involved.
            Return Des3Crypt.CreateEncryptor().TransformFinalBlock(pyInput, 0, pyInput.Length)
        End SyncLock
    End Function


    Public Shared Function Des3DeCrypt(ByVal pyInput As Byte() _
                                        , ByVal pyKey As Byte() _
                                        , ByVal piIfcPadding As Short) _
                                        As Byte()

        SyncLock Des3Crypt
            Des3InitCrypt(Des3Crypt, pyKey, piIfcPadding)

            ' If decryption fails with the requested padding, the shared instance switches to zero
            ' padding and tries once more, and a failure with zero padding is rethrown. Unlike
            ' AES, trailing zeros are not stripped here, and the next Des3InitCrypt call restores
            ' the padding.
            Do
                Dim decryptor As ICryptoTransform = Des3Crypt.CreateDecryptor()
                Try
                    Return decryptor.TransformFinalBlock(pyInput, 0, pyInput.Length)

                Catch ex As Exception
                    If Des3Crypt.Padding <> PaddingMode.Zeros Then
                        Des3Crypt.Padding = PaddingMode.Zeros
                    Else
                        Throw ex
                    End If
                End Try
            Loop
        End SyncLock
    End Function

    Private Shared Sub Des3InitCrypt(ByVal poDes3Crypt As TripleDES _
                                    , ByVal pyKey As Byte() _
                                    , ByVal piIfcPadding As Short)
        ' The key is resized to KeySize/8, which is 24 bytes. A 16-byte key gets eight zero bytes
        ' appended, a longer key is cut, and the caller's array is unchanged.
        If ((poDes3Crypt.KeySize / 8) <> pyKey.Length) Then
            Array.Resize(pyKey, poDes3Crypt.KeySize / 8)
        End If
        poDes3Crypt.Key = pyKey

        ' Same mapping as in AesInitCrypt, with DES3_PADDING_DEFAULT as the fallback.
        If piIfcPadding = IfcCrypt.IfcPadding.PKCS7 Then
            poDes3Crypt.Padding = PaddingMode.PKCS7
        ElseIf piIfcPadding = IfcCrypt.IfcPadding.ZERO Then
            poDes3Crypt.Padding = PaddingMode.Zeros
        Else
            poDes3Crypt.Padding = DES3_PADDING_DEFAULT
        End If
    End Sub
End Class
