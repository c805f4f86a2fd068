Option Strict On
Imports System.Runtime.Serialization

''' <summary>
''' Serialization goes through ISerializable: GetObjectData writes seven named values and the
''' serialization constructor reads them back by the same case-sensitive keys, so a rename on one
''' side breaks the other.
''' </summary>
<Serializable()> _
Public Class PersonClass
    Implements ISerializable

    Private InternalId As Guid
    Public Property Id() As Guid
        Get
            Return InternalId
        End Get
        Set(ByVal Value As Guid)
            InternalId = Value
        End Set
    End Property

    Private InternalNick As String
    Public Property Nick() As String
        Get
            Return InternalNick
        End Get
        Set(ByVal Value As String)
            InternalNick = Value
        End Set
    End Property

    Private mAccountName As String
    Public Property AccountName() As String
        Get
            Return mAccountName
        End Get
        Set(ByVal Value As String)
            mAccountName = Value
        End Set
    End Property

    ''' <summary>
    ''' ToolTip indexes its text array by the numeric value of this enum, so Offline=0 through
    ''' Stealth=6 must stay in order, and a new member needs a matching text there.
    ''' </summary>
    Public Enum UserPresence
        Offline
        Online
        Away
        Busy
        Playing
        Banned
        Stealth
    End Enum

    Private mPresence As UserPresence
    Public Property Presence() As UserPresence
        Get
            Return mPresence
        End Get
        Set(ByVal Value As UserPresence)
            mPresence = Value
        End Set
    End Property

    Public Enum UserStatus
        Unused
        Blocked
        PendingOut
        PendingIn
        Buddy
    End Enum

    Private mStatus As UserStatus
    Public Property Status() As UserStatus
        Get
            Return mStatus
        End Get
        Set(ByVal Value As UserStatus)
            mStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Neither public constructor sets ParentId, so it stays Guid.Empty unless it is assigned or
    ''' deserialized.
    ''' </summary>
    Private mParentId As Guid = Guid.Empty
    Public Property ParentId() As Guid
        Get
            Return mParentId
        End Get
        Set(ByVal Value As Guid)
            mParentId = Value
        End Set
    End Property

    Private mLocation As String
    Public Property Location() As String
        Get
            Return mLocation
        End Get
        Set(ByVal Value As String)
            mLocation = Value
        End Set
    End Property

    ''' <summary>
    ''' True only for Online, Away, Busy or Playing, and never when Status is Blocked. For example,
    ''' Busy with Buddy gives True, Online with Blocked gives False, and Stealth, Banned and Offline
    ''' always give False.
    ''' </summary>
    Public ReadOnly Property IsAvailableForChat() As Boolean
        Get
            Return (Presence = UserPresence.Away Or _
                Presence = UserPresence.Busy Or _
                Presence = UserPresence.Online Or _
                Presence = UserPresence.Playing) _
                And Not Status = UserStatus.Blocked
        End Get
    End Property

    ''' <summary>
    ''' Apart from the new Guid, fields take their defaults: Presence is Offline (0) and Status is
    ''' Unused (0).
    ''' </summary>
    Public Sub New()
        Id = Guid.NewGuid()
    End Sub

    Public Sub New(ByVal id As Guid, ByVal nick As String, ByVal accountName As String, ByVal status As UserStatus, ByVal presence As UserPresence, Optional ByVal location As String = "")
        Me.Id = id
        Me.Nick = nick
        Me.AccountName = accountName
        Me.Status = status
        Me.Presence = presence
        Me.Location = location
    End Sub

    ''' <summary>
    ''' A non-Persistence streaming context is only logged; the values are read in every context.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        If Not (context.State = StreamingContextStates.Persistence) Then
            TGWriteLine("PersonClass.vb: " & context.State.ToString)
        End If

        Nick = info.GetString("Nick")
        AccountName = info.GetString("AccountName")
        Location = info.GetString("Location")

        ' Id.GetType works before Id is assigned because Guid is a value type, so it always yields
        ' the Guid type.
        Id = CType(info.GetValue("id", Id.GetType), Guid)
        ParentId = CType(info.GetValue("parentID", ParentId.GetType), Guid)
        Status = CType(info.GetValue("Status", Status.GetType), EVDEFEN.Base.PersonClass.UserStatus)
        Presence = CType(info.GetValue("Presence", Presence.GetType), EVDEFEN.Base.PersonClass.UserPresence)
    End Sub

    ''' <summary>
    ''' An override that does not call this base method writes none of these seven values.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("id", Id, Id.GetType())
        info.AddValue("parentID", ParentId, ParentId.GetType())
        info.AddValue("Nick", Nick, GetType(String))
        info.AddValue("AccountName", AccountName, GetType(String))
        info.AddValue("Location", Location, GetType(String))
        info.AddValue("Status", Status, Status.GetType())
        info.AddValue("Presence", Presence, Presence.GetType())
    End Sub

    Public Overrides Function ToString() As String
        Return Nick
    End Function

    Public Function ToolTip() As String
        ' Stealth (6) maps to "Offline.", so a stealthed contact's tooltip shows them as offline.
        ' For example, Playing (4) gives "Nick is Playing".
        Dim pres() As String = {"Offline", "Online", "Away", "Busy", "Playing", "Banned", "Offline."}
        ' All five UserStatus values have a branch; an out-of-range status falls through and the
        ' function returns Nothing.
        Select Case Status
            Case UserStatus.Blocked
                Return "You have blocked " & Nick
            Case UserStatus.Buddy
                Return Nick & " is " & pres(Presence)
            Case UserStatus.PendingIn
                Return Nick & " has invited you."
            Case UserStatus.PendingOut
                Return "You have invited " & Nick & "."
            Case UserStatus.Unused
                Return Nick & " is " & pres(Presence)
        End Select

    End Function


End Class
