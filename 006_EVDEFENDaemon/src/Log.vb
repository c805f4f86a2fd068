Imports System.Threading
Imports EVDEFEN.Base
Imports Microsoft.Practices.EnterpriseLibrary.Logging

''' <summary>
''' This class is used to log status messages to a local folder.
''' </summary>
<Description(0, "This class is used to log status messages to a local folder.")> _
Public NotInheritable Class Log

    ''' <summary>
    ''' Empty until Name is set. Write refuses to run while it is empty, so an instance built
    ''' with the parameterless constructor must be given a Name first.
    ''' </summary>
    Private logFolderName As String = ""
    ''' <summary>
    ''' Serializes every write of every Log, since FreeFile hands out process-wide file numbers.
    ''' </summary>
    Private Shared ReadOnly WriteLock As New Object
    Private DateString As String

    ''' <summary>
    ''' These values go straight into LogEntry.Priority, so the gaps are kept: Low is 1, Medium
    ''' 3, High 5.
    ''' </summary>
    Public Enum Priority
        Unspecified = 0
        Low = 1
        Medium = 3
        High = 5
    End Enum

    Public Property Name() As String
        Get
            Return logFolderName
        End Get
        Set(ByVal value As String)
            logFolderName = value
            Try
                ' DatePart below reads the date parts back out of this formatted string.
                Dim tempDateString As String = Now.ToString(Thread.CurrentThread.CurrentCulture)
                ' The folder stamp is yymmdd: a two-digit year, then the month and day padded,
                ' so month 7 and day 3 give "0703" after the year.
                DateString = Right(DatePart("yyyy", tempDateString), 2) & _
                             PadNumber(DatePart("m", tempDateString)) & _
                             PadNumber(DatePart("d", tempDateString))

                ' The day is fixed here when Name is set. A log left open past midnight keeps
                ' writing into this folder until Name is set again.
                MkDir(logFolderName & IO.Path.DirectorySeparatorChar & DateString)


            Catch e As IO.IOException
                ' An existing folder surfaces as an IOException. It is reported and the setter
                ' carries on.
                TGWriteLine("Log.vb: Write " & e.Message & " This is because the folder was already created.")
            Finally
                ' This runs even after a caught folder error, so every Name assignment leaves
                ' a start marker in the current hour's file.
                Write(vbCrLf & ">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>" & vbCrLf & "Start Log")
            End Try
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <param name="logName">Directory path to be used to create a log file to</param>
    Public Sub New(ByVal logName As String)
        ' This goes through the property so the dated folder is created and the start marker
        ' written.
        Name = logName
    End Sub

    ''' <summary>
    ''' This method adds text lines to our custom log file (flat text file).
    ''' </summary>
    ''' <param name="textMessage">String that contains message to be written.</param>
    <Description(1, "This method adds text lines to our custom log file (flat text file).")> _
    Public Sub Write(ByVal textMessage As String)

        SyncLock WriteLock

            If logFolderName.Length = 0 Then
                Throw New TGException("Log.vb: Write Exception You must specify a log file name.")
            End If

            'Concatenate the name with the filename
            Dim sFileName As String = logFolderName & "\" & DateString & "\" & IO.Path.GetFileName(logFolderName) & "-" & DateString & "-" & PadNumber(DatePart("h", Now)) & ".txt"
            ' The path above gives one text file per hour, folder\yymmdd\folder-yymmdd-hh.txt,
            ' with hour 9 written as 09. The hour comes from the clock and the day from
            ' DateString.
            Dim FileNum As Integer = FreeFile()

            Try
                Dim tempString As String = Now.ToString(Thread.CurrentThread.CurrentCulture)
                ' The line header holds only minutes and seconds, e.g. 05:09, because the hour
                ' is already in the file name.
                Dim temporalMessageHeader As String = PadNumber(DatePart("n", tempString)) & ":" & PadNumber(DatePart("s", tempString))
                FileOpen(FileNum, sFileName, OpenMode.Append)

                'Check to see if we have more than on liner
                If InStr(textMessage, vbCrLf) > 0 Then
                    ' Multi-line text is written as a bracketed block with the same timestamp
                    ' on each line, so one call stays grouped in the file.
                    Dim msgSplit() As String = Split(textMessage, vbCrLf)
                    PrintLine(FileNum, "[")
                    Dim i As String
                    For Each i In msgSplit
                        PrintLine(FileNum, temporalMessageHeader & "  " & i)
                    Next
                    PrintLine(FileNum, "]")
                Else
                    PrintLine(FileNum, temporalMessageHeader & "  " & textMessage)
                End If

            Catch a As ArgumentException
                ' Argument and IO errors are reported and swallowed. Anything else propagates
                ' after the file is closed.
                TGWriteLine("Log.vb: Write Exception " & a.Message)
            Catch e As IO.IOException
                TGWriteLine("Log.vb: Write Exception " & e.Message)
            Finally
                ' The file number is released on every path, so the next call can reopen the
                ' file in append mode.
                FileClose(FileNum)
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' This method adds binary objects to a custom log file (flat binary file).
    ''' </summary>
    ''' <param name="itemToSave">Object to be saved</param>
    <Description(1, "This method adds binary objects to a custom log file (flat binary file).")> _
    Public Sub SaveToBinaryFormat(ByVal itemToSave As Object)

        ' This shares Write's lock, so text and binary writes on one instance never run at the
        ' same time.
        SyncLock WriteLock

            'Concatenate the name with the filename
            Dim sFileName As String = logFolderName & "\" & DateString & "\" & IO.Path.GetFileName(logFolderName) & "-" & DateString & "-" & PadNumber(DatePart("h", Now)) & ".dat"

            ' The file is opened outside the Try, so a failure to open reaches the caller. A
            ' second save in the same hour is added after the first.
            Dim binFile As IO.FileStream = New System.IO.FileStream(sFileName, IO.FileMode.Append, IO.FileAccess.Write)

            Try
                ' Only a TGMsgClass works here. Any other object fails at this conversion or
                ' at .Hash, and those exceptions are not caught. Only the Hash is serialized.
                Dim msgToSave As TGMsgClass = itemToSave
                Dim bf As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = _
                        New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()

                bf.Serialize(binFile, msgToSave.Hash)

            Catch e As System.Runtime.Serialization.SerializationException
                TGWriteLine("Log.vb: SaveToBinaryFormat Exception " & e.Message)
            Finally
                If Not binFile Is Nothing Then binFile.Close()
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Simple helper function to prefix single digits with a zero.
    ''' </summary>
    ''' <param name="inNumber">Input number to pad</param>
    ''' <returns>String of a two-digit length</returns>
    <Description(1, "Simple helper function to prefix single digits with a zero.")> _
    Public Shared Function PadNumber(ByVal inNumber As Object) As String
        ' Only a one-character result gets a leading zero, so 7 becomes "07", while 12 and an
        ' empty string pass through unchanged.
        Dim workWith As String = CStr(inNumber)
        If Len(workWith) = 1 Then
            Return "0" & workWith
        Else
            Return workWith
        End If
    End Function

    ''' <summary>
    ''' This method uses the Enterprise Library logging block to log a game daemon communication message.
    ''' </summary>
    ''' <param name="textMessage">A text message to log.</param>
    ''' <param name="senderId">The game Id.</param>
    <Description(1, "This method uses the Enterprise Library logging block to log a game daemon communication message.")> _
    Public Shared Sub GameStatusToEventLog(ByVal textMessage As String, ByVal senderId As String)
        GameStatusToEventLog(textMessage, senderId, Nothing)
    End Sub

    ''' <summary>
    ''' This method uses the Enterprise Library logging block to log a game daemon status message.
    ''' </summary>
    ''' <param name="textMessage">A text message to log.</param>
    ''' <param name="senderId">The game Id.</param>
    ''' <param name="itemToSave">A hashtable of values to be logged.</param>
    ''' <remarks>Use the itemToSave property to log all of the values in a hashtable.</remarks>
    <Description(1, "This method uses the Enterprise Library logging block to log a game daemon status message."), _
     Remarks("Use the itemToSave property to log all of the values in a hashtable.")> _
    Public Shared Sub GameStatusToEventLog(ByVal textMessage As String, ByVal senderId As String, ByVal itemToSave As IDictionary)
        Dim eventLogEntry As New LogEntry
        With eventLogEntry
            ' This is the millisecond of the current time, 0 to 999, so ids repeat and do not
            ' identify an entry.
            .EventId = Now.Millisecond
            ' The thread-name field carries the sender id, not the name of the running thread.
            .ManagedThreadName = senderId
            .Title = "Reserved"
            .Message = textMessage
            .Category = "Game Status"
            .Severity = Severity.Information
            .Priority = Priority.Medium

            If Not itemToSave Is Nothing Then
                .ExtendedProperties = itemToSave
            End If
        End With

        WriteToEventLog(eventLogEntry)
    End Sub

    ''' <summary>
    ''' This method uses the Enterprise Library logging block to log a game daemon communication message.
    ''' </summary>
    ''' <param name="textMessage">A text message to log.</param>
    ''' <param name="senderId">The game Id.</param>
    <Description(1, "This method uses the Enterprise Library logging block to log a game daemon communication message.")> _
    Public Shared Sub GameMessageToEventLog(ByVal textMessage As String, ByVal senderId As String)
        GameMessageToEventLog(textMessage, senderId, Nothing)
    End Sub

    ''' <summary>
    ''' This method uses the Enterprise Library logging block to log a game daemon communiation message.
    ''' </summary>
    ''' <param name="textMessage">A text message to log.</param>
    ''' <param name="senderId">The game Id.</param>
    ''' <param name="itemToSave">A hashtable of values to be logged.</param>
    ''' <remarks>Use the itemToSave property to log all of the values in a hashtable.</remarks>
    <Remarks("Use the itemToSave property to log all of the values in a hashtable."), _
     Description(1, "This method uses the Enterprise Library logging block to log a game daemon communiation message.")> _
    Public Shared Sub GameMessageToEventLog(ByVal textMessage As String, ByVal senderId As String, ByVal itemToSave As IDictionary)
        Dim eventLogEntry As New LogEntry
        With eventLogEntry
            .EventId = Now.Millisecond
            .ManagedThreadName = senderId
            .Title = "Reserved"
            .Message = textMessage
            .Category = "Game Communication"
            .Severity = Severity.Information
            .Priority = Priority.Low

            If Not itemToSave Is Nothing Then
                .ExtendedProperties = itemToSave
            End If
        End With

        WriteToEventLog(eventLogEntry)
    End Sub

    ''' <summary>
    ''' This method uses the Enterprise Library logging block to log the specified text message.
    ''' </summary>
    ''' <param name="textMessage">A text message to log.</param>
    ''' <param name="senderId">The current thread name.</param>
    <Description(1, "This method uses the Enterprise Library logging block to log the specified text message.")> _
    Public Shared Sub WriteToEventLog(ByVal textMessage As String, ByVal senderId As String)
        WriteToEventLog(textMessage, senderId, Nothing)
    End Sub

    ''' <summary>
    ''' This method uses the Enterprise Library logging block to log the specified text message.
    ''' </summary>
    ''' <param name="textMessage">A text message to log.</param>
    ''' <param name="senderId">The current thread name.</param>
    ''' <param name="itemToSave">A hashtable of values to be logged.</param>
    ''' <remarks>Use the itemToSave property to log all of the values in a hashtable.</remarks>
    <Description(1, "This method uses the Enterprise Library logging block to log the specified text message."), _
     Remarks("Use the itemToSave property to log all of the values in a hashtable.")> _
    Public Shared Sub WriteToEventLog(ByVal textMessage As String, ByVal senderId As String, ByVal itemToSave As IDictionary)
        Dim eventLogEntry As New LogEntry
        With eventLogEntry
            .EventId = Now.Millisecond
            .ManagedThreadName = senderId
            .Title = "Reserved"
            .Message = textMessage
            .Category = "General"
            .Severity = Severity.Information
            .Priority = Priority.Medium

            'Add the values to the log entry if needed.
            If Not itemToSave Is Nothing Then
                .ExtendedProperties = itemToSave
            End If
        End With

        ' The category is chosen from the first five characters, matched case-sensitively.
        ' Prefixes must be exactly five characters, including the space in "TCP :". "ERROR"
        ' has no colon, so it matches any text starting with ERROR.
        Select Case Left(textMessage, 5)
            Case "JOIN:"
                eventLogEntry.Category = "Security"
            Case "DROP:"
                eventLogEntry.Category = "Security"
            Case "TCP :"
                eventLogEntry.Category = "Client Communication"
                eventLogEntry.Priority = Log.Priority.Low
            Case "MSMQ:"
                eventLogEntry.Category = "Server Communication"
                eventLogEntry.Priority = Log.Priority.Low
            Case "GAME:"
                eventLogEntry.Category = "Game Communication"
                eventLogEntry.Priority = Log.Priority.Low
            Case "ERROR"
                eventLogEntry.Category = "Security"
                eventLogEntry.Severity = Severity.Error
                eventLogEntry.Priority = Log.Priority.High
            ' MISC, LOCK and CACHE prefixes, like any unmatched text, keep the General
            ' category and Medium priority set above.
            Case "MISC:"

            Case "LOCK:"

            Case "CACHE"

        End Select

        WriteToEventLog(eventLogEntry)
    End Sub

    ''' <summary>
    ''' This method uses the Enterprise Library logging block to write messages to the specified sink.
    ''' </summary>
    ''' <param name="logIt">A LogEntry object to be logged.</param>
    <Description(1, "This method uses the Enterprise Library logging block to write messages to the specified sink.")> _
    Public Shared Sub WriteToEventLog(ByVal logIt As LogEntry)
        ' Only configuration, missing-file and Win32 errors are reported through TGWriteLine
        ' and dropped. Other exceptions from the logging block reach the caller.
        Try
            Logger.Write(logIt)
        Catch eCfg As System.Configuration.ConfigurationException
            TGWriteLine("Log.vb: Exception " & eCfg.Message)
        Catch eFn As IO.FileNotFoundException
            TGWriteLine("Log.vb: Exception " & eFn.Message)
        Catch eWin As System.ComponentModel.Win32Exception
            TGWriteLine("Log.vb: Exception " & eWin.Message)

        End Try

    End Sub
End Class
