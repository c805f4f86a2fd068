' Carries a single status text for StatusMsgEvent handlers; the constructor stores it in mMessage,
' and the Message property reads or replaces it, with Nothing allowed.
Imports System
Imports EVDEFEN.Base

<Description(0, "This class is used when raising StatusMsgEvent event and as a parameter to the StatusMsgEventHandler method.")> _
Public Class StatusMsgEventArgs
    Inherits EventArgs
    'begin snippet StatusMsgEventArgs.aspx

    Public Sub New(ByVal message As String)
        MyBase.New()
        mMessage = message
    End Sub

    'end snippet

#Region "HIDDEN"

    'begin snippet StatusMsgEventArgs.aspx-Message.aspx
    Public Property Message() As String
        Get
            Return mMessage
        End Get
        Set(ByVal Value As String)
            mMessage = Value
        End Set
    End Property
    Private mMessage As String
    'end snippet

#End Region


End Class
