' Tree-node payload classes: NodeData carries a display text and a Guid, and its sealed subclasses
' add either player details or a reference to a loaded game daemon. Form1 stores these objects in
' TreeNode.Tag, shows Text in its text box when a node is selected, reads the Id of a game node to
' end that game, and casts root-node tags to DaemonData to drive that daemon.
Imports EVDEFEN.Daemon

Public Class NodeData
    Private NodeText As String
    Private NodeId As System.Guid

    Public Property Text() As String
        Get
            Return NodeText
        End Get
        Set(ByVal Value As String)
            NodeText = Value
        End Set
    End Property


    Public Property Id() As Guid
        Get
            Return NodeId
        End Get
        Set(ByVal Value As Guid)
            NodeId = Value
        End Set
    End Property

    ''' <summary>
    ''' Leaves Text as Nothing and Id at the default Guid value.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal text As String, ByVal Id As Guid)
        Me.Text = text
        Me.Id = Id
    End Sub
End Class

Public NotInheritable Class PersonData
    Inherits NodeData
    Private PersonNick As String
    Private PersonNumber As Integer

    Public Property PlayerNick() As String
        Get
            Return PersonNick
        End Get
        Set(ByVal Value As String)
            PersonNick = Value
        End Set
    End Property

    Public Property PlayerNumber() As Integer
        Get
            Return PersonNumber
        End Get
        Set(ByVal Value As Integer)
            PersonNumber = Value
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Skips the base constructor's text and id, so a node tagged this way shows no text when
    ''' selected.
    ''' </summary>
    Public Sub New(ByVal nick As String, ByVal playerNumber As Integer)
        Me.PlayerNick = nick
        Me.PlayerNumber = playerNumber
    End Sub

    Public Sub New(ByVal text As String, ByVal Id As Guid, ByVal nick As String, ByVal playerNumber As Integer)
        MyBase.New(text, Id)

        Me.PlayerNick = nick
        Me.PlayerNumber = playerNumber
    End Sub
End Class

Public NotInheritable Class DaemonData
    Inherits NodeData
    Private InternalGameDaemon As IGameDaemon

    Public Property GameDaemon() As IGameDaemon
        Get
            Return InternalGameDaemon
        End Get
        Set(ByVal Value As IGameDaemon)
            InternalGameDaemon = Value
        End Set
    End Property

    ''' <summary>
    ''' Form1 casts every root node's Tag to DaemonData, also when closing, so each root node needs
    ''' one whose daemon is set.
    ''' </summary>
    Public Sub New(ByVal gameDaemon As IGameDaemon)
        Me.GameDaemon = gameDaemon
    End Sub

    Public Sub New(ByVal text As String, ByVal Id As Guid, ByVal gameDaemon As IGameDaemon)
        MyBase.New(text, Id)

        Me.GameDaemon = gameDaemon
    End Sub
End Class
