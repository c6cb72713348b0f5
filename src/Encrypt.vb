Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public NotInheritable Class Encrypt
    Private TripleDes As New TripleDESCryptoServiceProvider

    ''' <summary>
    ''' Hashes the key's UTF-16 bytes with SHA-1 (20 bytes) and resizes to length: for 24 it appends
    ''' four zero bytes, for 8 it keeps the first eight.
    ''' </summary>
    Private Function TruncateHash(key As String, length As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider
        Dim keybytes As Byte() = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash As Byte() = sha1.ComputeHash(keybytes)
        ReDim Preserve hash(length - 1)
        TruncateHash = hash
    End Function

    Sub New(key As String)
        ' The default 192-bit key size gives a 24-byte key.
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        ' The IV is hashed from a constant input, so it is identical for every instance and key.
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub

    Function EncryptData(
    plaintext As String) As String


        Dim plaintextBytes As Byte() =
        System.Text.Encoding.Unicode.GetBytes(plaintext)


        Dim ms2 As _
         New MemoryStream()
        Dim encStream As New CryptoStream(
        ms2, TripleDes.CreateEncryptor(),
         System.Security.Cryptography.CryptoStreamMode.Write)


        encStream.Write(plaintextBytes, 0,
        plaintextBytes.Length)
        ' FlushFinalBlock writes the padded last block, without which ms2 would lack trailing
        ' ciphertext.
        encStream.FlushFinalBlock()

        EncryptData = Convert.ToBase64String(ms2.ToArray)
    End Function

    Function DecryptData(
   encryptedtext As String) As String

        ' Input must be Base64 text produced by EncryptData under the same key, and invalid Base64
        ' throws here.
        Dim encryptedBytes As Byte() =
        Convert.FromBase64String(encryptedtext)

        Dim ms2 _
        As New MemoryStream()
        Dim decStream As _
        New CryptoStream(ms2, TripleDes.CreateDecryptor(), _
        System.Security.Cryptography.CryptoStreamMode.Write)


        decStream.Write(encryptedBytes, 0,
        encryptedBytes.Length)
        decStream.FlushFinalBlock()


        DecryptData = System.Text.Encoding.Unicode.GetString(ms2.ToArray)
    End Function

End Class
