Option Explicit On
Option Strict On

Imports System.IO
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Shared, stateless helpers for two schemes: Cripteaza/Decripteaza derive their keys from a
''' passphrase and a per-message salt, while CripteazaBloc/DecripteazaBloc take the two keys
''' ready-made. Their byte layouts differ by the leading salt, so output from one pair cannot be
''' read by the other.
''' </summary>
Public Class AbonamentCrypto

    ' ===== Constante criptare .bkl =====
    Private Const SaltSize As Integer = 16
    Private Const IvSize As Integer = 16
    ''' <summary>
    ''' Equals the 32-byte output of HMACSHA256, and the decrypt offsets depend on it.
    ''' </summary>
    Private Const HmacSize As Integer = 32
    Private Const KeySize As Integer = 32          ' AES-256
    ''' <summary>
    ''' DeriveKeys uses this count, so changing it produces different keys and data written earlier
    ''' would no longer decrypt.
    ''' </summary>
    Private Const Pbkdf2Iterations As Integer = 600000

    ' Magic bytes pentru cache criptat: B K L 1
    Public Shared ReadOnly BklMagic As Byte() = System.Text.Encoding.ASCII.GetBytes("BKL1")

    ' ======================================================================
    '  CRIPTARE
    ' ======================================================================
    Public Shared Function Cripteaza(text As String, cheie As String) As Byte()
        ' A Nothing text makes GetBytes throw, and this method has no Try, so the exception
        ' reaches the caller.
        Dim continut As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        Dim salt As Byte() = New Byte(SaltSize - 1) {}
        ' A fresh random salt on each call means the same passphrase yields different keys for
        ' every output.
        RandomNumberGenerator.Create().GetBytes(salt)

        ' Item1 is the AES key and Item2 the HMAC key, in the order DeriveKeys returns them.
        Dim keys = DeriveKeys(cheie, salt)

        ' AES-256
        Dim iv As Byte()
        Dim ciphertext As Byte()
        Using aes As Aes = Aes.Create()
            aes.KeySize = 256
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            aes.Key = keys.Item1
            ' A random IV per message is stored in the output so that Decripteaza can set the same
            ' IV.
            aes.GenerateIV()
            iv = aes.IV
            Using enc As ICryptoTransform = aes.CreateEncryptor()
                ' PKCS7 always pads up to the next multiple of 16, so a 5-byte text gives 16
                ' bytes, a 16-byte text gives 32 bytes, and an empty text gives 16 bytes.
                ciphertext = enc.TransformFinalBlock(continut, 0, continut.Length)
            End Using
        End Using

        ' HMAC-SHA256(IV + ciphertext)
        Dim hmacData As Byte()
        ' Encrypt-then-MAC over IV plus ciphertext. The salt is not in the MAC, but an altered
        ' salt derives different keys, so the check in Decripteaza still fails.
        Using hmac As New HMACSHA256(keys.Item2)
            Dim payload As Byte() = New Byte(iv.Length + ciphertext.Length - 1) {}
            Array.Copy(iv, 0, payload, 0, iv.Length)
            Array.Copy(ciphertext, 0, payload, iv.Length, ciphertext.Length)
            hmacData = hmac.ComputeHash(payload)
        End Using

        ' Asam totul: salt(16) + iv(16) + hmac(32) + ciphertext
        Dim output As Byte() = New Byte(IvSize + SaltSize + HmacSize + ciphertext.Length - 1) {}
        Dim offset As Integer = 0
        Array.Copy(salt, 0, output, offset, SaltSize)
        offset += SaltSize
        Array.Copy(iv, 0, output, offset, IvSize)
        offset += IvSize
        Array.Copy(hmacData, 0, output, offset, HmacSize)
        offset += HmacSize
        Array.Copy(ciphertext, 0, output, offset, ciphertext.Length)

        Return output
    End Function

    ' ======================================================================
    '  DECRIPTARE
    ' ======================================================================
    Public Shared Function Decripteaza(data As Byte(), cheie As String) As String
        Try
            ' 16+16+32+16 = 80 bytes is the smallest valid input, because PKCS7 always emits at
            ' least one block. Anything shorter returns Nothing instead of throwing.
            If data Is Nothing OrElse data.Length < SaltSize + IvSize + HmacSize + 16 Then
                Return Nothing
            End If

            Dim offset As Integer = 0

            Dim salt As Byte() = New Byte(SaltSize - 1) {}
            Array.Copy(data, offset, salt, 0, SaltSize)
            offset += SaltSize

            Dim iv As Byte() = New Byte(IvSize - 1) {}
            Array.Copy(data, offset, iv, 0, IvSize)
            offset += IvSize

            Dim hmacMellonat As Byte() = New Byte(HmacSize - 1) {}
            Array.Copy(data, offset, hmacMellonat, 0, HmacSize)
            offset += HmacSize

            ' Everything after the 64-byte header is ciphertext.
            Dim lenCip As Integer = data.Length - offset
            Dim ciphertext As Byte() = New Byte(lenCip - 1) {}
            Array.Copy(data, offset, ciphertext, 0, lenCip)

            ' The full PBKDF2 run happens before the HMAC check, so every call pays this cost,
            ' including calls with a wrong passphrase.
            Dim keys = DeriveKeys(cheie, salt)

            ' Verificare HMAC
            Dim hmacCalculat As Byte()
            Using hmac As New HMACSHA256(keys.Item2)
                Dim payload As Byte() = New Byte(iv.Length + ciphertext.Length - 1) {}
                Array.Copy(iv, 0, payload, 0, iv.Length)
                Array.Copy(ciphertext, 0, payload, iv.Length, ciphertext.Length)
                hmacCalculat = hmac.ComputeHash(payload)
            End Using

            ' Comparare constant-time
            If Not FixedTimeEquals(hmacMellonat, hmacCalculat) Then
                Return Nothing
            End If

            ' Decriptare AES
            Using aes As Aes = Aes.Create()
                aes.KeySize = 256
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                aes.Key = keys.Item1
                aes.IV = iv
                Using dec As ICryptoTransform = aes.CreateDecryptor()
                    ' Throws when the padding is invalid or the length is not a multiple of 16;
                    ' the Catch below turns that into Nothing.
                    Dim plaintext = dec.TransformFinalBlock(ciphertext, 0, ciphertext.Length)
                    Return System.Text.Encoding.UTF8.GetString(plaintext)
                End Using
            End Using

        Catch
            ' Every exception becomes Nothing, so a caller cannot tell a wrong key from corrupted
            ' data.
            Return Nothing
        End Try
    End Function

    ' ======================================================================
    '  DERIVARE CHEI (PBKDF2-SHA256, 64 octeti → 32 AES + 32 HMAC)
    ' ======================================================================
    Public Shared Function DeriveKeys(passphrase As String,
                                      salt As Byte()) As (Byte(), Byte())
        Dim derivedKey As Byte()
        ' A Nothing passphrase is treated as an empty string.
        Using pbkdf2 As New Rfc2898DeriveBytes(System.Text.Encoding.UTF8.GetBytes(If(passphrase, "")),
                                               salt, Pbkdf2Iterations, HashAlgorithmName.SHA256)
            ' The 64 derived bytes are split in two: bytes 0–31 become the AES key and bytes 32–63
            ' the HMAC key.
            derivedKey = pbkdf2.GetBytes(64)
        End Using

        Dim aesKey As Byte() = New Byte(31) {}
        Dim hmacKey As Byte() = New Byte(31) {}
        Array.Copy(derivedKey, 0, aesKey, 0, 32)
        Array.Copy(derivedKey, 32, hmacKey, 0, 32)

        ' Callers read the result positionally as Item1 (AES key) and Item2 (HMAC key), so this
        ' order must not change.
        Return (aesKey, hmacKey)
    End Function

    ' ======================================================================
    '  CRIPTARE/DECRIPTARE CU CHEI DUALE
    '  Layout bloc criptat:
    '  IV(16) + HMAC-SHA-256 Bloc(32) + CipherText(len)
    ' ======================================================================
    Public Shared Function CripteazaBloc(text As String,
                                         aesKey As Byte(),
                                         hmacKey As Byte()) As Byte()
        ' There is no salt or key derivation here; aesKey and hmacKey are used exactly as given,
        ' so the caller must supply the same pair to DecripteazaBloc.
        Dim continut As Byte() = System.Text.Encoding.UTF8.GetBytes(text)

        Dim iv As Byte()
        Dim ciphertext As Byte()
        Using aes As Aes = Aes.Create()
            aes.KeySize = 256
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            ' Assigning Key sets the key size from the array's length, so that length decides the
            ' AES variant, not the 256 set just above.
            aes.Key = aesKey
            aes.GenerateIV()
            iv = aes.IV
            Using enc As ICryptoTransform = aes.CreateEncryptor()
                ciphertext = enc.TransformFinalBlock(continut, 0, continut.Length)
            End Using
        End Using

        Dim hmacData As Byte()
        Using hmac As New HMACSHA256(hmacKey)
            Dim payload As Byte() = New Byte(iv.Length + ciphertext.Length - 1) {}
            Array.Copy(iv, 0, payload, 0, iv.Length)
            Array.Copy(ciphertext, 0, payload, iv.Length, ciphertext.Length)
            hmacData = hmac.ComputeHash(payload)
        End Using

        ' Hard-coded 16 and 32 match IvSize and HmacSize; a 5-byte text yields 16+32+16 = 64
        ' bytes.
        Dim output As Byte() = New Byte(16 + 32 + ciphertext.Length - 1) {}
        Dim offset As Integer = 0
        Array.Copy(iv, 0, output, offset, 16)
        offset += 16
        Array.Copy(hmacData, 0, output, offset, 32)
        offset += 32
        Array.Copy(ciphertext, 0, output, offset, ciphertext.Length)

        Return output
    End Function

    Public Shared Function DecripteazaBloc(data As Byte(),
                                           aesKey As Byte(),
                                           hmacKey As Byte()) As String
        Try
            ' 48 header bytes plus one 16-byte block make 64, the smallest valid block.
            If data Is Nothing OrElse data.Length < 48 + 16 Then
                Return Nothing
            End If

            Dim offset As Integer = 0

            Dim iv As Byte() = New Byte(15) {}
            Array.Copy(data, offset, iv, 0, 16)
            offset += 16

            Dim hmacMellonat As Byte() = New Byte(31) {}
            Array.Copy(data, offset, hmacMellonat, 0, 32)
            offset += 32

            ' With no salt, the ciphertext starts at offset 48.
            Dim lenCip As Integer = data.Length - offset
            Dim ciphertext As Byte() = New Byte(lenCip - 1) {}
            Array.Copy(data, offset, ciphertext, 0, lenCip)

            Dim hmacCalculat As Byte()
            Using hmac As New HMACSHA256(hmacKey)
                Dim payload As Byte() = New Byte(iv.Length + ciphertext.Length - 1) {}
                Array.Copy(iv, 0, payload, 0, iv.Length)
                Array.Copy(ciphertext, 0, payload, iv.Length, ciphertext.Length)
                hmacCalculat = hmac.ComputeHash(payload)
            End Using

            ' Same rule as in Decripteaza: a failed MAC check returns Nothing before decryption.
            If Not FixedTimeEquals(hmacMellonat, hmacCalculat) Then
                Return Nothing
            End If

            Using aes As Aes = Aes.Create()
                aes.KeySize = 256
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                aes.Key = aesKey
                aes.IV = iv
                Using dec As ICryptoTransform = aes.CreateDecryptor()
                    Dim plaintext = dec.TransformFinalBlock(ciphertext, 0, ciphertext.Length)
                    Return System.Text.Encoding.UTF8.GetString(plaintext)
                End Using
            End Using

        Catch
            ' A null or bad key, bad padding, or any other exception all map to Nothing.
            Return Nothing
        End Try
    End Function

    ' ======================================================================
    '  UTILITAR: SHA-256
    ' ======================================================================
    Public Shared Function ComputeSha256Hex(text As String) As String
        ' A Nothing text is hashed as an empty string, so Nothing and "" give the same
        ' 64-character lowercase hex digest.
        Dim hash As Byte() = SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(text, "")))
        Dim sb As New StringBuilder(hash.Length * 2)
        For Each b As Byte In hash
            ' "x2" gives two lowercase, zero-padded hex digits, for example byte 10 becomes "0a".
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString()
    End Function

    ' ======================================================================
    '  UTILITAR: numele fisierului cache derivat din SN
    '  Format: <sha256(SN)>.bkc (nu expune SN-ul in path)
    ' ======================================================================
    Public Shared Function GetCacheFileName(sn As String) As String
        ' The same SN always maps to the same 68-character name: 64 hex characters plus ".bkc".
        Return ComputeSha256Hex(sn) & ".bkc"
    End Function

    ' ======================================================================
    '  UTILITAR: comparare in timp constant (nu se opreste la prima diferenta)
    ' ======================================================================
    Public Shared Function FixedTimeEquals(a As Byte(), b As Byte()) As Boolean
        ' A length mismatch returns at once, so only the byte loop takes the same time whatever
        ' the input. Both decrypt methods pass two 32-byte arrays.
        If a.Length <> b.Length Then Return False
        Dim diferenta As Integer = 0
        For i As Integer = 0 To a.Length - 1
            ' OR collects every differing bit and the loop never exits early, so its run time
            ' depends on the length, not on where the first difference is.
            diferenta = diferenta Or (CInt(a(i)) Xor CInt(b(i)))
        Next
        Return diferenta = 0
    End Function

End Class
