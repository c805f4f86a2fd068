' Holds one player's identity, purchase level and game statistics, plus presence, connection
' status and an AI flag that exist only at run time. Custom serialization writes Id, Nick,
' AccountName, PlayerNumber, BoughtGameLevel, TimesPlayed, Score and Rank, and the protected
' constructor reads the same keys back. Presence, PlayerStatus and AI are not written, so a
' deserialized person has Offline, NotConnected and False. The constructors differ in how Id and
' purchase level start: the AI constructor leaves Id empty and grants Gold, and the Guid
' constructors default to Free unless a level is given.
Imports Microsoft.VisualBasic

Imports EVDEFEN.Base

Imports System
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Globalization
Imports System.Threading

<Serializable(), _
Description(1, "The GamePerson object is a serializable object that holds player information.")> _
Public Class GamePerson
    Implements ISerializable

#Region "Member fields and properties"

    'begin snippet GamePerson.vb-Usage
    Public Enum UserPresence
        ''' <summary>
        ''' Values 0 to 6 follow declaration order and match the Presence description; Offline is
        ''' the value a new or deserialized person reports.
        ''' </summary>
        Offline
        Online
        Away
        Busy
        Playing
        Banned
        Stealth
    End Enum
    Public Enum UserStatus
        ''' <summary>
        ''' NotConnected is 0 and is therefore the starting status.
        ''' </summary>
        NotConnected
        Connected
        Dropped
    End Enum
    Public Enum PurchaseLevel
        ''' <summary>
        ''' BoughtGameLevel is written as this enum and read back as an Int32, so the 0 to 3 order
        ''' here must stay fixed for stored data to keep its meaning.
        ''' </summary>
        Free
        Demo
        Regular
        Gold
    End Enum

    <description(1, "The unique Id for this game person."), _
     RemarksAttribute("This property is serialized.")> _
    Public Property Id() As Guid
        Get
            Return MyGuid
        End Get
        Set(ByVal value As Guid)
            MyGuid = value
        End Set
    End Property
    Private MyGuid As Guid

    Private PlayerNick As String
    ''' <summary>
    ''' Account has no public property; only the constructors and deserialization set it, and it is
    ''' written under the key AccountName.
    ''' </summary>
    Private Account As String

    <description(1, "The players nickname, not unique, but more user friendly."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property Nick() As String
        Get
            Return PlayerNick
        End Get
        Set(ByVal Value As String)
            PlayerNick = value
        End Set
    End Property

    Private AutoIntelligence As Boolean
    Private CurrentPresence As UserPresence
    Private CurrentStatus As UserStatus

    Private InternalPlayerNumber As Integer
    Private InternalHasBoughtGameLevel As PurchaseLevel
    Private InternalTimesPlayed As Integer
    Private InternalScore As Integer
    Private InternalRank As Integer


    <description(1, "The means by which a player is referred to within a game."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property PlayerNumber() As Integer
        Get
            Return InternalPlayerNumber
        End Get
        Set(ByVal Value As Integer)
            InternalPlayerNumber = value
        End Set
    End Property

    <description(1, "Allows multi-level purchasing, 0=Free, 1=Demo, 2=Regular, 3=Gold Edition, etc."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property BoughtGameLevel() As PurchaseLevel
        Get
            Return InternalHasBoughtGameLevel
        End Get
        Set(ByVal Value As PurchaseLevel)
            InternalHasBoughtGameLevel = value
        End Set
    End Property

    <description(1, "The number of times this person has played this game."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property TimesPlayed() As Integer
        Get
            Return InternalTimesPlayed
        End Get
        Set(ByVal Value As Integer)
            InternalTimesPlayed = value
        End Set
    End Property

    <description(1, "The players rank for this game."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property Rank() As Integer
        Get
            Return InternalRank
        End Get
        Set(ByVal Value As Integer)
            InternalRank = value
        End Set
    End Property

    <description(1, "The players score for the just-ended game."), _
    RemarksAttribute("This property is serialized.")> _
    Public Property Score() As Integer
        Get
            Return InternalScore
        End Get
        Set(ByVal Value As Integer)
            InternalScore = value
        End Set
    End Property

    <description(1, "Indicates player presence in the system, 0=Offline, 1=Online, 2=Away, 3=Busy, 4=Playing, 5=Banned, 6=Stealth, etc.")> _
    Public Property Presence() As UserPresence
        Get
            Return CurrentPresence
        End Get
        Set(ByVal Value As UserPresence)
            CurrentPresence = value
        End Set
    End Property

    <description(1, "Indicates the players connection status,  0=NotConnected, 1=Connected, 2=Dropped, etc.")> _
    Public Property PlayerStatus() As UserStatus
        Get
            Return CurrentStatus
        End Get
        Set(ByVal Value As UserStatus)
            CurrentStatus = value
        End Set
    End Property

    <description(1, "True if this is a computer-run player, False otherwise.")> _
    Public Property AI() As Boolean
        Get
            Return AutoIntelligence
        End Get
        Set(ByVal Value As Boolean)
            AutoIntelligence = value
        End Set
    End Property


#End Region

#Region "Public constructors"

    ''' <summary>
    ''' Leaves every field at its default: Guid.Empty, Nothing for nick and account, and level Free.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets no Id, so the person keeps Guid.Empty, which GameGroup.PlayerAdd keeps out of its
    ''' Guid-to-number map; computer players get the Gold level.
    ''' </summary>
    Public Sub New(ByVal artificial As Boolean, ByVal nick As String, ByVal accountName As String)
        AI = artificial
        Me.Nick = nick
        Account = accountName
        BoughtGameLevel = PurchaseLevel.Gold
    End Sub

    Public Sub New(ByVal id As Guid, ByVal nick As String, ByVal accountName As String)
        Me.Id = id
        Me.Nick = nick
        Account = accountName
        ' Without an explicit level, the person is Free.
        BoughtGameLevel = PurchaseLevel.Free
    End Sub

    Public Sub New(ByVal id As Guid, ByVal nick As String, ByVal accountName As String, ByVal boughtGameLevel As PurchaseLevel)
        Me.Id = id
        Me.Nick = nick
        Account = accountName
        Me.BoughtGameLevel = boughtGameLevel
    End Sub

#End Region

#Region "ISerializable interface, readonly public variables, and custom functions"

    'begin snippet GamePerson.vb-ISerializable
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        If info Is Nothing Then Throw New ArgumentNullException("info")
        ' A context with no state flags only produces a log line; reading goes on.
        If context.State = 0 Then TGWriteLine("GamePerson.vb: There is no source for the transmitted data.")

        Nick = info.GetString("Nick")
        Account = info.GetString("AccountName")

        ' Id.GetType is called on the default Guid held before this assignment, which yields the
        ' Guid type.
        Id = CType(info.GetValue("Id", Id.GetType), Guid)

        PlayerNumber = info.GetInt32("PlayerNumber")
        ' The level was written with its enum type; it is read back as Int32 and cast, so a stored
        ' Gold comes back as 3 and casts to PurchaseLevel.Gold.
        BoughtGameLevel = CType(info.GetInt32("BoughtGameLevel"), PurchaseLevel)
        TimesPlayed = info.GetInt32("TimesPlayed")
        Score = info.GetInt32("Score")
        Rank = info.GetInt32("Rank")
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, _
  ByVal context As StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        If info Is Nothing Then Throw New ArgumentNullException("info")

        info.AddValue("Id", Id, Id.GetType)
        ' The type is given directly, so a Nothing nick can still be written.
        info.AddValue("Nick", Nick, GetType(String))
        info.AddValue("AccountName", Account, GetType(String))
        info.AddValue("PlayerNumber", PlayerNumber, PlayerNumber.GetType)
        info.AddValue("BoughtGameLevel", BoughtGameLevel, BoughtGameLevel.GetType)
        info.AddValue("TimesPlayed", TimesPlayed, TimesPlayed.GetType)
        info.AddValue("Score", Score, Score.GetType)
        info.AddValue("Rank", Rank, Rank.GetType)
    End Sub

    Public Overrides Function ToString() As String
        Return Nick
    End Function

    Public Function ToStringVerbose() As String

        'Get the current cultureinfo
        Dim cult As CultureInfo = Thread.CurrentThread.CurrentUICulture

        Dim sb As New StringBuilder()

        ' Numbers use the thread's UI culture, and the enums print as member names such as Online
        ' or Dropped; Account, Id and purchase level are not included.
        sb.AppendFormat("PlayerName={0}; PlayerNumber={1}; CurrentPresence={2}; CurrentStatus={3}; TimesPlayed={4}; Score={5};", _
          Nick, _
          PlayerNumber.ToString(cult), _
          Presence.ToString(cult), _
          PlayerStatus.ToString(cult), _
          TimesPlayed.ToString(cult), _
          Score.ToString(cult))

        Return sb.ToString
    End Function
    'end snippet

#End Region

End Class
