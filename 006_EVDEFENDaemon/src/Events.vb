' Defines the event argument types the daemon hands to handlers for group, player, admin and error
' notifications. DeadGroupEventArgs holds only a group Guid and is the base of NewGroupEventArgs,
' PlayerDataEventArgs and GameDaemonEventArgs, which is in turn the base of
' GameDaemonMsgEventArgs. AdminMsgEventArgs holds a message Hashtable and is the base of
' PlayerMsgEventArgs, which keeps its own group Guid because that branch has none.
' PostErrorEventArgs stands apart and bundles any mix of text, exception and message. Each
' ToString override returns a single identifying value, except the one in PostErrorEventArgs,
' which joins every part it holds.
Imports Microsoft.VisualBasic

Imports System.Collections
Imports System.Runtime.Serialization

Imports EVDEFEN.Base

Public Class DeadGroupEventArgs
    Inherits EventArgs
    'begin snippet DeadGroupEventArgs-Usage

    Private Id As Guid
    ''' <summary>
    ''' The Guid is set once by the constructor and has no setter, so a group id cannot change after
    ''' construction.
    ''' </summary>
    Public ReadOnly Property GroupId() As Guid
        Get
            Return Id
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Id.ToString()
    End Function

    ''' <summary>
    ''' The hidden parameterless constructor makes every instance, derived ones included, supply a
    ''' group id through the Object overload.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(ByVal groupId As Object)
        ' The argument is unboxed to Guid, so a boxed value of any other type throws
        ' InvalidCastException; derived classes box their Guid before calling here.
        Id = CType(groupId, Guid)
    End Sub

    'end snippet
End Class

Public Class NewGroupEventArgs
    Inherits DeadGroupEventArgs
    Private IsSuccess As Boolean
    ''' <summary>
    ''' The constructor does not set this, so it reads False until whoever raises or handles the
    ''' event assigns it.
    ''' </summary>
    Public Property Success() As Boolean
        Get
            Return IsSuccess
        End Get
        Set(ByVal value As Boolean)
            IsSuccess = value
        End Set
    End Property
    Public Sub New(ByVal groupId As Guid)
        MyBase.New(CType(groupId, Object))
    End Sub
End Class

Public Class AdminMsgEventArgs
    Inherits EventArgs
    'begin snippet AdminMsgEventArgs-Usage

    Private Message As Hashtable
    Public ReadOnly Property Msg() As Hashtable
        Get
            Return Message
        End Get
    End Property

    ''' <summary>
    ''' Hidden for the same reason as in DeadGroupEventArgs: every instance must be given a message
    ''' table.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Msg later returns exactly the table passed here, including Nothing.
    ''' </summary>
    Public Sub New(ByVal message As hashtable)
        Me.Message = message
    End Sub

    'end snippet
End Class

Public Class PlayerMsgEventArgs
    Inherits AdminMsgEventArgs

    'begin snippet PlayerMsgEventArgs-Usage

    Private InternalPlayerNumber As Integer
    Public Property PlayerNumber() as Integer
        Get
            Return InternalPlayerNumber
        End Get
        Set
            InternalPlayerNumber = value
       End Set
    End Property

    ''' <summary>
    ''' This is a separate Guid because AdminMsgEventArgs carries no group id; ToString reports this
    ''' value.
    ''' </summary>
    Private GameGroupGuid As Guid
    Public Property GroupId as guid
        Get
            Return GameGroupGuid
        End Get
        Set 
            GameGroupGuid = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return GroupId.ToString()
    End Function


    Public Sub New(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal message As HashTable)
        MyBase.New(message)
        Me.PlayerNumber = playerNumber
        Me.GroupId = groupId
    End Sub

    'end snippet
End Class

Public Class PlayerDataEventArgs
    Inherits DeadGroupEventArgs

    'begin snippet PlayerDataEventArgs-Usage

    Public Property PlayerNumber As Integer

    ''' <summary>
    ''' Set from the constructor but left writable; it is Nothing if the sender passed no custom
    ''' data.
    ''' </summary>
    Public Property CustomData As ISerializable

    Public Overrides Function ToString() As String
        Return GroupId.ToString()
    End Function

    Public Sub New(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal data As ISerializable)
        MyBase.New(CType(groupId, Object))
        Me.PlayerNumber = playerNumber
        Me.CustomData = data
    End Sub

    'end snippet
End Class

Public Class GameDaemonEventArgs
    Inherits DeadGroupEventArgs

    'begin snippet GameDaemonEventArgs-Usage

    Private InternalPlayerGuid As Guid
    ''' <summary>
    ''' Holds Guid.Empty when the group-only or group-and-number constructor is used, which lets
    ''' callers tell a player given by Guid from one given only by number.
    ''' </summary>
    Property PlayerGuid As Guid
        Get
            Return InternalPlayerGuid
        End Get
        Set
            InternalPlayerGuid = Value
        End Set
    End Property

    Private InternalPlayerNumber As Integer
    Property PlayerNumber As Integer
        Get
            Return InternalPlayerNumber
        End Get
        Set(Byval value as Integer)
            InternalPlayerNumber = value
        End Set
    End Property

    Private GamePlayerNick As String
    Property PlayerNick As string 
        Get
            Return GamePlayerNick
        End Get
        Set
            GamePlayerNick = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the nick, which is Nothing unless the four-argument constructor or the setter
    ''' supplied one.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return PlayerNick
    End Function


    Public Sub New(ByVal groupId As Guid)
        MyBase.New(CType(groupId, Object))
        PlayerGuid = Guid.Empty
    End Sub

    Public Sub New(ByVal groupId As Guid, ByVal playerGuid As Guid)
        MyBase.New(CType(groupId, Object))
        Me.PlayerGuid = playerGuid
    End Sub

    Public Sub New(ByVal groupId As Guid, ByVal playerNumber As Integer)
        MyBase.New(CType(groupId, Object))
        Me.PlayerNumber = playerNumber
        Me.PlayerGuid = Guid.Empty
    End Sub

    Public Sub New(ByVal groupId As Guid, ByVal playerGuid As Guid, ByVal playerNumber As Integer, ByVal playerNick As String)
        MyBase.New(CType(groupId, Object))
        Me.PlayerGuid = playerGuid
        Me.PlayerNumber = playerNumber
        Me.PlayerNick = playerNick
    End Sub

    'end snippet
End Class


Public Class GameDaemonMsgEventArgs
    Inherits GameDaemonEventArgs

    'begin snippet GameDaemonMsgEventArgs-Usage

    Private ReadOnly Message As Hashtable
    ReadOnly Property Msg() As Hashtable
        Get
            Return Message
        End Get
    End Property

    Private mAutoStart As Boolean
    ReadOnly Property AutoStart as Boolean
        Get
            Return mAutoStart
        End Get
    End Property

    Private mDiagnosticMessage As String
    Property Text() as String
        get
            Return mDiagnosticMessage
        End Get
        Set
            mDiagnosticMessage = Value
        End set
    End property

    Public Overrides Function ToString() As String
        Return Text
    End Function

    ''' <summary>
    ''' This is the diagnostic-only form: no group (Guid.Empty), player number 0, and an empty
    ''' Hashtable so that Msg is not Nothing; the text goes to Text.
    ''' </summary>
    Public Sub New(ByVal msg As String)
        MyBase.New(Guid.Empty)
        Message = new Hashtable
        mDiagnosticMessage = msg
    End Sub

    Public Sub New(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal message As HashTable)
        MyBase.New(groupId, playerNumber)
        Me.Message = message
    End Sub

    ''' <summary>
    ''' This is the only constructor that sets AutoStart; the others leave it False.
    ''' </summary>
    Public Sub New(ByVal groupId As Guid, ByVal playerNumber As Integer, ByVal message As HashTable, ByVal autoStart As Boolean)
        MyBase.New(groupId, playerNumber)
        Me.Message = message
        mAutoStart = autoStart
    End Sub

    'end snippet
End Class

Public Class PostErrorEventArgs
    Inherits EventArgs
    'begin snippet PostErrorEventArgs-Usage

    Private ReadOnly mMessage As hashtable
    ReadOnly Property Message() as hashtable
        Get
            Return mMessage
        End Get
    End Property

    Private ReadOnly mText As String
    ReadOnly Property Text() As String
        Get
            Return mText
        End Get
    End Property

    Private ReadOnly mException As System.Exception
    ReadOnly Property Exception As System.Exception
        Get
            Return mException
        End Get
    End Property

    ''' <summary>
    ''' Seven constructors cover every non-empty mix of text, message and exception; any part that
    ''' is not passed is stored as Nothing.
    ''' </summary>
    Public Sub New(ByVal text As String)
        mMessage = Nothing
        mText = text
        mException = Nothing
    End Sub

    Public Sub New(ByVal message As hashtable)
        mMessage = message
        mText = Nothing
        mException = Nothing
    End Sub

    Public Sub New(ByVal exception As System.Exception)
        mMessage = Nothing
        mText = Nothing
        mException = exception
    End Sub

    Public Sub New(ByVal exception As System.Exception, ByVal text As String)
        mMessage = Nothing
        mText = text
        mException = exception
    End Sub

    Public Sub New(ByVal exception As System.Exception, ByVal message As hashtable)
        mMessage = message
        mText = Nothing
        mException = exception
    End Sub

    Public Sub New(ByVal message As hashtable, ByVal text As String)
        mMessage = message
        mText = text
        mException = Nothing
    End Sub

    Public Sub New(ByVal exception As System.Exception, ByVal message As hashtable, ByVal text As String)
        mMessage = message
        mText = text
        mException = exception
    End Sub

    Public Overrides Function ToString() As String
        ' Starts as Nothing and gains one CRLF-terminated line for each present part, in the order
        ' text, exception, message dump. For example, text "Lost link" with an exception yields
        ' "Lost link", CRLF, the exception's own ToString, CRLF. If all three parts are Nothing,
        ' the result stays Nothing.
        Dim result As String
        If mText IsNot Nothing Then
            result += Text & vbCrLf
        End If

        If mException IsNot Nothing Then
            result += mException.ToString() & vbCrLf
        End If

        If mMessage IsNot Nothing Then
            result += "Message: " & TgMsgClass.Dump(mMessage) & vbCrLf
        End If

        Return result
    End Function

    'end snippet
End Class
