Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>Plays the client side of the test harness as TGGameClass does: a listener of its own and a sender to "TestHarnessSvrQ".</summary>
Friend Class HarnessClient
    Implements IDisposable
    ''' <summary>
    ''' Unique queue name for this client's listener; it travels in every message as
    ''' ClientAppAddress so the daemon can reply to it.
    ''' </summary>
    Public ReadOnly Address As String = "c" & Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Public and writable so a test can dispose it early to play a vanished client.
    ''' </summary>
    Public Listener As SharedMemClass
    Private ReadOnly Sender As SharedMemClass

    Public Sub New()
        Dim err As MemClass.ExpectedErrorTypes
        Listener = SharedMemClass.MakeListener(8192, Address, err)
        Sender = SharedMemClass.MakeSender("TestHarnessSvrQ", err)
        Assert.Equal(MemClass.ExpectedErrorTypes.None, err)
    End Sub

    Public Sub Send(ByVal data As Hashtable)
        Dim msg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
        ' GroupGUID is always Guid.Empty, and Data is added only when given, so Send(Nothing) is a
        ' join.
        msg.Add("GroupGUID", Guid.Empty)
        msg.Add("ClientAppAddress", Address)
        If data IsNot Nothing Then msg.Add("Data", Serialize(data))
        Assert.True(Sender.Send(msg.Hash))
    End Sub

    ''' <summary>Waits for the next message in the client's queue.</summary>
    Public Function Receive(Optional ByVal seconds As Integer = 10) As TGMsgClass
        ' At least one read is made even when seconds is 0; Nothing comes back after the deadline.
        Dim until As DateTime = Now.AddSeconds(seconds)
        Dim data As Hashtable = Nothing
        Do
            Listener.ReceiveQueueData(data)
            If data IsNot Nothing Then Return New TGMsgClass(data)
            Threading.Thread.Sleep(20)
        Loop While Now < until
        Return Nothing
    End Function

    Public Shared Function Serialize(ByVal data As Object) As Byte()
        Dim ms As New MemoryStream()
        Dim bf As New BinaryFormatter()
        bf.Serialize(ms, data)
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Undoes Serialize on the message's Data bytes.
    ''' </summary>
    Public Shared Function DataOf(ByVal msg As TGMsgClass) As Hashtable
        Return CType(New BinaryFormatter().Deserialize(New MemoryStream(CType(msg("Data"), Byte()))), Hashtable)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The listener may already be gone, so only the sender is disposed unconditionally.
        If Listener IsNot Nothing Then Listener.Dispose()
        Listener = Nothing
        Sender.Dispose()
    End Sub
End Class
