' Keeps the state of one game group (its Guid, host details, name, settings, players and per-game
' counters) and carries it across serialization through ISerializable. Players are held three
' ways, which PlayerAdd and PlayerRemove update together: Players maps player number to
' GamePerson, PlayerNumberToGuid maps number to the person's Guid, and PlayerGuidToNumber maps
' back but skips Guid.Empty. The deserializing constructor must read each key under the same name
' GetObjectData writes. Connected, LastTraffic, TotalBytes and GamePerson are never written, so a
' deserialized group holds them at their initial values.
Imports Microsoft.VisualBasic

Imports EVDEFEN.Base

Imports System
Imports System.Collections
Imports System.Data
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Threading
Imports System.Globalization

<Serializable(), _
Description(1, "The GameGroup object is a serializable object that holds game group information, including associated players.")> _
Public Class GameGroup
    Implements ISerializable

    'begin snippet GameGroup-Usage
    Friend GamePerson As Object

    <description(1, "A hashtable of players gives you access to all the Player information, see GamePerson. The Key for this hash table is PlayerNum.")>
    Private MyGuid As Guid
    ''' <summary>
    ''' Keys are Integer player numbers and values are Guids; a player without a Guid still gets an
    ''' entry here holding Guid.Empty.
    ''' </summary>
    Private InternalPlayerNumberToGuid As New Hashtable
    ''' <summary>
    ''' This is the reverse of the map above, with entries only for non-empty Guids, so it can hold
    ''' fewer entries than Players.
    ''' </summary>
    Private InternalPlayerGuidToNumber As New Hashtable
    Private InternalStartTime As DateTime
    Private InternalEndTime As DateTime
    Private InternalTotalMoves As Long
    Private InternalTotalMessages As Long
    Private InternalTotalBytes As Long
    Private mLastTraffic As DateTime
    ''' <summary>
    ''' No method here touches this table and it is not serialized; the field initializer gives a
    ''' deserialized copy a fresh empty table.
    ''' </summary>
    Private ConnectedPlayers As New Hashtable
    Private GamePlayers As New Hashtable
    Private GameSettings As New Hashtable
    Private InternalGameName As String
    ''' <summary>
    ''' The public constructor and deserialization both replace this; the initial instance is what
    ''' HostInfo.GetType() is called on in the deserializing constructor.
    ''' </summary>
    Private HostInfo As New ServerInfo

    <description(1, "The unique Id for this game group."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property Id() As Guid
        Get
            Return MyGuid
        End Get
        Set(ByVal value As Guid)
            MyGuid = value
        End Set
    End Property

    <description(1, "Contains detailed information about the host computer, such as IP address."),
    RemarksAttribute("This property is serialized.")>
    Public ReadOnly Property Server() As ServerInfo
        Get
            Return HostInfo
        End Get
    End Property

    <description(1, "A hashtable of connected players.")>
    Public ReadOnly Property Connected() As Hashtable
        Get
            Return ConnectedPlayers
        End Get
    End Property

    <description(1, "A hashtable of GamePerson objects."), _
    RemarksAttribute("This property is serialized.")> _
    Public ReadOnly Property Players() As Hashtable
        Get
            Return GamePlayers
        End Get
    End Property

    <description(1, "Maps the player number to a player Id."),
    RemarksAttribute("This property is serialized.")>
    Public ReadOnly Property PlayerNumberToGuid() As HashTable
        Get
            Return InternalPlayerNumberToGuid
        End Get
    End Property

    <description(1, "Maps the player Id to a player number."),
    RemarksAttribute("This property is serialized.")>
    Public ReadOnly Property PlayerGuidToNumber() As HashTable
        Get
            Return InternalPlayerGuidToNumber
        End Get
    End Property

    <description(1, "Start time of the most recently played game."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property StartTime() As DateTime
        Get
            Return InternalStartTime
        End Get
        Set(ByVal Value As DateTime)
            InternalStartTime = Value
        End Set
    End Property

    <description(1, "Finish time of the most recently played game."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property EndTime() As DateTime
        Get
            Return InternalEndTime
        End Get
        Set(ByVal Value As DateTime)
            InternalEndTime = Value
        End Set
    End Property

    ''' <summary>
    ''' Not serialized, so a deserialized group reads DateTime.MinValue here.
    ''' </summary>
    <description(1, "Time of most recent communication to this game group.")>
    Public Property LastTraffic() As DateTime
        Get
            Return mLastTraffic
        End Get
        Set(ByVal Value As DateTime)
            mLastTraffic = Value
        End Set
    End Property

    <description(1, "Total moves made by all players for the most recent game played by this game group."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property TotalMoves() As Long
        Get
            Return InternalTotalMoves
        End Get
        Set(ByVal Value As Long)
            InternalTotalMoves = Value
        End Set
    End Property

    <description(1, "Total messages passed by all players for the most recent game played by this game group."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property TotalMessages() As Long
        Get
            Return InternalTotalMessages
        End Get
        Set(ByVal Value As Long)
            InternalTotalMessages = Value
        End Set
    End Property

    <description(1, "Total bytes passed by all players for the most recent game played by this game group."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property TotalBytes() As Long
        Get
            Return InternalTotalBytes
        End Get
        Set(ByVal Value As Long)
            InternalTotalBytes = Value
        End Set
    End Property

    <description(1, "The GameName (also sometimes referred to as channel name) of your game. This name needs to be unique among all games published by PelraLin Corp."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property GameName() As String
        Get
            Return InternalGameName
        End Get
        Set(ByVal Value As String)
            InternalGameName = Value
        End Set
    End Property

    <description(1, "The settings used for this game group."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property Settings() As Hashtable
        Get
            Return GameSettings
        End Get
        Set(ByVal Value As Hashtable)
            ' Replaces the whole table; GetObjectData throws a TGException if it has been set to
            ' Nothing.
            GameSettings = Value
        End Set
    End Property

#Region "New, ToString()"


    ''' <summary>
    ''' Leaves GameName Nothing, which GetObjectData rejects, so outside code must go through the
    ''' constructor that takes a name and a host.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Id stays Guid.Empty until it is assigned through the Id property.
    ''' </summary>
    Public Sub New(ByVal gameName As String, ByVal host As ServerInfo)
        Me.GameName = gameName
        HostInfo = host
    End Sub

    'end snippet
#End Region

#Region "ISerializable, readonly public variables, and custom functions"

    'begin snippet GameGroup.vb-ISerializable.vb
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        If info Is Nothing Then Throw New ArgumentNullException("info")
        ' State 0 means no StreamingContextStates flag is set; this only logs a line, and
        ' deserialization continues.
        If context.State = 0 Then TGWriteLine("GameGroup.vb: There is no source for the transmitted data.")

            ' Key names must match those written in GetObjectData exactly; a missing key makes
            ' SerializationInfo throw.
            MyGuid = CType(info.GetValue("MyGuid", Me.MyGuid.GetType()), Guid)
            HostInfo = CType(info.GetValue("HostInfo", HostInfo.GetType()), ServerInfo)
            ' GetType is called on the instances the field initializers created earlier in this
            ' constructor, so the types asked for are Hashtable and ServerInfo before these fields
            ' are replaced.
            InternalPlayerNumberToGuid = CType(info.GetValue("PlayerNumberToGuid", Me.PlayerNumberToGuid.GetType()), HashTable)
            InternalPlayerGuidToNumber = CType(info.GetValue("PlayerGuidToNumber", Me.PlayerGuidToNumber.GetType()), HashTable)
        GameName = info.GetString("GameName")
        GamePlayers = CType(info.GetValue("Players", Me.Players.GetType()), Hashtable)
        GameSettings = CType(info.GetValue("Settings", Me.Settings.GetType()), Hashtable)
            TotalMoves = info.GetInt32("TotalMoves")
            TotalMessages = info.GetInt32("TotalMessages")
            StartTime = info.GetDateTime("StartTime")
            EndTime = info.GetDateTime("EndTime")
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        If info Is Nothing Then Throw New ArgumentNullException("info")

            ' These checks come before any AddValue because each AddValue below calls GetType on
            ' its field, which would raise a NullReferenceException on Nothing; checking first
            ' makes the failure name the missing field.
            If InternalGameName Is Nothing Then Throw New TGException("GameGroup serialization: GameName is Nothing")
            If GamePlayers Is Nothing Then Throw New TGException("GameGroup serialization: Players is Nothing")
        If InternalPlayerNumberToGuid Is Nothing Then Throw New TGException("GameGroup serialization: PlayerNumberToGuid is Nothing")
        If InternalPlayerGuidToNumber Is Nothing Then Throw New TGException("GameGroup serialization: PlayerGuidToNumber is Nothing")
            If GameSettings Is Nothing Then Throw New TGException("GameGroup serialization: Settings is Nothing")

        ' Writes eleven entries, one for each key read back in the deserializing constructor; a
        ' new serialized field must be added in both places under the same name.
        info.AddValue("MyGuid", MyGuid, Me.MyGuid.GetType())
        info.AddValue("HostInfo", HostInfo, HostInfo.GetType())
        info.AddValue("GameName", InternalGameName, InternalGameName.GetType())
        info.AddValue("Players", GamePlayers, GamePlayers.GetType())
        info.AddValue("PlayerNumberToGuid", InternalPlayerNumberToGuid, Me.PlayerNumberToGuid.GetType())
        info.AddValue("PlayerGuidToNumber", InternalPlayerGuidToNumber, Me.PlayerGuidToNumber.GetType())
        info.AddValue("Settings", GameSettings, GameSettings.GetType())
        info.AddValue("TotalMoves", InternalTotalMoves, InternalTotalMoves.GetType())
        info.AddValue("TotalMessages", InternalTotalMessages, InternalTotalMessages.GetType())
        info.AddValue("StartTime", InternalStartTime, InternalStartTime.GetType())
        info.AddValue("EndTime", InternalEndTime, InternalEndTime.GetType())
    End Sub

    Public Overrides Function ToString() As String
        Return GameName
    End Function

    Public Function ToStringVerbose() As String

        'Get the current cultureinfo
        Dim cult As CultureInfo = Thread.CurrentThread.CurrentUICulture

        Dim sb As New StringBuilder()

        ' Times use the thread's UI culture, so the same group prints differently under different
        ' culture settings; TotalBytes and the players are not included.
        sb.AppendFormat("GameName={0}; StartTime={1}; EndTime={2}; TotalMoves={3}; TotalMessages={4}; Id={5};", GameName, StartTime.ToString(cult), EndTime.ToString(cult), CStr(TotalMoves), CStr(TotalMessages), MyGuid.ToString)

        Return sb.ToString
    End Function

    Public Sub PlayerAdd(ByVal newPlayer As GamePerson)
        If newPlayer Is Nothing Then Throw New ArgumentNullException("newPlayer")
            ' Hashtable.Add throws ArgumentException if the player number is already present. The
            ' number is stored as a boxed Integer, the same key type PlayerRemove looks up with.
            Players.Add(newPlayer.PlayerNumber, newPlayer)
            PlayerNumberToGuid.Add(newPlayer.playerNumber, newPlayer.Id)
        ' A player without a Guid, such as one built by GamePerson's AI constructor, is left out
        ' of the reverse map, since all such players would share the Guid.Empty key.
        If Not newPlayer.Id.Equals(guid.Empty) Then
                PlayerGuidToNumber.Add(newPlayer.Id, newPlayer.playerNumber)
            End If
    End Sub

    Public Sub PlayerRemove(ByVal playerNumber As Short)
            ' The Guid must be looked up before the next line removes the number entry. CInt
            ' matters because Hashtable compares boxed keys with Equals, and a boxed Short 3 is
            ' not equal to the boxed Integer 3 that PlayerAdd stored. For a player stored with
            ' Guid.Empty, this removal finds nothing and does nothing.
            PlayerGuidToNumber.Remove(PlayerNumberToGuid(CInt(playerNumber)))
            PlayerNumberToGuid.Remove(CInt(playerNumber))
            Players.Remove(CInt(playerNumber))
    End Sub

    'end snippet
#End Region

End Class
