''' <summary>
''' Starts the program by running a new Form1 on the message loop.
''' </summary>
Public Module App1
    Public Sub Main()
        Dim frm As Form = New Form1()
        Application.Run(frm)
    End Sub
End Module
