Imports System
Imports System.IO
Imports System.Collections
Imports System.ComponentModel
Imports System.Diagnostics


''' <exclude/>
Public Class SmtpTraceListener
    Inherits TraceListener
    Private destinationEmail As String
    Private senderEmail As String = "some application"
    Private _smtpserver As String = "127.0.0.1"
    Public Sub New()
        MyBase.New()
        ' Always throws, so the listener can only be built with initializeData from the config
        ' file.
        Throw New TGException("SmtpTraceListener must have 'initializeData'" &
         " attribute specified in config file: recipient,sender,smtpserver")
    End Sub
    Public Sub New(ByVal smtpData As String)
        MyBase.New()
        Dim Vars() As String
        ' initializeData is split on commas as recipient, sender, server; "a,b,c" fills all three,
        ' while a single entry keeps the default sender and server.
        Vars = smtpData.Split(","c)

        If Vars.Length > 0 Then
            destinationEmail = Vars(0)
        End If
        If Vars.Length > 1 Then
            senderEmail = Vars(1)
        End If
        If Vars.Length > 2 Then
            _smtpserver = Vars(2)
        End If
    End Sub
    Private Sub send( _
     ByVal subject As String, ByVal message As String)
        ' SmtpServer is a shared setting of SmtpMail, so it is set again before every send.
        System.Web.Mail.SmtpMail.SmtpServer = _smtpserver
        System.Web.Mail.SmtpMail.Send( _
         senderEmail, destinationEmail, subject, message)
    End Sub
    Public Overrides Sub Write(ByVal message As String)
        ' Every Write becomes one separate mail with a fixed subject; WriteLine adds no line break
        ' before sending.
        Me.send("application message", message)
    End Sub
    Public Overrides Sub WriteLine(ByVal message As String)
        Me.Write(message)
    End Sub
    Public Overrides Sub Fail(ByVal message As String, _
     ByVal detailMessage As String)
        ' The failure message becomes the mail subject and the detail its body.
        Me.send(message, detailMessage)
    End Sub
End Class ' End SmtpTraceListener Class

''' <exclude/>
Public Class FileTraceListener
    Inherits TraceListener
    Private fileName As String
    Public Sub New()
        MyBase.New()
        Throw New TGException("FileTraceListener must have " & _
         "'initializeData' attribute specified in config file: fileName")
    End Sub
    Public Sub New(ByVal fileName As String)
        MyBase.New()
        Me.fileName = fileName
    End Sub
    Public Overrides Sub Write(ByVal message As String)
        Try
            ' The file is opened in append mode and closed on every call, so no handle is held
            ' between messages.
            Dim aw As New StreamWriter(Me.fileName, True)
            aw.WriteLine(message)
            aw.Close()
        Catch e As Exception
            Dim strError As String = e.Message
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
        End Try
    End Sub
    Public Overrides Sub WriteLine(ByVal message As String)
        Me.Write(message & vbNewLine)
    End Sub
    Public Overrides Sub Fail(ByVal message As String, _
     ByVal detailMessage As String)
        Me.Write(message & vbNewLine & detailMessage & vbNewLine)
    End Sub
End Class ' End FileTraceListener Class

'----------------------------------------------------------

''' <exclude/>
''' -----------------------------------------------------------------------------
''' Class     : FormTraceListener
''' 
''' ----------------------------------------------------------------------------- 
Public Class FormTraceListener
    Inherits TraceListener
    ''' <summary>
    ''' Created lazily by the first Write, so no window appears until something is traced.
    ''' </summary>
    Private InternalForm As TraceListenerForm = Nothing
    Private formTitle As String
    ''' <summary>
    ''' Only keys are used and values are Nothing; adding the same category twice makes
    ''' Hashtable.Add throw.
    ''' </summary>
    Private InternalCategoriesToExcludeFromDisplay As Hashtable _
     = New Hashtable
    Private InternalStackTraceOn As Boolean = True
    Public Property StackTraceOn() As Boolean
        Get
            Return InternalStackTraceOn
        End Get
        Set(ByVal Value As Boolean)
            InternalStackTraceOn = Value
        End Set
    End Property
    Public Sub HideMessageCategory(ByVal category As String)
        InternalCategoriesToExcludeFromDisplay.Add(category, _
         Nothing)
    End Sub
    Public Sub New(ByVal formTitle As String)
        MyBase.New()
        Me.formTitle = formTitle
    End Sub
    Public Overrides Sub Write(ByVal message As String)
        If (InternalForm Is Nothing) Then
            InternalForm = New TraceListenerForm
            InternalForm.Text = Me.formTitle
            InternalForm.Show()
        End If

        Dim colonIndex As Integer = message.IndexOf(":"c)
        Dim category As String
        If colonIndex = -1 Then
            category = "<none>"
        Else
            category = message.Substring(0, colonIndex)
        End If
        Dim bIncludeMessage As Boolean = True
        If Me.InternalCategoriesToExcludeFromDisplay.Contains( _
         category) Then
            bIncludeMessage = False
        End If
        If bIncludeMessage Then
            If InternalStackTraceOn Then
                ' True asks for file and line data; the captured frames start inside this listener
                ' and the trace plumbing before reaching the caller.
                Dim MyStackTrace As New Diagnostics.StackTrace(True)
                Dim i As Integer
                For i = 0 To MyStackTrace.FrameCount - 1
                    Dim MyFrame As System.Diagnostics. _
                     StackFrame = MyStackTrace.GetFrame(i)
                    message = message & "Method: " & MyFrame.GetMethod.Name & _
                     " (file: " & MyFrame.GetFileName & ", line: " & _
                     MyFrame.GetFileLineNumber & ")"
                    message &= vbNewLine
                Next
                message &= vbNewLine
            End If
            ' Text is appended to the form's box, so it grows with every message and is not
            ' trimmed here.
            InternalForm.TextBox1.Text &= message
        End If
    End Sub
    Public Overrides Sub WriteLine(ByVal message As String)
        ' The line break is added before Write, so the stack trace lines follow the message on
        ' their own lines.
        Me.Write(message & vbNewLine)
    End Sub
    Public Overrides Sub Fail(ByVal message As String, _
     ByVal detailMessage As String)
        Me.Write(message & vbNewLine & detailMessage & vbNewLine)
    End Sub
End Class ' End FormTraceListener Class
