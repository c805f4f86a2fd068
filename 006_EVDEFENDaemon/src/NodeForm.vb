' Debug window for a node server. A derived form sets NodeServer; on load this form subscribes to
' the server's status event and starts the server with the process command line, and on closing it
' unsubscribes, shuts the server down and disposes it. Status messages are moved to the form's
' thread and sorted by their leading tag into the actions pane, the user list, or the string
' overload, which colours multi-line message dumps into the message pane. Each pane is rewritten
' in full from its RtfClass buffer after every update.
Option Strict On
Option Explicit On 

<Base.Description(Base.DescriptionTarget.ClassTarget, "This class serves as a template for having a useful debug from window. You only need to modify " & _
  "the FormMainLoad() method in this class, instantiating your INodeServer, to customize it for your node server.")> _
Public Class NodeForm

#Region "Private Data Members"

    Private MyNodeServer As INodeServer
    ''' <summary>
    ''' Holds the full text of the message pane; TextBoxMessage.Rtf is replaced from this buffer
    ''' after each dump.
    ''' </summary>
    Private RichMessage As New Base.RtfClass
    Private RichActions As New Base.RtfClass

#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Must be assigned before FormMainLoad and FormMainClosing run, because both use it without a
    ''' check and raise NullReferenceException on Nothing.
    ''' </summary>
    Protected Property NodeServer() As INodeServer
        Get
            Return MyNodeServer
        End Get
        Set(ByVal Value As INodeServer)
            MyNodeServer = Value
        End Set
    End Property

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' InformUser accepts Nothing here and then skips user tracking, but it uses the two text-box
    ''' properties without a check.
    ''' </summary>
    Public Property ListUsers() As ListBox
        Get
            Return InternalListUsers
        End Get
        Set(ByVal Value As ListBox)
            InternalListUsers = Value
        End Set
    End Property

    Public Property TextBoxActions() As RichTextBox
        Get
            Return InternalTextBoxActions
        End Get
        Set(ByVal Value As RichTextBox)
            InternalTextBoxActions = Value
        End Set
    End Property

    Public Property TextBoxMessage() As RichTextBox
        Get
            Return InternalTextBoxMessage
        End Get
        Set(ByVal Value As RichTextBox)
            InternalTextBoxMessage = Value
        End Set
    End Property

#End Region

#Region "Pubic Event Handlers"

    ''' <summary>
    ''' Has no Handles clause, so it runs only if something attaches it to the Load event.
    ''' Subscribing before Startup lets status raised during startup reach InformUser.
    ''' </summary>
    Protected Overridable Sub FormMainLoad(ByVal sender As System.Object, ByVal e As System.EventArgs)

        AddHandler NodeServer.StatusMsgEvent, AddressOf InformUser
        NodeServer.Startup(Command())

    End Sub

    ''' <summary>
    ''' Detaches the handler first, so status raised during Shutdown or Dispose is not queued to a
    ''' closing form.
    ''' </summary>
    Protected Overridable Sub FormMainClosing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        RemoveHandler MyNodeServer.StatusMsgEvent, AddressOf InformUser
        MyNodeServer.Shutdown()
        MyNodeServer.Dispose()

    End Sub

    ''' <summary>
    ''' Checks the exception tag on the first 10 characters, then selects on the first 5 characters.
    ''' Most branches recolour or strip the tag and prepend the text to the actions buffer. The TCP
    ''' and MSMQ branches pass the text to the string overload and return, so those messages never
    ''' reach the actions pane.
    ''' </summary>
    Private Sub InformUser(ByVal o As Object, ByVal e As StatusMsgEventArgs)

        ' The server raises status on its own threads, and controls must be written on the form's
        ' thread. BeginInvoke passes the call there without waiting, so a server thread never
        ' blocks on the form's thread while that is inside Startup or Shutdown.
        If InvokeRequired Then
            BeginInvoke(New INodeServer.StatusMsgEventEventHandler(AddressOf InformUser), New Object() {o, e})
            Exit Sub
        End If

        ' Provides a tranparent wrapper to the StatusMsgEvent. You could just as easily set the event to point at a
        ' sub similar to Base.ErrorManagement.TGDisplayError() if you didn't want to handle it any differently.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Dim Color As Base.RtfClass.RtfColor
        If Strings.Left(e.Message, 10) = "Exception:" Then
            Color = Base.RtfClass.RtfColor.DarkRed
        Else
            Select Case Strings.Left(e.Message, 5)
                Case "JOIN:"
                    Color = Base.RtfClass.RtfColor.DarkGreen
                    ' Example: "JOIN: user1" has length 11, so Right takes the last 6 characters,
                    ' " user1", and Trim leaves "user1". A repeated JOIN adds a second identical
                    ' entry.
                    If Not ListUsers Is Nothing Then ListUsers.Items.Add(CType(Trim(Strings.Right(e.Message, Len(e.Message) - 5)), Object))
                    e.Message += " on " & Now.ToString(culture)
                Case "DROP:"
                    Color = Base.RtfClass.RtfColor.DarkRed
                    ' IndexOf finds the first equal item, so one DROP removes one entry even when
                    ' duplicates exist, and a name not in the list is ignored.
                    Dim str As String = Trim(Strings.Right(e.Message, Len(e.Message) - 5))
                    If Not ListUsers Is Nothing AndAlso ListUsers.Items.IndexOf(CType(str, Object)) > -1 Then
                        ListUsers.Items.RemoveAt(ListUsers.Items.IndexOf(CType(str, Object)))
                    End If
                    e.Message += " on " & Now.ToString(culture)
                Case "TCP :"
                    Color = Base.RtfClass.RtfColor.Blue
                    ' Replace removes every occurrence of the tag in the text, not only the
                    ' leading one.
                    InformUser(Replace(e.Message, "TCP :", ""))
                    Exit Sub
                Case "MSMQ:"
                    Color = Base.RtfClass.RtfColor.DarkMagenta
                    InformUser(Replace(e.Message, "MSMQ:", ""))
                    Exit Sub
                ' The key is only five characters, so any text starting "ERROR" matches, but only
                ' "ERROR: " with its colon and space is stripped.
                Case "ERROR"
                    Color = Base.RtfClass.RtfColor.DarkRed
                    e.Message = Replace(e.Message, "ERROR: ", "") ' Error Code - evily short to avoid the decimal
                Case "MISC:" ' Misc Code
                    Color = Base.RtfClass.RtfColor.DarkGreen
                    e.Message = Replace(e.Message, "MISC:", "") ' Misc Code
                Case "LOCK:" ' Locking Code
                    Color = Base.RtfClass.RtfColor.DarkGreen
                    e.Message = Replace(e.Message, "LOCK:", "") ' Locking Code
                Case "CACHE" ' Caching
                    Color = Base.RtfClass.RtfColor.DarkGreen
                    e.Message = Replace(e.Message, "CACHE:", "")
                Case Else
                    Color = Base.RtfClass.RtfColor.Black
            End Select
        End If
        RichActions.PrependToRtf(e.Message & vbCrLf, Color, Base.RtfClass.RtfFont.CourierNew)

        SyncLock TextBoxActions
            TextBoxActions.Rtf = RichActions.RtfString
        End SyncLock

    End Sub

    ''' <summary>
    ''' Splits a dump on carriage returns and prepends it in two passes. The first pass writes
    ''' MsgType and SubType lines in blue and blanks them. The second pass writes the remaining
    ''' non-empty lines, each classified by its text. Both passes prepend, so the second pass's
    ''' lines are placed ahead of the first pass's lines.
    ''' </summary>
    Private Sub InformUser(ByVal e As String) ' Handler for Messages
        Dim tempArray() As Char = {CChar(vbCr)}
        ' Only vbCr separates pieces, so with CRLF text every piece after the first starts with
        ' vbLf; a piece that is just vbLf came from an empty line.
        Dim ArrayDelimited() As String = e.Split(tempArray)
        Dim lastIndex As Integer
        Dim Counter As Integer
        Dim Color As Base.RtfClass.RtfColor

        lastIndex = ArrayDelimited.Length - 1
        For Counter = lastIndex To 0 Step -1 'This cycles through each array line in reverse order

            Color = Base.RtfClass.RtfColor.DarkMagenta
            If InStr(ArrayDelimited(Counter), "MsgType = ") > 0 Then Color = Base.RtfClass.RtfColor.Blue
            If InStr(ArrayDelimited(Counter), "SubType = ") > 0 Then Color = Base.RtfClass.RtfColor.Blue
            If ArrayDelimited(Counter) = vbLf Then ArrayDelimited(Counter) = ""
            If Color <> Base.RtfClass.RtfColor.DarkMagenta Then
                RichMessage.PrependToRtf(ArrayDelimited(Counter) & vbCrLf, Color, Base.RtfClass.RtfFont.CourierNew)
                ArrayDelimited(Counter) = ""
            End If

        Next Counter
        For Counter = lastIndex To 0 Step -1 'This cycles through each array line in reverse order

            ' I will define some other formatting strings
            Color = Base.RtfClass.RtfColor.DarkMagenta
            ' Each match overwrites Color, so the last match wins: a line with an arrow pattern
            ' and "SN = " ends up gray. A line with no match stays dark magenta.
            If InStr(ArrayDelimited(Counter), "Client <== S") > 0 Then Color = Base.RtfClass.RtfColor.DarkGreen
            If InStr(ArrayDelimited(Counter), "CommQ <== S") > 0 Then Color = Base.RtfClass.RtfColor.DarkGreen
            If InStr(ArrayDelimited(Counter), "AuthQ <== S") > 0 Then Color = Base.RtfClass.RtfColor.DarkGreen
            If InStr(ArrayDelimited(Counter), "GameQ <== S") > 0 Then Color = Base.RtfClass.RtfColor.DarkGreen
            If InStr(ArrayDelimited(Counter), "BeatQ <== S") > 0 Then Color = Base.RtfClass.RtfColor.DarkGreen
            If InStr(ArrayDelimited(Counter), "Client --> S") > 0 Then Color = Base.RtfClass.RtfColor.DarkRed
            If InStr(ArrayDelimited(Counter), "CommQ --> S") > 0 Then Color = Base.RtfClass.RtfColor.DarkRed
            If InStr(ArrayDelimited(Counter), "AuthQ --> S") > 0 Then Color = Base.RtfClass.RtfColor.DarkRed
            If InStr(ArrayDelimited(Counter), "GameQ --> S") > 0 Then Color = Base.RtfClass.RtfColor.DarkRed
            If InStr(ArrayDelimited(Counter), "BeatQ --> S") > 0 Then Color = Base.RtfClass.RtfColor.DarkRed
            If InStr(ArrayDelimited(Counter), "SN = ") > 0 Then Color = Base.RtfClass.RtfColor.Gray
            If InStr(ArrayDelimited(Counter), "AAEAAAD") > 0 Then Color = Base.RtfClass.RtfColor.Gray
            If Len(ArrayDelimited(Counter)) > 0 Then RichMessage.PrependToRtf(ArrayDelimited(Counter) & vbCrLf, Color, Base.RtfClass.RtfFont.CourierNew)

        Next Counter
        ' Color still holds the value computed for index 0, so the separator takes that line's
        ' colour. For empty input, Split yields one empty piece, and only this blank line is
        ' added.
        RichMessage.PrependToRtf(vbCrLf, Color, Base.RtfClass.RtfFont.CourierNew)

        SyncLock TextBoxMessage
            TextBoxMessage.Rtf = RichMessage.RtfString
        End SyncLock

    End Sub

#End Region

End Class
