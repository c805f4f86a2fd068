#Region " Imports "
Imports System
Imports Microsoft.VisualBasic
Imports System.Reflection
Imports System.Web.UI
#End Region        'Imports

Public Module VersionCheck

    Public Function Version() As String
        ' Gives this library's assembly version, not the caller's, as dotted text such as 1.2.3.4.
        Return Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
    End Function


End Module
