Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Partial Class TraceListenerForm
    Inherits Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents TextBox1 As TextBox
    Private components As IContainer

    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.TextBox1 = New TextBox
        SuspendLayout()
        TextBox1.Anchor = CType(AnchorStyles.Bottom Or AnchorStyles.Left _
         Or AnchorStyles.Right Or AnchorStyles.Top, AnchorStyles)
        TextBox1.Location = New Point(0, 0)
        TextBox1.Multiline = True
        TextBox1.Name = "TextBox1"
        TextBox1.ScrollBars = ScrollBars.Vertical
        TextBox1.Size = New Size(288, 256)
        TextBox1.TabIndex = 0
        TextBox1.Text = ""
        AutoScaleBaseSize = New Size(5, 13)
        ClientSize = New Size(288, 254)
        Controls.Add(TextBox1)
        Name = "TraceListenerForm"
        Text = "Debug Output"
        ResumeLayout(False)
    End Sub
End Class
