Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Threading
Imports EVDEFEN.Base.ErrorManagement

Public Module Reporter
    Public Delegate Sub ApplicationMain()

    ''' <summary>
    ''' Attaches both handlers before appMain runs, so exceptions raised during startup are also
    ''' reported. Exceptions on other threads go through the AppDomain event, exceptions in WinForms
    ''' message handling go through ThreadException, and exceptions thrown straight out of appMain
    ''' are caught here. All three routes end in HandleUnhandledException.
    ''' </summary>
    Public Sub TGExceptionHandling(ByVal appMain As ApplicationMain)
        Try
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
            AddHandler Application.ThreadException, AddressOf OnGuiUnhandledException

            appMain()
        Catch e As Exception
            HandleUnhandledException(e)
        End Try
    End Sub

    Private Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' ExceptionObject is typed Object because the runtime may report a thrown object that is
        ' not an Exception, which is why the shared handler takes Object.
        HandleUnhandledException(e.ExceptionObject)
    End Sub

    Private Sub OnGuiUnhandledException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        HandleUnhandledException(e.Exception)
    End Sub

    Private Sub HandleUnhandledException(ByVal o As Object)
        Dim e As Exception
        e = o
        Dim s As String = ""

        ' For an Exception, the report holds the type, the message and ToString, which includes
        ' the stack trace and inner exceptions. The other branch writes only the type and
        ' ToString.
        If TypeOf o Is Exception Then
            s = s + "Exception = " + e.GetType().ToString() + vbNewLine
            s = s + "Message = " + e.Message + vbNewLine
            s = s + "FullText = " + e.ToString() + vbNewLine
        Else
            s = s + "Exception = " + o.GetType().ToString() + vbNewLine
            s = s + "FullText = " + o.ToString() + vbNewLine
        End If

        ' The order matters: the log is written before the dialog, and MessageBox.Show blocks, so
        ' IsAborting is only set after the user dismisses the message.
        ReportError(s)
        MessageBox.Show("A problem has occurred and the game is shutting down.", "PelraLin Error")
        IsAborting = True
    End Sub

    ''' <summary>
    ''' Appends one error record to ErrorLog.txt in the game folder. If the file cannot be opened
    ''' but already exists, the old log is renamed with a GUID suffix and a single retry is made on
    ''' a fresh file. When neither attempt works, the method returns without logging and without
    ''' throwing for the listed file errors.
    ''' </summary>
    Public Sub ReportError(ByVal message As String)
        'Find path to pelralin folder, first try the registry
        Dim RootPath As String = Nothing
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim regKeyTG As Microsoft.Win32.RegistryKey
        Dim regKeyClient As Microsoft.Win32.RegistryKey

        ' A missing key at any of the three levels leaves RootPath as Nothing. Each opened key is
        ' closed inner-first before leaving its block.
        regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE")
        If Not (regKey Is Nothing) Then
            regKeyTG = regKey.OpenSubKey("PelraLin")
            If Not (regKeyTG Is Nothing) Then
                regKeyClient = regKeyTG.OpenSubKey("Client")
                If Not (regKeyClient Is Nothing) Then
                    ' GetValue returns Nothing when the value is absent, which selects the
                    ' StartupPath fallback below. A non-string value is converted implicitly.
                    RootPath = regKeyClient.GetValue("RootPath")
                    regKeyClient.Close()
                End If
                regKeyTG.Close()
            End If
            regKey.Close()
        End If

        'Else, assume we're running in the root directory of the game
        If (RootPath Is Nothing) Then
            ' StartupPath normally has no trailing separator. For example, C:\Games\PelraLin
            ' becomes C:\Games\PelraLin\ on the next line, giving C:\Games\PelraLin\ErrorLog.txt.
            RootPath = Application.StartupPath
        End If

        'Make sure path ends with backslash
        If Not (RootPath.EndsWith("\")) Then RootPath += "\"

        'Try to open a stream writer
        Dim w As StreamWriter = Nothing
        Try
            ' The True argument appends, and creates the file if it is absent. Each listed failure
            ' leaves w as Nothing, which triggers the rename-and-retry path below. Exception types
            ' not listed here propagate to the caller.
            w = New StreamWriter(RootPath + "ErrorLog.txt", True)
        Catch UnauthorizedAccessException_e As UnauthorizedAccessException
            ' Failure
        Catch ArgumentException_e As ArgumentException
            ' Failure
        Catch ArgumentNullException_e As ArgumentNullException
            ' Failure
        Catch DirectoryNotFoundException_e As DirectoryNotFoundException
            ' Failure
        Catch IOException_e As IOException
            ' Failure
        Catch PathTooLongException_e As PathTooLongException
            ' Failure
        Catch SecurityException_e As System.Security.SecurityException
            ' Failure
        End Try

        'If stream writer is null, means we couldn't open the file for appending
        'if it's because the file exists, move it
        If (w Is Nothing) AndAlso File.Exists(RootPath + "ErrorLog.txt") Then
            Try
                ' A new GUID per move keeps renamed logs from colliding, e.g. ErrorLog-<guid>.txt.
                ' If the rename fails, nothing is logged for this error.
                File.Move(RootPath + "ErrorLog.txt", RootPath + "ErrorLog-" + Guid.NewGuid.ToString() + ".txt")
            Catch IOException_e As IOException
                'something weird happened - can't move file to this filename?
                Return
            Catch ArgumentNullException_e As ArgumentNullException
                'something weird happened - Target file name is a null reference
                Return
            Catch ArgumentException_e As ArgumentException
                'something weird happened - Target file name is an empty string.Or Target file name has a file or directory with the same name already exists.
                Return
            Catch UnauthorizedAccessException_e As UnauthorizedAccessException
                'something weird happened - The caller does not have the required permission
                Return
            Catch FileNotFoundException_e As FileNotFoundException
                'something weird happened - The file specified in sourceFileName does not exist
                Return
            Catch PathTooLongException_e As PathTooLongException
                'something weird happened - will throw if source or target file name exceeds the system-defined maximum length
                Return
            Catch DirectoryNotFoundException_e As DirectoryNotFoundException
                'something weird happened - The specified path is invalid (for example, it is on an unmapped drive)
                Return
            Catch NotSupportedException_e As NotSupportedException
                'something weird happened - An attempt was made to move a file to a different volume
                Return
            End Try

            'Try again
            Try
                ' The old log has been moved away, so this attempt creates a new ErrorLog.txt.
                w = New StreamWriter(RootPath + "ErrorLog.txt", True)
            Catch UnauthorizedAccessException_e As UnauthorizedAccessException
                ' Failure
                Return
            Catch ArgumentException_e As ArgumentException
                ' Failure
                Return
            Catch ArgumentNullException_e As ArgumentNullException
                ' Failure
                Return
            Catch DirectoryNotFoundException_e As DirectoryNotFoundException
                ' Failure
                Return
            Catch IOException_e As IOException
                ' Failure
                Return
            Catch PathTooLongException_e As PathTooLongException
                ' Failure
                Return
            Catch SecurityException_e As System.Security.SecurityException
                ' Failure
                Return
            End Try
        End If

        'if our stream writer is available, dump our data there
        If Not (w Is Nothing) Then
            ' Each record is an "<error>" line, one header line whose fields are joined by " || ",
            ' the caller's message, and a closing "<\error>" line written exactly as shown.
            Dim seperator As String = " || "
            ' Finally closes the writer even if building the header throws. That exception still
            ' propagates out of ReportError.
            Try
                w.WriteLine("<error>")
                w.WriteLine("Now = " + Now().ToString() _
                    + seperator + "User = " + GetAccount() _
                    + seperator + "GUIDc = " + GetGuidc() _
                    + seperator + "OSVer = " + GetOS() _
                    + seperator + "AppName = " + GetAppName() _
                    + seperator + "AppVer = " + GetAppVersion())
                w.WriteLine(message)
                w.WriteLine("<\error>")
            Finally
                w.Close()
            End Try
        End If
    End Sub

    Private Function GetAppName() As String
        ' FileVersionInfo.FileName is the full path of the executing assembly file, not just its
        ' name.
        Return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileName
    End Function

    Private Function GetAppVersion() As String
        ' This is the Win32 file version resource, which can differ from the assembly version
        ' returned by VersionCheck.Version.
        Return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion
    End Function

    ''' <summary>
    ''' Maps the platform and version numbers to a display name. Unmatched Win32Windows minors, and
    ''' any platform other than Win32Windows or Win32NT, leave Nothing, which appears as empty text
    ''' in the log header. Win32NT majors other than 3, 4 and 5 fall back to VersionString.
    ''' </summary>
    Private Function GetOS() As String
        Dim osString As String = Nothing
        Dim osInfo As OperatingSystem
        osInfo = Environment.OSVersion

        Select Case osInfo.Platform
            Case PlatformID.Win32Windows
                'Windows 95 OR 98 OR Me
                Select Case osInfo.Version.Minor
                    Case 0
                        osString = "Windows 95"
                    Case 10
                        ' Build 2222 of version 4.10 is the only thing that separates Second
                        ' Edition from the original 98.
                        If osInfo.Version.Build = 2222 Then
                            osString = "Windows 98 Second Edition"
                        Else
                            osString = "Windows 98"
                        End If
                    Case 90
                        osString = "Windows Me"
                End Select

            Case PlatformID.Win32NT
                'Windows NT OR 2000 OR XP
                Select Case osInfo.Version.Major

                    Case 3
                        osString = "Windows NT 3.51"
                    Case 4
                        osString = "Windows NT 4.0"
                    Case 5
                        ' Only minor 0 is singled out, so 5.1 and 5.2 both produce "Windows XP".
                        If osInfo.Version.Minor = 0 Then
                            osString = "Windows 2000"
                        Else
                            osString = "Windows XP"
                        End If
                    Case Else
                        osString = osInfo.VersionString

                End Select
        End Select

        Return osString
    End Function

    ''' <summary>
    ''' Returns either the account name or a diagnostic text, and never throws, because the outer
    ''' Catch takes every exception. That includes a Nothing or non-Hashtable "LoginData" or a
    ''' Nothing "Name" value, all of which end in the generic "could not be opened" message.
    ''' </summary>
    Private Function GetAccount() As String
        Dim fs As IO.Stream = Nothing
        Try
            'Get the application data folder
            Dim filePath As String = Application.LocalUserAppDataPath
            filePath = filePath.Substring(0, filePath.LastIndexOf(Path.DirectorySeparatorChar)) 'The backslash surrounded by application.productname
            filePath = filePath.Substring(0, filePath.LastIndexOf(Path.DirectorySeparatorChar) + 1)
            filePath += "PelraLin Client\" 'The application folder of the launcher

            Dim name As String = filePath + "gui.prefs"
            If Not File.Exists(name) Then
                Return "Could not Retrieve Account, gui.prefs does not exist in: " + name
            End If
            Dim bf As Runtime.Serialization.Formatters.Binary.BinaryFormatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            ' The binder must be set before Deserialize because BinaryFormatter consults it to
            ' resolve each serialized type name.
            bf.Binder = New EVDEFEN.Base.TGSerializationBinder()
            ' FileMode.Open fails if the file vanished after the Exists check. That failure lands
            ' in the outer Catch.
            fs = New FileStream(name, FileMode.Open)

            Dim deserializedData As Object = Nothing
            Try
                deserializedData = bf.Deserialize(fs)
            Catch e As ArgumentNullException

                fs.Close()
                Return "Could not Retrieve Account, gui.prefs could not be Deserialized. The serializationStream is a null reference"
            Catch e As ArgumentException
                fs.Close()
                Return "Could not Retrieve Account, gui.prefs could not be Deserialized. ArgumentException"
            Catch e As System.Runtime.Serialization.SerializationException

                fs.Close()
                Return "Could not Retrieve Account, gui.prefs could not be Deserialized"
            Catch e As System.Security.SecurityException

                fs.Close()
                Return "Could not Retrieve Account, gui.prefs could not be Deserialized. The caller does not have the required permission"
            End Try

            ' The check is for the exact type, so a class derived from Hashtable is rejected too.
            ' Each early return closes the stream itself because there is no Finally.
            If deserializedData.GetType() IsNot GetType(Hashtable) Then
                fs.Close()
                Return "Could not Retrieve Account, gui.prefs didn't contain a hashtable"
            End If

            Dim ht As Hashtable = deserializedData
            If ht.Contains("LoginData") Then
                ' The nested value is converted to Hashtable implicitly. Any other type throws and
                ' is reported by the outer Catch.
                Dim loginData As Hashtable = ht("LoginData")

                If loginData.Contains("Name") Then
                    Dim account As String = loginData("Name").ToString()
                    fs.Close()

                    Return account
                Else
                    fs.Close()
                    Return "Could not Retrieve Account, missing 'Name' in LoginData"

                End If
            Else
                fs.Close()
                Return "Could not Retrieve Account, missing 'LoginData' in gui.prefs"

            End If
        Catch e As Exception
            If fs IsNot Nothing Then fs.Close()
            Return "Could not Retrieve Account, gui.prefs could not be opened"
        End Try
    End Function

    ''' <summary>
    ''' Reads the "GUIDc" entry from comm.prefs in the same launcher folder as GetAccount. Here only
    ''' opening and deserializing are wrapped. Exceptions from the path steps or the hashtable
    ''' handling reach ReportError, where they leave its Try/Finally after the writer is closed.
    ''' </summary>
    Private Function GetGuidc() As String
        'Get the application data folder
        Dim filePath As String = Application.LocalUserAppDataPath
        filePath = filePath.Substring(0, filePath.LastIndexOf(Path.DirectorySeparatorChar)) 'The backslash surrounded by application.productname
        filePath = filePath.Substring(0, filePath.LastIndexOf(Path.DirectorySeparatorChar) + 1)
        filePath += "PelraLin Client\" 'The application folder of the launcher

        Dim name As String = filePath + "comm.prefs"
        If Not File.Exists(name) Then
            Return "Could not Retrieve Guid, comm.prefs does not exist in: " + name
        End If

        Dim bf As Runtime.Serialization.Formatters.Binary.BinaryFormatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        bf.Binder = New EVDEFEN.Base.TGSerializationBinder()
        Dim fs As IO.Stream

        Try
            ' A failed open returns early without a stream to close.
            fs = New FileStream(name, FileMode.Open)
        Catch e As Exception

            Return "Could not Retrieve GUIDc, comm.prefs could not be opened"
        End Try

        Dim deserializedData As Object = Nothing
        Try
            deserializedData = bf.Deserialize(fs)
        Catch e As ArgumentNullException

            fs.Close()
            Return "Could not Retrieve Account, gui.prefs could not be Deserialized. The serializationStream is a null reference"
        Catch e As ArgumentException
            fs.Close()
            Return "Could not Retrieve Account, gui.prefs could not be Deserialized. ArgumentException"
        Catch e As System.Runtime.Serialization.SerializationException

            fs.Close()
            Return "Could not Retrieve Account, gui.prefs could not be Deserialized"
        Catch e As System.Security.SecurityException

            fs.Close()
            Return "Could not Retrieve Account, gui.prefs could not be Deserialized. The caller does not have the required permission"
        Catch e As Exception
            fs.Close()
            Return "Could not Retrieve GUIDc, comm.prefs could not be Deserialized"
        End Try

        ' As in GetAccount, only an exact Hashtable is accepted.
        If deserializedData.GetType() IsNot GetType(Hashtable) Then
            fs.Close()
            Return "Could not Retrieve GUIDc, comm.prefs didn't contain a hashtable"
        End If
        Dim ht As Hashtable = deserializedData
        If ht.Contains("GUIDc") Then

            ' ToString gives the stored GUIDc value as text, whatever its type.
            Dim guidc As String = ht("GUIDc").ToString()
            fs.Close()
            Return guidc
        Else


            fs.Close()
            Return "Could not Retrieve GUIDc, missing 'GUIDc' in comm.prefs"
        End If
    End Function
End Module
