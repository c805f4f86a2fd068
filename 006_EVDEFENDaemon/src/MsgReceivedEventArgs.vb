Imports System.Messaging
Imports EVDEFEN.Base

''' <summary>
''' This class is used when raising MsgReceivedEvent event and as a parameter to the MsgReceivedEventHandler method.
''' </summary>
<Description(0, "This class is used when raising MsgReceivedEvent event and as a parameter to the MsgReceivedEventHandler method.")> _
Public Class MsgReceivedEventArgs
    Inherits System.EventArgs

    Private message As TGMsgClass
    Private rawMessage As String

    ''' <summary>
    ''' This property contains the actual message that was received.
    ''' </summary>
    Public Property Msg() As TGMsgClass
        Get
            Msg = message
        End Get
        Set(ByVal Value As TGMsgClass)
            message = Value
        End Set
    End Property

    ''' <summary>
    ''' This property contains the raw message that was received.
    ''' </summary>
    Public Property RawMsg() As String
        Get
            RawMsg = rawMessage
        End Get
        Set(ByVal Value As String)
            rawMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' This is kept private so every instance is built with a message.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Sub New(ByVal msg As TGMsgClass, ByVal rawMsg As String)
        message = msg
        rawMessage = rawMsg
    End Sub

    ''' <summary>
    ''' RawMsg becomes empty rather than Nothing when no raw text is supplied.
    ''' </summary>
    Public Sub New(ByVal msg As TGMsgClass)
        message = msg
        rawMessage = String.Empty
    End Sub

End Class
