#Region "Compile Options"

Option Explicit On
Option Strict On

#End Region        'Compile Options

#Region " Imports "
Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary


#End Region        'Imports

#Region "ChangeLog"

#Region "Version 1.0.1598.25726"
' Added ConvertToBase64() for error transport intra socket classes
#End Region        'Version 1.0.1598.25726

#End Region        'ChangeLog
<[Description](0, "This is the class that the client and server use to concatenate a random string with the stored password hash.")> Public NotInheritable Class HashCodeClass

  Private Sub New()
    ' purposefully empty
  End Sub

#Region "Shared Methods"

  Public Shared Function GetHashString(ByVal hashMe As String) As String
    Dim ue As New UnicodeEncoding
    ' A fixed prefix is joined before the input, so client and server only get equal hashes when
    ' they use the same prefix.
    Dim pwd As String = "YOUR_HASH_SALT"

    ' UnicodeEncoding gives UTF-16 little-endian bytes, two per character, so the same text hashed
    ' as UTF-8 elsewhere will not match.
    Dim ByteSourceText() As Byte = ue.GetBytes(pwd + hashMe)

    Dim Sha1 As New SHA1Managed
    Dim ByteHash() As Byte = Sha1.ComputeHash(ByteSourceText)

    ' SHA-1 yields 20 bytes, so the Base64 result is always 28 characters.
    GetHashString = Convert.ToBase64String(ByteHash)

  End Function
  ' end GetHashString
#Region "ConvertToBase64()------------------------------------------"

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Serializes a string into Base64 
  ''' </summary>
  ''' <param name="data"></param>
  Public Shared Function ConvertToBase64(ByVal data As String) As String
    Dim Bf As New BinaryFormatter
    Dim myMemoryStream As New MemoryStream
    Dim BaseString As String


    Try
      ' BinaryFormatter writes the string with its type header, so the receiver has to deserialize
      ' with BinaryFormatter, not just decode Base64 to text.
      Bf.Serialize(myMemoryStream, data)
      BaseString = Convert.ToBase64String(myMemoryStream.GetBuffer)

    Catch SeEx As SerializationException
      ErrorManagement.TGWriteLine("HashcodeClass.vb: ConvertToBase64 Exception " + SeEx.Message)
      BaseString = Nothing
    Catch ArgEx As ArgumentNullException
      ErrorManagement.TGWriteLine("HashcodeClass.vb: ConvertToBase64 Exception " + ArgEx.Message)
      BaseString = Nothing
    End Try

    myMemoryStream.Close()

    ' On failure a fixed message is serialized instead, so the caller gets a Base64 string rather
    ' than Nothing.
    If BaseString = Nothing Then
      myMemoryStream = New MemoryStream
      Bf.Serialize(myMemoryStream, "TgCommClient.vb: Couldn't serialise or convert an error in the Error file")
      BaseString = Convert.ToBase64String(myMemoryStream.GetBuffer)
    End If

    Return BaseString
  End Function

#End Region '------------ConvertToBase64() -----------------------------

#End Region

End Class
