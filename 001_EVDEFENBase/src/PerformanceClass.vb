''' <summary>
''' Times named code sections with the Windows high-resolution performance counter and logs the
''' totals. One shared PerformanceClass, reached through GetPerformance, keeps a Hashtable from
''' section name to a Metrics record of accumulated ticks, run count and pending start tick.
''' StartTimerH clears the table and notes the start tick, each StartMeasurement must be paired with
''' a StopMeasurement for the same name, and StopTimerH logs the overall time and every section's
''' figures. Ticks become seconds by dividing by the counter frequency read in the constructor.
''' </summary>
Public Class Metrics
  Public Sub New()
  End Sub
  Private mTotalTimeAccumulated As Long
  Public Property TotalTimeAccumulated() As Long
    Get
      Return mTotalTimeAccumulated
    End Get
    Set(ByVal Value As Long)
      mTotalTimeAccumulated = Value
    End Set
  End Property

  Private mLastStartTime As Long
  Public Property LastStartTime() As Long
    Get
      Return mLastStartTime
    End Get
    Set(ByVal Value As Long)
      mLastStartTime = Value
    End Set
  End Property

  Private mNumberTimesExecuted As Long
  Public Property NumberTimesExecuted() As Long
    Get
      Return mNumberTimesExecuted
    End Get
    Set(ByVal Value As Long)
      mNumberTimesExecuted = Value
    End Set
  End Property

  ''' <summary>
  ''' Mean ticks per completed run, or 0 when nothing has run; e.g. 3000 ticks over 3 runs gives
  ''' 1000, which at a frequency of 1,000,000 is 0.001 seconds.
  ''' </summary>
  Public ReadOnly Property AverageTime() As Double
    Get
      If NumberTimesExecuted = 0 Then Return 0
      Return CDbl(TotalTimeAccumulated) / CDbl(NumberTimesExecuted)
    End Get
  End Property

  ''' <summary>
  ''' Returns the same instance so that a new record can be cleared, stamped and added to the table
  ''' in one expression.
  ''' </summary>
  Public Function Reset(ByVal startTime As Long) As Metrics
    TotalTimeAccumulated = 0
    NumberTimesExecuted = 0
    LastStartTime = startTime
    Return Me
  End Function
End Class

Public Class PerformanceClass
  'Misc
  Private mTimerOn As Boolean
  Public ReadOnly Property IsTimerOn() As Boolean
    Get
      Return mTimerOn
    End Get
  End Property

  Private mFrequency As Long
  Public Property Frequency() As Long
    Get
      Return mFrequency
    End Get
    Set(ByVal Value As Long)
      mFrequency = Value
    End Set
  End Property

  Private mStartTime As Long
  Public Property StartTime() As Long
    Get
      Return mStartTime
    End Get
    Set(ByVal Value As Long)
      mStartTime = Value
    End Set
  End Property

  Shared Function QueryPerformanceCounter(ByRef value As Long) As Boolean
    Return NativeMethods.QueryPerformanceCounter(value)
  End Function

  Shared Function QueryPerformanceFrequency(ByRef value As Long) As Boolean
    Return NativeMethods.QueryPerformanceFrequency(value)
  End Function

  ''' <summary>
  ''' Counter divided by frequency gives seconds since the counter's origin, e.g. 5,000,000 ticks at
  ''' 1,000,000 per second is 5.0; only the difference between two readings measures an interval.
  ''' </summary>
  Shared Function QueryPerformanceSeconds() As Double
    Dim mc As Long
    QueryPerformanceCounter(mc)
    Dim mf As Long
    QueryPerformanceFrequency(mf)

    Return CDbl(mc) / CDbl(mf)
  End Function

  Shared Function QueryPerformanceMilliseconds() As Double
    Dim mc As Long
    QueryPerformanceCounter(mc)
    Dim mf As Long
    QueryPerformanceFrequency(mf)

    Return CDbl(mc) * 1000.0 / CDbl(mf)
  End Function
  Shared Function QueryPerformanceCount() As Long
    Dim mc As Long
    QueryPerformanceCounter(mc)
    Return mc
  End Function
  Shared Function QueryPerformanceFreq() As Long
    Dim mf As Long
    QueryPerformanceFrequency(mf)
    Return mf
  End Function


  Public Shared mPerformance As New PerformanceClass

  'A class that is optimised to deal with performance in the hosted applicaiton's World threads
  Public Shared Function GetPerformance() As PerformanceClass
    Return mPerformance
  End Function

  Private mHashList As New Hashtable
  Public Property H() As Hashtable
    Get
      Return mHashList
    End Get
    Set(ByVal Value As Hashtable)
      mHashList = Value
    End Set
  End Property

  Public Sub New()
    ' The frequency is read only once, here; DisplayMetrics and StopTimerH divide every tick count
    ' by it.
    QueryPerformanceFrequency(mFrequency)
  End Sub

  Public Sub StartTimerH()
    H.Clear()
    QueryPerformanceCounter(mStartTime)
    mTimerOn = True
  End Sub

  'Everytime you call StartMeasurement, you must be sure to then call StopMeasurement
  Public Sub StartMeasurement(ByVal name As String)
    ' A new name gets a record whose LastStartTime is the current tick; a known name is restarted
    ' only when LastStartTime is 0, the idle marker that StopMeasurement leaves.
    If Not H.Contains(name) Then
      Dim m As New Metrics
      Dim t As Long
      QueryPerformanceCounter(t)
      H.Add(name, m.Reset(t))
    Else
      Dim m As Metrics = CType(H(name), Metrics)
      If Not m.LastStartTime = 0 Then Throw New TGException("StartMeasurement(): 141: m.lastStartTime <> 0.") 'Startup needs to be readied to start again, need to stop before restarting say 2 hours before scheduled close, as this causes an update of the totaltimeaccumulate etc
      Dim t As Long
      QueryPerformanceCounter(t)
      m.LastStartTime = t
    End If
  End Sub

  Public Sub StopMeasurement(ByVal name As String)
    Dim t As Long
    QueryPerformanceCounter(t)
    If Not H.Contains(name) Then Throw New TGException("StopMeasurement(): 142: " & name & " not found")
    Dim m As Metrics = CType(H(name), Metrics)
    ' Elapsed ticks are added, e.g. start 1000 and stop 1500 adds 500, and the run count goes up
    ' by one; resetting LastStartTime to 0 lets the next StartMeasurement for this name pass its
    ' check.
    m.TotalTimeAccumulated += t - m.LastStartTime
    m.NumberTimesExecuted += 1
    m.LastStartTime = 0
  End Sub

  Public Sub DisplayMetrics()
    Dim myHashEnum As IDictionaryEnumerator = H.GetEnumerator()
    While myHashEnum.MoveNext
      Dim dic As DictionaryEntry = myHashEnum.Current
      Dim key As String = CType(dic.Key, String)
      Dim m As Metrics = CType(dic.Value, Metrics)
      ErrorManagement.TGWriteLine(key & ": TotTime=" & CStr(m.TotalTimeAccumulated / Frequency) & ", AveTime=" & CStr(m.AverageTime / Frequency) & ", #Times=" & CStr(m.NumberTimesExecuted), "Performance")
    End While
  End Sub

  Public Sub StopTimerH()
    mTimerOn = False
    Dim endTime As Long
    QueryPerformanceCounter(endTime)
    ' Ticks since StartTimerH, shown in seconds and right-aligned in 15 characters before the
    ' per-section lines.
    Dim ttime As Long = endTime - StartTime
    ErrorManagement.TGWriteLine("vvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvv", "Performance")
    ErrorManagement.TGWriteLine("TotalTime = " & CStr(ttime / Frequency).PadLeft(15), "Performance")
    DisplayMetrics()
    ErrorManagement.TGWriteLine("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^", "Performance")
  End Sub
End Class
