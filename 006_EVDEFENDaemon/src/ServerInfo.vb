' Describes one node server, with its identity, address, machine name, role, related servers and
' clients, load, liveness and channel, and carries that description across serialization.
' Serialization is custom: GetObjectData writes named values and the protected constructor reads
' the same names back, so the two must change together. ToString gives a short role-and-name
' label.
Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.Serialization

<Serializable()> _
<Base.Description(Base.DescriptionTarget.ClassTarget, "A serializable class that gives you detailed information about a node server.")> _
Public Class ServerInfo : Implements ISerializable

    ''' <summary>
    ''' Members take the values 0 to 3 by position. The stored form holds these numbers and the
    ''' reader converts through Integer, so reordering the members changes what existing data means.
    ''' </summary>
    Public Enum ServerType
        HeartbeatServer
        AuthServer
        GameServer
        CommServer
    End Enum

#Region "Private Data Members"

    Private MyGuid As Guid
    Private MyAddress As String
    Private _Name As String
    Private MyType As ServerType
    ''' <summary>
    ''' Initialized here so the parameterless and deserialization constructors start with empty
    ''' tables; the deserialization constructor relies on these instances for GetType before it
    ''' reads.
    ''' </summary>
    Private _NodeServers As New Collections.Hashtable
    Private _ConnectedClients As New Collections.Hashtable
    Private MyLoadFactor As Integer
    ''' <summary>
    ''' GetObjectData does not write LastTraffic, so a deserialized copy holds the default Date
    ''' instead of the sender's value.
    ''' </summary>
    Private Timestamp As Date
    Private Dead As Boolean
    Private MyGameName As String

#End Region

#Region "Public Properties"

    Public ReadOnly Property Id() As Guid
        Get
            Return MyGuid
        End Get
    End Property

    Public Property IPAddress() As String
        Get
            Return MyAddress
        End Get
        Set(ByVal Value As String)
            MyAddress = Value
        End Set
    End Property

    Public Property MachineName() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public ReadOnly Property NodeServers() As Collections.Hashtable
        Get
            Return _NodeServers
        End Get
    End Property

    Public ReadOnly Property ConnectedClients() As Collections.Hashtable
        Get
            Return _ConnectedClients
        End Get
    End Property

    Public Property CurrentLoad() As Integer
        Get
            Return MyLoadFactor
        End Get
        Set(ByVal Value As Integer)
            MyLoadFactor = Value
        End Set
    End Property

    Public Property HostType() As ServerType
        Get
            Return MyType
        End Get
        Set(ByVal Value As ServerType)
            MyType = Value
        End Set
    End Property

    Public Property IsDead() As Boolean
        Get
            Return Dead
        End Get
        Set(ByVal Value As Boolean)
            Dead = Value
        End Set
    End Property

    Public Property LastTraffic() As Date
        Get
            Return Timestamp
        End Get
        Set(ByVal Value As Date)
            Timestamp = Value
        End Set
    End Property

    Public Property Channel() As String
        Get
            Return MyGameName
        End Get
        Set(ByVal Value As String)
            MyGameName = Value
        End Set
    End Property

#End Region

#Region "Class Construction and Serialization"

    Public Sub New()
    End Sub

    Public Sub New(ByVal address As String, _
                   ByVal name As String, _
                   ByVal type As ServerType, _
                   ByVal servers As Collections.Hashtable, _
                   ByVal clients As Collections.Hashtable, _
                   ByVal currentLoad As Int32)

        ' Each call creates a new Guid, so two objects built from the same arguments still have
        ' distinct Ids. IsDead starts False.
        MyGuid = Guid.NewGuid()
        MyAddress = address
        _Name = name
        MyType = type
        ' Stores the caller's Hashtable references rather than copies, so changes made through
        ' either reference are seen by both. Passing Nothing replaces the empty tables, and
        ' GetObjectData then throws at GetType.
        _NodeServers = servers
        _ConnectedClients = clients
        MyLoadFactor = currentLoad

    End Sub

    Public Sub New(ByVal address As String, _
                   ByVal name As String, _
                   ByVal type As ServerType, _
                   ByVal servers As Collections.Hashtable, _
                   ByVal clients As Collections.Hashtable, _
                   ByVal currentLoad As Int32, _
                   ByVal gameName As String)

        ' Same as the six-argument overload with Channel added; IsDead and LastTraffic keep their
        ' defaults.
        MyGuid = Guid.NewGuid()
        MyAddress = address
        _Name = name
        MyType = type
        _NodeServers = servers
        _ConnectedClients = clients
        MyLoadFactor = currentLoad
        MyGameName = gameName

    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        'Test validity of deserialization, or throw
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If

        ' This only logs for remoting contexts; deserialization continues either way.
        If context.State = StreamingContextStates.Remoting Then
            Base.ErrorManagement.TGWriteLine("ServerInfo.vb: There is no source for the transmitted data.")
        End If

        'Read values from the serialization info
        MyGuid = CType(info.GetValue("MyGuid", MyGuid.GetType()), Guid)
        MyAddress = CType(info.GetString("Address"), String)
        _Name = CType(info.GetString("Name"), String)
        _NodeServers = CType(info.GetValue("Servers", _NodeServers.GetType()), System.Collections.Hashtable)
        _ConnectedClients = CType(info.GetValue("Clients", _ConnectedClients.GetType()), System.Collections.Hashtable)
        MyLoadFactor = CType(info.GetInt32("LoadFactor"), Integer)
        MyType = CType(CType(info.GetValue("Type", MyType.GetType), Integer), ServerType)
        Dead = CType(info.GetBoolean("Dead"), Boolean)
        MyGameName = CType(info.GetString("GameName"), String)

    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData

        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If

        ' Keys must match exactly the names the protected constructor reads. Passing
        ' GetType(String) explicitly lets Address, Name and GameName be written even when they are
        ' Nothing.
        info.AddValue("MyGuid", MyGuid, MyGuid.GetType())
        info.AddValue("Address", MyAddress, GetType(String))
        info.AddValue("Name", _Name, GetType(String))
        info.AddValue("Servers", _NodeServers, _NodeServers.GetType())
        info.AddValue("Clients", _ConnectedClients, _ConnectedClients.GetType())
        info.AddValue("LoadFactor", MyLoadFactor, MyLoadFactor.GetType())
        info.AddValue("Type", MyType, MyType.GetType())
        info.AddValue("Dead", Dead, Dead.GetType())
        info.AddValue("GameName", MyGameName, GetType(String))

    End Sub

#End Region

    ''' <summary>
    ''' Example: a GameServer on machine NODE1 gives "GameServer - NODE1".
    ''' </summary>
    Public Overrides Function ToString() As String

        'Return the server type and machine name in string format
        Return MyType.ToString(Threading.Thread.CurrentThread.CurrentUICulture) & " - " & _Name

    End Function

End Class
