Imports System.Reflection

Public Module VersionCheck
    Public Function Version() As String
        ' Returns the assembly version, not the file version that Reporter writes into error logs.
        Return Assembly.GetExecutingAssembly.GetName.Version.ToString
    End Function
End Module
