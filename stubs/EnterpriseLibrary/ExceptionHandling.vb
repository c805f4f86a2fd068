' Stand-in for the Enterprise Library exception-handling block: only the member the daemon
' harness uses. Every policy writes the exception out through System.Diagnostics.Trace and
' does not ask for it to be rethrown.
Namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling

    Public NotInheritable Class ExceptionPolicy
        Private Sub New()
        End Sub

        ''' <summary>Handles an exception under the named policy; True would ask the caller to rethrow it.</summary>
        Public Shared Function HandleException(ByVal exceptionToHandle As Exception, ByVal policyName As String) As Boolean
            Trace.WriteLine(policyName & ": " & exceptionToHandle.ToString(), "Exception")
            Return False
        End Function
    End Class

End Namespace
