Imports System.IO

Namespace SharedMemory
    ''' <summary>
    ''' A queue of Hashtable messages held in named shared memory. A listener creates the region
    ''' with a size and receives; a sender attaches to the region by name and sends. Each message is
    ''' binary-serialized, and each queue access happens between Lock and UnLock.
    ''' </summary>
    Public Class SharedMemClass
        Inherits CirQueueClass

#Region " Shared Methods "
        ''' <summary>
        ''' On failure the new object is disposed and Nothing is returned, so the caller must check
        ''' the result and read the cause from lastError.
        ''' </summary>
        Public Shared Function MakeListener(ByVal size As Integer, ByVal name As String, ByRef lastError As MemClass.ExpectedErrorTypes) As SharedMemClass
            lastError = MemClass.ExpectedErrorTypes.None
            Dim obj As New SharedMemClass(size, name)
            lastError = obj.ExpectedError
            If obj.ExpectedError = MemClass.ExpectedErrorTypes.None Then
                Return obj
            Else
                obj.Dispose()
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' No size is passed, because the sender attaches to a region that the listener has already
        ''' created.
        ''' </summary>
        Public Shared Function MakeSender(ByVal name As String, ByRef lastError As MemClass.ExpectedErrorTypes) As SharedMemClass
            lastError = MemClass.ExpectedErrorTypes.None
            Dim obj As New SharedMemClass(name)
            lastError = obj.ExpectedError
            If lastError = MemClass.ExpectedErrorTypes.None Then
                Return obj
            Else
                obj.Dispose()
                Return Nothing
            End If
        End Function

        Public Shared Function IsListenerExist(ByVal name As String) As Boolean
            Return MemClass.MemNameInUse(name)
        End Function

        Public ReadOnly Property LastError() As MemClass.ExpectedErrorTypes
            Get
                Return ExpectedError
            End Get
        End Property

#End Region

#Region " Class Data "
        Public Enum ModeType
            Listener
            [Sender]
        End Enum

        ''' <summary>
        ''' Set only when construction succeeds; a failed object keeps the default Listener, but
        ''' both factories dispose such objects rather than return them.
        ''' </summary>
        Private mMode As ModeType

#End Region

#Region " Class Construction/Destruction "
        Protected Sub New(ByVal name As String)
            MyBase.New(name)
            If ExpectedError = MemClass.ExpectedErrorTypes.None Then
                mMode = ModeType.Sender
            End If
        End Sub

        Protected Sub New(ByVal size As Integer, ByVal name As String)
            MyBase.New(size, name)
            If ExpectedError = MemClass.ExpectedErrorTypes.None Then
                mMode = ModeType.Listener
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Takes one message per call. The result is True only when more messages remain, so data
        ''' can hold a message even when False comes back; it is set to Nothing only when the queue
        ''' was empty. A Lock failure returns False and leaves data unchanged.
        ''' </summary>
        Public Function ReceiveQueueData(ByRef data As Hashtable) As Boolean
            ExpectedError = MemClass.ExpectedErrorTypes.None
            If mMode = ModeType.Sender Then Throw New EVDEFEN.Base.TGException("Can't recieve in 'Sender' mode")
            If Lock() = False Then Return False
            Dim tmp() As Byte
            If Read(tmp, True) = False Then
                ' An empty queue is the normal stop condition; any other Read failure releases the
                ' lock and throws.
                If ExpectedError = MemClass.ExpectedErrorTypes.InsufficientUsedMemoryForOperation Then
                    data = Nothing
                    UnLock()
                    Return False
                Else
                    UnLock()
                    Throw New EVDEFEN.Base.TGException("NuSharedMemClass.vb: " & "RecieveQueueData()" & ": " & "Failed to Read. LastErr=" + LastError.ToString)
                End If
            End If


            Dim res As MemoryStream = New MemoryStream
            Dim bFormatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = _
                New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            ' The same binder as elsewhere resolves the types read from the message bytes.
            bFormatter.Binder = New TGSerializationBinder()

            res.Write(tmp, 0, tmp.Length)
            res.Position = 0
            Try
                data = CType(bFormatter.Deserialize(res), Hashtable)
            Catch
                ' The message is already taken off the queue: the lock is released so the queue
                ' goes on for the next message.
                UnLock()
                Throw
            End Try

            ' The used space is read before UnLock, so the result matches the queue as it was when
            ' this message was taken.
            Dim ret As Boolean = GetUsedSpace() > 0
            UnLock()
            Return ret
        End Function

        Public Function Send(ByVal data As Hashtable) As Boolean
            ' Once disposed, ExpectedError is left as it is and not reset to None.
            If Disposed = False Then
                ExpectedError = MemClass.ExpectedErrorTypes.None
            End If
            If mMode = ModeType.Listener Then Throw New EVDEFEN.Base.TGException("Can't send in 'Listener' mode")

            Dim bFormatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter _
                = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            Dim hashStream As MemoryStream = New MemoryStream()
            ' Serialization happens before Lock, so the lock is held only for the Write.
            bFormatter.Serialize(hashStream, data)

            Dim tmp() As Byte = hashStream.ToArray

            If Lock() = False Then Return False

            If Write(tmp, tmp.Length) = False Then
                UnLock()
                ' A full queue still raises XMitDataEvent and returns False. A Disposed error
                ' returns False quietly, and any other error throws, with the lock already
                ' released.
                If ExpectedError = MemClass.ExpectedErrorTypes.InsufficientFreeMemoryForOperation Then
                    XMitDataEvent()
                    Return False
                ElseIf ExpectedError = MemClass.ExpectedErrorTypes.Disposed Then
                    Return False
                Else
                    Throw New TGException("TGSharedMemClass.vb: " & "Send()" & ": " & "Send Failed. ExpectedError=" + ExpectedError.ToString)
                End If
            End If
            UnLock()
            ' The event is raised after UnLock, so the lock is free by the time it fires.
            XMitDataEvent()
            hashStream.Close()

            Return True
        End Function

    End Class 'SharedMemClass
End Namespace
