' Holds one serializable lobby entry: two Guids, a name, two image indexes, an ItemType and an
' Expanded flag. GetObjectData writes six keyed values and the matching constructor reads them
' back by the same keys. A saved item therefore round-trips except for Expanded, which is never
' stored and always comes back False. GetHashCode, from IHashCodeProvider, combines the stored
' fields with XOR.
Imports System.Collections
Imports System.Runtime.Serialization
Imports System.Security.Permissions

<Serializable()> _
Public Class LobbyItemClass
  Implements ISerializable, IHashCodeProvider


  Private mId As Guid
  Public Property Id() As Guid
    Get
      Return mId
    End Get
    Set(ByVal Value As Guid)
      mId = Value
    End Set
  End Property

  Private mParentId As Guid
  Public Property ParentId() As Guid
    Get
      Return mParentId
    End Get
    Set(ByVal Value As Guid)
      mParentId = Value
    End Set
  End Property

  Private mName As String
  Public Property Name() As String
    Get
      Return mName
    End Get
    Set(ByVal Value As String)
      mName = Value
    End Set
  End Property

  Private mImageIndex As Byte
  Public Property ImageIndex() As Byte
    Get
      Return mImageIndex
    End Get
    Set(ByVal Value As Byte)
      mImageIndex = Value
    End Set
  End Property

  Private mSelectedImageIndex As Byte
  Public Property SelectedImageIndex() As Byte
    Get
      Return mSelectedImageIndex
    End Get
    Set(ByVal Value As Byte)
      mSelectedImageIndex = Value
    End Set
  End Property


  ''' <summary>
  ''' Type is written with its enum type but read back through GetByte, so a stored value has to fit
  ''' in a byte; the eight members here run from 0 to 7.
  ''' </summary>
  Public Enum ItemType
    Root
    Structural
    Game
    Person
    Temp4
    Temp5
    Temp6
    Temp7
  End Enum

  Private mType As ItemType
  Public Property Type() As ItemType
    Get
      Return mType
    End Get
    Set(ByVal Value As ItemType)
      mType = Value
    End Set
  End Property

  Private mExpanded As Boolean
  Public Property Expanded() As Boolean
    Get
      Return mExpanded
    End Get
    Set(ByVal Value As Boolean)
      mExpanded = Value
    End Set
  End Property


  Public Sub New()
    Expanded = False
  End Sub

  ''' <summary>
  ''' The formatter calls this on deserialization; each key must match the one used in GetObjectData
  ''' exactly, including the capital T of "Type".
  ''' </summary>
  Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    Id = info.GetValue("id", GetType(Guid))
    ParentId = info.GetValue("parentId", GetType(Guid))
    Name = info.GetString("name")
    ImageIndex = info.GetByte("imageIndex")
    SelectedImageIndex = info.GetByte("selectedImageIndex")
    Me.Type = info.GetByte("Type")
    Expanded = False
  End Sub

  ''' <summary>
  ''' Equal fields cancel under XOR: an item whose Id equals its ParentId gets 0 from that pair, and
  ''' ImageIndex 3 with SelectedImageIndex 3 likewise adds 0. The last two fields are XORed as their
  ''' raw numeric values.
  ''' </summary>
  Public Overridable Function GetHashCode(ByVal obj As Object) As Integer Implements IHashCodeProvider.GetHashCode
    Dim result As Integer = 0
    Dim item As LobbyItemClass = CType(obj, LobbyItemClass)
    result = result Xor item.Id.GetHashCode
    result = result Xor item.ParentId.GetHashCode
    result = result Xor item.Name.GetHashCode
    result = result Xor item.ImageIndex.GetHashCode
    result = result Xor item.SelectedImageIndex
    result = result Xor item.Type
    Return result
  End Function

  Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    info.AddValue("id", Id, Id.GetType)
    info.AddValue("parentId", ParentId, ParentId.GetType)
    info.AddValue("name", Name, Name.GetType)
    info.AddValue("imageIndex", ImageIndex, ImageIndex.GetType)
    info.AddValue("selectedImageIndex", SelectedImageIndex, SelectedImageIndex.GetType)
    info.AddValue("Type", Type, Type.GetType)
  End Sub

End Class
