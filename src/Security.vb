' Produces random access tokens, salts and session keys, and builds and checks salted password
' hashes. Random bytes come from the platform cryptographic generator. Tokens and keys map each
' byte to one character of a fixed alphanumeric set. A password hash is SHA-256 over the salt
' followed by the password's UTF-8 bytes.
Imports System.Security.Cryptography
Imports System.Text

Public Class Security
    Private Const ACCESS_TOKEN_LENGTH = 64
    Private Const ACCESS_TOKEN_CHARS = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxys0123456789"
    Private Const PASSWORD_SALT_LENGTH = 32
    Private Const SESSION_KEY_LENGTH = 64

    Private Shared ms_eEncoding As New UTF8Encoding(False)

    Public Shared Function GenerateAccessToken() As String
        Return BytesToKey(GenRandom(ACCESS_TOKEN_LENGTH))
    End Function

    Public Shared Function GeneratePasswordSalt() As Byte()
        Return GenRandom(PASSWORD_SALT_LENGTH)
    End Function

    Public Shared Function CheckPasswordHash(abytSalt As Byte(), _
        abytHash As Byte(), strPassword As String) As Boolean

        ' Recomputes the hash from the stored salt and compares. Gives False when the stored hash
        ' is Nothing or is not 32 bytes long.
        Return AreByteArraysEqual(GeneratePasswordHash(abytSalt, strPassword), abytHash)
    End Function

    Public Shared Function GenerateSessionKey() As String
        Return BytesToKey(GenRandom(SESSION_KEY_LENGTH))
    End Function

    ''' <summary>
    ''' Creates a fresh generator for each call and returns intLength bytes: 64 for tokens and keys,
    ''' 32 for salts.
    ''' </summary>
    Private Shared Function GenRandom(intLength As Integer) As Byte()
        Dim abytResult(0 To intLength - 1) As Byte

        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(abytResult)
        End Using

        Return abytResult
    End Function

    Public Shared Function GeneratePasswordHash(abytSalt As Byte(), _
        strPassword As String) As Byte()

        Dim abytPassword As Byte() = ms_eEncoding.GetBytes(strPassword)

        ' The salt comes first, so stored hashes depend on this order.
        Return HashSHA256(ConcatByteArrays(abytSalt, abytPassword))
    End Function

    Private Shared Function HashSHA256(abytPlaintext As Byte()) As Byte()
        Dim abytResult As Byte()
        Using sha As SHA256 = SHA256.Create()
            abytResult = sha.ComputeHash(abytPlaintext)
        End Using
        Return abytResult
    End Function

    Private Shared Function ConcatByteArrays(ParamArray aabytBytes As Byte()()) As Byte()
        Dim abytResult As Byte()
        ' Sizes the result to the total length; for example, a 32-byte salt plus a 5-byte password
        ' gives 37 bytes.
        ReDim abytResult(0 To (From abyt In aabytBytes Select abyt.Length).Sum() - 1)

        Dim intOffset As Integer
        Dim abytAppend As Byte()
        For Each abytAppend In aabytBytes
            Array.Copy(abytAppend, 0, abytResult, intOffset, abytAppend.Length)
            intOffset += abytAppend.Length
        Next

        Return abytResult
    End Function

    Private Shared Function AreByteArraysEqual(abytLeft As Byte(), abytRight As Byte()) As Boolean
        Dim blnEqual As Boolean = True

        If abytLeft Is Nothing OrElse abytRight Is Nothing OrElse _
            abytLeft.Length <> abytRight.Length Then

            Return False
        End If

        ' Uses non-short-circuit And and never exits early, so every byte is examined wherever the
        ' first difference lies.
        For i As Integer = 0 To abytLeft.Length - 1
            blnEqual = blnEqual And abytLeft(i) = abytRight(i)
        Next

        Return blnEqual
    End Function

    Private Shared Function BytesToKey(abytBytes As Byte()) As String
        Dim sbResult As New StringBuilder(ACCESS_TOKEN_LENGTH)
        For i As Integer = 0 To abytBytes.Length - 1
            ' Scales byte b to index floor(b*62/256): 0 gives 0, 128 gives 31 and 255 gives 61, so
            ' the output has one character per input byte.
            sbResult.Append(ACCESS_TOKEN_CHARS.Chars(CInt(Math.Floor(abytBytes(i) / 256 * ACCESS_TOKEN_CHARS.Length))))
        Next
        Return sbResult.ToString()
    End Function
End Class
