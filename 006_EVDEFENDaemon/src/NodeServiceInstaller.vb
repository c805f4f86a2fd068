' Windows service installer step that runs after the base installation and reconfigures the
' service through the Service Control Manager. It opens the manager, locks its database, opens the
' service by ServiceName, makes it an interactive own-process service, sets a description chosen
' by ServerType and registers failure-recovery actions. A failure in any of the first four steps
' throws and aborts the install, while a failure setting the description or the recovery actions
' is only logged. The Finally block frees the unmanaged action buffer, closes the service and
' manager handles it obtained, and unlocks the database.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Runtime.InteropServices

<Base.Description(Base.DescriptionTarget.ClassTarget, "Our service install code goes in this class because it is the only one that will do a proper job " & _
  "of letting the user know that an error has occurred, if one indeed occurs. It handles the Installer parent " & _
  "class AfterInstall event. Installation will be rolled back if an error occurs.") > _
<RunInstaller(True)> _
Public Class NodeServiceInstaller : Inherits Installer

#Region "Protected Properties"

    ''' <summary>
    ''' Must equal the name the service was registered under; OpenService looks the service up by
    ''' this value, and a mismatch makes that step throw so the install rolls back.
    ''' </summary>
    Protected Property ServiceName() As String
        Get
            Return _ServiceName
        End Get
        Set(ByVal Value As String)
            _ServiceName = Value
        End Set
    End Property

    Protected Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal Value As String)
            _DisplayName = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the description text. Its default is HeartbeatServer, the enum's first member with
    ''' value 0, so an installer that never sets it gets the heartbeat description.
    ''' </summary>
    Protected Property ServerType() As ServerInfo.ServerType
        Get
            Return MyType
        End Get
        Set(ByVal Value As ServerInfo.ServerType)
            MyType = Value
        End Set
    End Property

#End Region

#Region "Private Data Members"

    Private _ServiceName As String
    Private _DisplayName As String
    Private MyType As ServerInfo.ServerType

#End Region

#Region "Pubic Event Handlers"

    ''' <summary>
    ''' Bound to AfterInstall, so the service already exists in the manager's database when this
    ''' runs.
    ''' </summary>
    Private Sub ProjectInstallerAfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.AfterInstall

        ''
        ''  Sub AfterInstall: Params: Sender = The calling creature
        ''                                  e = InstallEventArguments
        ''
        '
        'Take post install steps and decide where we are in installation.
        Dim blnResult As Boolean
        Dim ptrActionOnFail As IntPtr = IntPtr.Zero
        Dim SCAActions(2) As Api.SC_ACTION
        ' These stay 0 until their call succeeds; Finally closes the two handles only when they
        ' are above 0, while the unlock call runs unconditionally.
        Dim lng_sc_handle_SCM As Integer, lng_scm_handle_SCMlock As Integer
        Dim lng_sc_handle_service As Integer

        Try
            Base.ErrorManagement.TGWriteLine("NodeServiceInstaller.vb: Taking post install steps. . .")

            ' Open Service Manager for all access
            ' Get a handle to the Service Manager database. 
            lng_sc_handle_SCM = Api.OpenSCManager(Nothing, Nothing, Api.ServiceControlManagerType.SC_MANAGER_ALL_ACCESS)
            ' Each of the first four steps throws on failure, which skips every later step;
            ' Finally still releases whatever was obtained.
            If lng_sc_handle_SCM < 1 Then
                Throw New Base.TGException("Unable to open the Services Manager.")
            End If
            Base.ErrorManagement.TGWriteLine("NodeServiceInstaller.vb: Obtained handle to SCM")

            ' Lock the Service Database, necessary before making changes
            lng_scm_handle_SCMlock = Api.LockServiceDatabase(lng_sc_handle_SCM)
            If lng_scm_handle_SCMlock < 1 Then
                Throw New Base.TGException("Unable to lock the Services Manager.")
            End If
            Base.ErrorManagement.TGWriteLine("NodeServiceInstaller.vb: Successfully locked the SCM database")

            ' Open a handle to the service
            lng_sc_handle_service = Api.OpenService(lng_sc_handle_SCM, ServiceName, Api.ACCESS_TYPE.SERVICE_ALL_ACCESS)
            If lng_sc_handle_service < 1 Then
                Throw New Base.TGException("Unable to open the Service for modification.")
            End If
            Base.ErrorManagement.TGWriteLine("NodeServiceInstaller.vb: Opened the service for modification.")

            ' Update the service
            blnResult = Api.ChangeServiceConfig(lng_sc_handle_service, Api.ServiceType.SERVICE_WIN32_OWN_PROCESS Or Api.ServiceType.SERVICE_INTERACTIVE_PROCESS, Api.ServiceStartType.SERVICESTARTTYPE_NO_CHANGE, Api.ServiceErrorControl.SERVICEERRORCONTROL_NO_CHANGE, Nothing, Nothing, CInt(vbNullString), vbNullString, Nothing, vbNullString, Nothing)
            If Not blnResult Then
                Throw New Base.TGException("Unable to change the Service settings.")
            End If
            Base.ErrorManagement.TGWriteLine("NodeServiceInstaller.vb: Successfully changed the service settings.")

            ' Initialize Structures
            Dim lServiceDescription As Api.SERVICE_DESCRIPTION
            ' Set the servce description
            Dim sServiceDescription As String
            ' Each defined enum member has its own text, so Else only catches values outside the
            ' enum.
            Select Case ServerType
                Case ServerInfo.ServerType.CommServer
                    sServiceDescription = "Communicates with PelraLin clients via TCP/IP and node servers via MSMQ."
                Case ServerInfo.ServerType.AuthServer
                    sServiceDescription = "Provides database access and client autherization for the PelraLin communication server."
                Case ServerInfo.ServerType.GameServer
                    sServiceDescription = "Handles underlying communication and management for PelraLin game daemons."
                Case ServerInfo.ServerType.HeartbeatServer
                    sServiceDescription = "Manages all PelraLin node servers and coordinates communication between them."
                Case Else
                    sServiceDescription = "PelraLin Server Suite component."
            End Select
            lServiceDescription.lpDescription = sServiceDescription

            ' Update the service description
            blnResult = Api.ChangeServiceConfig2(lng_sc_handle_service, Api.InfoLevel.SERVICE_CONFIG_DESCRIPTION, lServiceDescription)
            If Not blnResult Then
                Base.ErrorManagement.TGWriteLine("NodeServiceInstaller.vb: Failed to update the service description.")
            End If

            ' Set up the failure actions
            Dim lServiceFailureActions As Api.SERVICE_FAILURE_ACTIONS
            lServiceFailureActions.dwResetPeriod = 600 '   reset failure count after 10 minutes
            lServiceFailureActions.lpRebootMsg = "PelraLin Node Server service failed to start, taking restart action."
            lServiceFailureActions.lpCommand = "MyCommand.exe Param1 Param2"

            '   setup SC_ACTIONS for failure actions
            '   restart service on 1st failure with 20 sec delay, take no action on 2nd and 3rd failures
            lServiceFailureActions.cActions = SCAActions.Length

            ' Delays are in milliseconds, so 20000 is the 20-second wait before the restart.
            SCAActions(0).Delay = 20000
            SCAActions(0).SCActionType = Api.SC_ACTION_TYPE.SC_ACTION_RESTART
            SCAActions(1).Delay = 20000
            SCAActions(1).SCActionType = Api.SC_ACTION_TYPE.SC_ACTION_NONE
            SCAActions(2).Delay = 20000
            SCAActions(2).SCActionType = Api.SC_ACTION_TYPE.SC_ACTION_NONE

            '   allocate unmanaged memory for the SC_ACTION array
            ptrActionOnFail = Marshal.AllocHGlobal(Marshal.SizeOf(New Api.SC_ACTION) * 3)

            '   copy SC_ACTION array to an unmanaged area
            Api.CopyMemory(ptrActionOnFail, SCAActions, Marshal.SizeOf(New Api.SC_ACTION) * 3)

            '   set lpsaActions to the unmanaged  memory
            lServiceFailureActions.lpsaActions = CInt(CType(ptrActionOnFail, IntPtr).ToInt32)

            ' The structure only points at the unmanaged copy of the actions, so that buffer must
            ' stay allocated until this call returns; Finally frees it afterwards.
            blnResult = Api.ChangeServiceConfig2(lng_sc_handle_service, Api.InfoLevel.SERVICE_CONFIG_FAILURE_ACTIONS, lServiceFailureActions)
            If Not blnResult Then
                Base.ErrorManagement.TGWriteLine("NodeServiceInstaller.vb: Failed to update the service actions.")
            End If

            Base.ErrorManagement.TGWriteLine("NodeServiceInstaller.vb: . . .Final Step")
        Catch ex As Base.TGException
            Base.ErrorManagement.TGWriteLine("Exception: ProjectInstallerAfterInstall " & ex.Message)
            ' Passed on, so the installation is rolled back.
            Throw
        Catch ex As Exception
            Base.ErrorManagement.TGWriteLine("Exception: ProjectInstallerAfterInstall " & ex.Message)
            Throw

        Finally
            '   free the unmanaged memory
            Marshal.FreeHGlobal(ptrActionOnFail)

            ' Release Service Object Handle
            If lng_sc_handle_service > 0 Then Api.CloseServiceHandle(lng_sc_handle_service)

            ' Unlock Service Database
            Api.UnlockServiceDatabase(lng_scm_handle_SCMlock)

            ' Release Service Control Manager Handle
            If lng_sc_handle_SCM > 0 Then Api.CloseServiceHandle(lng_sc_handle_SCM)

        End Try

    End Sub

#End Region

End Class
