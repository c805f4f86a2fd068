Imports System.Messaging
Imports EVDEFEN.Base

''' <summary>
''' This is the class that customizes MSMQ for our needs on the server side.
''' </summary>
<Description(0, "This is the class that customizes MSMQ for our needs on the server side.")> _
Public NotInheritable Class NodeConnection
    Implements IDisposable

    ''' <summary>
    ''' Each value selects a queue-name prefix in both Connect and Send. The two lists must stay
    ''' in step, or messages go to queues no node reads.
    ''' </summary>
    Public Enum ConnectionType
        BeatServer = 0
        AuthServer = 1
        GameServer = 2
        CommServer = 3
    End Enum

    ''' <summary>
    ''' This event is used to receive the latest message on the queue.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    <Description(0, "This event is used to receive the latest message on the queue.")> _
    Public Delegate Sub MsgReceivedEventHandler(ByVal sender As Object, ByVal e As MsgReceivedEventArgs)

    Public Event MsgReceivedEvent As MsgReceivedEventHandler
    Private nodeChannel As String
    Private SendToServer As String
    Private TypeOfServer As ConnectionType

    Private nodeQ As MessageQueue
    Private Enabled As Boolean
    ''' <summary>
    ''' True while OnReceiveQ runs, until it starts the next receive. A handler that disables and
    ''' enables the connection then leaves the next receive to OnReceiveQ, so only one receive
    ''' loop runs.
    ''' </summary>
    Private InReceive As Boolean
    Private useTransactions As Boolean
    Private Disposed As Boolean

#Region " Properties "

    ''' <summary>
    ''' This method returns the name of the queue since the client of this class is really not interested in the name of the queue.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return nodeChannel
        End Get
    End Property

    ''' <summary>
    ''' This method gives access to the type of connection we are using.
    ''' </summary>
    Public ReadOnly Property ServerType() As ConnectionType
        Get
            Return TypeOfServer
        End Get
    End Property

    ''' <summary>
    ''' This method allows the client to check if recoverable message delivery is turned on.
    ''' </summary>
    Public ReadOnly Property IsTransactional() As String
        Get
            ' The Boolean is returned as a String, "True" or "False". Enable and Disable
            ' convert it back with CBool.
            IsTransactional = useTransactions
        End Get
    End Property

    ''' <summary>
    ''' This method allows the user to check if the receive event is enabled or not.
    ''' </summary>
    Public ReadOnly Property IsEnabled() As String
        Get
            IsEnabled = Enabled
        End Get
    End Property

#End Region

#Region " Initialization and destruction code "

    ''' <summary>
    ''' Default constructor is not used allowed.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' This constructor initializes the needed member variables.
    ''' </summary>
    ''' <param name="channelLabel">Unique identification used for an incoming queue.</param>
    ''' <param name="remoteServer">Server where the messages will be sent.</param>
    ''' <param name="connectionType">Server type.</param>
    Public Sub New(ByVal channelLabel As String, ByVal remoteServer As String, ByVal connectionType As ConnectionType)
        Me.New(channelLabel, remoteServer, connectionType, False)
    End Sub

    ''' <summary>
    ''' This constructor initializes the needed member variables.
    ''' </summary>
    ''' <param name="channelLabel">Unique identification used for an incoming queue.</param>
    ''' <param name="remoteServer">Server where the messages will be sent.</param>
    ''' <param name="connectionType">Server type.</param>
    ''' <param name="transactional">Do you want recoverable message delivery?</param>
    Public Sub New(ByVal channelLabel As String, ByVal remoteServer As String, ByVal connectionType As ConnectionType, ByVal transactional As Boolean)

        ' In VB, comparing Nothing to String.Empty is true, so both a missing and an empty
        ' label are rejected.
        If channelLabel = String.Empty Or channelLabel Is Nothing Then
            Throw New TGException("Invalid ChannelLabel parameter passed to NodeConnection contructor.")
        End If

        nodeChannel = channelLabel
        SendToServer = remoteServer
        TypeOfServer = connectionType
        Me.useTransactions = transactional

        ' Connect reports its own MessageQueueException and passes it on, so a queue that could
        ' not be set up yields no instance.
        Try
            nodeQ = New MessageQueue
            Connect()

        Catch e As MessageQueueException
            TGWriteLine("NodeConnection.vb: Exception: New " & e.Message)
            Throw
        End Try

        TGWriteLine("NodeConnection.vb: Successfully initialized queue library on '" & nodeChannel & "'" & " (Transactions set to " & transactional & ")")
    End Sub

    ''' <summary>
    ''' Releases the queue used by this connection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Take yourself off of the finalization queue 
        ' to prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Only the explicit Dispose path releases the queue. The flag makes repeated calls do
    ''' nothing further.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)

        ' If you need thread safety, use a lock around these 
        ' operations, as well as in your methods that use the resource.
        If Not Me.Disposed Then
            If disposing Then
                nodeQ.Dispose()
                GC.SuppressFinalize(nodeQ)
            End If
        End If

        ' Indicate that the instance has been disposed.
        Disposed = True
    End Sub ' Dispose

#End Region

    ''' <summary>
    ''' This method will create the queue if it doesn't exist. It will set the queue
    ''' properties in the way a node server connection requires and as specified in 
    ''' the constructor. It will also set the queues full name.
    ''' </summary>
    <Description(0, "This method will create the queue if it doesn't exist. It will set the queue properties in the way a node server connection requires and as specified in the constructor. It will also set the queues full name.")> _
    Private Sub Connect()
        'Create the queue if it doesn't exists
        Select Case TypeOfServer
            ' The label is replaced by its prefixed form, so Name returns e.g. "tggame7" for
            ' label "7" on a GameServer.
            Case ConnectionType.CommServer
                nodeChannel = "tgcomm" & nodeChannel
            Case ConnectionType.GameServer
                nodeChannel = "tggame" & nodeChannel
            Case ConnectionType.AuthServer
                nodeChannel = "tgauthdata" & nodeChannel
            Case ConnectionType.BeatServer
                nodeChannel = "tgheartbeat" & nodeChannel
        End Select

        Try
            ' This is a local private queue, created with the transactional flag only when
            ' absent. An existing queue keeps whatever mode it already has.
            If Not MessageQueue.Exists(".\Private$\" & nodeChannel) Then
                MessageQueue.Create(".\Private$\" & nodeChannel, useTransactions)
            End If

            ' This is a shared setting: it turns on the connection cache for every
            ' MessageQueue in the process, not just this one.
            MessageQueue.EnableConnectionCache = True

            ' The path must be set before Purge, Recoverable and the String-only formatter,
            ' which all act on this queue. Bodies must be strings because OnReceiveQ reads
            ' them with CStr.
            nodeQ.Path = ".\Private$\" & nodeChannel
            ' Anything left in the queue from before this instance started is discarded.
            nodeQ.Purge()
            ' Messages sent through nodeQ's defaults are recoverable only when transactional
            ' was requested.
            nodeQ.DefaultPropertiesToSend.Recoverable = useTransactions

            'Specifies the formatter for the class that implements the IMessageFormatter interface that is used to serialize objects into 
            'and deserialize objects from a message body
            nodeQ.Formatter = New XmlMessageFormatter(New [Type]() {GetType(String)})

        Catch e As MessageQueueException
            TGWriteLine("NodeConnection.vb: Exception: Connect " & e.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' This method will begin receiving messages on the queue. The MsgReceivedEvent will begin to be raised.
    ''' </summary>
    <Description(0, "This method will begin receiving messages on the queue. The MsgReceivedEvent will begin to be raised.")> _
    Public Sub Enable()
        ' The guard keeps the handler from being added twice, which would run OnReceiveQ twice
        ' for one completion.
        If Not CBool(IsEnabled) Then
            Try
                AddHandler nodeQ.ReceiveCompleted, AddressOf OnReceiveQ
                If Not InReceive Then nodeQ.BeginReceive()
                ' This is set only after BeginReceive succeeds, so a failed start leaves the
                ' connection disabled and Enable can be called again.
                Enabled = True

            Catch e As MessageQueueException
                TGWriteLine("NodeConnection.vb: Exception: Enable " & e.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This method will stop receiving messages on the queue. The MsgReceivedEvent will stop being rasied.
    ''' </summary>
    <Description(0, "This method will stop receiving messages on the queue. The MsgReceivedEvent will stop being rasied.")> _
    Public Sub Disable()
        If CBool(IsEnabled) Then
            Try
                ' The outstanding BeginReceive is ended with the queue's Close, so no message
                ' is taken while no handler listens, and a later Enable starts the only receive.
                nodeQ.Close()
                RemoveHandler nodeQ.ReceiveCompleted, AddressOf OnReceiveQ
                Enabled = False
            Catch e As MessageQueueException
                TGWriteLine("NodeConnection.vb: Exception: Disable " & e.Message)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' This method handles the messages that are queued up.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub OnReceiveQ(ByVal sender As Object, ByVal e As ReceiveCompletedEventArgs)
        InReceive = True
        Try
            Dim latestMsg As Message = nodeQ.EndReceive(e.AsyncResult)
            ' The body is read as a string, matching the formatter set in Connect and the raw
            ' string that Send posts.
            Dim msg As TGMsgClass = TGMsgClass.GetMsgFromString(CStr(latestMsg.Body))

            ' The event is raised only when a sender object came with the completion. Either
            ' way the next receive is started.
            If Not sender Is Nothing Then
                TGWriteLine("NodeConnection.vb: Received " & msg.GetStringFromMsg.Length & " chars")
                ' Handlers run on this callback before the next BeginReceive, so messages
                ' reach subscribers one at a time.
                RaiseEvent MsgReceivedEvent(sender, New MsgReceivedEventArgs(msg, CStr(latestMsg.Body)))
            End If
            ' This restarts the receive cycle. If this call or EndReceive throws a
            ' MessageQueueException, it is reported and no further receive is started. A handler
            ' that disabled the connection stops it here. The flag is cleared first, as the next
            ' receive's callback may set it at once.
            InReceive = False
            If Enabled Then nodeQ.BeginReceive()
        Catch e1 As MessageQueueException
            TGWriteLine("NodeConnection.vb: Exception: OnReceiveQ " & e1.Message)
            ' Disabled, so that Enable can start receiving again.
            InReceive = False
            Disable()
        Catch e2 As Exception
            TGWriteLine("NodeConnection.vb: Exception: OnReceiveQ " & e2.Message)
            ' Other errors, a message that does not parse or a handler that throws, cost only
            ' that message: the next receive is started.
            InReceive = False
            If Enabled Then nodeQ.BeginReceive()
        End Try
    End Sub

#Region " Send methods "

    ''' <summary>
    ''' This method will send messages to the queue specified in the constructor.
    ''' </summary>
    ''' <param name="type">A ConnectionType</param>
    ''' <param name="name">The name of the remote server</param>
    ''' <param name="message">A raw message to be sent</param>
    <Description(0, "This method will send messages to the queue specified in the constructor.")> _
    Public Sub Send(ByVal type As ConnectionType, ByVal name As String, ByVal message As TGMsgClass)

        If name Is Nothing Then
            Throw New ArgumentNullException("name")
        End If

        If message Is Nothing Then
            Throw New ArgumentNullException("message")
        End If

        ' This uses the remote server given to the constructor. If that was Nothing, the
        ' overload below throws for remoteServer.
        Send(SendToServer, type, name, message)
    End Sub

    ''' <summary>
    ''' This method will send messages to the queue specified in the first parameter.
    ''' </summary>
    ''' <param name="remoteServer">The remote server where you want to send the message</param>
    ''' <param name="type">A ConnectionType</param>
    ''' <param name="name">The name of the remote server</param>
    ''' <param name="message">A raw message to be sent</param>
    <Description(0, "This method will send messages to the queue specified in the first parameter.")> _
    Public Sub Send(ByVal remoteServer As String, ByVal type As ConnectionType, ByVal name As String, ByVal message As TGMsgClass)
        If remoteServer Is Nothing Then
            Throw New ArgumentNullException("remoteServer")
        End If

        If name Is Nothing Then
            Throw New ArgumentNullException("name")
        End If

        If message Is Nothing Then
            Throw New ArgumentNullException("message")
        End If

        'Determine what queue to send the message to based on the ConnectionType
        Dim qname As String
        ' These prefixes must match the ones Connect adds on the receiving node. For example,
        ' GameServer and "7" give "tggame7".
        Select Case type
            Case ConnectionType.CommServer
                qname = "tgcomm" & name
            Case ConnectionType.GameServer
                qname = "tggame" & name
            Case ConnectionType.AuthServer
                qname = "tgauthdata" & name
            Case ConnectionType.BeatServer
                qname = "tgheartbeat" & name
        End Select

        'Make sure to specify the name to the queue and if the message is recoverable.
        qname = "FormatName:Direct=http://" & remoteServer & "/msmq/Private$/" & qname

        ' The target is the remote server's private queue, addressed through MSMQ's HTTP
        ' direct format name.
        Try
            ' A new queue object is opened and closed for every message.
            Dim q As New MessageQueue(qname)
            Dim raw As String = message.GetStringFromMsg
            Try
                ' The transactional choice made for this node's own queue also decides whether
                ' outgoing sends use a single-message transaction.
                If useTransactions Then
                    q.Send(raw, MessageQueueTransactionType.Single)
                Else
                    q.Send(raw)
                End If
            Finally
                q.Close()
            End Try

            TGWriteLine("NodeConnection.vb: Sent " & CStr(raw.Length) & " chars to '" & qname & "'")
        Catch e As MessageQueueException
            ' Queue errors are reported and the caller is not told the send failed. Other
            ' errors are rethrown.
            TGWriteLine("NodeConnection.vb: Exception: Send " & e.Message)
        Catch e As Exception
            TGWriteLine("NodeConnection.vb: Exception: Send " & e.Message)
            Throw
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' This method will properly close down the queue.
    ''' </summary>
    <Description(0, "This method will properly close down the queue.")> _
    Public Sub Disconnect()
        Try
            ' Unread messages are discarded before the queue is closed.
            nodeQ.Purge()
            nodeQ.Close()
        Catch e As MessageQueueException
            TGWriteLine("NodeConnection.vb: Exception: Disconnect " & e.Message)
        End Try
    End Sub

End Class
