Imports System.Reflection
Imports System.Windows.Forms

''' <summary>NodeForm's routing of a node server's status lines (under Xvfb).</summary>
Public Class NodeFormTests
    Implements IDisposable

    ''' <summary>
    ''' A new form for each test, disposed in Dispose.
    ''' </summary>
    Private ReadOnly Form As New ExampleNodeForm()

    Private Class ExampleNodeForm
        Inherits NodeForm
    End Class

    ''' <summary>
    ''' InformUser is non-public, so it is found by reflection with its exact (Object,
    ''' StatusMsgEventArgs) parameter list and invoked with this class as sender.
    ''' </summary>
    Private Sub Inform(ByVal line As String)
        GetType(NodeForm).GetMethod("InformUser", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, _
            New Type() {GetType(Object), GetType(StatusMsgEventArgs)}, Nothing).Invoke(Form, New Object() {Me, New StatusMsgEventArgs(line)})
    End Sub

    <Fact>
    Public Sub JoinAndDropLinesKeepTheUserList()
        ' JOIN and DROP lines add and remove names in the user list in arrival order, and are also
        ' logged in the actions box.
        Inform("JOIN: bob")
        Inform("JOIN: ann")
        Assert.Equal(New Object() {"bob", "ann"}, Form.ListUsers.Items.Cast(Of Object)().ToArray())
        Inform("DROP: bob")
        Assert.Equal(New Object() {"ann"}, Form.ListUsers.Items.Cast(Of Object)().ToArray())
        Assert.Contains("JOIN: bob on ", Form.TextBoxActions.Text)
    End Sub

    <Fact>
    Public Sub StatusLinesGoToTheActionsBoxNewestFirstAndDumpsToTheMessageBox()
        ' Status lines go to the actions box with the newest above older ones; an MSMQ dump goes
        ' to the message box in full and not to the actions box.
        Inform("Exception: it broke")
        Inform("MISC: second")
        Assert.True(Form.TextBoxActions.Text.IndexOf(" second") < Form.TextBoxActions.Text.IndexOf("Exception: it broke"))
        Inform("MSMQ: GameQ --> S [0]" & vbCrLf & "           MsgType = GameMsg")
        Assert.Contains("GameQ --> S [0]", Form.TextBoxMessage.Text)
        Assert.Contains("MsgType = GameMsg", Form.TextBoxMessage.Text)
        Assert.DoesNotContain("GameQ", Form.TextBoxActions.Text)
    End Sub

    <Fact>
    Public Sub StatusFromAServerThreadReachesTheShownFormOnItsOwnThread()
        Dim raised As Exception = Nothing
        ' Makes any control access from a thread other than the form's throw, so the test fails
        ' unless InformUser moves its work onto the form's thread.
        Control.CheckForIllegalCrossThreadCalls = True
        Try
            Form.Show()
            Dim server As New Threading.Thread(
                Sub()
                    Try
                        Inform("JOIN: bob")
                        Inform("MISC: from the server")
                    Catch exc As Exception
                        ' Caught here so it can be asserted on the test thread.
                        raised = exc
                    End Try
                End Sub)
            server.Start()
            server.Join()
            ' Lets the form process calls passed over from the server thread before the
            ' assertions.
            Application.DoEvents()
        Finally
            ' Restored so later tests see the default.
            Control.CheckForIllegalCrossThreadCalls = False
        End Try
        Assert.Null(raised)
        Assert.Equal(New Object() {"bob"}, Form.ListUsers.Items.Cast(Of Object)().ToArray())
        Assert.Contains(" from the server", Form.TextBoxActions.Text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub
End Class
