' Returns the executing assembly's version as four-part dotted text.
Imports System.Reflection

Public Module VersionCheck
    Public Function Version() As String
        Return Assembly.GetExecutingAssembly().GetName.Version.ToString
    End Function
End Module
