Partial Class NodeForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend WithEvents InternalListUsers As System.Windows.Forms.ListBox
    Friend WithEvents InternalTextBoxActions As System.Windows.Forms.RichTextBox
    Friend WithEvents InternalTextBoxMessage As System.Windows.Forms.RichTextBox

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overridable Sub InitializeComponent()
        'Do not modify it using the code editor.

    End Sub

#End Region

End Class
