' Settings objects for node servers, read and written by XmlSerializer through the XmlElement
' names on their public properties. The base class holds fields shared by the server roles, and
' each overloaded constructor fills only the subset one role uses. CommServerSettingsData adds the
' communication server's options and chains into the base constructor that takes declareDead. Both
' ToString overrides produce a flat name=value summary, and the derived one appends its fields to
' the base text.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Xml.Serialization

<Base.Description(Base.DescriptionTarget.ClassTarget, "This is the class that we use to load and save node server settings via the Enterprise Library " & _
  "configuration block.  Derive classes from this one for specific server settings.")> _
Public Class ServerSettingsData

#Region "Public Properties"

    ''' <summary>
    ''' The element names equal the property names, but XML compatibility depends on the attribute
    ''' strings, so a property can be renamed only if its attribute string is kept.
    ''' </summary>
    <XmlElement("QueueServer")> _
    Public Property QueueServer() As String
        Get
            Return _QueueServer
        End Get
        Set(ByVal Value As String)
            _QueueServer = Value
        End Set
    End Property

    <XmlElement("Logging")> _
    Public Property Logging() As Boolean
        Get
            Return InternalLogging
        End Get
        Set(ByVal Value As Boolean)
            InternalLogging = Value
        End Set
    End Property

    <XmlElement("DatabaseServer")> _
    Public Property DatabaseServer() As String
        Get
            Return InternalDatabaseServer
        End Get
        Set(ByVal Value As String)
            InternalDatabaseServer = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the declareDead constructors set this value; every other way of building the object
    ''' leaves it 0.
    ''' </summary>
    <XmlElement("DeclareDead")> _
    Public Property DeclareDead() As Integer
        Get
            Return _DeclareDead
        End Get
        Set(ByVal Value As Integer)
            _DeclareDead = Value
        End Set
    End Property

    <XmlElement("DaemonFilePath")> _
    Public Property DaemonFilePath() As String
        Get
            Return _DaemonFilePath
        End Get
        Set(ByVal Value As String)
            _DaemonFilePath = Value
        End Set
    End Property

#End Region

#Region "Private Data Members"

    Private InternalLogging As Boolean
    Private _QueueServer As String
    Private InternalDatabaseServer As String
    Private _DeclareDead As Integer
    Private _DaemonFilePath As String

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor to create the object before it
    ''' fills properties from XML.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The third argument's type chooses between this constructor and the next: New("q", True,
    ''' "db") lands here and New("q", True, 30) in the next one. Fields not passed keep their
    ''' defaults.
    ''' </summary>
    <Base.Description(Base.DescriptionTarget.MethodTarget, "Used by the Data Server to initialize this object.")> _
  Public Sub New(ByVal queueServer As String, ByVal logging As Boolean, ByVal databaseServer As String)
        Me.QueueServer = queueServer
        Me.Logging = logging
        Me.DatabaseServer = databaseServer
    End Sub

    <Base.Description(Base.DescriptionTarget.MethodTarget, "Used by the Heartbeat Server to initialize this object.")> _
Public Sub New(ByVal queueServer As String, ByVal logging As Boolean, ByVal declareDead As Integer)
        Me.QueueServer = queueServer
        Me.Logging = logging
        Me.DeclareDead = declareDead

    End Sub

    ''' <summary>
    ''' Leaves QueueServer, DatabaseServer, DeclareDead and Logging at their defaults.
    ''' </summary>
    <Base.Description(Base.DescriptionTarget.MethodTarget, "Used by the Game Server (Daemon Harness) to initialize this object.")> _
    Public Sub New(ByVal daemonFilePath As String)
        Me.DaemonFilePath = daemonFilePath
    End Sub

    Public Overrides Function ToString() As String

        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Dim sb As New StringBuilder
        ' Nothing values format as empty text. Example with only DaemonFilePath set to "d":
        ' "QueueServer=; Logging=False; DeclareDead=0; DatabaseServer=; DaemonFilePath=d;".
        sb.AppendFormat("QueueServer={0}; Logging={1}; DeclareDead={2}; DatabaseServer={3}; DaemonFilePath={4};", _
           QueueServer, Logging.ToString(culture), DeclareDead.ToString(culture), DatabaseServer, DaemonFilePath)
        Return sb.ToString()

    End Function

#End Region

End Class 'ServerSettingsData

<Base.Description(Base.DescriptionTarget.ClassTarget, "This is the class that we use to load and save comm server settings via the Enterprise Library " & _
  "configuration block.")> _
  Public NotInheritable Class CommServerSettingsData : Inherits ServerSettingsData

#Region "Public Properties-CommServerSettingsData"

    <XmlElement("PortNumber")> _
    Public Property PortNumber() As Int32
        Get
            Return _PortNumber
        End Get
        Set(ByVal Value As Int32)
            _PortNumber = Value
        End Set
    End Property

    <XmlElement("Caching")> _
    Public Property Caching() As Boolean
        Get
            Return InternalCaching
        End Get
        Set(ByVal Value As Boolean)
            InternalCaching = Value
        End Set
    End Property

    <XmlElement("ForceUpdates")> _
    Public Property ForceUpdates() As Boolean
        Get
            Return InternalForceUpdates
        End Get
        Set(ByVal Value As Boolean)
            InternalForceUpdates = Value
        End Set
    End Property

    <XmlElement("NotifyShutdown")> _
    Public Property NotifyShutdown() As Boolean
        Get
            Return _NotifyShutdown
        End Get
        Set(ByVal Value As Boolean)
            _NotifyShutdown = Value
        End Set
    End Property

#End Region

#Region "Private Data Members-CommServerSettingsData"

    Private _PortNumber As Int32
    Private InternalCaching As Boolean
    Private InternalForceUpdates As Boolean
    Private _NotifyShutdown As Boolean

#End Region

#Region "Public Methode-CommServerSettingsData"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Parameter order differs from the base constructor: portNumber comes before declareDead, and
    ''' both are Int32, so swapped arguments still compile. logging moves to fourth place.
    ''' </summary>
    <Base.Description(Base.DescriptionTarget.MethodTarget, "Used by the Communication Server to initialize this object.")> _
  Public Sub New(ByVal queueServer As String, ByVal portNumber As Int32, ByVal declareDead As Int32, ByVal logging As Boolean, _
         ByVal caching As Boolean, ByVal forceUpdates As Boolean, ByVal notifyShutdown As Boolean)

        MyBase.New(queueServer, logging, declareDead)

        Me.Caching = caching
        Me.PortNumber = portNumber
        Me.ForceUpdates = forceUpdates
        Me.NotifyShutdown = notifyShutdown

    End Sub

    Public Overrides Function ToString() As String

        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        ' The base text ends with a semicolon and no space, so the first field here follows it
        ' directly, as in "...DaemonFilePath=;PortNumber=8000; UseCache=True; ...". The labels
        ' UseCache and ForceUpdate differ from the property names.
        Dim sb As New StringBuilder(MyBase.ToString)
        sb.AppendFormat("PortNumber={0}; UseCache={1}; ForceUpdate={2}; NotifyShutdown={3}", _
           PortNumber.ToString(culture), Caching.ToString(culture), ForceUpdates.ToString(culture), Me.NotifyShutdown.ToString(culture))
        Return sb.ToString()

    End Function

#End Region

End Class 'CommServerSettingsData
