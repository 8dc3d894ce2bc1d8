Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Public Class Keys
    Public Const PROD_KEY_REG As String = "Software\Prinovan\ADPermissionsReporter"

    Public Shared Function IsValidProductKey(PlainTextKey As String) As Boolean
        'Test for valid length
        If String.IsNullOrWhiteSpace(PlainTextKey) Then
            Return False
        End If

        If PlainTextKey.Length <> 17 Then
            Return False
        End If

        'Test 3rd character is below 5
        If CInt(CStr(PlainTextKey(2))) >= 5 Then
            Return False
        End If

        'Test 4th to 6th characters form a number divisible by 5
        If CInt(PlainTextKey(3) & PlainTextKey(4) & PlainTextKey(5)) Mod 5 <> 0 Then
            Return False
        End If

        'Test 8th character is 9
        If CInt(CStr(PlainTextKey(7))) <> 9 Then
            Return False
        End If

        'Test 13th character is a letter
        If Char.IsLetter(PlainTextKey(12)) = False Then
            Return False
        End If

        'Test 10th and last characters are equal
        If PlainTextKey(9) <> PlainTextKey(16) Then
            Return False
        End If

        'Test 13th character is P, Z or G
        If PlainTextKey(12) <> "P" AndAlso PlainTextKey(12) <> "Z" AndAlso PlainTextKey(12) <> "G" Then
            Return False
        End If

        'Test 15th character is 5
        If CInt(CStr(PlainTextKey(14))) <> 5 Then
            Return False
        End If

        Return True
    End Function

    Public Shared Sub SaveProductKey(ProductKey As String)
        Using LMKey As RegistryKey = Registry.LocalMachine
            Using ProdKey As RegistryKey = LMKey.CreateSubKey(PROD_KEY_REG)
                ProdKey.SetValue("ProductKey", EncryptString(ProductKey))
            End Using
        End Using
    End Sub

    Public Shared Function GetProductKey() As String
        Using LMKey As RegistryKey = Registry.LocalMachine.OpenSubKey(PROD_KEY_REG)
            If LMKey Is Nothing Then
                Return String.Empty
            End If
            Dim EncryptedProductKey As String = CStr(LMKey.GetValue("ProductKey", String.Empty))
            Return DecryptString(EncryptedProductKey)
        End Using
    End Function

    Public Shared Function IsValidProductKeyInstalled() As Boolean
        Return IsValidProductKey(GetProductKey)
    End Function

    Public Shared Function DecryptString(EncryptedString As String) As String
        If String.IsNullOrEmpty(EncryptedString) Then
            Return String.Empty
        End If
        Return Decrypt(EncryptedString, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", 2, "IV_PLACEHOLDER16", 256)
    End Function

    Public Shared Function EncryptString(PlainString As String) As String
        If String.IsNullOrEmpty(PlainString) Then
            Return String.Empty
        End If
        Return Encrypt(PlainString, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", 2, "IV_PLACEHOLDER16", 256)
    End Function

    Public Shared Function Encrypt(plainText As String, passPhrase As String, saltValue As String, passwordIterations As Integer, initVector As String, keySize As Integer) As String
        ' Convert strings into byte arrays.
        ' Let us assume that strings only contain ASCII codes.
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        ' Convert our plaintext into a byte array.
        ' Let us assume that plaintext contains only ASCII characters.
        Dim plainTextBytes As Byte() = Encoding.ASCII.GetBytes(plainText)
        ' First, we must create a password, from which the key will be derived.
        ' This password will be generated from the specified passphrase and 
        ' salt value. Password creation can be done in several iterations.
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
        ' Use the password to generate pseudo-random bytes for the encryption
        ' key. Specify the size of the key in bytes (instead of bits).
        Dim keyBytes As Byte() = password.GetBytes(CInt(keySize / 8))
        ' Create uninitialized AES encryption object.
        Dim symmetricKey As New AesCryptoServiceProvider
        ' It is reasonable to set encryption mode to Cipher Block Chaining
        ' (CBC). Use default options for other symmetric key parameters.
        symmetricKey.Mode = CipherMode.CBC
        ' Generate encryptor from the existing key bytes and initialization 
        ' vector. Key size will be defined based on the number of the key 
        ' bytes.
        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
        ' Define memory stream which will be used to hold encrypted data.
        Using memoryStream As New MemoryStream
            ' Define cryptographic stream (always use Write mode for encryption).
            Using cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
                ' Start encrypting.
                cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)

                ' Finish encrypting.
                cryptoStream.FlushFinalBlock()

                ' Convert our encrypted data from a memory stream into a byte array.
                Dim cipherTextBytes As Byte() = memoryStream.ToArray()

                ' Close both streams.
                memoryStream.Close()
                cryptoStream.Close()

                ' Convert encrypted data into a base64-encoded string.
                Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)

                ' Return encrypted string.
                Return cipherText
            End Using
        End Using

    End Function

    Public Shared Function Decrypt(cipherText As String, passPhrase As String, saltValue As String, passwordIterations As Integer, initVector As String, keySize As Integer) As String
        ' Convert strings defining encryption key characteristics into byte
        ' arrays. Let us assume that strings only contain ASCII codes.
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
        ' Convert our ciphertext into a byte array.
        Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)
        ' First, we must create a password, from which the key will be 
        ' derived. This password will be generated from the specified 
        ' passphrase and salt value. Password creation can be done in
        ' several iterations.
        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
        ' Use the password to generate pseudo-random bytes for the encryption
        ' key. Specify the size of the key in bytes (instead of bits).
        Dim keyBytes As Byte() = password.GetBytes(CInt(keySize / 8))
        ' Create uninitialized AES encryption object.
        Dim symmetricKey As New AesCryptoServiceProvider
        ' It is reasonable to set encryption mode to Cipher Block Chaining
        ' (CBC). Use default options for other symmetric key parameters.
        symmetricKey.Mode = CipherMode.CBC
        ' Generate decryptor from the existing key bytes and initialization 
        ' vector. Key size will be defined based on the number of the key
        ' bytes.
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
        ' Define memory stream which will be used to hold encrypted data.
        Dim memoryStream As New MemoryStream(cipherTextBytes)

        Dim decryptedCount As Integer
        Dim decryptedBytes As Byte()
        ' Define cryptographic stream (always use Read mode for decryption).
        Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
        ' Allocate the buffer long enough to hold the decrypted data.
        ReDim decryptedBytes(cipherTextBytes.Length)
        ' Start decrypting.
        decryptedCount = cryptoStream.Read(decryptedBytes, 0, decryptedBytes.Length)
        ' Close both streams.
        memoryStream.Close()
        cryptoStream.Close()

        ' Convert decrypted data into a string. 
        ' Let us assume that the original plaintext string contained only ASCII characters.
        Dim plainText As String = Encoding.ASCII.GetString(decryptedBytes, 0, decryptedCount)

        ' Return decrypted string.
        Return plainText
    End Function
End Class
