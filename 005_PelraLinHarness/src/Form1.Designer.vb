Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code"
    Friend WithEvents TextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents btnEndAllGames As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnAllowNewGames As System.Windows.Forms.Button
    Friend WithEvents btnNoNewGames As System.Windows.Forms.Button
    Friend WithEvents btnStopGameDaemon As System.Windows.Forms.Button
    Friend WithEvents btnQuit As System.Windows.Forms.Button
    Friend WithEvents btnLoadGD As System.Windows.Forms.Button
    Friend WithEvents btnKillGame As System.Windows.Forms.Button

    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnQuit = New System.Windows.Forms.Button()
        Me.btnEndAllGames = New System.Windows.Forms.Button()
        Me.btnAllowNewGames = New System.Windows.Forms.Button()
        Me.btnNoNewGames = New System.Windows.Forms.Button()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.btnKillGame = New System.Windows.Forms.Button()
        Me.btnLoadGD = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnStopGameDaemon = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TextBox1 = New System.Windows.Forms.RichTextBox()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnQuit
        '
        Me.btnQuit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnQuit.Location = New System.Drawing.Point(488, 324)
        Me.btnQuit.Name = "btnQuit"
        Me.btnQuit.Size = New System.Drawing.Size(80, 32)
        Me.btnQuit.TabIndex = 1
        Me.btnQuit.Text = "Quit"
        '
        'btnEndAllGames
        '
        Me.btnEndAllGames.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnEndAllGames.Location = New System.Drawing.Point(328, 324)
        Me.btnEndAllGames.Name = "btnEndAllGames"
        Me.btnEndAllGames.Size = New System.Drawing.Size(80, 32)
        Me.btnEndAllGames.TabIndex = 4
        Me.btnEndAllGames.Text = "End Games"
        '
        'btnAllowNewGames
        '
        Me.btnAllowNewGames.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnAllowNewGames.Location = New System.Drawing.Point(248, 324)
        Me.btnAllowNewGames.Name = "btnAllowNewGames"
        Me.btnAllowNewGames.Size = New System.Drawing.Size(80, 32)
        Me.btnAllowNewGames.TabIndex = 5
        Me.btnAllowNewGames.Text = "Allow New Games"
        '
        'btnNoNewGames
        '
        Me.btnNoNewGames.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnNoNewGames.Location = New System.Drawing.Point(168, 324)
        Me.btnNoNewGames.Name = "btnNoNewGames"
        Me.btnNoNewGames.Size = New System.Drawing.Size(80, 32)
        Me.btnNoNewGames.TabIndex = 6
        Me.btnNoNewGames.Text = "Prohibit New Games"
        '
        'TreeView1
        '
        Me.TreeView1.Dock = System.Windows.Forms.DockStyle.Left
        Me.TreeView1.ImageIndex = -1
        Me.TreeView1.Location = New System.Drawing.Point(0, 0)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.SelectedImageIndex = -1
        Me.TreeView1.Size = New System.Drawing.Size(154, 294)
        Me.TreeView1.TabIndex = 7
        '
        'btnKillGame
        '
        Me.btnKillGame.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnKillGame.Location = New System.Drawing.Point(88, 324)
        Me.btnKillGame.Name = "btnKillGame"
        Me.btnKillGame.Size = New System.Drawing.Size(80, 32)
        Me.btnKillGame.TabIndex = 8
        Me.btnKillGame.Text = "Kill Selected Game"
        '
        'btnLoadGD
        '
        Me.btnLoadGD.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnLoadGD.Location = New System.Drawing.Point(8, 324)
        Me.btnLoadGD.Name = "btnLoadGD"
        Me.btnLoadGD.Size = New System.Drawing.Size(80, 32)
        Me.btnLoadGD.TabIndex = 9
        Me.btnLoadGD.Text = "Load Game Daemon"
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(560, 16)
        Me.Label1.TabIndex = 10
        '
        'btnStopGameDaemon
        '
        Me.btnStopGameDaemon.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnStopGameDaemon.Location = New System.Drawing.Point(408, 324)
        Me.btnStopGameDaemon.Name = "btnStopGameDaemon"
        Me.btnStopGameDaemon.Size = New System.Drawing.Size(80, 32)
        Me.btnStopGameDaemon.TabIndex = 3
        Me.btnStopGameDaemon.Text = "Stop Game Daemon"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.TextBox1)
        Me.Panel1.Controls.Add(Me.Splitter1)
        Me.Panel1.Controls.Add(Me.TreeView1)
        Me.Panel1.Location = New System.Drawing.Point(8, 26)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(560, 294)
        Me.Panel1.TabIndex = 11
        '
        'TextBox1
        '
        Me.TextBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox1.Location = New System.Drawing.Point(162, 0)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(398, 294)
        Me.TextBox1.TabIndex = 9
        Me.TextBox1.Text = ""
        '
        'Splitter1
        '
        Me.Splitter1.Location = New System.Drawing.Point(154, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(8, 294)
        Me.Splitter1.TabIndex = 8
        Me.Splitter1.TabStop = False
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(576, 358)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnLoadGD)
        Me.Controls.Add(Me.btnKillGame)
        Me.Controls.Add(Me.btnNoNewGames)
        Me.Controls.Add(Me.btnAllowNewGames)
        Me.Controls.Add(Me.btnEndAllGames)
        Me.Controls.Add(Me.btnStopGameDaemon)
        Me.Controls.Add(Me.btnQuit)
        Me.Name = "Form1"
        Me.Text = "EVDEFEN Daemon Harness"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
