' Stand-in for the Enterprise Library logging block: only the members EVDEFEN.Daemon's Log uses.
' Logger.Write hands each entry to System.Diagnostics.Trace, so the program's trace listeners
' decide where it goes.
Namespace Microsoft.Practices.EnterpriseLibrary.Logging

    Public Enum Severity
        Unspecified
        Information
        Warning
        [Error]
    End Enum

    Public Class LogEntry
        Public Property EventId As Integer
        Public Property ManagedThreadName As String
        Public Property Title As String
        Public Property Message As String
        Public Property Category As String = "General"
        Public Property Severity As Severity = Severity.Information
        Public Property Priority As Integer = -1
        Public Property ExtendedProperties As IDictionary = New Hashtable

        ''' <summary>The entry as the lines Logger.Write traces.</summary>
        Public Overrides Function ToString() As String
            Dim text As New Text.StringBuilder()
            text.AppendFormat("{0} [{1}] priority {2}, event {3}, {4}: {5}: {6}", Category, Severity, Priority, EventId, ManagedThreadName, Title, Message)
            If ExtendedProperties IsNot Nothing Then
                For Each pair As DictionaryEntry In ExtendedProperties
                    text.AppendLine().AppendFormat("    {0} = {1}", pair.Key, pair.Value)
                Next
            End If
            Return text.ToString()
        End Function
    End Class

    Public NotInheritable Class Logger
        Private Sub New()
        End Sub

        Public Shared Sub Write(ByVal entry As LogEntry)
            Trace.WriteLine(entry.ToString(), entry.Category)
        End Sub
    End Class

End Namespace
