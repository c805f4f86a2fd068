Imports EVDEFEN.Base
Imports System.IO
Imports System.Reflection


Namespace Global.ClientInfo
Module ClientInfoModule
    Private Function GetAppName() As String
        ' FileVersionInfo.FileName gives the name of the file the version data was read from, so
        ' the result is the executing assembly's file and not a product title.
        Return FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileName
    End Function

    Private Function GetAppVersion() As String
        ' FileVersion is the string from the file's version resource and can be Nothing when the
        ' assembly carries no such resource.
        Return FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
    End Function

    ''' <summary>
    ''' Maps Environment.OSVersion to a display name: Win32Windows keys on the minor version (0, 10,
    ''' 90), Win32NT on the major version, and NT 6 or later falls back to VersionString; any other
    ''' platform, or an unlisted 9x minor, returns Nothing.
    ''' </summary>
    Private Function GetOS() As String
        Dim OS As String = Nothing
        Dim Version As System.OperatingSystem = Environment.OSVersion
        Select Case Version.Platform
            Case PlatformID.Win32Windows
                Select Case Version.Version.Minor
                    Case 0
                        OS = "Windows 95"
                    Case 10
                        ' Build 2222 of version 4.10 is named Second Edition; every other 4.10
                        ' build is reported as plain Windows 98.
                        Select Case Version.Version.Build
                            Case 2222
                                OS = "Windows 98 Second Edition"
                            Case Else
                                OS = "Windows 98"
                        End Select
                    Case 90
                        OS = "Windows Me"
                End Select
            Case PlatformID.Win32NT
                Select Case Version.Version.Major
                    Case 3
                        OS = "Windows NT 3.51"
                    Case 4
                        OS = "Windows NT 4.0"
                    Case 5
                        ' Only 5.0 is named Windows 2000; any other 5.x minor, such as 5.1 or 5.2,
                        ' is reported as Windows XP.
                        If Version.Version.Minor = 0 Then
                            OS = "Windows 2000"
                        Else
                            OS = "Windows XP"
                        End If
                    Case Else
                        OS = Version.VersionString
                End Select
        End Select
        Return OS
    End Function

    Private Function GetAccount() As String
        Dim ret As String = Nothing
        Try
            Dim result As Object = Nothing
            ' LocalUserAppDataPath ends in company, product and version folders; the two cuts
            ' below step up to the company folder. For example, "C:\L\Co\App\1.0" becomes
            ' "C:\L\Co\App" and then "C:\L\Co\" with the trailing backslash kept for the append.
            Dim path As String = System.Windows.Forms.Application.LocalUserAppDataPath
            path = path.Substring(0, path.LastIndexOf("\"c))
            path = path.Substring(0, path.LastIndexOf("\"c) + 1)
            path = path & "PelraLin Client\"
            Dim PrefsFile As String = path & "gui.prefs"

            ' A missing file returns early with the full path in the message, so no stream is
            ' opened.
            If Not File.Exists(PrefsFile) Then
                Return "Could not Retrieve Account, gui.prefs does not exist in: " & PrefsFile
            End If

            Dim bformatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            ' The formatter resolves the types it reads through TGSerializationBinder.
            bformatter.Binder = New TGSerializationBinder()
            Dim stream As New System.IO.FileStream(PrefsFile, System.IO.FileMode.Open)
            Try
                If ret Is Nothing Then
                    Try
                        ' Only these four exception types become specific messages; any other
                        ' exception leaves this block and reaches the outer Catch.
                        result = bformatter.Deserialize(stream)
                    Catch eNull As System.ArgumentNullException
                        ret = "Could not Retrieve Account, gui.prefs could not be Deserialized. The serializationStream is a null reference"
                    Catch eArg As System.ArgumentException
                        ret = "Could not Retrieve Account, gui.prefs could not be Deserialized. ArgumentException"
                    Catch eSer As System.Runtime.Serialization.SerializationException
                        ret = "Could not Retrieve Account, gui.prefs could not be Deserialized"
                    Catch eSec As System.Security.SecurityException
                        ret = "Could not Retrieve Account, gui.prefs could not be Deserialized. The caller does not have the required permission"
                    End Try

                    If ret Is Nothing Then
                        ' The check is on the exact type, so a class derived from Hashtable is
                        ' rejected. A Nothing result throws here and ends in the outer Catch.
                        If result.GetType Is GetType(Hashtable) Then
                            Dim hash As Hashtable = CType(result, Hashtable)
                            If hash.Contains("LoginData") Then
                                ' If LoginData holds something other than a Hashtable, the cast
                                ' throws and the outer Catch reports it as an open failure.
                                Dim loginhash As Hashtable = CType(hash.Item("LoginData"), Hashtable)
                                If loginhash.Contains("Name") Then
                                    ret = loginhash.Item("Name").ToString
                                Else
                                    ret = "Could not Retrieve Account, missing 'Name' in LoginData"
                                End If
                            Else
                                ret = "Could not Retrieve Account, missing 'LoginData' in gui.prefs"
                            End If
                        Else
                            ret = "Could not Retrieve Account, gui.prefs didn't contain a hashtable"
                        End If
                    End If
                End If

                If stream IsNot Nothing Then
                    stream.Close()
                End If
            Finally
                stream.Close()
            End Try
        Catch
            ' Catches everything left, including open, cast and null failures, so GetAccount
            ' returns a message string instead of throwing.
            ret = "Could not Retrieve Account, gui.prefs could not be opened"
        End Try

        Return ret
    End Function

End Module
End Namespace
