Imports System.Diagnostics


Public Module ErrorManagement
  ''' <summary>
  ''' Module-level, so one flag is shared by the whole process; IsAborting only reads and sets it.
  ''' </summary>
  Private Aborting As Boolean

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  '''  Wrapper around the trace system.
  ''' </summary>
  ''' <param name="message"></param>
  ''' -----------------------------------------------------------------------------
  Public Sub TGWriteLine(ByVal message As String)
    Trace.WriteLine(message)
  End Sub

  ''' <exclude/>
  ''' <summary>
  '''  allows output with categories
  ''' </summary>
  ''' <param name="message">message</param>
  ''' <param name="category">category</param>
  Public Sub TGWriteLine(ByVal message As String, _
  ByVal category As String)
    ' A Nothing category compares as an empty string here, so it skips this branch without an
    ' error; only the exact, case-sensitive text SoftError is also passed to TgServer.
    If category = "SoftError" Then
      Tg.Base.Common.TgServer.InternalOutput("SoftError: " + message)
    End If

    If category Is Nothing Then
      Trace.WriteLine(message)
    Else
      ' This overload prefixes the category and a colon to the text, which is what
      ' FormTraceListener splits on to hide categories.
      Trace.WriteLine(message, category)
    End If
  End Sub
  Public Property IsAborting() As Boolean
    Get
      Return Aborting
    End Get
    Set(ByVal value As Boolean)
      Aborting = value
    End Set
  End Property
End Module
