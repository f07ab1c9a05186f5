'****************************************************************
'* Stand-in for Chilkat.Crypt2 (outside component, not served here).
'* Only the members 006_WhosOnDotNetLibrary calls: hashing, hex/base64
'* encoding and AES encryption, done with the framework's own crypto.
'****************************************************************
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Hashes strings and AES-encrypts or decrypts them with the framework's crypto; the charset, hex
''' or base64 encoding, key and IV come from properties and setters, so SetEncodedKey and
''' SetEncodedIV must be called before encrypting or decrypting.
''' </summary>
Public Class Crypt2

    Private bytKey() As Byte
    Private bytIV() As Byte

    Public Property EncodingMode As String = "base64"
    Public Property HashAlgorithm As String = "sha1"
    Public Property CryptAlgorithm As String = "aes"
    Public Property CipherMode As String = "cbc"
    Public Property KeyLength As Integer = 256
    Public Property Charset As String = "ansi"
    Public Property PaddingScheme As Integer = 0

    Public Function UnlockComponent(UnlockCode As String) As Boolean
        ' Always False in this stub, unlike Chilkat, where a successful unlock returns True.
        Return False
    End Function

    Public Function HashString(Text As String) As Byte()
        Using hsh As System.Security.Cryptography.HashAlgorithm = System.Security.Cryptography.HashAlgorithm.Create(HashName())
            Return hsh.ComputeHash(GetEncoding(Charset).GetBytes(Text))
        End Using
    End Function

    Public Function HashStringENC(Text As String) As String
        Return Encode(HashString(Text), EncodingMode)
    End Function

    ' Text in the given charset, encoded as hex or base64
    Public Function EncodeString(Text As String, TextCharset As String, Encoding As String) As String
        Return Encode(GetEncoding(TextCharset).GetBytes(Text), Encoding)
    End Function

    Public Sub SetEncodedIV(IV As String, Encoding As String)
        bytIV = Decode(IV, Encoding)
    End Sub

    Public Sub SetEncodedKey(Key As String, Encoding As String)
        bytKey = Decode(Key, Encoding)
    End Sub

    Public Function EncryptStringENC(Text As String) As String
        Using alg As SymmetricAlgorithm = CreateCipher()
            Using enc As ICryptoTransform = alg.CreateEncryptor()
                Dim bytIn() As Byte = GetEncoding(Charset).GetBytes(Text)
                Return Encode(enc.TransformFinalBlock(bytIn, 0, bytIn.Length), EncodingMode)
            End Using
        End Using
    End Function

    Public Function DecryptStringENC(Text As String) As String
        Using alg As SymmetricAlgorithm = CreateCipher()
            Using dec As ICryptoTransform = alg.CreateDecryptor()
                Dim bytIn() As Byte = Decode(Text, EncodingMode)
                Return GetEncoding(Charset).GetString(dec.TransformFinalBlock(bytIn, 0, bytIn.Length))
            End Using
        End Using
    End Function

    Private Function CreateCipher() As SymmetricAlgorithm
        ' Only AES works in this stub, unlike Chilkat's Crypt2, which also offers other algorithms
        ' such as Blowfish, Twofish and 3DES.
        If CryptAlgorithm.ToLower <> "aes" Then Throw New NotSupportedException(CryptAlgorithm)
        Dim alg As SymmetricAlgorithm = Aes.Create()
        alg.KeySize = KeyLength
        alg.Mode = If(CipherMode.ToLower = "ecb", System.Security.Cryptography.CipherMode.ECB, System.Security.Cryptography.CipherMode.CBC)
        ' Scheme 0 is PKCS#7 padding
        alg.Padding = If(PaddingScheme = 0, PaddingMode.PKCS7, PaddingMode.Zeros)
        ' The key is cut or zero-filled to the key length
        Dim bytK(KeyLength \ 8 - 1) As Byte
        If bytKey IsNot Nothing Then Array.Copy(bytKey, bytK, Math.Min(bytKey.Length, bytK.Length))
        alg.Key = bytK
        Dim bytV(15) As Byte
        If bytIV IsNot Nothing Then Array.Copy(bytIV, bytV, Math.Min(bytIV.Length, 16))
        alg.IV = bytV
        Return alg
    End Function

    Private Function HashName() As String
        Select Case HashAlgorithm.ToLower
            Case "sha256" : Return "SHA256"
            Case "sha384" : Return "SHA384"
            Case "sha512" : Return "SHA512"
            Case "md5" : Return "MD5"
            Case Else : Return "SHA1"
        End Select
    End Function

    Private Shared Function GetEncoding(Name As String) As Encoding
        Select Case Name.ToLower
            Case "ansi" : Return Encoding.Default
            Case "us-ascii", "ascii" : Return Encoding.ASCII
            Case "utf-8", "utf8" : Return New UTF8Encoding(False)
            Case Else : Return Encoding.GetEncoding(Name)
        End Select
    End Function

    Private Shared Function Encode(Data() As Byte, Encoding As String) As String
        If Encoding.ToLower = "hex" Then Return BitConverter.ToString(Data).Replace("-", "")
        Return Convert.ToBase64String(Data)
    End Function

    Private Shared Function Decode(Data As String, Encoding As String) As Byte()
        If Encoding.ToLower = "hex" Then
            Dim bytRes(Data.Length \ 2 - 1) As Byte
            For i As Integer = 0 To bytRes.Length - 1
                bytRes(i) = Convert.ToByte(Data.Substring(i * 2, 2), 16)
            Next
            Return bytRes
        End If
        Return Convert.FromBase64String(Data)
    End Function

End Class
