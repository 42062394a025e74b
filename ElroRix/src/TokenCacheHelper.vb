Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Identity.Client

Namespace Global

    ''' <summary>
    ''' Keeps the MSAL token cache of a mailbox in the plain file _fileName (MSAL v3 serialization),
    ''' the same file the Office365TokenGenerator leaves as &lt;user&gt;.bin3.
    ''' </summary>
    Public Class TokenCacheHelper

        ''' <summary>
        ''' Shared path that both hooks read at every cache access. It must be set before the cache
        ''' is first touched, and one value serves every cache registered through this class.
        ''' </summary>
        Public Shared _fileName As String
        ''' <summary>
        ''' Lets only one thread at a time in this process read or write the cache file.
        ''' </summary>
        Private Shared ReadOnly FileLock As New Object

        ''' <summary>
        ''' After this call, each MSAL cache access first loads the file and afterwards writes it
        ''' back if MSAL changed anything.
        ''' </summary>
        Public Shared Sub EnableSerialization(ByVal tokenCache As ITokenCache)
            tokenCache.SetBeforeAccess(AddressOf BeforeAccessNotification)
            tokenCache.SetAfterAccess(AddressOf AfterAccessNotification)
        End Sub

        Private Shared Sub BeforeAccessNotification(ByVal args As TokenCacheNotificationArgs)
            SyncLock FileLock
                ' A missing file leaves the in-memory cache as it is, so the first run starts with
                ' no accounts.
                If File.Exists(_fileName) Then args.TokenCache.DeserializeMsalV3(File.ReadAllBytes(_fileName))
            End SyncLock
        End Sub

        Private Shared Sub AfterAccessNotification(ByVal args As TokenCacheNotificationArgs)
            ' Writes only when MSAL reports a change, so plain token lookups do not rewrite the
            ' file.
            If args.HasStateChanged Then
                SyncLock FileLock
                    File.WriteAllBytes(_fileName, args.TokenCache.SerializeMsalV3())
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' AES-256-CBC with a random IV and an HMAC-SHA256 over IV and cipher text, all Base64;
        ''' both keys come from SHA-512 of the key text. Decrypt refuses a wrong key.
        ''' </summary>
        Public Class EncDec4PHP

            Public Shared Function Encrypt(ByVal plainText As String, ByVal key As String) As String
                Using aes As Aes = Aes.Create()
                    ' Bytes 0-31 of the SHA-512 digest key AES and bytes 32-63 key the HMAC, so
                    ' the two keys never share bytes.
                    aes.Key = DeriveKeys(key, 0)
                    aes.GenerateIV()
                    Dim plain As Byte() = Encoding.UTF8.GetBytes(plainText)
                    Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
                    ' Layout is IV (16 bytes), cipher text, then a 32-byte tag. Example: 20 UTF-8
                    ' bytes pad to 32, giving 16 + 32 + 32 = 80 bytes, which is 108 Base64
                    ' characters.
                    Dim body As Byte() = aes.IV.Concat(cipher).ToArray()
                    Using hmac As New HMACSHA256(DeriveKeys(key, 32))
                        Return Convert.ToBase64String(body.Concat(hmac.ComputeHash(body)).ToArray())
                    End Using
                End Using
            End Function

            Public Shared Function Decrypt(ByVal cipherText As String, ByVal key As String) As String
                Dim data As Byte() = Convert.FromBase64String(cipherText)
                ' 64 bytes is the shortest valid input: a 16-byte IV, one padded 16-byte block
                ' (even empty text yields one) and the 32-byte tag.
                If data.Length < 64 Then Throw New CryptographicException("Ungültiger Schlüsseltext.")
                ' Everything except the final 32 tag bytes is the authenticated body.
                Dim body As Byte() = data.Take(data.Length - 32).ToArray()
                Using hmac As New HMACSHA256(DeriveKeys(key, 32))
                    ' The tag is checked before any decryption, so a wrong key fails here rather
                    ' than with a padding error.
                    If Not hmac.ComputeHash(body).SequenceEqual(data.Skip(body.Length)) Then
                        Throw New CryptographicException("Falscher Schlüssel oder veränderter Schlüsseltext.")
                    End If
                End Using
                Using aes As Aes = Aes.Create()
                    aes.Key = DeriveKeys(key, 0)
                    ' The first 16 body bytes are the IV, and decryption starts right after them
                    ' at offset 16.
                    aes.IV = body.Take(16).ToArray()
                    Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(body, 16, body.Length - 16))
                End Using
            End Function

            Private Shared Function DeriveKeys(ByVal key As String, ByVal offset As Integer) As Byte()
                Using sha As SHA512 = SHA512.Create()
                    ' A Nothing key is hashed as empty text. SHA-512 yields 64 bytes, so offsets 0
                    ' and 32 each take a full 32-byte key.
                    Return sha.ComputeHash(Encoding.UTF8.GetBytes(If(key, ""))).Skip(offset).Take(32).ToArray()
                End Using
            End Function

        End Class

    End Class

End Namespace
