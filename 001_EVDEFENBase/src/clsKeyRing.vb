#Region " Imports "
Imports System
Imports System.Collections
Imports System.Text
Imports System.Security.Cryptography
#End Region        'Imports

#Region "clsKeyRing"
''' <exclude/>
Public Class clsKeyRing

#Region "Declarations"
  ''' <summary>
  ''' Number of letters in each generated text key; 8 unless the constructor is given another value.
  ''' </summary>
  Private KeySize As Byte
  ''' <summary>
  ''' Database maps key to data and Keys maps data back to key, so each lookup direction is one
  ''' hashtable access.
  ''' </summary>
  Private Database As New Hashtable
  Private Keys As New Hashtable
  Private DataMode As Byte
  Private KeyMode As Byte

  Public Enum eKeyMode
    kGUID = 1
    kRandKeyStr = 0
  End Enum

#End Region

#Region "Public Enums"

  Public Enum eDataMode
    iInt16 = 1
    iGUID = 2
    iString = 3
  End Enum

#End Region

  Public Sub New(ByVal dataMode As eDataMode, ByVal keyMode As eKeyMode, Optional ByVal keySize As Byte = 8)
    Me.KeySize = keySize
    Me.DataMode = CByte(dataMode)
    Me.KeyMode = CByte(keyMode)
  End Sub



  Public Function GetKeyFromData(ByVal number As Int16) As String
    ' Data seen before reuses its key; new data gets fresh keys until one is unused, then both
    ' tables are updated together.
    If (Not Database.ContainsValue(number)) Then
      Dim key As String
      Do
        key = KeyGen()
      Loop While Database.ContainsKey(key)
      Database.Add(key, number)
      Keys.Add(number, key)
    End If
    Return CType(Keys.Item(number), String)
  End Function

  Public Function GetDataFromKey(ByVal key As String) As Int16
    ' An unknown key returns 0, which cannot be told apart from data stored as 0.
    If (Keys.ContainsValue(key)) Then
      Return CType(Database.Item(key), Int16)
    Else
      Return 0
    End If
  End Function

  Public Function GetDataFromKey(ByVal key As Guid) As String
    If (Keys.ContainsValue(key)) Then
      Return CType(Database.Item(key), String)
    Else
      Return Nothing
    End If
  End Function

  Public Function GetKeyFromData(ByVal data As String) As Guid
    If (Not Database.ContainsValue(data)) Then
      Dim key As Guid
      Do
        key = Guid.NewGuid()
      Loop While Database.ContainsKey(key)
      Database.Add(key, data)
      Keys.Add(data, key)
    End If
    Return CType(Keys.Item(data), Guid)
  End Function


  Private Function KeyGen() As String
    Dim aKey As String
    Dim randomByte(0) As Byte
    Using generator As New RNGCryptoServiceProvider
      Do
        generator.GetBytes(randomByte)
        ' Each random byte picks one capital letter A to Z; byte 30 gives 30 Mod 26 = 4, so
        ' Chr(69), E.
        aKey &= Chr(65 + (randomByte(0) Mod 26))
      Loop While aKey.Length < KeySize
    End Using
    Return aKey
  End Function

End Class
#End Region ' End clsKeyRing Class
