Namespace Tg.Base.Common
  ''' <summary>
  '''  The server's own channel for internal diagnostics, apart from the trace listeners.
  ''' </summary>
  Public NotInheritable Class TgServer
    Private Sub New()
    End Sub

    ''' <summary>
    '''  Writes an internal diagnostic line to the process's error output.
    ''' </summary>
    Public Shared Sub InternalOutput(ByVal message As String)
      Console.Error.WriteLine(message)
    End Sub
  End Class
End Namespace
