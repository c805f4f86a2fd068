Imports EVDEFEN.Base.SharedMemory

''' <summary>The second process of the cross-process tests: sends numbered messages to a queue.</summary>
Public Module QueuePeer
    Public Function Main(ByVal args() As String) As Integer
        Dim err As MemClass.ExpectedErrorTypes
        Dim sender As SharedMemClass = SharedMemClass.MakeSender(args(0), err)
        If sender Is Nothing Then Return 2
        For i As Integer = 1 To CInt(args(1))
            While Not sender.Send(New Hashtable From {{"Seq", i}, {"Pid", Process.GetCurrentProcess().Id}})
                Threading.Thread.Sleep(5)
            End While
        Next
        sender.Dispose()
        Return 0
    End Function
End Module

Public Class SharedMemoryTests
    Private Shared Function Drain(ByVal listener As SharedMemClass, ByVal into As List(Of Hashtable)) As Integer
        Dim data As Hashtable = Nothing
        Dim more As Boolean
        Do
            more = listener.ReceiveQueueData(data)
            If data IsNot Nothing Then into.Add(data)
        Loop While more
        Return into.Count
    End Function

    <Fact>
    Public Sub MessagesFromAnotherProcessArriveWholeAndInOrder()
        Dim name As String = "q" & Guid.NewGuid().ToString("N")
        Dim err As MemClass.ExpectedErrorTypes
        Dim listener As SharedMemClass = SharedMemClass.MakeListener(2048, name, err)
        Assert.Equal(MemClass.ExpectedErrorTypes.None, err)
        Assert.True(SharedMemClass.IsListenerExist(name))
        Dim signals As Integer = 0
        AddHandler listener.DataReceived, Sub() Threading.Interlocked.Increment(signals)
        Dim peer As Process = Process.Start(New ProcessStartInfo("mono",
            """" & GetType(QueuePeer).Assembly.Location & """ " & name & " 200") With {.UseShellExecute = False})
        Dim got As New List(Of Hashtable)
        Dim until As DateTime = DateTime.Now.AddSeconds(30)
        While Drain(listener, got) < 200 AndAlso DateTime.Now < until
            Threading.Thread.Sleep(10)
        End While
        Assert.True(peer.WaitForExit(10000))
        Assert.Equal(0, peer.ExitCode)
        Assert.Equal(200, got.Count)
        For i As Integer = 0 To 199
            Assert.Equal(i + 1, got(i)("Seq"))
            Assert.Equal(peer.Id, got(i)("Pid"))
        Next
        Assert.True(signals > 0)
        listener.Dispose()
        Assert.False(SharedMemClass.IsListenerExist(name))
    End Sub

    <Fact>
    Public Sub AFullQueueRefusesThenTakesMessagesOnceDrained()
        Dim name As String = "q" & Guid.NewGuid().ToString("N")
        Dim err As MemClass.ExpectedErrorTypes
        Dim listener As SharedMemClass = SharedMemClass.MakeListener(1024, name, err)
        Dim sender As SharedMemClass = SharedMemClass.MakeSender(name, err)
        Assert.Equal(MemClass.ExpectedErrorTypes.None, err)
        Dim sent As Integer = 0
        While sender.Send(New Hashtable From {{"Seq", sent}})
            sent += 1
            Assert.True(sent < 100)
        End While
        Assert.Equal(MemClass.ExpectedErrorTypes.InsufficientFreeMemoryForOperation, sender.LastError)
        Assert.True(sent > 0)
        Dim got As New List(Of Hashtable)
        Assert.Equal(sent, Drain(listener, got))
        Assert.True(sender.Send(New Hashtable From {{"Seq", "again"}}))
        got.Clear()
        Assert.Equal(1, Drain(listener, got))
        Assert.Equal("again", got(0)("Seq"))
        sender.Dispose()
        listener.Dispose()
    End Sub

    <Fact>
    Public Sub ASenderNeedsALiveListener()
        Dim name As String = "q" & Guid.NewGuid().ToString("N")
        Dim err As MemClass.ExpectedErrorTypes
        Assert.Null(SharedMemClass.MakeSender(name, err))
        Assert.Equal(MemClass.ExpectedErrorTypes.ConnectToAnExistingOwnerMutexFailed, err)

        Dim listener As SharedMemClass = SharedMemClass.MakeListener(1024, name, err)
        Dim sender As SharedMemClass = SharedMemClass.MakeSender(name, err)
        Assert.True(sender.Send(New Hashtable From {{"A", 1}}))
        listener.Dispose()
        Assert.False(sender.Send(New Hashtable From {{"A", 2}}))
        Assert.Equal(MemClass.ExpectedErrorTypes.Disposed, sender.LastError)
    End Sub

    <Fact>
    Public Sub PerformanceMeasurementCountsTime()
        Dim perf As New PerformanceClass()
        Assert.True(perf.Frequency > 0)
        perf.StartMeasurement("work")
        Threading.Thread.Sleep(20)
        perf.StopMeasurement("work")
        Dim m As Metrics = CType(perf.H("work"), Metrics)
        Assert.Equal(1L, m.NumberTimesExecuted)
        Assert.True(m.TotalTimeAccumulated / perf.Frequency >= 0.015)
        Assert.Throws(Of TGException)(Sub() perf.StopMeasurement("never started"))
    End Sub
End Class
