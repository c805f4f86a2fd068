' Stand-in for System.Messaging (MSMQ), with only the members EVDEFEN.Daemon's NodeConnection uses.
' Queues live on this machine and are shared between processes: a folder per queue under
' <temp>/msmq-standin (or $MSMQ_STANDIN_ROOT), a file per message, taken oldest first. A
' private path (.\Private$\name) and a direct format name (FormatName:Direct=http://host/msmq/
' Private$/name) that name the same queue reach the same folder, whatever the host. Bodies are
' strings, stored as they are.
Imports System.IO
Imports System.Threading

Namespace System.Messaging

    Public Enum MessageQueueTransactionType
        None
        Automatic
        [Single]
    End Enum

    Public Class MessageQueueException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class Message
        Public Property Body As Object
    End Class

    Public Class XmlMessageFormatter
        Public ReadOnly Property TargetTypes As Type()

        Public Sub New(ByVal targetTypes As Type())
            Me.TargetTypes = targetTypes
        End Sub
    End Class

    Public Class DefaultPropertiesToSend
        Public Property Recoverable As Boolean
    End Class

    ''' <summary>The outcome of one BeginReceive: the message it took.</summary>
    Friend Class ReceiveResult
        Implements IAsyncResult

        Friend ReadOnly Message As Message

        Friend Sub New(ByVal message As Message)
            Me.Message = message
        End Sub

        Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
        Public ReadOnly Property AsyncWaitHandle As WaitHandle = New ManualResetEvent(True) Implements IAsyncResult.AsyncWaitHandle
        Public ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
        Public ReadOnly Property IsCompleted As Boolean = True Implements IAsyncResult.IsCompleted
    End Class

    Public Class ReceiveCompletedEventArgs
        Inherits EventArgs

        Public ReadOnly Property AsyncResult As IAsyncResult

        Friend Sub New(ByVal result As IAsyncResult)
            AsyncResult = result
        End Sub
    End Class

    Public Delegate Sub ReceiveCompletedEventHandler(ByVal sender As Object, ByVal e As ReceiveCompletedEventArgs)

    Public Class MessageQueue
        Implements IDisposable

        Private Shared sequence As Long
        Private generation As Integer

        Public Shared Property EnableConnectionCache As Boolean
        Public Property Path As String
        Public Property Formatter As XmlMessageFormatter
        Public ReadOnly Property DefaultPropertiesToSend As New DefaultPropertiesToSend()
        Public Event ReceiveCompleted As ReceiveCompletedEventHandler

        Public Sub New()
        End Sub

        Public Sub New(ByVal path As String)
            Me.Path = path
        End Sub

        ''' <summary>The folder that holds a queue's messages: the queue's name, lowercased, under the root.</summary>
        Private Shared Function Folder(ByVal path As String) As String
            If path Is Nothing Then Throw New MessageQueueException("The queue has no path.")
            Dim name As String = path.Replace("/"c, "\"c)
            Dim marker As Integer = name.ToLowerInvariant().LastIndexOf("private$\")
            If marker < 0 Then Throw New MessageQueueException("Not a private queue: " & path)
            name = name.Substring(marker + "private$\".Length).ToLowerInvariant()
            Dim root As String = Environment.GetEnvironmentVariable("MSMQ_STANDIN_ROOT")
            If String.IsNullOrEmpty(root) Then root = IO.Path.Combine(IO.Path.GetTempPath(), "msmq-standin")
            Return IO.Path.Combine(root, name)
        End Function

        Public Shared Function Exists(ByVal path As String) As Boolean
            Return Directory.Exists(Folder(path))
        End Function

        Public Shared Function Create(ByVal path As String, ByVal transactional As Boolean) As MessageQueue
            Directory.CreateDirectory(Folder(path))
            Return New MessageQueue(path)
        End Function

        ''' <summary>Drops every message the queue holds.</summary>
        Public Sub Purge()
            Dim dir As String = Folder(Path)
            If Directory.Exists(dir) Then
                For Each file As String In Directory.GetFiles(dir, "*.msg")
                    IO.File.Delete(file)
                Next
            End If
        End Sub

        Public Sub Send(ByVal obj As Object)
            Send(obj, MessageQueueTransactionType.None)
        End Sub

        ''' <summary>Adds a message: written aside, then moved in whole, named so that names sort in sending order.</summary>
        Public Sub Send(ByVal obj As Object, ByVal transactionType As MessageQueueTransactionType)
            Dim dir As String = Folder(Path)
            Directory.CreateDirectory(dir)
            Dim name As String = DateTime.UtcNow.Ticks.ToString("D20") & "-" & Interlocked.Increment(sequence).ToString("D10") & "-" & Process.GetCurrentProcess().Id
            Dim temp As String = IO.Path.Combine(dir, name & ".tmp")
            IO.File.WriteAllText(temp, CStr(obj))
            IO.File.Move(temp, IO.Path.Combine(dir, name & ".msg"))
        End Sub

        ''' <summary>
        ''' Waits on a worker thread for the oldest message, takes it, and raises ReceiveCompleted
        ''' with it; Close ends the waits begun before it.
        ''' </summary>
        Public Sub BeginReceive()
            Dim dir As String = Folder(Path)
            Dim current As Integer = generation
            Dim waiter As New Thread(Sub() WaitForMessage(dir, current))
            waiter.IsBackground = True
            waiter.Start()
        End Sub

        Private Sub WaitForMessage(ByVal dir As String, ByVal current As Integer)
            While current = generation
                Dim files() As String = If(Directory.Exists(dir), Directory.GetFiles(dir, "*.msg"), New String() {})
                Array.Sort(files, StringComparer.Ordinal)
                For Each file As String In files
                    ' Moving the file claims it, so only one receiver takes each message.
                    Dim taken As String = file & "." & Guid.NewGuid().ToString("N")
                    Try
                        IO.File.Move(file, taken)
                    Catch ex As IOException
                        Continue For
                    End Try
                    Dim message As New Message With {.Body = IO.File.ReadAllText(taken)}
                    IO.File.Delete(taken)
                    RaiseEvent ReceiveCompleted(Me, New ReceiveCompletedEventArgs(New ReceiveResult(message)))
                    Return
                Next
                Thread.Sleep(50)
            End While
        End Sub

        Public Function EndReceive(ByVal asyncResult As IAsyncResult) As Message
            Return CType(asyncResult, ReceiveResult).Message
        End Function

        Public Sub Close()
            Interlocked.Increment(generation)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
