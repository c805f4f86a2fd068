Option Explicit On
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Holds one key and IV fixed at construction. It serves both 3DES encryption, with UTF-8 text in
''' and Base64 out, and the MACTripleDES signing that TGMsgClass relies on.
''' </summary>
Public Class TripleDES
    ''' <summary>
    ''' TGMsgClass uses this as a character count: the MAC is 8 bytes, and Base64 of 8 bytes is 12
    ''' characters.
    ''' </summary>
    Public Const HashLength As Integer = 12             'Hash length in bytes

    ''' <summary>
    ''' Used only to create encryptors and decryptors with crpKeys and initVector, under its default
    ''' CBC mode and PKCS7 padding.
    ''' </summary>
    Private td As New TripleDESCryptoServiceProvider
    ''' <summary>
    ''' Must be 16 or 24 bytes, and initVector must be 8 bytes; other lengths make the transforms
    ''' and MACTripleDES throw.
    ''' </summary>
    Private crpKeys() As Byte
    Private initVector() As Byte

    Public Sub New(ByVal key() As Byte, ByVal iv() As Byte)
        crpKeys = key
        initVector = iv 'initial vector
    End Sub

    Public Sub New(ByVal key() As Byte)
        ' Defaults
        Dim iv() As Byte = New Byte() {8, 7, 6, 5, 4, 3, 2, 1}
        crpKeys = key
        initVector = iv
    End Sub

    Public Sub New()
        'Defaults
        Dim key() As Byte = Encoding.ASCII.GetBytes("KEY_PLACEHOLDER_24_BYTES")

        Dim iv() As Byte = New Byte() {8, 7, 6, 5, 4, 3, 2, 1}

        crpKeys = key
        initVector = iv
    End Sub

    <Description(0, "Encrypt the given byte array.")>
    <ReturnValue("Returns an encrypted string.")>
    Public Function Encrypt(ByVal input() As Byte) As Byte()
        Return Transform(input, td.CreateEncryptor(crpKeys, initVector))
    End Function

    <Description(0, "Decrypt the given byte array.")>
    <ReturnValue("Returns a decrypted string.")>
    Public Function Decrypt(ByVal input() As Byte) As Byte()
        Return Transform(input, td.CreateDecryptor(crpKeys, initVector))
    End Function


    <Description(0, "Encrypt the given string.")>
    <ReturnValue("Returns an encrypted string.")>
    Public Function Encrypt(ByVal clearText As String) As String
        Dim Encoder As UTF8Encoding
        Dim encodedValue() As Byte
        Dim transformed() As Byte

        Encoder = New UTF8Encoding()
        encodedValue = Encoder.GetBytes(clearText)
        ' Padding always adds at least one byte, rounding up to a multiple of 8: 20 UTF-8 bytes
        ' encrypt to 24, and 16 bytes also become 24.
        transformed = Transform(encodedValue, td.CreateEncryptor(crpKeys, initVector))
        Return Convert.ToBase64String(transformed)
    End Function

    <Description(0, "Decrypt the given string.")>
    <ReturnValue("Returns a decrypted string.")>
    Public Function Decrypt(ByVal text As String) As String
        Dim Encoder As UTF8Encoding
        Dim encodedValue() As Byte
        Dim transformed() As Byte

        Encoder = New UTF8Encoding()
        ' Invalid Base64 throws FormatException before any decryption is attempted.
        encodedValue = Convert.FromBase64String(text)
        transformed = Transform(encodedValue, td.CreateDecryptor(crpKeys, initVector))
        Return Encoder.GetString(transformed)
    End Function

    <Description(0, "A MAC can be used to determine whether a message sent over an insecure channel has been tampered with, provided that the sender and receiver share a secret key. The sender computes the MAC for the original data, and sends both as a single message. The receiver recomputed the MAC on the received message, and checks that the computed MAC matches the transmitted MAC. This method uses the set key and produces a hash sequence with a 12 byte length.")>
    <ReturnValue("Returns a hash of the give text.")>
    Public Function GetHash(ByVal textToHash As String) As String
        Dim unihash() As Byte

        Dim uniconv As New UnicodeEncoding()
        ' The MAC covers the UTF-16 bytes of the text and uses crpKeys only; initVector plays no
        ' part.
        Dim unimac() As Byte = uniconv.GetBytes(textToHash)

        'call hash
        Dim mac As New MACTripleDES(crpKeys)
        unihash = mac.ComputeHash(unimac)

        Return Convert.ToBase64String(unihash)
    End Function

    <Description(0, "This function will compare the two given hashes.")>
    <ReturnValue("Returns True if they are the same, False otherwise.")>
    Public Function CheckHash(ByVal originalText As String, ByVal sentHash As String) As Boolean
        Dim actualHash As String = GetHash(originalText)

        ' An ordinal, case-sensitive comparison of the two Base64 strings, so any difference in
        ' case or whitespace fails.
        Return actualHash.Equals(sentHash)
    End Function

    ''' <summary>
    ''' FlushFinalBlock writes the last padded block, without which up to 8 trailing bytes would be
    ''' missing. The result is copied out before the streams close, because a closed MemoryStream
    ''' cannot be read.
    ''' </summary>
    Private Function Transform(ByVal input() As Byte, ByVal CryptoTransform As ICryptoTransform) As Byte()
        ' create the necessary streams
        Dim memStream As New MemoryStream()
        Dim cryptStream As New CryptoStream(memStream, CryptoTransform, _
            CryptoStreamMode.Write)

        ' transform the bytes as requested
        cryptStream.Write(input, 0, input.Length)
        cryptStream.FlushFinalBlock()

        ' Read the memory stream and convert it back into byte array
        memStream.Position = 0
        ' The bound is Length minus 1, so an empty stream yields a zero-length array.
        Dim result(CInt(memStream.Length - 1)) As Byte
        memStream.Read(result, 0, result.Length)

        ' close and release the streams
        memStream.Close()
        cryptStream.Close()


        ' hand back the encrypted buffer
        Return result
    End Function

    ''' <summary>
    ''' Maps each character to the byte of its code, so 'AB' gives {65, 66}. A character above 255
    ''' makes Convert.ToByte throw OverflowException.
    ''' </summary>
    <Description(0, "This static function converts the given string into a char array.")> _
    Public Shared Function StringCharToByteArray(ByVal stringToConvert As String) As Byte()
        Dim returnByteArray() As Byte
        Dim returnCharArray() As Char
        Dim i As Integer

        returnCharArray = stringToConvert.ToCharArray

        ReDim returnByteArray(returnCharArray.Length - 1)

        For i = 0 To returnCharArray.Length - 1
            returnByteArray(i) = Convert.ToByte(returnCharArray(i))
        Next

        Return returnByteArray
    End Function

    ''' <summary>
    ''' Parses the format ByteArrayToString writes: '1 2 255' gives {1, 2, 255}. Doubled spaces or
    ''' an empty string produce empty entries that throw FormatException, and values over 255 throw
    ''' OverflowException.
    ''' </summary>
    <Description(0, "This static function converts the given string into a byte array.")> _
    Public Shared Function StringToByteArray(ByVal stringToConvert As String) As Byte()
        Dim returnStrArray() As String
        Dim returnByteArray() As Byte
        Dim i As Integer

        returnStrArray = stringToConvert.Split(" "c)

        ReDim returnByteArray(returnStrArray.Length - 1)

        For i = 0 To returnStrArray.Length - 1
            returnByteArray(i) = Convert.ToByte(returnStrArray(i))
        Next

        Return returnByteArray
    End Function

    ''' <summary>
    ''' Writes each byte in decimal, separated by single spaces with none trailing: {1, 2, 255}
    ''' gives '1 2 255', and an empty array gives an empty string.
    ''' </summary>
    <Description(0, "This static function covnerts the given byte array to a string .")> _
    Public Shared Function ByteArrayToString(ByVal byteArrayToConvert() As Byte) As String
        Dim outputString As New System.Text.StringBuilder
        Dim i As Integer

        For i = 0 To byteArrayToConvert.Length - 1
            If i <> byteArrayToConvert.Length - 1 Then
                outputString.Append(CStr(byteArrayToConvert(i)) & " ")
            Else
                outputString.Append(byteArrayToConvert(i))
            End If
        Next

        Return outputString.ToString
    End Function
End Class
