Option Explicit On
Imports System
Imports System.Environment
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Windows.Forms


''' <summary>
''' Groups Kernel32 declarations for named synchronisation objects, shared memory and timing, plus
''' helpers that read and write plain 'key = value' text files.
''' </summary>
<Description(0, "...")> _
Public Class NativeMethods
#Region "Win32 APIs"
#Region "Constants"
    ''' <summary>
    ''' INFINITE as a wait timeout waits with no limit. The WAIT_* values are what
    ''' WaitForSingleObject and WaitForMultipleObjects return: WAIT_OBJECT_0 plus the index of a
    ''' signalled handle, WAIT_ABANDONED_0 plus the index of a mutex whose owner exited while
    ''' holding it, WAIT_TIMEOUT, or WAIT_FAILED.
    ''' </summary>
    Friend Const INFINITE As Integer = -1
    Friend Const WAIT_FAILED As Integer = -1
    Friend Const WAIT_TIMEOUT As Long = 258&
    Friend Const WAIT_ABANDONED_0 = 128&
    Friend Const WAIT_ABANDONED_1 = 129&
    Friend Const WAIT_OBJECT_0 As Long = 0&
    Friend Const WAIT_OBJECT_1 As Long = WAIT_OBJECT_0 + 1
    Friend Const WAIT_IO_COMPLETION As Long = 192&

    ''' <summary>
    ''' Access masks passed as dwDesiredAccess to OpenMutex and OpenEvent. SYNCHRONIZE is the right
    ''' a handle needs before it can be passed to the wait functions.
    ''' </summary>
    Friend Const MUTEX_MODIFY_STATE As Long = 1
    Friend Const MUTEX_ALL_ACCESS As Long = 2031617
    Friend Const DELETE As Integer = &H10000
    Friend Const READ_CONTROL As Integer = &H20000
    Friend Const WRITE_DAC As Integer = &H40000
    Friend Const WRITE_OWNER As Integer = &H80000
    Friend Const SYNCHRONIZE As Long = &H100000
    Friend Const EVENT_MODIFY_STATE As Long = 2
    Friend Const SEMAPHORE_ALL_ACCESS As Long = 2031619
    Friend Const PAGE_READWRITE As Integer = &H4
    Friend Const FILE_MAP_ALL_ACCESS As Integer = 983071
    ''' <summary>
    ''' Set to 0, the null handle that the Create and Open functions below return when they fail, so
    ''' their results can be tested against it directly.
    ''' </summary>
    Friend Const INVALID_HANDLE_VALUE As Integer = 0

    ''' <summary>
    ''' ERROR_ALREADY_EXISTS is the last-error value CreateMutex, CreateEvent and CreateFileMapping
    ''' leave when a named object already existed; they still return a valid handle to that existing
    ''' object.
    ''' </summary>
    Friend Const ERROR_ALREADY_EXISTS As Long = 183&
    Friend Const ERROR_FILE_NOT_FOUND As Integer = 2
    Friend Const ERROR_ACCESS_DENIED As Integer = 5
    Friend Const ERROR_INVALID_HANDLE As Integer = 6
    Friend Const ERROR_INSUFFICIENT_BUFFER As Integer = 122
    Friend Const ERROR_UNKNOWN_REVISION As Integer = 1305
    Friend Const ERROR_INVALID_PARAMETER As Integer = 87
    Friend Const ERROR_NONE_MAPPED As Integer = 1332
#End Region

    ''' <summary>
    ''' A manual-reset event stays signalled after SetEvent until ResetEvent is called, while an
    ''' auto-reset event clears itself after releasing one waiter.
    ''' </summary>
    Friend Declare Function ResetEvent Lib "Kernel32" Alias "ResetEvent" ( _
        ByVal handle As IntPtr) As Boolean

    Friend Declare Function SetEvent Lib "Kernel32" Alias "SetEvent" ( _
        ByVal handle As IntPtr) As Boolean

    ''' <summary>
    ''' Declared Auto, so the runtime binds the wide-character entry point on NT-based Windows and
    ''' marshals lpName to match. True for bInitialOwner makes the calling thread own the mutex
    ''' until ReleaseMutex.
    ''' </summary>
    Friend Declare Auto Function CreateMutex Lib "Kernel32" Alias "CreateMutex" ( _
        ByVal lpEventAttributes As IntPtr, _
        ByVal bInitialOwner As Boolean, _
        ByVal lpName As String) As IntPtr

    Friend Declare Auto Function OpenMutex Lib "Kernel32" Alias "OpenMutex" ( _
        ByVal dwDesiredAccess As Integer, _
        ByVal bInheritHandle As Boolean, _
        ByVal lpName As String) As IntPtr

    Friend Declare Auto Function CreateEvent Lib "Kernel32" Alias "CreateEvent" ( _
        ByVal lpEventAttributes As IntPtr, _
        ByVal bManualReset As Boolean, _
        ByVal bInitialState As Boolean, _
        ByVal lpName As String) As IntPtr

    Friend Declare Auto Function OpenEvent Lib "Kernel32" Alias "OpenEvent" ( _
        ByVal dwDesiredAccess As Integer, _
        ByVal bInheritHandle As Boolean, _
        ByVal lpName As String) As IntPtr

    Friend Declare Function ReleaseMutex Lib "Kernel32" Alias "ReleaseMutex" ( _
        ByVal handle As IntPtr) As Boolean

    Friend Declare Function WaitForSingleObject Lib "Kernel32" Alias "WaitForSingleObject" ( _
        ByVal handle As IntPtr, _
        ByVal timeout As Integer) As Integer

    ''' <summary>
    ''' nCount must equal the number of handles in lpHandles and can be at most 64. With bWaitAll
    ''' False, the return is WAIT_OBJECT_0 plus the lowest signalled index: with three handles, a
    ''' return of 2 points at lpHandles(2).
    ''' </summary>
    Friend Declare Function WaitForMultipleObjects Lib "Kernel32" Alias "WaitForMultipleObjects" ( _
        ByVal nCount As Integer, _
        ByVal lpHandles() As IntPtr, _
        ByVal bWaitAll As Boolean, _
        ByVal dwMilliseconds As Integer) As Integer

    ''' <summary>
    ''' The 64-bit maximum size is split across the High and Low arguments; a 1 MB mapping passes 0
    ''' and 1048576. Each handle from this or the other Create and Open functions is released with
    ''' CloseHandle.
    ''' </summary>
    Friend Declare Auto Function CreateFileMapping Lib "kernel32" Alias "CreateFileMapping" ( _
       ByVal hFile As IntPtr, _
       ByVal lpAttributes As IntPtr, _
       ByVal flProtect As Integer, _
       ByVal dwMaximumSizeHigh As Integer, _
       ByVal dwMaximumSizeLow As Integer, _
       ByVal lpName As String) As IntPtr

    Friend Declare Auto Function OpenFileMapping Lib "kernel32" Alias "OpenFileMapping" ( _
       ByVal dwDesiredAccess As Integer, _
       ByVal bInheritHandle As Boolean, _
       ByVal lpName As String) As IntPtr

    ''' <summary>
    ''' A dwNumBytesToMap of 0 maps from the offset to the end of the mapping. The returned address
    ''' stays valid until UnmapViewOfFile is called on it.
    ''' </summary>
    Friend Declare Function MapViewOfFile Lib "kernel32" Alias "MapViewOfFile" ( _
       ByVal hFileMappingObject As IntPtr, _
       ByVal dwDesiredAccess As Integer, _
       ByVal dwFileOffsetHigh As Integer, _
       ByVal dwFileOffsetLow As Integer, _
       ByVal dwNumBytesToMap As Integer) As IntPtr

    Friend Declare Function UnmapViewOfFile Lib "kernel32" Alias "UnmapViewOfFile" ( _
       ByVal lpBaseAddress As IntPtr) As Boolean

    Friend Declare Function CloseHandle Lib "kernel32" Alias "CloseHandle" ( _
       ByVal handle As IntPtr) As Boolean

    ''' <summary>
    ''' Elapsed seconds are the difference of two counter readings divided by the frequency.
    ''' Readings 2,500,000 apart at 10,000,000 ticks per second are 0.25 seconds.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="QueryPerformanceCounter")> _
    Friend Shared Function QueryPerformanceCounter(ByRef value As Long) As Boolean
    End Function

    <DllImport("Kernel32.dll", EntryPoint:="QueryPerformanceFrequency")> _
    Friend Shared Function QueryPerformanceFrequency(ByRef value As Long) As Boolean
    End Function


    Friend Declare Function LocalFree Lib "kernel32" Alias "LocalFree" (ByVal hMem As IntPtr) As IntPtr

    Friend Declare Function GlobalAlloc Lib "kernel32" Alias "GlobalAlloc" (ByVal uFlags As Integer, ByVal dwBytes As Integer) As IntPtr

#End Region

    ''' <summary>
    ''' Returns the folder one level above Application.LocalUserAppDataPath, keeping the trailing
    ''' separator: '...\Company\Product\Last' becomes '...\Company\Product\'. A path with no
    ''' separator gives LastIndexOf -1, so the result is an empty string.
    ''' </summary>
    Public Shared Function GetLocalUserProfilePath() As String
        'Local = C:\Documents and Settings\ theuser\Local Settings\Application Data\
        'Roaming = C:\Documents and Settings\ theuser\
        '(dirname separator)

        Dim s As String
        s = Application.LocalUserAppDataPath

        'Strip off the extra subdir that Window sticks in there for us if we are using the running folder
        s = s.Substring(0, s.LastIndexOf(Path.DirectorySeparatorChar) + 1)

        Return s
    End Function

    ''' <summary>
    ''' Matches only by key across the whole file; lpApplicationName is never consulted. The first
    ''' line whose trimmed text before '=' equals lpKeyName exactly, case-sensitively, wins. The
    ''' return is the length of whatever ends up in lpReturnedString.
    ''' </summary>
    Public Shared Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal lpFileName As String) As Long
        Dim line As String
        Dim sr As StreamReader

        ' Set first so that a missing file, a read error or an absent key all leave lpDefault as
        ' the result.
        lpReturnedString = lpDefault

        Try

            sr = New StreamReader(lpFileName, True)
            line = sr.ReadLine

            While Not line Is Nothing
                ' Only the text between the first and second '=' is kept, so 'name = a=b' yields
                ' 'a'. A matching line with no '=' makes split(1) throw into the empty Catch,
                ' which leaves the default.
                Dim split() As String = line.Split("=".ToCharArray())

                If split(0).Trim() = lpKeyName Then
                    lpReturnedString = split(1).Trim()
                    Exit While
                End If
                line = sr.ReadLine
            End While

            sr.Close()
        Catch ex As Exception
        Finally
            ' sr is still Nothing if the constructor threw, and closing an already-closed reader
            ' does nothing.
            If Not sr Is Nothing Then sr.Close()
        End Try

        GetPrivateProfileString = lpReturnedString.Length
    End Function

    ''' <summary>
    ''' Rewrites the file with the key set to lpString.Trim() and keeps all other lines unchanged.
    ''' Like the reader, it ignores lpApplicationName. Returns the length of the trimmed value.
    ''' </summary>
    Public Shared Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByRef lpString As String, ByVal lpFileName As String) As Long
        Dim filecontents As String
        Dim line As String
        Dim sw As StreamWriter
        Dim sr As StreamReader
        Dim returnvalue As Long = 0

        ' The whole file is read and the reader closed before the writer reopens it with append
        ' False, which truncates it. The file must already exist, since this read is outside the
        ' Try and its exception reaches the caller.
        sr = New StreamReader(lpFileName, True)
        filecontents = sr.ReadToEnd
        sr.Close()

        sw = New StreamWriter(lpFileName, False)
        Dim lines As New StringReader(filecontents)
        Dim found As Boolean = False
        Try

            'Now, go through each line and look for the keyname
            line = lines.ReadLine
            While Not line Is Nothing
                Dim split() As String = line.Split("=".ToCharArray())

                ' Every matching line is replaced, not only the first. Each is rewritten as 'key =
                ' value', so the original spacing and any text after a second '=' are lost.
                If split(0).Trim() = lpKeyName Then
                    'Write the value
                    sw.WriteLine(split(0).Trim() & " = " & lpString.Trim())
                    found = True
                Else
                    'Write the line given
                    sw.WriteLine(line)
                End If
                line = lines.ReadLine
            End While
            'A key not yet in the file is added at its end
            If Not found Then sw.WriteLine(lpKeyName & " = " & lpString.Trim())
        Finally
            sw.Close()
        End Try
        lines.Close()

        returnvalue = lpString.Trim().Length
        Return returnvalue
    End Function

End Class
