#Region "Compile Options"

Option Strict On
Option Explicit On

#End Region    ' Compile Options

#Region " Imports "
Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization
#End Region        'Imports 

#Region "Change Log"

#Region "060508"
'added public enums to describe player state and status
#End Region

#End Region    'Changelog

''' <summary>
''' Serializable together with ISerializable, so the formatter uses GetObjectData and the protected
''' constructor below instead of copying fields itself.
''' </summary>
<Serializable()> _
Public Class GroupClass
  Implements ISerializable

#Region "Group Enum"
  Public Enum GroupState
    None
    Chat
    Match
    StartingPlay
    Game
    Lobby
  End Enum
#End Region        'Group Enum

#Region "PlayerActions Enum"

  Public Enum PlayerState
    NotJoined
    Joined
  End Enum

#End Region   ' PlayerActions

#Region "Class members"
  Private MyGuid As Guid
  ''' <summary>all players who have been invited, are owner and be in the group will be in this hash.</summary>
  Private InternalPlayers As Hashtable = New Hashtable
  Private InternalSettings As Hashtable = New Hashtable
  ''' <summary>
  ''' Not written by GetObjectData, so a deserialized group starts with an empty table from this
  ''' initializer.
  ''' </summary>
  Private InternalConnected As Hashtable = New Hashtable
  Private InternalState As GroupState = GroupState.None
  ''' <summary>
  ''' One slot holding Guid.Empty means nobody has joined; once filled, the array holds exactly the
  ''' joined ids, one per slot.
  ''' </summary>
  Private PlayersPlaying As Guid() = New Guid(0) {}
#End Region

#Region "Constructors"

#Region "New"
  ''' <summary>
  ''' Leaves Id as Guid.Empty, as does New(name), since only the game constructor calls
  ''' Guid.NewGuid.
  ''' </summary>
  Public Sub New()
  End Sub


#End Region

#Region "New(GameName,PersonClass)"

  Public Sub New(ByVal gameName As String, ByVal startPlayer As PersonClass)
    MyGuid = Guid.NewGuid
    ' The starting player goes into Players directly, bypassing PlayerAdd's duplicate check, and
    ' is not marked as joined.
    Players.Add(startPlayer.Id, startPlayer)
    Me.GameName = gameName
    ' Logic is that the Owner's Id will always be the lowest bit thats why an Empty GUid
    PlayersPlaying(0) = Guid.Empty
  End Sub
#End Region

#Region "New(Groupname)"

  Public Sub New(ByVal name As String)
    Me.Name = name
    PlayersPlaying(0) = Guid.Empty
  End Sub
#End Region

#End Region

  Public Function GetPlayerState(ByVal playerId As Guid) _
   As PlayerState
    ' Defaults to NotJoined, which is returned if the loop finds no match.
    GetPlayerState = PlayerState.NotJoined
    ' Start at zero so that the owner of the group who is also a player will always
    ' be first check...
    For Each playingId As Guid In PlayersPlaying
      If playingId.Equals(playerId) Then
        Return PlayerState.Joined
      End If
    Next
  End Function

  Public Function IsPlayerJoined(ByVal playerId As Guid) As Boolean
    IsPlayerJoined = (GetPlayerState(playerId) _
     = PlayerState.Joined)
  End Function


  Public Sub SetPlayerState( _
   ByVal playerId As Guid, _
   ByVal desiredStatus As PlayerState)
    Select Case desiredStatus
      Case PlayerState.Joined
        ' The first join fills the empty placeholder slot; later joins grow the array by one and
        ' write to the new last slot. Joining an id already present adds a second slot for it.
        If Not (PlayersPlaying(0).ToString = Guid.Empty.ToString) Then
          ReDim Preserve PlayersPlaying(PlayersPlaying.Length)
        End If
        PlayersPlaying(PlayersPlaying.Length - 1) = playerId
      Case PlayerState.NotJoined
        ' With one slot, a matching id is reset to Guid.Empty rather than shrinking the array to
        ' zero length, so slot 0 always exists.
        If PlayersPlaying.Length = 1 Then
          If PlayersPlaying(0).Equals(playerId) Then PlayersPlaying(0) = Guid.Empty
        Else
          Dim found As Boolean = False
          For index As Integer = 0 To PlayersPlaying.Length - 1
            If PlayersPlaying(index).Equals(playerId) Then
              ' The last id is copied over the match, then the array is cut by one: removing A
              ' from [A,B,C] gives [C,B,C], then [C,B]; order is not kept.
              PlayersPlaying(index) = PlayersPlaying(PlayersPlaying.Length - 1)
              found = True
            End If
          Next
          If found Then ReDim Preserve PlayersPlaying(PlayersPlaying.Length - 2)

        End If
    End Select
  End Sub

  Public ReadOnly Property PlayingCount() As Integer
    Get
      Dim Length As Integer
      ' The empty placeholder slot of a group with nobody joined is no player.
      If PlayersPlaying(0).Equals(Guid.Empty) Then Return 0
      ' Otherwise every slot is a joined id, so the length is the count.
      Length = PlayersPlaying.Length
      Return Length
    End Get
  End Property

#Region "Group Properties & functions "


  Public Overrides Function ToString() As String
    ' Returns the Guid text, so a group built with New() or New(name) shows the empty Guid.
    Return MyGuid.ToString
  End Function

  Private InternalName As String
  Public Property Name() As String
    Get
      Return InternalName
    End Get
    Set(ByVal Value As String)
      InternalName = Value
    End Set
  End Property

  Private InternalGameName As String
  Public Property GameName() As String
    Get
      Return InternalGameName
    End Get
    Set(ByVal Value As String)
      InternalGameName = Value
    End Set
  End Property


#Region "Player Object Model"
  ''' <summary>
  ''' A Hashtable containing persons.
  ''' </summary>
  ''' <value></value>
  Public ReadOnly Property Players() As Hashtable
    Get
      Return InternalPlayers
    End Get
  End Property
  Public Sub PlayerAdd(ByVal newPlayer As PersonClass)
    ' Keyed by the person's Id; a second person with the same Id throws instead of replacing the
    ' first.
    If Players.Contains(newPlayer.Id) Then
      Throw New TGException("GroupClass.vb: Player_Add(): 140: Tried to add duplicate player")
    End If
    Players.Add(newPlayer.Id, newPlayer)
  End Sub

  Public Sub PlayerRemove(ByVal playerGuid As Guid)
    If Players.Contains(playerGuid) Then
      Players.Remove(playerGuid)
    Else
      ' Removing an unknown id throws rather than being ignored; PlayersPlaying is not touched, so
      ' a removed person can still count as joined.
      Throw New TGException("GroupClass.vb: Player_Remove(): 143: Tried to remove non-existent player")
    End If
  End Sub


#End Region  ' Player Object Model

  Public Property Settings() As Hashtable
    Get
      Return InternalSettings
    End Get
    Set(ByVal Value As Hashtable)
      InternalSettings = Value
    End Set
  End Property

  Public ReadOnly Property Connected() As Hashtable
    Get
      Return InternalConnected
    End Get
  End Property

  Public Property State() As GroupState
    Get
      Return InternalState
    End Get
    Set(ByVal Value As GroupState)
      InternalState = Value
    End Set
  End Property

  Public Property Id() As Guid
    Get
      Return MyGuid
    End Get
    Set(ByVal Value As Guid)
      MyGuid = Value
    End Set
  End Property

#End Region

#Region "ISerializable Support"

  Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

    ' A non-zero streaming context state is only written to the trace; deserialization continues
    ' either way.
    If context.State <> 0 Then
      ErrorManagement. _
       TGWriteLine("GroupClass.vb: " & _
        context.State.ToString)
    End If

    MyGuid = CType(info.GetValue("MyGuid", MyGuid.GetType), Guid)
    Name = info.GetString("InternalName")
    GameName = info.GetString("InternalGameName")
    State = CType( _
     info.GetValue("InternalState", InternalState.GetType), _
     GroupState)
    ' InternalPlayers.GetType reads the field initializer's table, so the initializer must stay or
    ' this call fails on Nothing.
    InternalPlayers = CType( _
     info.GetValue("InternalPlayers", InternalPlayers.GetType), _
     Hashtable)
    Settings = CType( _
     info.GetValue("InternalSettings", InternalSettings.GetType), _
     Hashtable)
    PlayersPlaying = CType( _
     info.GetValue("PlayersPlaying", PlayersPlaying.GetType), _
     Guid())
  End Sub

  ''' <exclude/>
  Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
    ' The key names here must match the GetValue names in the constructor; renaming one side
    ' breaks reading saved groups.
    info.AddValue("MyGuid", MyGuid, MyGuid.GetType)
    info.AddValue("InternalName", InternalName, GetType(String))
    info.AddValue("InternalGameName", InternalGameName, GetType(String))
    info.AddValue("InternalState", InternalState, InternalState.GetType)
    info.AddValue("InternalPlayers", InternalPlayers, InternalPlayers.GetType)
    info.AddValue("InternalSettings", InternalSettings, InternalSettings.GetType)
    info.AddValue("PlayersPlaying", PlayersPlaying, PlayersPlaying.GetType)

  End Sub

#End Region


End Class
