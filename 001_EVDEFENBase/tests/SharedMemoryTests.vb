Imports EVDEFEN.Base.SharedMemory

''' <summary>The second process of the cross-process tests: sends numbered messages to a queue.</summary>
Public Module QueuePeer
    ''' <summary>A sender that takes the queue's lock and keeps it, so the peer exits holding it.</summary>
    Private Class LockHolder
        Inherits SharedMemClass

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        ''' <summary>
        ''' Lock is reached through a subclass. The peer returns right after taking it and never
        ''' releases it, so the lock stays held by a process that has ended.
        ''' </summary>
        Public Function Hold() As Boolean
            Return Lock()
        End Function
    End Class

    Public Function Main(ByVal args() As String) As Integer
        ' args(0) is the queue name, and args(1) is either "hold" or a message count. The exit
        ' code is 3 if the lock was not taken, 2 if no sender could be made, and 0 otherwise.
        If args(1) = "hold" Then Return If(New LockHolder(args(0)).Hold(), 0, 3)
        Dim err As MemClass.ExpectedErrorTypes
        Dim sender As SharedMemClass = SharedMemClass.MakeSender(args(0), err)
        If sender Is Nothing Then Return 2
        For i As Integer = 1 To CInt(args(1))
            ' A refused Send is retried every 5 ms until accepted, so each numbered message goes
            ' out in order. Each message also carries this process's id.
            While Not sender.Send(New Hashtable From {{"Seq", i}, {"Pid", Process.GetCurrentProcess().Id}})
                Threading.Thread.Sleep(5)
            End While
        Next
        sender.Dispose()
        Return 0
    End Function
End Module

Public Class SharedMemoryTests
    ''' <summary>
    ''' ReceiveQueueData sets data to the next message, or to Nothing, and returns whether more
    ''' remain. The count returned includes entries already in into, so callers can drain repeatedly
    ''' into one list.
    ''' </summary>
    Private Shared Function Drain(ByVal listener As SharedMemClass, ByVal into As List(Of Hashtable)) As Integer
        Dim data As Hashtable = Nothing
        Dim more As Boolean
        Do
            more = listener.ReceiveQueueData(data)
            If data IsNot Nothing Then into.Add(data)
        Loop While more
        Return into.Count
    End Function

    ''' <summary>Runs the second process: "hold" takes the lock and exits holding it, a number sends that many messages.</summary>
    Private Shared Function RunPeer(ByVal name As String, ByVal what As String) As Integer
        ' Runs this test assembly under mono, whose entry point is QueuePeer.Main, with the path
        ' quoted. After 15 seconds the peer is killed and -1 is returned.
        Dim peer As Process = Process.Start(New ProcessStartInfo("mono",
            """" & GetType(QueuePeer).Assembly.Location & """ " & name & " " & what) With {.UseShellExecute = False})
        If peer.WaitForExit(15000) Then Return peer.ExitCode
        peer.Kill()
        Return -1
    End Function

    <Fact>
    Public Sub MessagesFromAnotherProcessArriveWholeAndInOrder()
        ' A fresh name per test keeps each test's queue apart from the others.
        Dim name As String = "q" & Guid.NewGuid().ToString("N")
        Dim err As MemClass.ExpectedErrorTypes
        Dim listener As SharedMemClass = SharedMemClass.MakeListener(2048, name, err)
        Assert.Equal(MemClass.ExpectedErrorTypes.None, err)
        Assert.True(SharedMemClass.IsListenerExist(name))
        Dim signals As Integer = 0
        ' The handler only counts raises, and Interlocked keeps the count right if DataReceived
        ' fires on another thread. The test needs at least one raise, not one per message.
        AddHandler listener.DataReceived, Sub() Threading.Interlocked.Increment(signals)
        Dim peer As Process = Process.Start(New ProcessStartInfo("mono",
            """" & GetType(QueuePeer).Assembly.Location & """ " & name & " 200") With {.UseShellExecute = False})
        Dim got As New List(Of Hashtable)
        Dim until As DateTime = DateTime.Now.AddSeconds(30)
        ' Polls every 10 ms until all 200 messages have arrived or 30 seconds have passed.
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
        ' Disposing the listener removes the queue, so IsListenerExist reports that it is gone.
        Assert.False(SharedMemClass.IsListenerExist(name))
    End Sub

    <Fact>
    Public Sub AFullQueueRefusesThenTakesMessagesOnceDrained()
        Dim name As String = "q" & Guid.NewGuid().ToString("N")
        Dim err As MemClass.ExpectedErrorTypes
        ' A 1024-byte queue fills after only a few messages. The bound of 100 stops the loop if
        ' Send never refuses.
        Dim listener As SharedMemClass = SharedMemClass.MakeListener(1024, name, err)
        Dim sender As SharedMemClass = SharedMemClass.MakeSender(name, err)
        Assert.Equal(MemClass.ExpectedErrorTypes.None, err)
        Dim sent As Integer = 0
        While sender.Send(New Hashtable From {{"Seq", sent}})
            sent += 1
            Assert.True(sent < 100)
        End While
        ' A full queue refuses with InsufficientFreeMemoryForOperation. Once drained, it accepts a
        ' message again.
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
    Public Sub ARefusedMessageIsNotBuiltAndTheQueueGoesOn()
        Dim name As String = "q" & Guid.NewGuid().ToString("N")
        Dim err As MemClass.ExpectedErrorTypes
        Dim listener As SharedMemClass = SharedMemClass.MakeListener(2048, name, err)
        Dim sender As SharedMemClass = SharedMemClass.MakeSender(name, err)
        ' Sending does not filter types, so the Version goes into the queue.
        Assert.True(sender.Send(New Hashtable From {{"Version", New Version(1, 2)}}))
        ' The rebuild throws, yet the peer's three messages arrive afterwards, so the refused
        ' message was taken off the queue.
        Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() listener.ReceiveQueueData(Nothing))
        Assert.Equal(0, RunPeer(name, "3"))
        Dim got As New List(Of Hashtable)
        Assert.Equal(3, Drain(listener, got))
        sender.Dispose()
        listener.Dispose()
    End Sub

    <Fact>
    Public Sub TheQueueGoesOnAfterAProcessDiesHoldingItsLock()
        Dim name As String = "q" & Guid.NewGuid().ToString("N")
        Dim err As MemClass.ExpectedErrorTypes
        Dim listener As SharedMemClass = SharedMemClass.MakeListener(2048, name, err)
        Dim got As New List(Of Hashtable)

        ' A sender that meets the dead holder's lock gives up and gives the lock back.
        Assert.Equal(0, RunPeer(name, "hold"))
        ' While an ended process holds the lock, MakeSender returns Nothing. The next peer's send
        ' succeeds, so that attempt released the lock.
        Assert.Null(SharedMemClass.MakeSender(name, err))
        Assert.Equal(0, RunPeer(name, "1"))
        Assert.Equal(1, Drain(listener, got))

        ' So does a send.
        Dim sender As SharedMemClass = SharedMemClass.MakeSender(name, err)
        Assert.Equal(0, RunPeer(name, "hold"))
        ' Send is refused under a dead holder's lock in the same way, and the later send gets
        ' through.
        Assert.False(sender.Send(New Hashtable From {{"A", 1}}))
        Assert.Equal(0, RunPeer(name, "1"))
        Assert.Equal(2, Drain(listener, got))

        ' A listener made again over the dead holder's lock takes it and serves.
        Assert.Equal(0, RunPeer(name, "hold"))
        listener.Dispose()
        ' A new listener made on the same name takes over the abandoned lock.
        listener = SharedMemClass.MakeListener(2048, name, err)
        Assert.NotNull(listener)
        Assert.Equal(0, RunPeer(name, "1"))
        Assert.Equal(3, Drain(listener, got))
        listener.Dispose()
        sender.Dispose()
    End Sub

    <Fact>
    Public Sub ASenderNeedsALiveListener()
        Dim name As String = "q" & Guid.NewGuid().ToString("N")
        Dim err As MemClass.ExpectedErrorTypes
        ' With no listener, MakeSender returns Nothing and reports
        ' ConnectToAnExistingOwnerMutexFailed.
        Assert.Null(SharedMemClass.MakeSender(name, err))
        Assert.Equal(MemClass.ExpectedErrorTypes.ConnectToAnExistingOwnerMutexFailed, err)

        Dim listener As SharedMemClass = SharedMemClass.MakeListener(1024, name, err)
        Dim sender As SharedMemClass = SharedMemClass.MakeSender(name, err)
        Assert.True(sender.Send(New Hashtable From {{"A", 1}}))
        listener.Dispose()
        ' Once the listener is disposed, Send returns False and LastError becomes Disposed.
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
        ' TotalTimeAccumulated is in counter ticks, so dividing by Frequency gives seconds. After
        ' a 20 ms sleep, the test accepts anything from 15 ms up.
        Assert.True(m.TotalTimeAccumulated / perf.Frequency >= 0.015)
        ' Stopping a measurement that was never started throws a TGException.
        Assert.Throws(Of TGException)(Sub() perf.StopMeasurement("never started"))
        Dim before As Double = PerformanceClass.QueryPerformanceCount() * 1000.0 / PerformanceClass.QueryPerformanceFreq()
        Dim now As Double = PerformanceClass.QueryPerformanceMilliseconds()
        ' QueryPerformanceMilliseconds equals count × 1000 / frequency, so it must fall between
        ' the readings taken just before and just after it.
        Assert.InRange(now, before, PerformanceClass.QueryPerformanceCount() * 1000.0 / PerformanceClass.QueryPerformanceFreq())
    End Sub
End Class
