Imports System.Runtime.InteropServices

Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

Imports EVDEFEN.Base
Imports EVDEFEN.Base.SharedMemory
Imports EVDEFEN.Base.TGMsgClass
Imports EVDEFEN.Base.ErrorManagement

''' <summary>The main API for PelraLin communications. 
''' Note: if you are developing an application using the PelraLin 2D-Sprite engine via EVDEFEN.DxGame, then you don't need to worry 
''' about using this API Class directly.</summary>
<ClassInterface(ClassInterfaceType.AutoDual), _
ComSourceInterfaces(GetType(EVDEFEN.Game.TGGameEvents)), _
ComVisible(True), _
Guid("F75C54A9-616F-4090-BC02-8B4795B6F427"), _
Description(1, "The main API for PelraLin communications. Note: if you are developing an application using the PelraLin 2D-Sprite engine via EVDEFEN.DxGame, then you don't need to worry about using this API Class directly.")> _
Public Class TGGameClass
    Implements IDisposable
    Public Delegate Sub TGAdminEventHandler(ByVal sender As Object, ByVal e As AdminEventArgs)
    Public Delegate Sub TGGameEventHandler(ByVal sender As Object, ByVal e As GameEventArgs)

    ''' <summary>This event is raised when Admin Message is recieved. If the TGGameClass was started with 'retrieveMessagesManually' set to 'false' then the Event is raised by a non-UI thread.</summary>
    <Description(1, "This event is raised when Admin Message is recieved. If the TGGameClass was started with 'retrieveMessagesManually' set to 'false' then the Event is raised by a non-UI thread.")> _
    Public Event AdminEvent As TGAdminEventHandler

    ''' <summary>This event is raised when an Admin or Game Message is recieved. It is only raised if the TGGameClass was started with 'retrieveMessagesManually' set to 'true', and it is raised by a non-UI thread. It indicates to the calling application that it should poll for new messages (typically from it's UI thread).</summary>
    <Description(1, "This event is raised when an Admin or Game Message is recieved. It is only raised if the TGGameClass was started with 'retrieveMessagesManually' set to 'true', and it is raised by a non-UI thread. It indicates to the calling application that it should poll for new messages (typically from it's UI thread).")> _
    Public Event DataEvent As EventHandler

    ''' <summary>This event is raised when a game message is recieved from the Game Server. If the TGGameClass was started with 'retrieveMessagesManually' set to 'false' then the Event is raised by a non-UI thread.</summary>
    <Description(1, "This event is raised when a game message is recieved from the Game Server. If the TGGameClass was started with 'retrieveMessagesManually' set to 'false' then the Event is raised by a non-UI thread.")> _
    Public Event GameEvent As TGGameEventHandler

    Private mMyHwnd As Integer
    Private mListener As SharedMemClass
    Private mSender As SharedMemClass
    Private mTGCommClientProcessID As Integer
    Private mTGCommClientHwnd As Integer
    Private mTGGuiHwnd As Integer
    Private mTGGuiProcessId As Integer
    Private mGroupGUID As System.Guid
    Private mServerQ As String
    Private mTestHarnessMode As Boolean
    Private mTimer As System.Windows.Forms.Timer = New System.Windows.Forms.Timer
    Private mConnected As Boolean
    Private mTGGameGetErr As TGGameGetError = TGGameGetError.NoError
    Private mTGGameSendErr As TGGameSendError = TGGameSendError.NoError

    ''' <summary>Start a Communications Shared Memory Listener, Recieveing Queue, and Sending object. If there were no command line parameters
    ''' specified to this application, we run the client in TestHarness mode, and start trying to connect to a server running on this same 
    ''' development machine. If the correct commandline parameters are used, then they will include the name of the TGCommClient's Shared
    ''' Memory Queue to connect to.</summary>
    <Description(1, "Start a Communications Shared Memory Listener, Recieveing Queue, and Sending object. If there were no command line parameters specified to this application, we run the client in TestHarness mode, and start trying to connect to a server running on this same development machine. If the correct commandline parameters are used, then they will include the name of the TGCommClient's Shared Memory Queue to connect to.")> _
Public Sub Start(<Description(1, "Specifies the size of the Recieving Queue in bytes")> ByVal gameQSize As Integer, _
<Description(1, "If true, indicates that we will retrieve the messages ourselves, rather than having them given to us in the GameEventArgs. This is useful if you intend to poll for messages from the UI thread of your Game, thus avoiding certain threading issues.")> ByVal retrieveMessagesManually As Boolean)
        mGameQSize = gameQSize
        mRetrieveMessagesManually = retrieveMessagesManually
        ProcessCommandLine()
        StartInitTimer()
    End Sub

    Private Sub ProcessCommandLine()
        Dim sep As String = " "
        Dim cmdLine As String = Command()
        Dim s() As String
        If cmdLine.Length = 0 Then
            s = New String(-1) {}
        Else
            s = cmdLine.Split(sep.ToCharArray())
        End If
        If ((s.GetLength(0) <> 0) And (s.GetLength(0) <> 2)) Then
            Throw New TGException( _
            "TGGameClass.vb: ProcessCommandLine(): 87: Incorrect " & _
            "Number of Arguments in command line (expected 0 or 2, got " & _
            s.GetLength(0) & ")")
        ElseIf s.GetLength(0) = 0 Then
            mTestHarnessMode = True
            mGroupGUID = System.Guid.Empty
            mServerQ = "TestHarnessSvrQ"
        Else
            mTestHarnessMode = False
            Dim param As String
            Dim sep2 As String = "="
            Dim s2() As String
            For Each param In s
                s2 = param.Split(sep2.ToCharArray())
                If s2.GetLength(0) <> 2 Then
                    Throw New TGException( _
                    ("TGGameClass.vb: ProcessCommandLine(): 88"))
                End If
                If s2(0) = "GGD" Then
                    mGroupGUID = New System.Guid(s2(1))
                ElseIf s2(0) = "Q" Then
                    mServerQ = s2(1)
                Else
                    Throw New TGException( _
                    ("TGGameClass.vb: ProcessCommandLine(): 89"))
                End If
            Next
        End If
    End Sub

    Private Sub StartInitTimer()
        AddHandler mTimer.Tick, AddressOf InitTGGame
        mTimer.Interval = 500
        mTimer.Enabled = True
    End Sub

    Private Sub InitTGGame(ByVal sender As Object, ByVal e As EventArgs)
        Dim expectedError As MemClass.ExpectedErrorTypes
        mSender = SharedMemClass.MakeSender(mServerQ, expectedError)
        If mSender Is Nothing Or expectedError <> MemClass.ExpectedErrorTypes.None Then
            If expectedError = MemClass.ExpectedErrorTypes.CannotCreateSenderBecauseTargetListenerIsDead Then
                mSender = Nothing
            Else
                Throw New TGException( _
                "TGGameClass.vb: InitTGGame(): " & _
                "mSender could not be created. LastErr=" & expectedError.ToString)
            End If
        End If
        If mSender Is Nothing Then Return
        mTimer.Enabled = False
        RemoveHandler mTimer.Tick, AddressOf InitTGGame

        Dim updateMsg As TGMsgClass
        Dim procInfo As Process = Process.GetCurrentProcess
        Dim clientAppAddress As String
        If mTestHarnessMode Then
            clientAppAddress = procInfo.Id
        Else
            clientAppAddress = mGroupGUID.ToString
        End If
        mListenerName = clientAppAddress
        mListener = SharedMemClass.MakeListener(mGameQSize, clientAppAddress, expectedError)
        If mListener Is Nothing Or expectedError <> MemClass.ExpectedErrorTypes.None Then
            Throw New TGException( _
            "TGGameClass.vb: InitTGGame(): mListener (" & clientAppAddress & ")could not be created. ExpectedError=" & expectedError.ToString)
        End If
        AddHandler mListener.DataReceived, AddressOf DataRecievedHandler
        Debug.WriteLine(clientAppAddress & " - Listener Started")
        mConnected = False
        TGWriteLine("InitTGGame(): mConnected = False")
        updateMsg = New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
        updateMsg.Add("GroupGUID", mGroupGUID)
        updateMsg.Add("ClientAppAddress", clientAppAddress)
        If Not mSender.Send(updateMsg.Hash) Then
            Throw New TGException( _
            "TGGameClass.vb: InitTGGame(): " & _
            "Send First Msg To Daemon failed. LastError=" & _
            mSender.LastError.ToString)
        End If
    End Sub

    Private mGameQSize As Integer
    Private mRetrieveMessagesManually As Boolean
    Private mListenerName As String

    ''' <summary>Indicates whether we have a valid connection to our Game Server</summary>
    <Description(1, "Indicates whether we have a valid connection to our Game Server")> _
    Public Function IsConnected() As Boolean
        Return mConnected
    End Function

    ''' <summary>
    ''' Used to retrieve errors that occur during the processing of inbound messages.
    ''' </summary>
    <Description(1, "Used to retrieve errors that occur during the processing of inbound messages.")> _
    Public ReadOnly Property TGGameGetErr() As TGGameGetError
        Get
            Return mTGGameGetErr
        End Get
    End Property

    ''' <summary>
    ''' Used to retrieve errors that occur during the sending of outbound messages.
    ''' </summary>
    <Description(1, "Used to retrieve errors that occur during the sending of outbound messages.")> _
    Public ReadOnly Property TGGameSendErr() As TGGameSendError
        Get
            Return mTGGameSendErr
        End Get
    End Property

    Private Sub msgGet(ByVal msg As TGMsgClass)
        mTGGameGetErr = TGGameGetError.NoError
        If msg.Type = TGClientMsgs.GameMsg Then
            If Not msg.Contains("SubType") Then
                mTGGameGetErr = TGGameGetError.MissingSubtypeInGameMsg
                Throw New TGException( _
                "TGGameClass.vb: msgGet(): 92: " & _
                "Missing SubType in GameMsg.")
            End If
            Select Case msg("SubType")
                Case GameMsgSubtype.AdminConnected
                    If Not msg.Contains("PlayerNum") Then
                        mTGGameGetErr = TGGameGetError.MissingPlayerNumberInAdminConnectedMsg
                        Throw New TGException( _
                        "TGGameClass.vb: msgGet(): 93: " & _
                        "Missing PlayerNum in GameMsg/GameMsgSubtype.AdminConnected.")
                    End If
                    If Not msg.Contains("PlayerData") Then
                        mTGGameGetErr = TGGameGetError.MissingPlayerDataInAdminConnectedMsg
                        Throw New TGException( _
                        "TGGameClass.vb: msgGet(): 94: " & _
                        "Missing PlayerData in GameMsg/GameMsgSubtype.AdminConnected.")
                    End If
                    Dim playerNum As Integer = CType(msg("PlayerNum"), Integer)
                    Dim playerData As Hashtable = CType(msg("PlayerData"), Hashtable)
                    Dim adminData As Hashtable = New Hashtable
                    adminData.Add("PlayerNum", playerNum)
                    adminData.Add("PlayerData", playerData)
                    TGWriteLine("msgGet(AdminConnected): mConnected = True")
                    mConnected = True
                    RaiseEvent AdminEvent(Me, New AdminEventArgs(AdminEventType.Connected, adminData))
                Case GameMsgSubtype.AdminDisconnected
                    mConnected = False
                    TGWriteLine("msgGet(AdminDisconnected): mConnected = False")
                    RaiseEvent AdminEvent(Me, New AdminEventArgs(AdminEventType.Disconnected, Nothing))
                Case GameMsgSubtype.AdminMinimize
                    RaiseEvent AdminEvent(Me, New AdminEventArgs(AdminEventType.Minimize, Nothing))
                Case GameMsgSubtype.AdminRestore
                    RaiseEvent AdminEvent(Me, New AdminEventArgs(AdminEventType.Restore, Nothing))
                Case GameMsgSubtype.AdminShutdown
                    mConnected = False
                    TGWriteLine("msgGet(AdminShutdown): mConnected = False")
                    RaiseEvent AdminEvent(Me, New AdminEventArgs(AdminEventType.Shutdown, Nothing))
                Case GameMsgSubtype.Game
                    If Not msg.Contains("Data") Then
                        mTGGameGetErr = TGGameGetError.MissingDataInGameMsg
                        Throw New TGException( _
                        "TGGameClass.vb: msgGet(): 95: " & _
                        "Missing 'Data' in GameMsg/GameMsgSubType.Game.")
                    End If
                    Dim dataRaw() As Byte = CType(msg("Data"), Byte())
                    Dim stm As New MemoryStream
                    Dim bf As New BinaryFormatter
                    bf.Binder = New TGSerializationBinder()
                    stm.Write(dataRaw, 0, dataRaw.Length)
                    stm.Position = 0
                    Dim dataHash As Hashtable = CType(bf.Deserialize(stm), Hashtable)
                    RaiseEvent GameEvent(Me, New GameEventArgs(dataHash))
            End Select
        ElseIf msg.Type = TGMsgClass.TGClientMsgs.ClientShutdown Then
            mConnected = False
            TGWriteLine("msgGet(ClientShutdown): mConnected = False")
            RaiseEvent AdminEvent(Me, New AdminEventArgs(AdminEventType.Shutdown, Nothing))
        End If
    End Sub

    ''' <summary>Retrieve incoming messages. Calling this function causes one or more AdminEvents or GameEvents to be raised.
    ''' Be aware of which thread this function gets called from. If you started the TGGameClass with the parameter 
    ''' 'retrieveMessagesManually' set to false then you do not need to use this function, as it is called automatically by
    ''' the TGGameClass - the only problem is it will be called from a non-UI thread, so you will have to be careful how you
    ''' process the subsequent AdminEvents, and GameEvents.
    ''' If you started the TGGameClass with the parameter 
    ''' 'retrieveMessagesManually' set to true then you will recieve DataEvents on a non-UI thread which you can then use
    ''' to signal your UI thread to call this function. After that the AdminEvents and GameEvents will be raised in that same UI thread.</summary>
    <Description(1, "Retrieve incoming messages. Calling this function causes one or more AdminEvents or GameEvents to be raised." & _
    "Be aware of which thread this function gets called from. If you started the TGGameClass with the parameter " & _
    "'retrieveMessagesManually' set to false then you do not need to use this function, as it is called automatically by " & _
    "the TGGameClass - the only problem is it will be called from a non-UI thread, so you will have to be careful how you " & _
    "process the subsequent AdminEvents, and GameEvents. " & _
    "If you started the TGGameClass with the parameter " & _
    "'retrieveMessagesManually' set to true then you will recieve DataEvents on a non-UI thread which you can then use " & _
    "to signal your UI thread to call this function. After that the AdminEvents and GameEvents will be raised in that same UI thread.")> _
Public Sub RetrieveMessages()
        Dim pulled As Boolean
        Dim newQData As Hashtable
        Dim msg As TGMsgClass

        Do

            Do
                pulled = mListener.ReceiveQueueData(newQData)
                If Not (newQData Is Nothing) Then
                    msg = New TGMsgClass(newQData)
                    Debug.WriteLine(msg.Dump)
                    msgGet(msg)
                End If
            Loop While pulled
        Loop While pulled
    End Sub

    Private Sub DataRecievedHandler()
        If mRetrieveMessagesManually Then
            RaiseEvent DataEvent(Me, New EventArgs())
        Else
            RetrieveMessages()
        End If
    End Sub

    ''' <summary>Sends information to the Game Daemon. You can use this function to send plain data (primitives, strings,
    ''' Guid, DateTime, Hashtable, ArrayList, enums, arrays of these) and the game's own serializable types
    ''' which have been added to a hashtable; the daemon refuses other types.</summary>
    <Description(1, "Sends information to the Game Daemon. You can use this function to send plain data (primitives, strings, Guid, DateTime, Hashtable, ArrayList, enums, arrays of these) and the game's own serializable types which have been added to a hashtable; the daemon refuses other types.")> _
Public Function SendToServer(ByVal data As Hashtable) As _
Boolean
        Dim sent As Boolean = False
        Dim msg As TGMsgClass
        Dim dataRaw As Byte()
        Dim stm As MemoryStream = Nothing
        Dim bf As BinaryFormatter = Nothing
        mTGGameSendErr = TGGameSendError.NoError
        If mConnected Then
            msg = New TGMsgClass(TGClientMsgs.GameMsg)
            Try
                bf = New BinaryFormatter
                stm = New MemoryStream
                bf.Serialize(stm, data)
                dataRaw = stm.ToArray
            Catch e As Exception
                sent = False
                mTGGameSendErr = TGGameSendError.ExceptionSerializingData
            End Try
            If mTGGameSendErr = TGGameSendError.NoError Then
                msg.Add("Data", dataRaw)
                msg.Add("GroupGUID", mGroupGUID)
                msg.Add("ClientAppAddress", mListenerName)
                If mSender Is Nothing Then
                    sent = False
                    mTGGameSendErr = TGGameSendError.NoAvailableSender
                Else
                    sent = mSender.Send(msg.Hash)
                    If Not sent Then
                        Dim err As MemClass.ExpectedErrorTypes = mSender.LastError
                        Select Case err
                            Case MemClass.ExpectedErrorTypes.CannotCreateSenderBecauseTargetListenerIsDead
                                mTGGameSendErr = TGGameSendError.SendFail_CannotCreateSenderBecauseTargetListenerIsDead
                            Case MemClass.ExpectedErrorTypes.ConnectToAnExistingOwnerMutexFailed
                                mTGGameSendErr = TGGameSendError.SendFail_ConnectToAnExistingOwnerMutexFailed
                            Case MemClass.ExpectedErrorTypes.Disposed
                                mTGGameSendErr = TGGameSendError.SendFail_Disposed
                            Case MemClass.ExpectedErrorTypes.Disposing
                                mTGGameSendErr = TGGameSendError.SendFail_Disposing
                            Case MemClass.ExpectedErrorTypes.InsufficientFreeMemoryForOperation
                                mTGGameSendErr = TGGameSendError.SendFail_InsufficientFreeMemoryForOperation
                            Case MemClass.ExpectedErrorTypes.InsufficientUsedMemoryForOperation
                                mTGGameSendErr = TGGameSendError.SendFail_InsufficientUsedMemoryForOperation
                            Case MemClass.ExpectedErrorTypes.None
                                mTGGameSendErr = TGGameSendError.NoError
                            Case MemClass.ExpectedErrorTypes.NotCorrectlyInitialized
                                mTGGameSendErr = TGGameSendError.SendFail_NotCorrectlyInitialized
                        End Select
                    End If
                End If
            End If
        Else
            mTGGameSendErr = TGGameSendError.NotConnected
            sent = False
        End If
        Return sent
    End Function

    Private disposed As Boolean


    ''' <summary>Implements IDisposable.Dispose.
    ''' </summary>
    <Description(1, "Implements IDisposable.Dispose.")> _
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Call our helper method.
        ' Specifying True signifies that
        ' the object user triggered the cleanup.
        Dispose(True)

        ' Part of the standard Dispose design pattern
        ' is to call GC.SuppressFinalize.
        If Not (mTimer Is Nothing) Then
            mTimer.Dispose()
            mTimer = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Our own cleanup, which is done whether or not the
        ' application called us directly or not.
        If Not Me.disposed Then
            ' If disposing equals true, the method has been called directly
            ' or indirectly by a user's code. Managed and unmanaged resources
            ' can be disposed.
            If disposing Then
            End If
            If Not (mListener Is Nothing) Then
                mListener.Dispose()
            End If
            mListener = Nothing
            If Not (mSender Is Nothing) Then
                mSender.Dispose()
            End If
            mSender = Nothing
        End If
        Me.disposed = True
    End Sub

    ''' <summary>May be used for accurate timing by games which use this class. Returns a number of Ticks representing the current time.</summary>
    <Description(1, "May be used for accurate timing by games which use this class. Returns a number of Ticks representing the current time.")> _
    Public Shared Function QueryPerformanceCounter(ByRef value As Long) As Boolean
        Return PerformanceClass.QueryPerformanceCounter(value)
    End Function

    ''' <summary>May be used for accurate timing by games which use this class. Returns a number of ticks per second.</summary>
    <Description(1, "May be used for accurate timing by games which use this class. Returns a number of ticks per second.")> _
    Public Shared Function QueryPerformanceFrequency(ByRef value As Long) As Boolean
        Return PerformanceClass.QueryPerformanceFrequency(value)
    End Function


    ''' <summary>A debugging aid for when your're not running in a development environment, but still want some diagnostic output.</summary>
    <Description(1, "A debugging aid for when your're not running in a development environment, but still want some diagnostic output.")> _
    Public Shared Sub TGWriteLine(ByVal s As String)
        ErrorManagement.TGWriteLine(s, Nothing)
    End Sub

    ''' <summary>A debugging aid for when your're not running in a development environment, but still want some diagnostic output.</summary>
    <Description(1, "A debugging aid for when your're not running in a development environment, but still want some diagnostic output.")> _
    Public Shared Sub TGWriteLine(ByVal s As String, ByVal category As String)
        ErrorManagement.TGWriteLine(s, category)
    End Sub

    ''' <summary>Can be tested to determine if an error has occurred and the application is in the process of terminating.</summary>
    <Description(1, "Can be tested to determine if an error has occurred and the application is in the process of terminating.")> _
    Public Shared Function IsAborting() As Boolean
        Return ErrorManagement.IsAborting
    End Function

    ''' <summary>A built in performance measurement tool. This function starts performance measurement.</summary>
    <Description(1, "A built in performance measurement tool. This function starts performance measurement.")> _
    Public Shared Sub StartTimerH()
        PerformanceClass.GetPerformance.StartTimerH()
    End Sub

    ''' <summary>A built in performance measurement tool. This function stops performance measurement, and prints out the results.</summary>
    <Description(1, "A built in performance measurement tool. This function stops performance measurement, and prints out the results.")> _
    Public Shared Sub StopTimerH()
        PerformanceClass.GetPerformance.StopTimerH()
    End Sub

    ''' <summary>A built in performance measurement tool. This function starts timing of a labeled/named code segment.</summary>
    <Description(1, "A built in performance measurement tool. This function starts timing of a labeled/named code segment.")> _
    Public Shared Sub StartMeasurement(ByVal name As String)
        PerformanceClass.GetPerformance.StartMeasurement(name)
    End Sub

    ''' <summary>A built in performance measurement tool. This function stops a previously started labeled code segment.</summary>
    <Description(1, "A built in performance measurement tool. This function stops a previously started labeled code segment.")> _
    Public Shared Sub StopMeasurement(ByVal name As String)
        PerformanceClass.GetPerformance.StopMeasurement(name)
    End Sub

    ''' <summary>A built in performance measurement/debugging tool. This function causes a debug window to be displayed which will show the results of any TGWriteLines, or Performance Results.</summary>
    <Description(1, "A built in performance measurement/debugging tool. This function causes a debug window to be displayed which will show the results of any TGWriteLines, or Performance Results.")> _
    Public Shared Sub ShowDebugWindow(ByVal formTitle As String)
        Dim tf As New FormTraceListener(formTitle)
        tf.StackTraceOn = False
        Debug.Listeners.Add(tf)
        ErrorManagement.TGWriteLine("Debugging On")
    End Sub

    ''' <summary>The TGGameClass constructor.</summary>
    <Description(1, "The TGGameClass constructor.")> _
    Public Sub New()

    End Sub
End Class

<ComVisible(True), _
  ClassInterface(ClassInterfaceType.AutoDual), _
Guid("8B7134E9-C428-42d4-AF84-2E803A6F2065")> Public Class GameEventArgs
    Inherits EventArgs
    Private mValue As Hashtable
    ''' <summary>This constructor takes a parameter which is the hashtable representing the data within this Game Message.</summary>
    <Description(1, "This constructor takes a parameter which is the hashtable representing the data within this Game Message.")> _
    Public Sub New(ByVal value As Hashtable)
        mValue = value
    End Sub
    ''' <summary>Provides access to the hashtable representing the data within the Game Message we just recieved.</summary>
    <Description(1, "Provides access to the hashtable representing the data within the Game Message we just recieved.")> _
    Public ReadOnly Property Value() As Hashtable
        Get
            Return mValue
        End Get
    End Property
End Class

<ComVisible(True), _
ClassInterface(ClassInterfaceType.AutoDual), _
Guid("B5085EE9-0C98-47ff-AE2A-4B0F9D960B50")> Public Class AdminEventArgs
    Inherits EventArgs
    Private mType As AdminEventType
    Private mData As Hashtable
    ''' <summary>This constructor takes two parameters: The type of Admin message, and a hashtable representing the data associated with this Admin Message.</summary>
    <Description(1, "This constructor takes two parameters: The type of Admin message, and a hashtable representing the data associated with this Admin Message.")> _
    Public Sub New(ByVal type As AdminEventType, ByVal data As Hashtable)
        mType = type
        mData = data
    End Sub
    ''' <summary>Provides access to the 'Type' of the Admin message we just recieved.</summary>
    <Description(1, "Provides access to the 'Type' of the Admin message we just recieved.")> _
     Public ReadOnly Property Type() As AdminEventType
        Get
            Return mType
        End Get
    End Property

    ''' <summary>Provides access to the 'Data' of the Admin message we just recieved.</summary>
    <Description(1, "Provides access to the 'Data' of the Admin message we just recieved.")> _
    Public ReadOnly Property Data() As Hashtable
        Get
            Return mData
        End Get
    End Property
End Class
