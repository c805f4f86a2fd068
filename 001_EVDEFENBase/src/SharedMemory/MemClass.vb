Imports System.Threading

Namespace SharedMemory
''' <summary>
''' Shares one memory block between processes through four named kernel objects built from one name:
''' name_MUTEX guards access, name_EVENT signals new data, name_FILE is the page-file backed mapping
''' and name_END tells the owner's listener to stop. The owner (Create) makes them and runs the
''' listener; a sender (Connect) opens them. The first 4 bytes of the block hold its total size,
''' big-endian.
''' </summary>
Public Class MemClass
  Implements IDisposable
  'For DataReceived feature
  Public Event DataReceived()

  Private mp As IntPtr
  Private mSize As Integer
  Private mMapping As IntPtr
  Private mName As String
  Private mDataMutex As IntPtr
  Private mDataEvent As IntPtr
  Private mKillListenerEvent As IntPtr
  Private mMeOwner As Boolean
  Private lock_depth As Integer
  ''' <summary>
  ''' Only the last line of the constructor sets this to None, so any early Exit Sub leaves the
  ''' object unusable and Read, Write, Lock and XMitDataEvent return without doing anything.
  ''' </summary>
  Private ConnectErrorType As ExpectedErrorTypes = ExpectedErrorTypes.NotCorrectlyInitialized
  Private mListeningThread As Threading.Thread
  Private disposedValue As Boolean
  ''' <summary>
  ''' Cleared only by Dispose; after that Lock always returns False.
  ''' </summary>
  Private mbOpen As Boolean = True
  Private Const SIZE_OFFSET As Integer = 0
  ''' <summary>
  ''' Size of the header that holds the block size. Offsets passed to the protected Read, Write and
  ''' header methods are relative to the end of this header.
  ''' </summary>
  Private Const DataOffset As Integer = 4

  Public Enum ExpectedErrorTypes
    None
    NotCorrectlyInitialized
    ConnectToAnExistingOwnerMutexFailed
    Disposing
    Disposed
    InsufficientFreeMemoryForOperation
    InsufficientUsedMemoryForOperation
    CannotCreateSenderBecauseTargetListenerIsDead
  End Enum

  Protected Property ExpectedError() As ExpectedErrorTypes
    Get
      Return ConnectErrorType
    End Get
    Set(ByVal Value As ExpectedErrorTypes)
      ConnectErrorType = Value
    End Set
  End Property

  Protected Property Disposed() As Boolean
    Get
      Return disposedValue
    End Get
    Set(ByVal Value As Boolean)
      disposedValue = Value
    End Set
  End Property

  Protected Sub New(ByVal size As Integer, ByVal name As String, ByVal connectType As ConnectType) 'Constructor
    Dim dataEvent As IntPtr
    Dim dataMutex As IntPtr
    Dim lastError As Long
    Dim bMappingNameAlreadyExists As Boolean
    Dim waitResult As Long

    mMeOwner = False
    mName = name
    ' mName is stored before this substitution, so it stays Nothing when a generated name is used.
    If name Is Nothing Then
      name = Guid.NewGuid.ToString
    End If

    'First create or open the data mutex
    If connectType = ConnectType.Create Then
      ' Asks for initial ownership so the creator holds the mutex while it builds the block;
      ' lock_depth = 1 below records that hold.
      dataMutex = NativeMethods.CreateMutex(IntPtr.Zero, True, name & "_MUTEX")
      lastError = System.Runtime.InteropServices.Marshal.GetLastWin32Error
      ' The mutex already existed, so the creator does not own it yet. It waits up to 1 second to
      ' take it before reusing the existing objects. On failure it exits with the error still
      ' NotCorrectlyInitialized.
      If lastError = ERROR_ALREADY_EXISTS Then
        'Need to add this test otherwise I could delete an outer shared mem that is in use!
        waitResult = NativeMethods.WaitForSingleObject(dataMutex, 1000)
        If waitResult = WAIT_TIMEOUT Then 'Failed, none owner of mutex still holds it after 1 second
          NativeMethods.CloseHandle(dataMutex)
          Exit Sub
        ElseIf waitResult <> WAIT_OBJECT_0 Then
          If waitResult = WAIT_ABANDONED_0 Then
            waitResult = NativeMethods.WaitForSingleObject(dataMutex, 1000) 'Need to wait for mm as well (The mm is  a reflection of the mutex being released)
            If waitResult = WAIT_ABANDONED_0 Or waitResult = WAIT_TIMEOUT Or waitResult = WAIT_FAILED Then
              NativeMethods.ReleaseMutex(dataMutex)
              NativeMethods.CloseHandle(dataMutex)
              Exit Sub
            End If
            ' The abandoned wait already took the mutex, so the second wait took it twice: one
            ' hold is given back, leaving the one that lock_depth = 1 records.
            NativeMethods.ReleaseMutex(dataMutex)
          ElseIf waitResult = WAIT_FAILED Then
            NativeMethods.CloseHandle(dataMutex)
            Exit Sub
          End If
        End If
      End If
      If dataMutex.Equals(IntPtr.Zero) Then
        Throw New TGException("NuMemClass.vb: New(): Create DataMutex failed. LastError=" & lastError)
      End If
      mMeOwner = True

      ' internalWriteHeaderInt refuses to run unlocked, and the size header is written further
      ' down under this hold.
      lock_depth = 1

      'Create the data event
      dataEvent = NativeMethods.CreateEvent(IntPtr.Zero, False, False, name & "_EVENT")
      If dataEvent.Equals(IntPtr.Zero) Then
        NativeMethods.ReleaseMutex(dataMutex)
        NativeMethods.CloseHandle(dataMutex)
        Throw New TGException("NuMemClass.vb: New(): Create DataEvent failed. LastError=" & Runtime.InteropServices.Marshal.GetLastWin32Error)
      End If
    Else 'Is sender
      'Open the data mutex
      dataMutex = NativeMethods.OpenMutex(SYNCHRONIZE, False, name & "_MUTEX")
      Dim lastError1 As Integer = Runtime.InteropServices.Marshal.GetLastWin32Error

      If dataMutex.Equals(IntPtr.Zero) Then
        If lastError1 = ERROR_ACCESS_DENIED Then
          Throw New TGException("NuMemClass.vb: New(): Create DataMutex failed. LastError=ERROR_ACCESS_DENIED")
        ElseIf lastError1 = ERROR_FILE_NOT_FOUND Then
          ' No mutex means no owner exists. This is recorded instead of thrown so the caller can
          ' test ExpectedError.
          ConnectErrorType = ExpectedErrorTypes.ConnectToAnExistingOwnerMutexFailed
          Exit Sub ' Doesn't exist so createing will fail!
        Else 'All other errors
          Throw New TGException("NuMemClass.vb: New(): Create DataMutex failed. LastError=" & lastError1)
        End If
      End If
      'Open the data event
      dataEvent = NativeMethods.OpenEvent(EVENT_MODIFY_STATE, False, name & "_EVENT")
      If dataEvent.Equals(IntPtr.Zero) Then
        NativeMethods.CloseHandle(dataMutex)
        Throw New TGException("NuMemClass.vb: New(): Connect to DataEvent failed. LastError=" & Runtime.InteropServices.Marshal.GetLastWin32Error)
      End If
    End If

    If mMeOwner Then
      'If Me is the Master
      'Create File Mapping
      mMapping = NativeMethods.CreateFileMapping(INVALID_HANDLE_VALUE, IntPtr.Zero, PAGE_READWRITE, 0, CInt(size), name & "_FILE")
      lastError = Runtime.InteropServices.Marshal.GetLastWin32Error
      ' Each failure path closes every handle taken so far, because the fields are only filled in
      ' after all checks pass.
      If mMapping.ToInt64 = 0 Or mMapping.ToInt64 = INVALID_HANDLE_VALUE Then
        If mMeOwner Then NativeMethods.ReleaseMutex(dataMutex)
        NativeMethods.CloseHandle(dataMutex)
        NativeMethods.CloseHandle(dataEvent)
        Throw New TGException("NuMemClass.vb: New(): CreateFileMapping failed. returned 0 or -1")
      ElseIf lastError = ERROR_ALREADY_EXISTS Then
        bMappingNameAlreadyExists = True
      End If
    Else 'Sender
      mMapping = NativeMethods.OpenFileMapping(FILE_MAP_ALL_ACCESS, False, name & "_FILE")
      If mMapping.ToInt64 = 0 Or mMapping.ToInt64 = INVALID_HANDLE_VALUE Then
        If mMeOwner Then NativeMethods.ReleaseMutex(dataMutex)
        NativeMethods.CloseHandle(dataMutex)
        NativeMethods.CloseHandle(dataEvent)
        Throw New TGException("NuMemClass.vb: New(): CreateFileMapping failed. LastErr = " & Runtime.InteropServices.Marshal.GetLastWin32Error)
      End If
    End If
    'Map the file into my address space
    mp = NativeMethods.MapViewOfFile(mMapping, FILE_MAP_ALL_ACCESS, 0, 0, 0)
    If mp.ToInt64 = 0 Then
      NativeMethods.CloseHandle(mMapping)
      If mMeOwner Then NativeMethods.ReleaseMutex(dataMutex)
      NativeMethods.CloseHandle(dataMutex)
      NativeMethods.CloseHandle(dataEvent)
      Throw New TGException("NuMemClass.vb: New(): MapViewOfFile failed. returned 0")
    End If
    If bMappingNameAlreadyExists Then
      ' A size of 4 lets CheckBounds allow the 4-byte header read before the real size is known.
      ' An existing mapping must report the same size as requested, for example 1024 and 1024.
      mSize = 4
      mSize = internalReadHeaderInt(SIZE_OFFSET)
      If mSize <> size Then
        NativeMethods.UnmapViewOfFile(mp)
        NativeMethods.CloseHandle(mMapping)
        NativeMethods.ReleaseMutex(dataMutex)
        NativeMethods.CloseHandle(dataMutex)
        NativeMethods.CloseHandle(dataEvent)
        Throw New TGException("NuMemClass.vb: New(): Mapping already exists! Repurpose File Mapping failed. returned " & CStr(mSize) & " <> " & CStr(size))
      End If
    End If

    If mMeOwner Then
      ' Manual reset, so once set it stays signaled for the listener and for every write check. It
      ' is reset if it already exists, so a leftover signal does not stop the new listener at
      ' once.
      mKillListenerEvent = NativeMethods.CreateEvent(IntPtr.Zero, True, False, name & "_END")
      If Runtime.InteropServices.Marshal.GetLastWin32Error = ERROR_ALREADY_EXISTS Then NativeMethods.ResetEvent(mKillListenerEvent)
    Else
      mKillListenerEvent = NativeMethods.OpenEvent(SYNCHRONIZE, False, name & "_END")
      'Need to check the event exists and it's not signaled
      Dim waitRes As Integer = NativeMethods.WaitForSingleObject(mKillListenerEvent, 0)
      If waitRes <> WAIT_TIMEOUT Then
        NativeMethods.CloseHandle(mKillListenerEvent)
        mKillListenerEvent = Nothing
      End If
    End If
    If mKillListenerEvent.Equals(IntPtr.Zero) Then 'LastError should equal 5, ERROR_ACCESS_DENIED
      NativeMethods.UnmapViewOfFile(mp)
      mp = IntPtr.Zero
      NativeMethods.CloseHandle(mMapping)
      mMapping = IntPtr.Zero
      If mMeOwner Then NativeMethods.ReleaseMutex(dataMutex)
      NativeMethods.CloseHandle(dataMutex)
      NativeMethods.CloseHandle(dataEvent)
      ConnectErrorType = ExpectedErrorTypes.CannotCreateSenderBecauseTargetListenerIsDead
      Exit Sub
    End If

    mDataMutex = dataMutex
    mDataEvent = dataEvent
    If mMeOwner Then
      'If Me is the Master
      mSize = size
      internalWriteHeaderInt(mSize, SIZE_OFFSET)
      ' The size write checks name_END and disposes the object if it is signaled. In that case the
      ' listener must not be started.
      If disposedValue Then
        Exit Sub
      End If

      'Start the listening thread
      mListeningThread = New Threading.Thread(AddressOf ListeningThreadStart)
      mListeningThread.Start()
    Else
      'When Me is a sender (not owner)
      ' Ensure that the listening thread has already (or is about to witten) the mem sixe
      If Not mbOpen Then Exit Sub
      ' Waits up to two 1-second tries for the mutex so the owner has finished writing the size
      ' header before it is read.
      waitResult = NativeMethods.WaitForSingleObject(mDataMutex, 1000)
      If waitResult = WAIT_TIMEOUT Then
        waitResult = NativeMethods.WaitForSingleObject(mDataMutex, 1000)
        If waitResult = WAIT_TIMEOUT Then
          Exit Sub
        End If
      End If
      If waitResult = WAIT_ABANDONED_0 Then
        NativeMethods.ReleaseMutex(mDataMutex)
        Exit Sub
      End If
      lock_depth += 1

      mSize = 4
      mSize = internalReadHeaderInt(SIZE_OFFSET)
      ' A block of 4 bytes or less would leave no room for data after the header.
      If mSize <= 4 Then
        Dispose()
        Throw New TGException("NuMemClass.vb: New(): Read Mem size failed. returned " & CStr(mSize))
      End If

      ReleaseMutex(mDataMutex)
      lock_depth -= 1
    End If
    ConnectErrorType = ExpectedErrorTypes.None

  End Sub


  ''' <summary>
  ''' For example, a 1024-byte block leaves 1020 bytes for data.
  ''' </summary>
  Protected ReadOnly Property AvailableSize() As Integer
    Get
      Return mSize - DataOffset
    End Get
  End Property

  Protected Sub WriteHeaderInt(ByVal value As Integer, ByVal offset As Integer)
    If ConnectErrorType <> ExpectedErrorTypes.None Then Exit Sub
    internalWriteHeaderInt(value, offset + DataOffset)
  End Sub

  ''' <summary>
  ''' Stores the value MSB first. For example, 258 becomes 00 00 01 02.
  ''' </summary>
  Private Sub internalWriteHeaderInt(ByVal value As Integer, ByVal offset As Integer) 'Extracting these fns as the debugger is loosing focus of the main fns when debugging 
    If Not IsLocked() Then
      'Th eonly time we are unlocked is when creatign the Shared Mem object and writing the first 4 bytes of info in it, i.e. its size.
      Throw New TGException("NuMemClass.vb: internalWriteHeaderInt(): shared mem is not locked")
    End If
    Dim tmp((DataOffset) - 1) As Byte 'NB 1 less than DataOffset
    'MSB First (BigEndian)
    tmp(0) = CByte((value >> 24) And &HFF)
    tmp(1) = CByte((value >> 16) And &HFF)
    tmp(2) = CByte((value >> 8) And &HFF)
    tmp(3) = CByte((value >> 0) And &HFF)
    Dim BytesWritten As Integer
    internalWrite(tmp, DataOffset, BytesWritten, offset)
    ' internalWrite may have disposed this object because the listener has ended. The write count
    ' is then 0 and no exception is raised.
    If disposedValue Then Exit Sub
    If BytesWritten <> 4 Then
      Throw New TGException("NuMemClass.vb: internalWriteHeaderInt(): bytesWritten <> 4")
    End If
  End Sub

  Protected Function ReadHeaderInt(ByVal offset As Integer) As Integer
    If ConnectErrorType <> ExpectedErrorTypes.None Then Return 0
    Dim tmpValue As Integer = internalReadHeaderInt(offset + DataOffset)
    Return tmpValue
  End Function

  ''' <summary>
  ''' Rebuilds the value MSB first. For example, 00 00 01 02 gives 258.
  ''' </summary>
  Private Function internalReadHeaderInt(ByVal offset As Integer) As Integer 'Extracting these fns as the debugger is loosing focus of the main fns when debugging
    If Not IsLocked() Then
      'Th eonly time we are unlocked is when creatign the Shared Mem object and writing the first 4 bytes of info in it, i.e. its size.
      Throw New TGException("NuMemClass.vb: internalReadHeaderInt(): shared mem is not locked")
    End If
    Dim tmp((DataOffset) - 1) As Byte 'NB One less that DataOffset Consts
    Dim BytesRead As Integer
    internalRead(tmp, DataOffset, BytesRead, offset)
    If BytesRead <> 4 Then
      Throw New TGException("NuMemClass.vb: ReadHeaderInt(): bytesRead <> 4")
    End If
    Dim tmpValue As Integer = 0
    'MSB First (BigEndian)
    tmpValue = tmp(0) And &HFF
    tmpValue <<= 8
    tmpValue += tmp(1) And &HFF
    tmpValue <<= 8
    tmpValue += tmp(2) And &HFF
    tmpValue <<= 8
    tmpValue += tmp(3) And &HFF
    Return tmpValue
  End Function

  ''' <summary>
  ''' Offsets here are absolute, header included. Requests are clamped to the block: with mSize
  ''' 1024, offset 1020 and 8 bytes asked, 4 are allowed; an offset at or past mSize allows 0.
  ''' </summary>
  Private Function CheckBounds(ByVal offset As Integer, ByVal bytesToReadWrite As Integer) As Integer
    If mMapping.ToInt64 = 0 Then Throw New TGException("NuMemClass.vb: CheckBounds(): 42: mMapping.ToInt64 = 0") 'This is now a fatal error as we should have checked ConnectErrorType = ExpectedErrorTypes.None by now
    If mp.ToInt64 = 0 Then Throw New TGException("NuMemClass.vb: CheckBounds(): 43: mp.ToInt64 = 0") 'This is now a fatal error as we should have checked ConnectErrorType = ExpectedErrorTypes.None by now
    'Returns the number of bytes available (out) to read/write starting at offset
    If offset >= mSize Then Return 0
    If (mSize - offset) < bytesToReadWrite Then Return (mSize - offset)
    Return bytesToReadWrite
  End Function

  ''' <summary>
  ''' bytesWritten can be less than bytesToWrite when the request runs past the block, so callers
  ''' must check it.
  ''' </summary>
  Protected Sub Write(ByRef buffer() As Byte, ByVal bytesToWrite As Integer, ByRef bytesWritten As Integer, ByVal offset As Integer, Optional ByVal bufferOffset As Integer = 0)
    If ConnectErrorType <> ExpectedErrorTypes.None Then Exit Sub
    offset += DataOffset
    internalWrite(buffer, bytesToWrite, bytesWritten, offset, bufferOffset)
  End Sub

  Private Sub internalWrite(ByRef buffer() As Byte, ByVal bytesToWrite As Integer, ByRef bytesWritten As Integer, ByVal offset As Integer, Optional ByVal bufferOffset As Integer = 0)
    ' Every write first polls name_END. When it is signaled or abandoned, the owner has shut down,
    ' so this instance disposes itself and reports 0 bytes.
    Dim waitResult As Integer = NativeMethods.WaitForSingleObject(mKillListenerEvent, 0)
    If waitResult = WAIT_TIMEOUT Then
      'OK, the listener is still alive
      bytesWritten = CheckBounds(offset, bytesToWrite)
      System.Runtime.InteropServices.Marshal.Copy(buffer, bufferOffset, New IntPtr(mp.ToInt64 + offset), bytesWritten)
    ElseIf waitResult = WAIT_ABANDONED_0 Or waitResult = WAIT_OBJECT_0 Then
      Dispose()
      bytesWritten = 0
    Else
      bytesWritten = 0
      Throw New TGException("NuMemClass.vb: internalWrite(): Unrecognised Return value from WaitForSingleObject()")
    End If
  End Sub

  Protected Sub Read(ByRef buffer() As Byte, ByVal bytesToRead As Integer, ByRef bytesRead As Integer, ByVal offset As Integer, Optional ByVal bufferOffset As Integer = 0)
    If ConnectErrorType <> ExpectedErrorTypes.None Then Exit Sub
    offset += DataOffset
    internalRead(buffer, bytesToRead, bytesRead, offset, bufferOffset)
  End Sub

  ''' <summary>
  ''' Unlike writes, reads do not check whether the listener has ended.
  ''' </summary>
  Private Sub internalRead(ByRef buffer() As Byte, ByVal bytesToRead As Integer, ByRef bytesRead As Integer, ByVal offset As Integer, Optional ByVal bufferOffset As Integer = 0)
    bytesRead = CheckBounds(offset, bytesToRead)
    System.Runtime.InteropServices.Marshal.Copy(New IntPtr(mp.ToInt64 + offset), buffer, bufferOffset, bytesRead)
  End Sub

  Protected Function IsLocked() As Boolean
    Return lock_depth > 0
  End Function

  ''' <summary>
  ''' Each True return raises lock_depth and must be matched by one Unlock. False means the mutex
  ''' was not counted as taken (1-second timeout or abandoned), so the caller must not touch the
  ''' memory.
  ''' </summary>
  Protected Function Lock() As Boolean
    'Locked the Shared Mem for writing, but does not actually lock the mem areas, it only permits this instance of the applicaiton class to be the only one to have access.
    If ConnectErrorType <> ExpectedErrorTypes.None Then Return False 'Is more like an assert, I should never lock when this object is disposed
    If mMapping.ToInt64 = 0 Then Throw New TGException("MemClass.vb: Lock(): 44: mMapping.ToInt64 = 0") 'This is now a fatal error as we should have checked ConnectErrorType = ExpectedErrorTypes.None by now
    If Not mbOpen Then Return False 'Is ok to return as we may have closed the shared mem class but we are attempting to close another user of this class from the closing thread
    Dim waitResult As Integer = NativeMethods.WaitForSingleObject(mDataMutex, 1000)
    If waitResult = WAIT_TIMEOUT Then
      Return False 'Want to abort, this can happen when managed and scxslib dll threads call shared mems at the same time
    ElseIf waitResult = WAIT_ABANDONED_0 Then
      NativeMethods.ReleaseMutex(mDataMutex)
      Return False 'Want to abort,This can happen when the owning app closes the shared mem, as we have no way of checking if the mem has been closed if this thread swaps after the shared mem is closed (although I don't check for an owned mem here).
    End If
    lock_depth += 1
    Return True 'Successful
  End Function

  Protected Function Unlock() As Boolean
    If disposedValue Then Return False
    If mMapping.ToInt64 = 0 Then Throw New TGException("MemClass.vb: Unlock(): 45: mMapping.ToInt64 = 0") 'This is now a fatal error as we should have checked IsDisposed
    If Not mDataMutex.Equals(IntPtr.Zero) Then NativeMethods.ReleaseMutex(mDataMutex)
    lock_depth -= 1
    Return True
  End Function

  Protected Function MeFirst() As Boolean
    If mMapping.ToInt64 = 0 Then Throw New TGException("MemClass.vb: MeFirst(): 46: mMapping.ToInt64 = 0") 'This is now a fatal error as we should have checked IsDisposed
    Return mMeOwner
  End Function


  ''' <summary>
  ''' Runs on a worker thread only in the owner, so DataReceived handlers run off the UI thread. The
  ''' data event is auto-reset, so several signals sent before the wait wakes raise one
  ''' DataReceived. The 10-second timeout only makes the loop wait again.
  ''' </summary>
  Private Sub ListeningThreadStart() 'This is only called if this object is the owner
    Dim waitResult As Integer
    Dim lastError As Integer
    Dim [handles]() As IntPtr = {mDataEvent, mKillListenerEvent}
    'Now simply monitor mDataEvent and mKillListenerEvent here
    Do
      waitResult = NativeMethods.WaitForMultipleObjects([handles].Length, [handles], False, 10000)
      ' Read before any other call can overwrite the last error.
      lastError = Runtime.InteropServices.Marshal.GetLastWin32Error 'Store the result to ensure that it is not changed by subsequent calls before the Select Case below
      Select Case waitResult
        Case WAIT_TIMEOUT
        Case WAIT_ABANDONED_0, WAIT_ABANDONED_1 'Occurs when the named object was not created.
          Exit Do
        Case WAIT_OBJECT_0  'DataEvent received
          RaiseEvent DataReceived()
        Case WAIT_OBJECT_1  'KillListenerEvent received. Thread can terminate.
          Exit Do
        Case WAIT_FAILED
          ' Dispose closes the handles this thread waits on. While Disposing or Disposed, error 6
          ' is treated as a normal shutdown rather than a failure.
          If lastError = ERROR_INVALID_HANDLE And (ConnectErrorType = ExpectedErrorTypes.Disposed Or ConnectErrorType = ExpectedErrorTypes.Disposing) Then
            Exit Do
          Else
            Throw New TGException("WaitForMultipleObjects failed. GetLastError = " & CStr(lastError))
          End If
        Case Else
      End Select
    Loop

    If waitResult = WAIT_ABANDONED_0 Or waitResult = WAIT_ABANDONED_1 Then
      Throw New TGException("One of our events was abandoned")
    End If
  End Sub


  ''' <summary>
  ''' Wakes the owner's listener, which raises DataReceived in the owner process.
  ''' </summary>
  Protected Function XMitDataEvent() As Boolean
    If ConnectErrorType <> ExpectedErrorTypes.None Then Return False
    Dim boolRet As Boolean = NativeMethods.SetEvent(mDataEvent)
    If boolRet = False Then
      Dim lastError As Integer = Runtime.InteropServices.Marshal.GetLastWin32Error
      Throw New TGException("SetEvent failed. LastErr=" & CStr(lastError))
    End If
    Return True
  End Function

  Protected Shared Function MemNameInUse(ByVal name As String) As Object
    Dim mutexhandle As IntPtr = NativeMethods.OpenMutex(SYNCHRONIZE, False, name & "_MUTEX")
    MemNameInUse = Not mutexhandle.Equals(IntPtr.Zero)
    NativeMethods.CloseHandle(mutexhandle)
  End Function


#Region " IDisposable Support "
  Protected Enum ConnectType
    Connect 'connect to the existing shared mems
    Create 'create these shared mems and connect to them
  End Enum

  'Dispose checklist:
  '4 Handles, all must be zeroed, closed and set to Nothing.
  '    Call ReleaseMutex if both dispose is called by our own code AND the user, OR this is a sender and connected to an owner is dead (as ReleaseMutex is a no-op, if this is called by a thread that is not the owner of the mutex - undocumented).
  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean).
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  ''' <summary>
  ''' The order matters: signal name_END and join the listener for up to 1 second, release the mutex
  ''' once per recorded lock, unmap the view before closing the mapping, then zero all handles so
  ''' later calls see the object as disposed.
  ''' </summary>
  Private Overloads Sub Dispose(ByVal disposing As Boolean) 'Properly implement an object that contains unmanaged resources
    ' Check to see if Dispose has already been called.
    If Not Me.disposedValue Then
      ' If disposing is true, dispose all managed and unmanaged resources.
      If disposing Then
      End If
      Dim loopcount As Integer
      Dim memName As String = mName
      Dim wasOwner As Boolean = mMeOwner
      ' Must be set before the handles close so the listener's WAIT_FAILED path exits instead of
      ' throwing.
      ConnectErrorType = ExpectedErrorTypes.Disposing
      mbOpen = False

      If mMeOwner Then
        'Tell the owning thread that is listening on this event to change to the dead mode
        If Not mKillListenerEvent.Equals(IntPtr.Zero) Then NativeMethods.SetEvent(mKillListenerEvent)
        If Not mListeningThread Is Nothing Then
          If Not mListeningThread.Join(1000) Then
          End If
        End If
        mListeningThread = Nothing
      End If
      If Not mListeningThread Is Nothing Then
        Throw New TGException("mListeningThread should be nothing for 'Senders'")
      End If
      loopcount = 0
      ' loopcount rises by 50 up to 1000, so at most 20 releases are made, sleeping 50 ms after
      ' each.
      While (IsLocked() And (loopcount < 1000))
        If Not mDataMutex.Equals(IntPtr.Zero) Then NativeMethods.ReleaseMutex(mDataMutex)
        lock_depth -= 1
        Threading.Thread.Sleep(50)
        loopcount += 50
      End While

      ' Close failures are swallowed so the handles below are still zeroed.
      Try
        If Not mp.Equals(IntPtr.Zero) Then NativeMethods.UnmapViewOfFile(mp)
        If Not mMapping.Equals(IntPtr.Zero) Then NativeMethods.CloseHandle(mMapping)
        If Not mDataEvent.Equals(IntPtr.Zero) Then NativeMethods.CloseHandle(mDataEvent)
        If Not mDataMutex.Equals(IntPtr.Zero) Then NativeMethods.CloseHandle(mDataMutex)
        If Not mKillListenerEvent.Equals(IntPtr.Zero) Then NativeMethods.CloseHandle(mKillListenerEvent)
      Catch
      End Try

      'set handles to zero
      mp = IntPtr.Zero
      mMapping = IntPtr.Zero
      mDataEvent = IntPtr.Zero
      mDataMutex = IntPtr.Zero
      mKillListenerEvent = IntPtr.Zero

      mSize = 0
      mName = Nothing
      lock_depth = 0
      ConnectErrorType = ExpectedErrorTypes.Disposed
    End If
    Me.disposedValue = True
  End Sub

#End Region

End Class
End Namespace
