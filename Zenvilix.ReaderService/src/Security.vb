Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Each function UTF-8 encodes the input, hashes it, and returns Base64. The result is
''' case-sensitive and always the same for the same input (and salt). Digest sizes map to Base64
''' lengths: 16 bytes to 24 chars, 20 to 28, 32 to 44, 48 to 64, and 64 to 88.
''' </summary>
Module Security

    ''' <summary>
    ''' Encrypts a string using the MD5 algorithm.
    ''' </summary>
    ''' <param name="PlainTextString">String to encrypt</param>
    ''' <returns>An MD5 hash of the string</returns>
    Public Function EncryptStringMD5(PlainTextString As String) As String
        ' A Nothing input makes GetBytes throw ArgumentNullException. The same rule applies to
        ' Salt in the HMAC functions.
        Dim StringBytes As Byte() = Encoding.UTF8.GetBytes(PlainTextString)

        Dim Hasher As New MD5CryptoServiceProvider
        ' MD5 gives 16 bytes, which is 24 Base64 characters ending in "==".
        Return Convert.ToBase64String(Hasher.ComputeHash(StringBytes))
    End Function
    ''' <summary>
    ''' Encrypts a string using the HMACMD5 algorithm and Salt key.
    ''' </summary>
    ''' <param name="PlainTextString">String to encrypt</param>
    ''' <param name="Salt">Encryption salt</param>
    ''' <returns>An HMACMD5 hash of the string</returns>
    ''' <remarks>Note the Salt value must be reused to compare a string value to the stored hash. This Salt value
    ''' is typically prepended to the encrypted string value for later retrieval</remarks>
    Public Function EncryptStringHMACMD5(PlainTextString As String, Salt As String) As String
        Dim StringBytes As Byte() = Encoding.UTF8.GetBytes(PlainTextString)

        ' The salt bytes are the HMAC key. The same text with a different salt gives an unrelated
        ' result, so verifying requires the salt used when hashing. HMAC hashes keys longer than
        ' the block size first (64 bytes here, 128 for SHA384 and SHA512).
        Dim Hasher As New HMACMD5(Encoding.UTF8.GetBytes(Salt))
        Return Convert.ToBase64String(Hasher.ComputeHash(StringBytes))
    End Function

    ''' <summary>
    ''' Encrypts a string using the HMACSHA1 algorithm and Salt key.
    ''' </summary>
    ''' <param name="PlainTextString">String to encrypt</param>
    ''' <param name="Salt">Encryption salt</param>
    ''' <returns>An HMACSHA1 hash of the string</returns>
    ''' <remarks>Note the Salt value must be reused to compare a string value to the stored hash. This Salt value
    ''' is typically prepended to the encrypted string value for later retrieval</remarks>
    Public Function EncryptStringHMACSHA1(PlainTextString As String, Salt As String) As String
        Dim StringBytes As Byte() = Encoding.UTF8.GetBytes(PlainTextString)

        ' 20-byte result, which is 28 Base64 characters.
        Dim Hasher As New HMACSHA1(Encoding.UTF8.GetBytes(Salt))
        Return Convert.ToBase64String(Hasher.ComputeHash(StringBytes))
    End Function


    ''' <summary>
    ''' Encrypts a string using the HMACSHA256 algorithm and Salt key.
    ''' </summary>
    ''' <param name="PlainTextString">String to encrypt</param>
    ''' <param name="Salt">Encryption salt</param>
    ''' <returns>An HMACSHA256 hash of the string</returns>
    ''' <remarks>Note the Salt value must be reused to compare a string value to the stored hash. This Salt value
    ''' is typically prepended to the encrypted string value for later retrieval</remarks>
    Public Function EncryptStringHMACSHA256(PlainTextString As String, Salt As String) As String
        Dim StringBytes As Byte() = Encoding.UTF8.GetBytes(PlainTextString)

        ' 32-byte result, which is 44 Base64 characters.
        Dim Hasher As New HMACSHA256(Encoding.UTF8.GetBytes(Salt))
        Return Convert.ToBase64String(Hasher.ComputeHash(StringBytes))
    End Function


    ''' <summary>
    ''' Encrypts a string using the HMACSHA384 algorithm and Salt key.
    ''' </summary>
    ''' <param name="PlainTextString">String to encrypt</param>
    ''' <param name="Salt">Encryption salt</param>
    ''' <returns>An HMACSHA384 hash of the string</returns>
    ''' <remarks>Note the Salt value must be reused to compare a string value to the stored hash. This Salt value
    ''' is typically prepended to the encrypted string value for later retrieval</remarks>
    Public Function EncryptStringHMACSHA384(PlainTextString As String, Salt As String) As String
        Dim StringBytes As Byte() = Encoding.UTF8.GetBytes(PlainTextString)

        ' 48-byte result, which is 64 Base64 characters with no padding.
        Dim Hasher As New HMACSHA384(Encoding.UTF8.GetBytes(Salt))
        Return Convert.ToBase64String(Hasher.ComputeHash(StringBytes))
    End Function

    ''' <summary>
    ''' Encrypts a string using the HMACSHA512 algorithm and Salt key.
    ''' </summary>
    ''' <param name="PlainTextString">String to encrypt</param>
    ''' <param name="Salt">Encryption salt</param>
    ''' <returns>An HMACSHA512 hash of the string</returns>
    ''' <remarks>Note the Salt value must be reused to compare a string value to the stored hash. This Salt value
    ''' is typically prepended to the encrypted string value for later retrieval</remarks>
    Public Function EncryptStringHMACSHA512(PlainTextString As String, Salt As String) As String
        Dim StringBytes As Byte() = Encoding.UTF8.GetBytes(PlainTextString)

        ' 64-byte result, which is 88 Base64 characters.
        Dim Hasher As New HMACSHA512(Encoding.UTF8.GetBytes(Salt))
        Return Convert.ToBase64String(Hasher.ComputeHash(StringBytes))
    End Function


    ''' <summary>
    ''' Encrypts a string using the HMACRIPEMD160 algorithm and Salt key.
    ''' </summary>
    ''' <param name="PlainTextString">String to encrypt</param>
    ''' <param name="Salt">Encryption salt</param>
    ''' <returns>An HMACRIPEMD160 hash of the string</returns>
    ''' <remarks>Note the Salt value must be reused to compare a string value to the stored hash. This Salt value
    ''' is typically prepended to the encrypted string value for later retrieval</remarks>
    Public Function EncryptStringHMACRIPEMD160(PlainTextString As String, Salt As String) As String
        Dim StringBytes As Byte() = Encoding.UTF8.GetBytes(PlainTextString)

        Dim Hasher = New HMACRIPEMD160(Encoding.UTF8.GetBytes(Salt))
        Return Convert.ToBase64String(Hasher.ComputeHash(StringBytes))
    End Function

    ''' <summary>
    ''' Encrypts a string using the SHA1 algorithm
    ''' </summary>
    ''' <param name="PlainTextString">String to encrypt</param>
    ''' <returns>An SHA1 hash of the string</returns>
    Public Function EncryptStringSHA1(PlainTextString As String) As String
        Dim StringBytes As Byte() = Encoding.UTF8.GetBytes(PlainTextString)

        ' Unsalted hashes always return the same value for the same text, so equal inputs produce
        ' equal stored values.
        Dim Hasher As New SHA1Managed
        Return Convert.ToBase64String(Hasher.ComputeHash(StringBytes))
    End Function

    ''' <summary>
    ''' Encrypts a string using the SHA256 algorithm.
    ''' </summary>
    ''' <param name="PlainTextString">String to encrypt</param>
    ''' <returns>An SHA256 hash of the string</returns>
    Public Function EncryptStringSHA256(PlainTextString As String) As String
        Dim StringBytes As Byte() = Encoding.UTF8.GetBytes(PlainTextString)

        Dim Hasher As New SHA256Managed
        Return Convert.ToBase64String(Hasher.ComputeHash(StringBytes))
    End Function

    ''' <summary>
    ''' Encrypts a string using the SHA384 algorithm
    ''' </summary>
    ''' <param name="PlainTextString">String to encrypt</param>
    ''' <returns>An SHA384 hash of the string</returns>
    Public Function EncryptStringSHA384(PlainTextString As String) As String
        Dim StringBytes As Byte() = Encoding.UTF8.GetBytes(PlainTextString)

        Dim Hasher As New SHA384Managed
        Return Convert.ToBase64String(Hasher.ComputeHash(StringBytes))
    End Function

    ''' <summary>
    ''' Encrypts a string using the SHA512 algorithm
    ''' </summary>
    ''' <param name="PlainTextString">String to encrypt</param>
    ''' <returns>An SHA512 hash of the string</returns>
    Public Function EncryptStringSHA512(PlainTextString As String) As String
        Dim StringBytes As Byte() = Encoding.UTF8.GetBytes(PlainTextString)

        Dim Hasher As New SHA512Managed
        Return Convert.ToBase64String(Hasher.ComputeHash(StringBytes))
    End Function

End Module
