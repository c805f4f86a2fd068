''' <summary>
''' An example of the library's NodeForm: a game server (TGDaemonClass) for the channel named on the
''' command line, with its status lines, message dumps and users in the form.
''' </summary>
Public Class DaemonForm
    Inherits NodeForm

    Public Sub New()
        NodeServer = New TGDaemonClass()
        AddHandler Load, AddressOf FormMainLoad
    End Sub

    Public Shared Sub Main()
        Application.Run(New DaemonForm())
    End Sub
End Class
