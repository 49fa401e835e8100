Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Wraps AES in CBC mode with PKCS7 padding. EncryptByteArray returns a 16-byte IV followed by the
''' ciphertext, and DecryptByteArray takes that same layout apart.
''' </summary>
Friend Class AesExtended

    Public Shared Function EncryptByteArray(key As Byte(), ByRef IVRef As Byte(), secret As Byte()) As Byte()

        Using ms As MemoryStream = New MemoryStream()

            Using aes As AesManaged = New AesManaged()

                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                aes.KeySize = 256
                aes.BlockSize = 128

                ' AesManaged generates a random IV for each new instance, so every call uses a
                ' fresh IV. It is returned through IVRef and also prepended to the result.
                Dim IV As Byte() = aes.IV
                IVRef = IV

                Dim enc As Byte()
                Using cs As CryptoStream = New CryptoStream(ms, aes.CreateEncryptor(key, IV), CryptoStreamMode.Write)
                    cs.Write(secret, 0, secret.Length)
                    cs.Flush()
                    ' FlushFinalBlock pads and writes the last block; without it the stream would
                    ' lack the final ciphertext block. For example, a 20-byte secret pads to 32
                    ' bytes of ciphertext.
                    cs.FlushFinalBlock()
                End Using

                enc = ms.ToArray()

                ' Output size is the IV plus the ciphertext: for the 20-byte secret that is 16 +
                ' 32 = 48 bytes.
                Dim full As Byte() = New Byte(IV.Length + enc.Length - 1) {}
                Buffer.BlockCopy(IV, 0, full, 0, IV.Length)
                Buffer.BlockCopy(enc, 0, full, IV.Length, enc.Length)

                Return full

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Encrypts text using the AesManaged defaults, CBC mode with PKCS7 padding, and a
    ''' caller-supplied IV. The IV is not stored in the output, so the caller must keep it for
    ''' decryption.
    ''' </summary>
    Public Shared Function EncryptTaxCorePackage(key As Byte(), IV As Byte(), secret As String) As Byte()

        Dim encrypted As Byte()

        Using aes As AesManaged = New AesManaged()

            Dim encryptor As ICryptoTransform = aes.CreateEncryptor(key, IV)
            Using ms As MemoryStream = New MemoryStream()

                Using cs As CryptoStream = New CryptoStream(ms, encryptor, CryptoStreamMode.Write)

                    Dim sw As StreamWriter = New StreamWriter(cs)
                    sw.Write(secret)
                    sw.Flush()
                    cs.FlushFinalBlock()
                    ' The buffer is read after FlushFinalBlock, so it already holds the complete
                    ' padded ciphertext before the writer and stream are closed.
                    encrypted = ms.ToArray()
                    sw.Close()

                End Using

                ms.Flush()
            End Using
        End Using

        Return encrypted

    End Function

    ''' <summary>
    ''' Byte-array counterpart of EncryptTaxCorePackage, also using a caller-supplied IV. The result
    ''' is taken from the memory stream after the CryptoStream has been disposed.
    ''' </summary>
    Public Shared Function EncryptTaxCorePackage2(key As Byte(), IV As Byte(), secret As Byte()) As Byte()

        Dim encrypted As Byte()

        Using aes As AesManaged = New AesManaged()

            Dim encryptor As ICryptoTransform = aes.CreateEncryptor(key, IV)
            Using ms As MemoryStream = New MemoryStream()

                Using cs As CryptoStream = New CryptoStream(ms, encryptor, CryptoStreamMode.Write)

                    encrypted = ms.ToArray()

                    cs.Write(secret, 0, secret.Length)
                    cs.FlushFinalBlock()

                End Using

                ms.Flush()

                encrypted = ms.ToArray()

            End Using

        End Using

        Return encrypted

    End Function

    ''' <summary>
    ''' Decrypts raw ciphertext with a separately supplied IV. The input is copied first, so the
    ''' caller's array is left unchanged.
    ''' </summary>
    Public Shared Function DecryptTaxCorePackage(key() As Byte, IV() As Byte, secret As Byte()) As Byte()

        Dim encrypted As Byte() = New Byte(secret.Length - 1) {}
        Buffer.BlockCopy(secret, 0, encrypted, 0, encrypted.Length)

        Using ms As MemoryStream = New MemoryStream()
            Using aes As AesManaged = New AesManaged()
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                aes.KeySize = 128
                aes.BlockSize = 128

                Using cs As CryptoStream = New CryptoStream(ms, aes.CreateDecryptor(key, IV), CryptoStreamMode.Write)

                    cs.Write(encrypted, 0, encrypted.Length)

                End Using

                ' Disposing the CryptoStream finishes the last block and strips the PKCS7 padding,
                ' so the memory stream is read only after that.
                Return ms.ToArray()

            End Using
        End Using
    End Function

    ''' <summary>
    ''' Splits the input into its first 16 bytes as the IV and the rest as ciphertext, matching
    ''' EncryptByteArray. A 48-byte input gives a 16-byte IV and 32 bytes of ciphertext.
    ''' </summary>
    Public Shared Function DecryptByteArray(key As Byte(), secret As Byte()) As Byte()

        Dim IV As Byte() = New Byte(15) {}
        ' With an input shorter than 16 bytes, the computed array bound is negative and creating
        ' the array fails.
        Dim encrypted As Byte() = New Byte(secret.Length - IV.Length - 1) {}
        Buffer.BlockCopy(secret, 0, IV, 0, IV.Length)
        Buffer.BlockCopy(secret, IV.Length, encrypted, 0, encrypted.Length)

        Using ms As MemoryStream = New MemoryStream()

            Using aes As AesManaged = New AesManaged()
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                aes.KeySize = 128
                aes.BlockSize = 128

                Using cs As CryptoStream = New CryptoStream(ms, aes.CreateDecryptor(key, IV), CryptoStreamMode.Write)

                    cs.Write(encrypted, 0, encrypted.Length)

                End Using

                Return ms.ToArray()

            End Using

        End Using

    End Function

End Class
