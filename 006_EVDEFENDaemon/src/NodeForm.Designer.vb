Partial Class NodeForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Friend WithEvents InternalListUsers As System.Windows.Forms.ListBox
    Friend WithEvents InternalTextBoxActions As System.Windows.Forms.RichTextBox
    Friend WithEvents InternalTextBoxMessage As System.Windows.Forms.RichTextBox

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overridable Sub InitializeComponent()
        'Do not modify it using the code editor.
        Me.InternalListUsers = New System.Windows.Forms.ListBox()
        Me.InternalTextBoxActions = New System.Windows.Forms.RichTextBox()
        Me.InternalTextBoxMessage = New System.Windows.Forms.RichTextBox()
        Me.SuspendLayout()
        '
        'InternalListUsers
        '
        Me.InternalListUsers.Dock = System.Windows.Forms.DockStyle.Left
        Me.InternalListUsers.Name = "InternalListUsers"
        Me.InternalListUsers.Width = 160
        '
        'InternalTextBoxActions
        '
        Me.InternalTextBoxActions.Dock = System.Windows.Forms.DockStyle.Top
        Me.InternalTextBoxActions.Height = 240
        Me.InternalTextBoxActions.Name = "InternalTextBoxActions"
        Me.InternalTextBoxActions.ReadOnly = True
        '
        'InternalTextBoxMessage
        '
        Me.InternalTextBoxMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.InternalTextBoxMessage.Name = "InternalTextBoxMessage"
        Me.InternalTextBoxMessage.ReadOnly = True
        '
        'NodeForm
        '
        Me.ClientSize = New System.Drawing.Size(720, 520)
        Me.Controls.Add(Me.InternalTextBoxMessage)
        Me.Controls.Add(Me.InternalTextBoxActions)
        Me.Controls.Add(Me.InternalListUsers)
        Me.Name = "NodeForm"
        Me.Text = "Node Server"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
