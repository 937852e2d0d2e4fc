Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Net.Security
Imports System.Text
Imports PelbeVel
Imports PelbeVel.clsGeneralTools
Imports VMware.Vim
Imports System.Collections.Specialized

Public Class VMwareAgent

    ''' <summary>
    ''' Single client shared by every lookup and guest operation; LoginVMware creates it once and
    ''' reuses it on later logins, so a reconnect keeps the same object and only replaces its
    ''' connection.
    ''' </summary>
    Public vmClient As VMware.Vim.VimClientImpl
    ''' <summary>
    ''' Service content returned by Connect; Login reads its SessionManager reference and
    ''' getLatestEvents its EventManager reference, so both need a completed login.
    ''' </summary>
    Public vmContent As VMware.Vim.ServiceContent
    ''' <summary>
    ''' Session from the last LoginVMware call, or Nothing when that call failed; its Key becomes
    ''' _SesstionID.
    ''' </summary>
    Public vmUserSession As VMware.Vim.UserSession
    ''' <summary>
    ''' Built in Login from vmClient and vmContent; isConnected asks it whether the stored session
    ''' key is still active, and Disconnect logs out through its client when it exists.
    ''' </summary>
    Public vmSessionMgr As VMware.Vim.SessionManager
    ''' <summary>
    ''' Holds the guest authentication manager from the most recent verifyVMGuestConnection call;
    ''' each call overwrites it.
    ''' </summary>
    Public g As VMware.Vim.GuestAuthManager
    ''' <summary>
    ''' Text of the last Login or isConnected outcome, overwritten on each call; read it after a
    ''' False return to see why.
    ''' </summary>
    Public StatusMessage As String

#Region "Connection"
    ''' <summary>
    ''' Raised for successful connects and reconnects as well as for errors, so handlers receive
    ''' progress messages too, not only failures.
    ''' </summary>
    Public Event ErrorMessage(Message As String)
    ''' <summary>
    ''' Kept by Login so that isConnected and the guest-info methods can log in again with the same
    ''' credential without the caller passing it.
    ''' </summary>
    Private _vmCredential As DeviceCredential
    ''' <summary>
    ''' Key of the current user session; isConnected checks it with SessionIsActive and a successful
    ''' re-login replaces it.
    ''' </summary>
    Private _SesstionID As String
    ''' <summary>
    ''' Server name or address given to Login; reused for reconnects and in status messages.
    ''' </summary>
    Private _Server As String
    ''' <summary>
    ''' Validates input in order, server first and then credential, and stores both before
    ''' connecting so a later reconnect can reuse them. The session manager is created only when
    ''' LoginVMware returned a session, and it is built from vmContent, which LoginVMware has just
    ''' assigned, so this order must stay. True is returned only on the fully successful path; every
    ''' other branch sets StatusMessage and returns False, and any exception is folded into
    ''' StatusMessage.
    ''' </summary>
    Public Function Login(ByVal Server As String, VMCredential As DeviceCredential) As Boolean
        Try
            If Not String.IsNullOrEmpty(Server) Then
                If Not IsNothing(VMCredential) Then
                    _vmCredential = VMCredential
                    _Server = Server
                    vmUserSession = LoginVMware(Server, VMCredential.Username, VMCredential.Password)
                    If Not IsNothing(vmUserSession) Then
                        _SesstionID = vmUserSession.Key
                        ' vmContent.SessionManager is the reference from the Connect call made
                        ' inside LoginVMware, so this line must follow that call.
                        vmSessionMgr = New VMware.Vim.SessionManager(vmClient, vmContent.SessionManager)
                        ' Loads the manager's properties now so the first SessionIsActive call in
                        ' isConnected works on populated view data.
                        vmSessionMgr.UpdateViewData()
                        StatusMessage = "Connected to " & _Server
                        RaiseEvent ErrorMessage(StatusMessage)
                        Return True
                    Else
                        StatusMessage = "Failed to connect to " & _Server
                        Return False
                    End If
                Else
                    StatusMessage = "No Credentials submitted, please submit Credentials"
                    Return False
                End If
            Else
                StatusMessage = "No Servername submitted, please submit an IP Address or Hostname"
                Return False
            End If
        Catch ex As Exception
            ' For any exception thrown inside the non-empty server branch, _Server has already
            ' been assigned, so the message names the server being tried.
            StatusMessage = "Failed to connect to " & _Server & " " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Logs out and disconnects through the session manager's client when Login got that far,
    ''' otherwise through vmClient directly; with neither set it still returns True. The fields stay
    ''' assigned afterwards, so a later isConnected still goes through the SessionIsActive check
    ''' rather than the 'No SessionManager' branch.
    ''' </summary>
    Public Function Disconnect() As Boolean

        Try

            ' Exceptions from either logout or disconnect are swallowed, so calling this on a
            ' session that is already closed does not raise; it returns False.
            If Not IsNothing(vmSessionMgr) Then
                vmSessionMgr.Client.Logout()
                vmSessionMgr.Client.Disconnect()
            ElseIf Not IsNothing(vmClient) Then
                vmClient.Logout()
                vmClient.Disconnect()
            End If
            Return True
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Creates vmClient on first use only, then connects over HTTPS on the fixed port 443 and logs
    ''' in with the given name and password. vmContent is overwritten on each call, even when the
    ''' login afterwards fails. Any failure, a VimException from the API or another exception such
    ''' as a network error, is reported through the ErrorMessage event and turns into Nothing, which
    ''' Login treats as a failed connection.
    ''' </summary>
    Private Function LoginVMware(ByVal Server As String, Username As String, Password As String) As VMware.Vim.UserSession
        Try
            If IsNothing(vmClient) Then
                vmClient = New VMware.Vim.VimClientImpl
            End If
            ' Connect hands back the service content; a Nothing result skips the login and makes
            ' the caller report a failed connection.
            vmContent = vmClient.Connect(Server, VMware.Vim.CommunicationProtocol.HTTPS, 443)
            If Not IsNothing(vmContent) Then
                Return vmClient.Login(Username, Password)
            Else
                Return Nothing
            End If
        Catch ex As VimException
            RaiseEvent ErrorMessage(ex.Message.ToString)
            Return Nothing
        Catch ex As Exception
            RaiseEvent ErrorMessage(ex.Message.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Answers whether the session is usable and repairs it when it can: an inactive session or a
    ''' VimException from the check triggers Login with the stored server and credential, and the
    ''' outcome of that re-login becomes the return value. A WebException is reported without a
    ''' retry, and a missing session manager gives False with a message. With no vmClient at all it
    ''' returns False silently, without raising ErrorMessage or changing StatusMessage.
    ''' </summary>
    Public Function isConnected() As Boolean

        Try
            If Not IsNothing(vmClient) Then
                If Not IsNothing(vmSessionMgr) Then
                    Try
                        ' Both values were stored by the Login call that created vmSessionMgr.
                        If vmSessionMgr.SessionIsActive(_SesstionID, _vmCredential.Username) Then
                            StatusMessage = "SessionerManager Connected " & _SesstionID
                            RaiseEvent ErrorMessage(StatusMessage)
                            Return True
                        Else
                            If Not Login(_Server, _vmCredential) Then
                                StatusMessage = "Reconnect Failed"
                                RaiseEvent ErrorMessage(StatusMessage)
                                Return False
                            Else
                                ' _SesstionID here is already the new key, because the successful
                                ' Login above replaced it.
                                StatusMessage = "Reconnect Success " & _SesstionID
                                RaiseEvent ErrorMessage(StatusMessage)
                                Return True
                            End If
                        End If

                    Catch ex As VimException

                        ' A VimException from the activity check is handled like an inactive
                        ' session: one re-login attempt decides the result.
                        If Not Login(_Server, _vmCredential) Then
                            StatusMessage = "Reconnect Failed"
                            RaiseEvent ErrorMessage(StatusMessage)
                            Return False
                        Else
                            StatusMessage = "Reconnect Success " & _SesstionID
                            RaiseEvent ErrorMessage(StatusMessage)
                            Return True
                        End If

                    Catch ex As WebException

                        ' Network-level failures are not retried here; the message carries the old
                        ' session key for diagnosis.
                        StatusMessage = ex.Message.ToString & " " & _SesstionID
                        RaiseEvent ErrorMessage(StatusMessage)
                        Return False

                    End Try
                Else
                    StatusMessage = "No SessionManager"
                    RaiseEvent ErrorMessage(StatusMessage)
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            StatusMessage = ex.Message.ToString
            RaiseEvent ErrorMessage(StatusMessage)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes one debug line per server session with key, user name and login time, and returns
    ''' Nothing. It works on the manager passed in, not on vmSessionMgr, so the caller chooses which
    ''' manager to inspect.
    ''' </summary>
    Public Function ListSessions(ByVal SessionMgr As VMware.Vim.SessionManager)
        Try
            If Not IsNothing(SessionMgr) Then
                Dim sessions() As UserSession = SessionMgr.SessionList
                For Each session As UserSession In sessions
                    Debug.WriteLine(session.Key.ToString & " " & session.UserName & " " & session.LoginTime.ToString)
                Next
            End If
        Catch ex As Exception

        End Try
    End Function
#End Region

    ''' <summary>
    ''' Asks the guest of the VM with this instance UUID whether it accepts the credential.
    ''' </summary>
    Public Function verifyVMGuestConnection(InstanceUUID As String, Credential As DeviceCredential) As VMActionResult
        Dim Result As New VMActionResult
        Dim authentication As New NamePasswordAuthentication
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                Dim vm As VirtualMachine = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    ' A new operations manager is created from vmClient for every call; its
                    ' AuthManager reference feeds the guest authentication manager, which is also
                    ' kept in the public field g.
                    Dim OperationsMgr As New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                    g = New GuestAuthManager(vm.Client, OperationsMgr.AuthManager)
                    ' With no credential the authentication object is sent without a name or
                    ' password being set, and the guest call below decides the outcome.
                    If Not IsNothing(Credential) Then
                        ' A domain is joined with a backslash, so Domain 'LAB' and Username
                        ' 'admin' give 'LAB\admin'; an empty domain sends the bare user name. The
                        ' guest workers in this class build the name the same way.
                        If Not String.IsNullOrEmpty(Credential.Domain) Then
                            authentication.Username = Credential.Domain & "\" & Credential.Username
                        Else
                            authentication.Username = Credential.Username
                        End If
                        authentication.Password = Credential.Password
                    End If
                    ' A normal return is treated as acceptance; any exception, including a
                    ' rejection raised by the guest, ends in the Catch with Status False and the
                    ' error text.
                    g.ValidateCredentialsInGuest(vm.MoRef, authentication)
                    Result.Status = True
                    Result.StatusText = "Guest accepted the credentials of " & authentication.Username
                Else
                    Result.Status = False
                    Result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                End If
            Else
                Result.Status = False
                Result.StatusText = "Missing InstanceUUID"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in verifyVMGuestConnection " & ex.Message.ToString
            Return Result
        End Try
    End Function

#Region "Services"


    ''' <summary>
    ''' Resolves the VM and delegates to StartWindowsServiceInGuest; it adds only the empty-UUID and
    ''' VM-not-found results and wraps unexpected exceptions with the method name. The other
    ''' ByInstanceUUID wrappers below follow the same shape.
    ''' </summary>
    Public Function StartWindowsServiceInGuestByInstanceUUID(ByVal InstanceUUID As String, Cred As DeviceCredential, WinDowsServiceName As String) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return StartWindowsServiceInGuest(vm, Cred, WinDowsServiceName)
                Else
                    Result.Status = False
                    Result.StatusText = "No Virtual Machine found with InstanceUUID " & InstanceUUID
                    Return Result
                End If
            Else
                Result.Status = False
                Result.StatusText = "No InstanceUUID Applied, could not contact VM"
                Return Result
            End If
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in StartWindowsServiceInGuestByInstanceUUID : " & ex.Message.ToString
            Return Result
        Finally
            ' Finally runs after the Return expression has been evaluated, so clearing the local
            ' here does not affect the result already handed back; the same holds for the Finally
            ' blocks throughout this class.
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Starts a Windows service by launching net.exe in the guest with 'start &lt;name&gt;': a
    ''' service name 'Sample' gives the command line 'C:\windows\system32\net.exe start Sample'. The
    ''' process manager is reached through a fresh operations manager, and both refresh their view
    ''' data before use. StartProgramInGuest returns once the program is launched; the net.exe exit
    ''' code and the resulting service state are not read here, so Status True means only that the
    ''' launch call succeeded.
    ''' </summary>
    Private Function StartWindowsServiceInGuest(vm As VirtualMachine, cred As DeviceCredential, WindowsServiceName As String) As VMActionResult
        Dim Result As New VMActionResult
        Dim ProcessManager As GuestProcessManager = Nothing
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim authentication As New NamePasswordAuthentication

        Try
            'Grab Refrences
            OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
            ' Refreshing loads the manager's properties, which the next line reads for the
            ' ProcessManager reference.
            OperationsMgr.UpdateViewData()
            ProcessManager = New GuestProcessManager(vm.Client, OperationsMgr.ProcessManager)
            ProcessManager.UpdateViewData()

            'Setup Auth 
            If Not IsNothing(cred) Then
                If Not String.IsNullOrEmpty(cred.Domain) Then
                    authentication.Username = cred.Domain & "\" & cred.Username
                Else
                    authentication.Username = cred.Username
                End If
                authentication.Password = cred.Password
            End If

            'Run Process
            If Not IsNothing(vm) Then
                Dim vmspec As New VMware.Vim.GuestProgramSpec
                vmspec.ProgramPath = "C:\windows\system32\net.exe"
                vmspec.Arguments = "start " & WindowsServiceName
                ' Runs as the authenticated guest user; the returned value is the guest process
                ' id.
                Dim processID As Long = ProcessManager.StartProgramInGuest(vm.MoRef, authentication, vmspec)
                If IsNothing(processID) Then
                    Result.Status = False
                    Result.StatusText = "Failed to run : " & vmspec.ProgramPath & " " & vmspec.Arguments
                    Debug.WriteLine("")
                Else
                    Result.Status = True
                    Result.StatusText = "Sub to run : " & vmspec.ProgramPath & " " & vmspec.Arguments
                    Debug.WriteLine("")
                End If

            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
            End If
            Return Result

        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return Result
        Finally
            ProcessManager = Nothing
            OperationsMgr = Nothing
            authentication = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirror of the start wrapper: resolves the VM, delegates to StopWindowsServiceInGuest, and
    ''' builds its own result only for an empty UUID, an unknown VM or an exception.
    ''' </summary>
    Public Function StopWindowsServiceInGuestByInstanceUUID(ByVal InstanceUUID As String, Cred As DeviceCredential, WinDowsServiceName As String) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return StopWindowsServiceInGuest(vm, Cred, WinDowsServiceName)
                Else
                    Result.Status = False
                    Result.StatusText = "Could not retrieve VM with InstanceUUID : " & InstanceUUID
                End If
            Else
                Result.Status = False
                Result.StatusText = "No InstanceUUID Applied, could not contact VM"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in StopWindowsServiceInGuestByInstanceUUID : " & ex.Message.ToString
            Return Result
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same sequence as StartWindowsServiceInGuest but with the argument 'stop &lt;name&gt;';
    ''' Status True again means only that net.exe was launched, not that the service has stopped.
    ''' </summary>
    Private Function StopWindowsServiceInGuest(vm As VirtualMachine, cred As DeviceCredential, WindowsServiceName As String) As VMActionResult
        Dim Result As New VMActionResult
        Dim ProcessManager As GuestProcessManager = Nothing
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim authentication As New NamePasswordAuthentication

        Try
            'Grab Refrences
            OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
            OperationsMgr.UpdateViewData()
            ProcessManager = New GuestProcessManager(vm.Client, OperationsMgr.ProcessManager)
            ProcessManager.UpdateViewData()

            'Setup Auth 
            If Not IsNothing(cred) Then
                If Not String.IsNullOrEmpty(cred.Domain) Then
                    authentication.Username = cred.Domain & "\" & cred.Username
                Else
                    authentication.Username = cred.Username
                End If
                authentication.Password = cred.Password
            End If

            'Run Process
            If Not IsNothing(vm) Then
                Dim vmspec As New VMware.Vim.GuestProgramSpec
                vmspec.ProgramPath = "C:\windows\system32\net.exe"
                ' With a service name 'Sample' the guest runs 'C:\windows\system32\net.exe stop
                ' Sample'.
                vmspec.Arguments = "stop " & WindowsServiceName
                Dim processID As Long = ProcessManager.StartProgramInGuest(vm.MoRef, authentication, vmspec)
                If IsNothing(processID) Then
                    Result.Status = False
                    Result.StatusText = "Failed to run : " & vmspec.ProgramPath & " " & vmspec.Arguments
                    Debug.WriteLine("")
                Else
                    Result.Status = True
                    Result.StatusText = "Sub to run : " & vmspec.ProgramPath & " " & vmspec.Arguments
                    Debug.WriteLine("")
                End If

            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
            End If
            Return Result

        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return Result
        Finally
            ProcessManager = Nothing
            OperationsMgr = Nothing
            authentication = Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Builds an event collector whose filter starts at the root folder with recursion 'all', so it
    ''' takes in events from the whole inventory below the root. The collector is created on the
    ''' server and its view refreshed; the method returns Nothing whether it succeeds or fails.
    ''' </summary>
    Private Function VMwareEvents(vmc As VimClient)
        Try
            Dim eventMgr As New VMware.Vim.EventManager(vmc, vmc.ServiceContent.EventManager)
            eventMgr.UpdateViewData()

            Dim evDesc As VMware.Vim.EventDescription = eventMgr.Description
            Dim filterEntity As New VMware.Vim.EventFilterSpecByEntity

            filterEntity.Entity = vmc.ServiceContent.RootFolder
            ' Recursion 'all' includes the root entity and every child below it in the filter.
            filterEntity.Recursion = EventFilterSpecRecursionOption.all
            Dim spec As New VMware.Vim.EventFilterSpec
            spec.Entity = filterEntity
            Dim ecollectorMoRef As ManagedObjectReference
            Dim ecollector As EventHistoryCollector
            ' CreateCollectorForEvents returns only a reference; the EventHistoryCollector view
            ' wraps it so its properties can be loaded with UpdateViewData.
            ecollectorMoRef = eventMgr.CreateCollectorForEvents(spec)
            ecollector = New EventHistoryCollector(vmc, ecollectorMoRef)

            ecollector.UpdateViewData()

            Return Nothing
        Catch ex As Exception

        End Try


    End Function
#Region "Guest Running Processes"

    ''' <summary>
    ''' Resolves the VM and forwards to RunProcessInGuest; the credential moves to the last position
    ''' of the worker call, after Path, Arguments and WorkingDirectory.
    ''' </summary>
    Public Function RunProcessInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential, Path As String, Arguments As String, WorkingDirectory As String) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return RunProcessInGuest(vm, Path, Arguments, WorkingDirectory, Credential)
                Else
                    Result.Status = False
                    Result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                End If
            Else
                Result.Status = False
                Result.StatusText = "Missing InstanceUUID"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in RunProcessInGuestByInstanceUUID " & ex.Message.ToString
            Return Result
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs a process in the remote machine to be monitored
    ''' </summary>
    ''' <param name="vm">VirutalMachine to run the Process on</param>
    ''' <param name="Path">Path to Process to be executed EG: C:\Somedirectory\ExeName.exe</param>
    ''' <param name="Arguments">Arguments to be passed into the process to be run</param>
    ''' <param name="WorkingDirectory">Working directory Path , most of the time you wont require this</param>
    ''' <param name="cred">Guest Credetials</param>
    ''' <returns></returns>
    ''' <remarks>In Some testing doesn't hand the Arguments into the sub being run, not sure why</remarks>
    Private Function RunProcessInGuest(vm As VirtualMachine, Path As String, Arguments As String, WorkingDirectory As String, Cred As DeviceCredential) As VMActionResult
        Dim Result As New VMActionResult
        Dim ProcessManager As GuestProcessManager = Nothing
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication
        Dim vmspec As New GuestProgramSpec

        Try

            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                ProcessManager = New GuestProcessManager(vm.Client, OperationsMgr.ProcessManager)
                ProcessManager.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If

                ' The executable must show up in a guest file listing before anything is started.
                ' CheckFileExistInGuest repeats the manager setup and authentication with the same
                ' credential, and any failure there, including a listing exception, ends here as
                ' 'File not found'.
                Dim FileExist As VMActionResult = CheckFileExistInGuest(vm, Path, Cred)

                'Run Process
                If FileExist.Status Then
                    vmspec.ProgramPath = Path
                    vmspec.Arguments = Arguments
                    ' An empty or Nothing WorkingDirectory is passed through to the guest program
                    ' spec unchanged.
                    vmspec.WorkingDirectory = WorkingDirectory
                    ' The call returns the new process id while the program keeps running in the
                    ' guest; CheckIfExistRunningProcessIDInGuestByInstanceUUID can test that id
                    ' later.
                    Dim processID As Long = ProcessManager.StartProgramInGuest(vm.MoRef, authentication, vmspec)
                    If IsNothing(processID) Then
                        Result.Status = False
                        Result.StatusText = "Failed to run : " & Path & " " & Arguments
                        Debug.WriteLine("")
                    Else
                        Result.Status = True
                        Result.StatusText = "Sub to run : " & Path & " " & Arguments
                        Debug.WriteLine("")
                    End If
                Else
                    Result.Status = False
                    Result.StatusText = "File not found"
                End If
            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
            End If
            Return Result

        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return Result
        Finally
            ProcessManager = Nothing
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
            vmspec = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves the VM and forwards to StopRunningProcessInGuest, with the process id placed before
    ''' the credential in the worker call.
    ''' </summary>
    Public Function StopRunningProcessInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential, ProcessID As Long) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return StopRunningProcessInGuest(vm, ProcessID, Credential)
                Else
                    Result.Status = False
                    Result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                End If
            Else
                Result.Status = False
                Result.StatusText = "Missing InstanceUUID"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in StopRunningProcessInGuestByInstanceUUID " & ex.Message.ToString
            Return Result
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Terminates a guest process by id. Success is decided by TerminateProcessInGuest returning
    ''' normally; an unknown id, a denied credential or any other failure arrives as an exception
    ''' and becomes Status False with its message.
    ''' </summary>
    Private Function StopRunningProcessInGuest(vm As VirtualMachine, ProcessID As Long, Cred As DeviceCredential) As VMActionResult
        Dim Result As New VMActionResult
        Dim ProcessManager As GuestProcessManager = Nothing
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication
        Dim vmspec As New GuestProgramSpec

        Try

            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                ProcessManager = New GuestProcessManager(vm.Client, OperationsMgr.ProcessManager)
                ProcessManager.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If

                'Run Process
                ProcessManager.TerminateProcessInGuest(vm.MoRef, authentication, ProcessID)

                If IsNothing(Result) Then
                    Result.Status = False
                    Result.StatusText = "Failed to stop processID : " & ProcessID
                    Debug.WriteLine("")
                Else
                    Result.Status = True
                    Result.StatusText = "Stopped ProcessID : " & ProcessID
                    Debug.WriteLine("")
                End If
            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
            End If
            Return Result

        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return Result
        Finally
            ProcessManager = Nothing
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
            vmspec = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists every guest process and searches for the given id. Because
    ''' getAllRunningProcessesInGuest returns an empty list instead of failing, an unreachable guest
    ''' or a rejected credential is reported as 'Could Not Find ProcessID' rather than as an error.
    ''' </summary>
    Public Function CheckIfExistRunningProcessIDInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential, ProcessID As Long) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Dim ProcessInfoList As List(Of vmProcessInfo) = Nothing
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    ProcessInfoList = getAllRunningProcessesInGuest(vm, Credential)
                    Dim pro = (From p As vmProcessInfo In ProcessInfoList Where p.ProcessID = ProcessID).FirstOrDefault
                    If Not IsNothing(pro) Then
                        ' The id is compared again so that only a record carrying the requested id
                        ' counts as found, whatever FirstOrDefault produced.
                        If pro.ProcessID = ProcessID Then
                            Result.Status = True
                            Result.StatusText = "ProcessID Exist : " & ProcessID
                        Else
                            Result.Status = False
                            Result.StatusText = "Could Not Find ProcessID : " & ProcessID

                        End If
                    Else
                        Result.Status = False
                        Result.StatusText = "Could Not Find ProcessID : " & ProcessID
                    End If
                    Return Result

                Else
                    Result.Status = False
                    Result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                    Return Result
                End If
            Else
                Result.Status = False
                Result.StatusText = "Missing InstanceUUID"
                Return Result

            End If
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in CheckIfExistRunningProcessIDInGuestByInstanceUUID " & ex.Message.ToString
            Return Result

        Finally
            ProcessInfoList = Nothing
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns three shapes: Nothing for an empty UUID, an empty list for an unknown VM or an
    ''' exception, and otherwise the worker's list, which is itself empty when the guest call
    ''' failed. Callers must check for Nothing before counting.
    ''' </summary>
    Public Function getAllRunningProcessesInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential) As List(Of vmProcessInfo)
        Dim vm As VirtualMachine = Nothing
        Dim ProcList As New List(Of vmProcessInfo)
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return getAllRunningProcessesInGuest(vm, Credential)
                Else
                    Return ProcList
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return ProcList
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Matches process names case-insensitively against the whole reported name and returns every
    ''' matching pid as text in Result.DataString: two 'app.exe' processes with pids 412 and 980
    ''' give DataString '412', '980' and Status True. Zero matches give Status False with the 'No
    ''' Process found' text.
    ''' </summary>
    Public Function checkIfExistRunningProcessInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential, ProcessName As String) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Dim AllProcesslist As List(Of vmProcessInfo) = Nothing
        Dim FileprocessList As List(Of vmProcessInfo) = Nothing
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    AllProcesslist = getAllRunningProcessesInGuest(vm, Credential)
                    ' getAllRunningProcessesInGuest hands back a list on every path, so a failed
                    ' listing lands in the Count = 0 branch below and is reported as 'Could not
                    ' retrieve'.
                    If Not IsNothing(AllProcesslist) Then
                        If AllProcesslist.Count > 0 Then
                            ' ProcessName.ToLower throws when ProcessName is Nothing; the Catch
                            ' then reports it as an error.
                            FileprocessList = ((From p As vmProcessInfo In AllProcesslist Where p.ProcessName.ToLower = ProcessName.ToLower).ToList)
                            If Not IsNothing(FileprocessList) Then
                                If FileprocessList.Count > 0 Then
                                    For Each proc In FileprocessList
                                        Result.DataString.Add(proc.ProcessID.ToString)
                                    Next
                                    Result.Status = True
                                    Result.StatusText = "Process found with ProcessName : " & ProcessName
                                Else
                                    Result.Status = False
                                    Result.StatusText = "No Process found with the name : " & ProcessName
                                End If
                            Else
                                Result.Status = False
                                Result.StatusText = "No Process found with the name : " & ProcessName
                            End If
                        Else
                            Result.Status = False
                            Result.StatusText = "Could not retrieve prcesslist from VM"
                        End If
                    End If
                Else
                    Result.Status = False
                    Result.StatusText = "could not find VM to check for running process"
                End If
            Else
                Result.Status = False
                Result.StatusText = "No InstanceUUID applied, can't run check"
            End If
            Return Result

        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in checkIfExistRunningProcessInguestByInstanceUUID " & ex.Message.ToString
            Return Result
        Finally
            FileprocessList = Nothing
            AllProcesslist = Nothing
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists all guest processes, since the pid filter is Nothing, and copies each into a
    ''' vmProcessInfo. Every path returns the same list object, empty on failure, and the local
    ''' Result is only scratch state, so callers cannot tell a failed listing from a guest with no
    ''' processes.
    ''' </summary>
    Private Function getAllRunningProcessesInGuest(vm As VirtualMachine, Cred As DeviceCredential) As List(Of vmProcessInfo)
        Dim Result As New VMActionResult
        Dim Processeslist As New List(Of vmProcessInfo)
        Dim ProcessManager As GuestProcessManager = Nothing
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication
        Dim vmspec As New GuestProgramSpec

        Try

            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                ProcessManager = New GuestProcessManager(vm.Client, OperationsMgr.ProcessManager)
                ProcessManager.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If

                Dim ListProcessInGuestResult As VMware.Vim.GuestProcessInfo() = ProcessManager.ListProcessesInGuest(vm.MoRef, authentication, Nothing)

                If Not IsNothing(ListProcessInGuestResult) Then
                    For Each proc As VMware.Vim.GuestProcessInfo In ListProcessInGuestResult
                        Dim nproc As New vmProcessInfo
                        nproc.ProcessName = proc.Name
                        nproc.ProcessID = proc.Pid
                        nproc.Owner = proc.Owner
                        ' A missing exit code is stored as 0, so tell running from finished
                        ' processes by EndTime, which stays Nothing when absent; a missing command
                        ' line becomes an empty string.
                        If IsNothing(proc.ExitCode) Then
                            nproc.ExitCode = 0
                        Else
                            nproc.ExitCode = proc.ExitCode
                        End If
                        nproc.StartTime = proc.StartTime
                        If IsNothing(proc.EndTime) Then
                            nproc.EndTime = Nothing
                        Else
                            nproc.EndTime = proc.EndTime
                        End If
                        If Not String.IsNullOrEmpty(proc.CmdLine) Then
                            nproc.CmdLine = proc.CmdLine
                        Else
                            nproc.CmdLine = ""
                        End If
                        Processeslist.Add(nproc)
                    Next
                End If
                Debug.WriteLine("")
                Return Processeslist
            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
                Return Processeslist
            End If

        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return Processeslist
        Finally
            ProcessManager = Nothing
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
            vmspec = Nothing
        End Try
    End Function

#End Region

#Region "Directories"

    ''' <summary>
    ''' Resolves the VM and forwards to CheckFileExistInGuest, passing the credential last.
    ''' </summary>
    Public Function CheckFileExistInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential, Path As String) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return CheckFileExistInGuest(vm, Path, Credential)
                Else
                    Result.Status = False
                    Result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                End If
            Else
                Result.Status = False
                Result.StatusText = "Missing InstanceUUID"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in CheckFileExistInGuestByInstanceUUID " & ex.Message.ToString
            Return Result
        Finally
            vm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Decides existence by listing the given path in the guest and requiring exactly one entry
    ''' back; no list, no Files array, zero entries or several entries all give 'file not found'. It
    ''' builds its own operations and file managers, so it can be called alone or from
    ''' RunProcessInGuest and DeleteFileInGuest. A listing exception, such as a rejected credential
    ''' or a missing path, returns Status False with the exception text instead of 'file not found'.
    ''' </summary>
    Public Function CheckFileExistInGuest(vm As VirtualMachine, Path As String, Cred As DeviceCredential) As VMActionResult
        Dim Result As New VMActionResult
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication
        Dim vmspec As New GuestProgramSpec

        Try
            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If

                'Grab Files in Dir
                Dim FileFoundList As VMware.Vim.GuestListFileInfo = FileManager.ListFilesInGuest(vm.MoRef, authentication, Path, Nothing, Nothing, Nothing)
                ' The three Nothing arguments leave the start index, result limit and match
                ' pattern at their server defaults.
                If Not IsNothing(FileFoundList) Then
                    If Not IsNothing(FileFoundList.Files) Then
                        If (FileFoundList.Files.Count = 1) Then
                            Result.Status = True
                            Result.StatusText = "File Exist : " & Path
                        Else
                            Result.Status = False
                            Result.StatusText = "file not found"
                        End If
                    Else
                        Result.Status = False
                        Result.StatusText = "file not found"
                    End If
                Else
                    Result.Status = False
                    Result.StatusText = "file not found"
                End If
            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
            End If
            Return Result

        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return Result
        Finally
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
            vmspec = Nothing
        End Try
    End Function
#End Region

#Region "Files"
    ''' <summary>
    ''' Converts the guest's file entry into a VMFileMetadata with path, size and modification time.
    ''' An empty UUID, an unknown VM, a missing file or an exception all reach End Function without
    ''' a Return and so yield Nothing; the local Result plays no part in the outcome.
    ''' </summary>
    Public Function getFileInfoFromFileInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential, Path As String) As VMFileMetadata
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Dim VMFileInfo = getFileInfoFromFileInGuest(vm, Path, Credential)
                    Debug.WriteLine("")
                    ' Attributes is read without a check, so an entry without attributes throws
                    ' here and, through the empty Catch, also yields Nothing.
                    If Not IsNothing(VMFileInfo) Then Return New VMFileMetadata With {.Path = VMFileInfo.Path, .Size = VMFileInfo.Size, .ModificationTime = VMFileInfo.Attributes.ModificationTime}
                Else
                End If
            Else
            End If
        Catch ex As Exception
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same single-entry rule as CheckFileExistInGuest, but returns the entry itself: exactly one
    ''' listed entry is returned, anything else or any exception gives Nothing.
    ''' </summary>
    Public Function getFileInfoFromFileInGuest(vm As VirtualMachine, Path As String, Cred As DeviceCredential) As GuestFileInfo
        Dim Result As New VMActionResult
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication

        Try
            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If

                'Grab Files in Dir
                Dim FileInfoList As VMware.Vim.GuestListFileInfo = FileManager.ListFilesInGuest(vm.MoRef, authentication, Path, Nothing, Nothing, Nothing)
                If Not IsNothing(FileInfoList) Then
                    If Not IsNothing(FileInfoList.Files) Then
                        If (FileInfoList.Files.Count = 1) Then
                            Return FileInfoList.Files(0)
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Debug.WriteLine("")
            Return Nothing
        Finally
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Check file in VM Path
    ''' </summary>
    ''' <param name="InstanceUUID">Instance UUID</param>
    ''' <param name="Credential">Credentials to use for </param>
    ''' <param name="FilePath">Escape slashes Eg c:\\windows\\serverinfor.log</param>
    ''' <returns>Only returns path check</returns>
    Public Function CheckDirectoryExistInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential, FilePath As String) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return CheckDirectoryExistInGuest(vm, FilePath, Credential)
                Else
                    Result.Status = False
                    Result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                End If
            Else
                Result.Status = False
                Result.StatusText = "Missing InstanceUUID"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in CheckDirectoryExistInGuestByInstanceUUID " & ex.Message.ToString
            Return Result
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Checks a directory by listing its parent and looking for an entry of type 'directory' whose
    ''' name matches the last path segment, ignoring case. For 'C:\Temp\Logs\' the trailing
    ''' backslash is removed, the parent 'C:\Temp' is listed, and an entry named 'logs' or 'Logs'
    ''' counts; exactly one match gives True. Listing the parent rather than the path itself lets a
    ''' directory be told apart from a file of the same name.
    ''' </summary>
    Public Function CheckDirectoryExistInGuest(vm As VirtualMachine, filePath As String, Cred As DeviceCredential) As VMActionResult
        Dim Result As New VMActionResult
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication
        Dim vmspec As New GuestProgramSpec

        Try
            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If

                ' Without this, GetDirectoryName('C:\Temp\Logs\') returns 'C:\Temp\Logs', so the
                ' directory's own contents would be searched instead of its parent's; a Nothing
                ' path throws here and the Catch reports it.
                If filePath.EndsWith("\") Then
                    filePath = filePath.Remove(filePath.Length - 1, 1)
                End If
                Dim DirFullPath = System.IO.Path.GetDirectoryName(filePath)
                ' DirectoryInfo is only used to take the last segment of the path string, parsed
                ' with the local .NET path rules, which split on backslashes.
                Dim DirID = (New DirectoryInfo(filePath)).Name


                'Grab Files in Dir
                Dim FileFoundList As VMware.Vim.GuestListFileInfo = FileManager.ListFilesInGuest(vm.MoRef, authentication, System.IO.Path.GetDirectoryName(filePath), Nothing, Int32.MaxValue, Nothing)
                If Not IsNothing(FileFoundList) Then
                    If Not IsNothing(FileFoundList.Files) Then
                        ' Each entry's Path is compared to the leaf name, so listed entries are
                        ' expected to be bare names relative to the listed directory, as
                        ' getFileListInGuest also assumes.
                        Dim FileList As List(Of GuestFileInfo) = (From fi As GuestFileInfo In FileFoundList.Files Where fi.Type = "directory" And fi.Path.ToLower = DirID.ToLower).ToList
                        If FileList.Count = 1 Then
                            Result.Status = True
                            Result.StatusText = "directory Exist : " & filePath
                        Else
                            Result.Status = False
                            Result.StatusText = "directory not found"
                        End If
                    Else
                        Result.Status = False
                        Result.StatusText = "directory not found"
                    End If
                Else
                    Result.Status = False
                    Result.StatusText = "directory not found"
                End If
            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
            End If
            Return Result

        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return Result
        Finally
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
            vmspec = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves the VM and forwards to CreateDirectoryInGuest; CreateParentDirectories is passed
    ''' through unchanged.
    ''' </summary>
    Public Function CreateDirectoryInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential, DirectoryPath As String, CreateParentDirectories As Boolean) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return CreateDirectoryInGuest(vm, DirectoryPath, CreateParentDirectories, Credential)
                Else
                    Result.Status = False
                    Result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                End If
            Else
                Result.Status = False
                Result.StatusText = "Missing InstanceUUID"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in CreateDirectoryInGuestByInstanceUUID " & ex.Message.ToString
            Return Result
        Finally
            vm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Create Directory in the Guest VM
    ''' </summary>
    ''' <param name="vm">Virtual Machine Object</param>
    ''' <param name="DirectoryPath">Directory path to be create c:\whatever\folder</param>
    ''' <param name="CreateDirectoryParents">Boolean : true if you wish to create any parent directories that do not exist</param>
    ''' <param name="Cred"></param>
    ''' <returns>Only returns path check</returns>
    Public Function CreateDirectoryInGuest(vm As VirtualMachine, DirectoryPath As String, CreateDirectoryParents As Boolean, Cred As DeviceCredential) As VMActionResult
        Dim Result As New VMActionResult
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication

        Try
            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If


                'Create Dir in path 
                FileManager.MakeDirectoryInGuest(vm.MoRef, authentication, DirectoryPath, CreateDirectoryParents)

                ' Success is confirmed by a separate existence check rather than taken from
                ' MakeDirectoryInGuest, so the result reflects what the guest listing shows
                ' afterwards; if the make call throws, the Catch returns its message and no check
                ' runs.
                Dim DirGetResult As VMActionResult = CheckDirectoryExistInGuest(vm, DirectoryPath, Cred)
                If DirGetResult.Status Then
                    Result.Status = True
                    Result.StatusText = "Created directory Succesfully " & DirectoryPath
                Else
                    Result.Status = False
                    Result.StatusText = "Could not create directory " & DirGetResult.StatusText
                End If
            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
            End If
            Return Result

        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return Result
        Finally
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves the VM and forwards to DeleteDirectoryInGuest; DeleteRecursive is passed through
    ''' unchanged.
    ''' </summary>
    Public Function DeleteDirectoryInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential, DirectoryPath As String, DeleteRecursive As Boolean) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return DeleteDirectoryInGuest(vm, DirectoryPath, DeleteRecursive, Credential)
                Else
                    Result.Status = False
                    Result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                End If
            Else
                Result.Status = False
                Result.StatusText = "Missing InstanceUUID"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in DeleteDirectoryInGuestByInstanceUUID " & ex.Message.ToString
            Return Result
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Deletes the directory, then rechecks with CheckDirectoryExistInGuest and inverts the answer:
    ''' Status True exactly when that check reports False. Recursive is handed to the guest call
    ''' unchanged, and a delete call that throws returns the exception text without running the
    ''' check.
    ''' </summary>
    Public Function DeleteDirectoryInGuest(vm As VirtualMachine, DirectoryPath As String, Recursive As Boolean, Cred As DeviceCredential) As VMActionResult
        Dim Result As New VMActionResult
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication

        Try
            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If

                FileManager.DeleteDirectoryInGuest(vm.MoRef, authentication, DirectoryPath, Recursive)

                Dim DirGetResult As VMActionResult = CheckDirectoryExistInGuest(vm, DirectoryPath, Cred)

                If DirGetResult.Status Then
                    Result.Status = False
                    Result.StatusText = "Could not delete directory " & DirGetResult.StatusText

                Else
                    Result.Status = True
                    Result.StatusText = "Deleted directory Succesfully " & DirectoryPath

                End If
            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
            End If
            Return Result

        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return Result
        Finally
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
        End Try
    End Function

#End Region

#Region "Grab File List"
    ''' <summary>
    ''' Returns an empty list for an empty UUID, an unknown VM or an exception, and otherwise the
    ''' worker's list. Setting FileInfoList to Nothing in Finally happens after the Return value is
    ''' fixed, so callers still receive the list.
    ''' </summary>
    Public Function getFileListInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential, FilePath As String) As List(Of String)
        Dim vm As VirtualMachine = Nothing
        Dim FileInfoList As New List(Of String)
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return getFileListInGuest(vm, FilePath, Credential)

                Else
                    Return FileInfoList
                End If
            Else
                Return FileInfoList
            End If
        Catch ex As Exception
            Return FileInfoList
        Finally
            vm = Nothing
            FileInfoList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Return List of files in Directory
    ''' </summary>
    ''' <param name="vm">Virtual Machine Object</param>
    ''' <param name="Path">Path to Guest Directory</param>
    ''' <param name="Cred">Credentials to access grest Folder</param>
    ''' <returns> List(Of String) of Files within Folder</returns>
    ''' <remarks></remarks>
    Public Function getFileListInGuest(vm As VirtualMachine, Path As String, Cred As DeviceCredential) As List(Of String)
        Dim Result As New VMActionResult
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication
        Dim vmspec As New GuestProgramSpec
        Dim FileInfoList As New List(Of String)

        Try
            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If

                ' Lists only the given directory itself, with no pattern, so contents of
                ' subdirectories are not included.
                Dim FileDirInfo As VMware.Vim.GuestListFileInfo = FileManager.ListFilesInGuest(vm.MoRef, authentication, Path, Nothing, Nothing, Nothing)
                If Not IsNothing(FileDirInfo) Then
                    If Not IsNothing(FileDirInfo.Files) Then
                        If (FileDirInfo.Files.Count > 0) Then

                            For Each fileitem As VMware.Vim.GuestFileInfo In FileDirInfo.Files
                                ' Only entries whose Type equals the name of the 'file' member of
                                ' GuestFileType are kept, so directories and symbolic links are
                                ' dropped.
                                If fileitem.Type = VMware.Vim.GuestFileType.file.ToString Then
                                    ' Full paths are rebuilt as Path & '\' & entry name: 'C:\Logs'
                                    ' and 'app.log' give 'C:\Logs\app.log'. Path is expected
                                    ' without a trailing backslash, since 'C:\Logs\' would produce
                                    ' a doubled separator.
                                    FileInfoList.Add(Path & "\" & fileitem.Path)
                                End If
                            Next
                        Else
                            ' These Result assignments stay local; an empty directory, a missing
                            ' listing and an inaccessible VM all end as an empty returned list.
                            Result.Status = False
                            Result.StatusText = "file not found"
                        End If
                    Else
                        Result.Status = False
                        Result.StatusText = "file not found"
                    End If
                Else
                    Result.Status = False
                    Result.StatusText = "file not found"
                End If
            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
            End If
            Return FileInfoList

        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return FileInfoList
        Finally
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
            vmspec = Nothing
            FileInfoList = Nothing
        End Try
    End Function

#End Region

#Region "Delete File in Guest"
    ''' <summary>
    ''' Resolves the VM and forwards to DeleteFileInGuest, passing the credential last.
    ''' </summary>
    Public Function DeleteFileInGuestByInstanceUUID(ByVal InstanceUUID As String, Credential As DeviceCredential, FilePath As String) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return DeleteFileInGuest(vm, FilePath, Credential)
                Else
                    Result.Status = False
                    Result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                End If
            Else
                Result.Status = False
                Result.StatusText = "Missing InstanceUUID"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in DeleteFileInGuestByInstanceUUID " & ex.Message.ToString
            Return Result
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Deletes the file, then asks CheckFileExistInGuest and inverts its answer, so Status True
    ''' means the follow-up listing no longer reports exactly one entry for the path. A delete call
    ''' that throws, for example for a missing file, returns the exception text before any check
    ''' runs.
    ''' </summary>
    Public Function DeleteFileInGuest(vm As VirtualMachine, FilePath As String, Cred As DeviceCredential) As VMActionResult
        Dim Result As New VMActionResult
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication

        Try
            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If

                FileManager.DeleteFileInGuest(vm.MoRef, authentication, FilePath)

                Dim DirGetResult As VMActionResult = CheckFileExistInGuest(vm, FilePath, Cred)

                If DirGetResult.Status Then
                    Result.Status = False
                    Result.StatusText = "Could not delete file " & DirGetResult.StatusText

                Else
                    Result.Status = True
                    Result.StatusText = "Deleted file Succesfully " & FilePath

                End If
            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
            End If
            Return Result

        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString

            Return Result
        Finally
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
        End Try
    End Function
#End Region

#Region "UploadFile"
    ''' <summary>
    ''' Resolves the VM and forwards to UploadFilesToGuest; the list of local file paths and the
    ''' guest directory are passed unchanged.
    ''' </summary>
    Public Function UploadFilesToGuestByInstanceUUID(ByVal InstanceUUID As String, Files As List(Of String), PathInGuest As String, Credential As DeviceCredential) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return UploadFilesToGuest(vm, Files, PathInGuest, Credential)
                Else
                    Result.Status = False
                    Result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                End If
            Else
                Result.Status = False
                Result.StatusText = "Missing InstanceUUID"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in UploadFilesToGuestByInstanceUUID " & ex.Message.ToString
            Return Result
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves the VM and forwards to DownloadFilesFromGuest; the guest file paths and the local
    ''' target directory are passed unchanged.
    ''' </summary>
    Public Function DownloadFilesFromGuestByInstanceUUID(ByVal InstanceUUID As String, DownloadFiles As List(Of String), DownloadPath As String, Credential As DeviceCredential) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vm) Then
                    Return DownloadFilesFromGuest(vm, DownloadFiles, DownloadPath, Credential)
                Else
                    Result.Status = False
                    Result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                End If
            Else
                Result.Status = False
                Result.StatusText = "Missing InstanceUUID"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in DownloadFilesFromGuestByInstanceUUID " & ex.Message.ToString
            Return Result
        Finally
            vm = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Uploads each local file into the guest directory PathInGuest under its own file name, so
    ''' 'D:\src\app.zip' with PathInGuest 'C:\Drop' lands at 'C:\Drop\app.zip', replacing an
    ''' existing file because the overwrite flag is True. Each file takes two steps:
    ''' InitiateFileTransferToGuest returns an upload URL, then UploadFileToVM sends the bytes.
    ''' Status is True once the loop finishes even if single uploads failed, so callers must read
    ''' the per-file lines in StatusText. An exception during setup, including a missing local file
    ''' whose Length cannot be read, stops the loop with Status False.
    ''' </summary>
    Public Function UploadFilesToGuest(vm As VirtualMachine, Files As List(Of String), PathInGuest As String, Cred As DeviceCredential) As VMActionResult
        Dim Result As New VMActionResult
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication

        Try
            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If
                Dim Result_String As New StringBuilder

                ' Files must not be Nothing; iterating Nothing throws and the Catch reports it.
                For Each strFile As String In Files
                    Dim fInfo As New FileInfo(strFile)

                    Dim FileAttributes As New GuestFileAttributes
                    FileAttributes.AccessTime = fInfo.LastAccessTime
                    ' Both timestamps are taken from the local file and sent as the attributes the
                    ' guest file receives.
                    FileAttributes.ModificationTime = fInfo.LastWriteTimeUtc
                    'Initiate file Transfer
                    Dim uploadURL As String = FileManager.InitiateFileTransferToGuest(vm.MoRef, authentication, PathInGuest & "\" & Path.GetFileName(strFile), FileAttributes, fInfo.Length, True)

                    'Upload File
                    Dim UploadResult As VMActionResult = UploadFileToVM(uploadURL, strFile)
                    ' UploadFileToVM returns a result object on every path, so each file
                    ' contributes exactly one line, success or failure.
                    If Not IsNothing(UploadResult) Then
                        Result_String.AppendLine(UploadResult.StatusText)

                    End If

                Next

                Result.StatusText = Result_String.ToString
                Result.Status = True
                Return Result

            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
                Return Result
            End If
        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return Result
        Finally
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends one local file as the body of an HTTP PUT to the transfer URL. ContentLength is set
    ''' from the file size and write buffering is off, so the body streams straight from disk in
    ''' 4096-byte chunks instead of being held in memory; with buffering off, the length must be set
    ''' before the request stream is opened. The request completes only when GetResponse is called
    ''' after the request stream is closed, and any exception, including a rejected certificate or
    ''' an error status, becomes Status False.
    ''' </summary>
    Private Function UploadFileToVM(UploadURL As String, UploadFile As String) As VMActionResult
        Dim Result As New VMActionResult
        Try
            'Upload file
            If File.Exists(UploadFile) Then
                Dim fInfo As New FileInfo(UploadFile)
                Dim wr As HttpWebRequest = WebRequest.Create(New Uri(UploadURL))
                ' 1,000,000 milliseconds is about 16.7 minutes, which gives large files time to
                ' finish before the request times out.
                wr.Timeout = 1000000
                wr.Method = "PUT"
                wr.ContentLength = fInfo.Length
                wr.AllowWriteStreamBuffering = False ' still not sure why this is set this way in the sample code
                ' Certificate checks are set per request, so only these transfer requests use
                ' CheckRemoteserverCertificate.
                wr.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf CheckRemoteserverCertificate)

                Using fStream As FileStream = File.OpenRead(UploadFile)
                    Using rStream As Stream = wr.GetRequestStream()
                        Dim chunkSize As Integer = 4096
                        Dim buffer As Byte() = New Byte(chunkSize - 1) {}
                        Dim bytesRead As Integer = 0

                        ' The first read happens before the loop, so a zero-byte file writes
                        ' nothing and goes straight to the response.
                        bytesRead = fStream.Read(buffer, 0, chunkSize)
                        While bytesRead > 0

                            rStream.Write(buffer, 0, bytesRead)

                            bytesRead = fStream.Read(buffer, 0, chunkSize)
                        End While

                    End Using
                End Using

                ' HttpWebRequest throws a WebException here for an error status, which lands in
                ' the Catch.
                Dim response As WebResponse = wr.GetResponse()
                response.Close()

                Result.Status = True
                Result.StatusText = "File " & UploadFile & " successfully uploaded"
                Return Result
            Else
                Result.Status = False
                Result.StatusText = "File " & UploadFile & " does not exist"
                Return Result
            End If
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Failed to Upload File " & ex.Message.ToString
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' For each guest file path, InitiateFileTransferFromGuest returns transfer information whose
    ''' Url is fetched by DownloadFileFromVM into the local directory Path, keeping the guest file
    ''' name. As with uploads, Status is True once all files were attempted and the per-file lines
    ''' in StatusText hold the real outcomes; an exception while starting a transfer, such as for a
    ''' missing guest file, stops the loop with Status False.
    ''' </summary>
    Public Function DownloadFilesFromGuest(vm As VirtualMachine, Files As List(Of String), Path As String, Cred As DeviceCredential) As VMActionResult
        Dim Result As New VMActionResult
        Dim OperationsMgr As GuestOperationsManager = Nothing
        Dim FileManager As GuestFileManager = Nothing
        Dim authentication As New NamePasswordAuthentication

        Try
            'Grab Refrences
            If Not IsNothing(vm) Then
                OperationsMgr = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                OperationsMgr.UpdateViewData()
                FileManager = New GuestFileManager(vm.Client, OperationsMgr.FileManager)
                FileManager.UpdateViewData()
                'Setup Auth 
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        authentication.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        authentication.Username = Cred.Username
                    End If
                    authentication.Password = Cred.Password
                End If
                Dim Result_String As New StringBuilder

                For Each strFile As String In Files
                    'Initiate file Transfer
                    Dim transferInfo As FileTransferInformation = FileManager.InitiateFileTransferFromGuest(vm.MoRef, authentication, strFile)
                    'Download File
                    Dim DownLoadResult As VMActionResult = DownloadFileFromVM(transferInfo.Url, strFile, Path)
                    If Not IsNothing(DownLoadResult) Then
                        Result_String.AppendLine(DownLoadResult.StatusText)
                    End If
                Next

                Result.StatusText = Result_String.ToString
                Result.Status = True
                Return Result

            Else
                Result.Status = False
                Result.StatusText = "Could Not access Virtual Machine"
                Return Result
            End If
        Catch ex As Exception
            Debug.WriteLine("")
            Result.Status = False
            Result.StatusText = ex.Message.ToString
            Return Result
        Finally
            OperationsMgr = Nothing
            FileManager = Nothing
            authentication = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Downloads one file with an HTTP GET into DownloadPath under the file name taken from the
    ''' guest path: 'C:\Logs\app.log' into 'D:\Out' becomes 'D:\Out\app.log'. The local directory
    ''' must already exist, or the method returns Status False without any request. FileMode.Create
    ''' replaces an existing local file of that name, and the file is opened before the response is
    ''' read.
    ''' </summary>
    Private Function DownloadFileFromVM(DownloadURL As String, DownloadFile As String, DownloadPath As String, Optional Overwrite As Boolean = True) As VMActionResult
        Dim Result As New VMActionResult
        Dim WRes As WebResponse = Nothing
        Dim HttpWReq As HttpWebRequest = Nothing

        Try
            If Directory.Exists(DownloadPath) Then
                HttpWReq = CType(WebRequest.Create(New Uri(DownloadURL)), HttpWebRequest)
                HttpWReq.Timeout = 1000000
                HttpWReq.Method = "GET"
                HttpWReq.AllowWriteStreamBuffering = False
                ' validate the server certificate of the transfer endpoint
                HttpWReq.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf CheckRemoteserverCertificate)

                Using fStream As FileStream = File.Open(DownloadPath & "\" & Path.GetFileName(DownloadFile), FileMode.Create, FileAccess.Write, FileShare.Write)
                    WRes = HttpWReq.GetResponse()
                    ' ContentLength is -1 when the server sends no length and 0 for an empty body;
                    ' both skip the copy and leave the created file empty.
                    If WRes.ContentLength > 0 Then
                        Using rStream As Stream = HttpWReq.GetResponse.GetResponseStream()
                            Dim chunkSize As Integer = 4096
                            Dim buffer As Byte() = New Byte(chunkSize - 1) {}
                            Dim bytesRead As Integer = 0
                            ' now save the content of the file
                            bytesRead = rStream.Read(buffer, 0, chunkSize)
                            While bytesRead > 0
                                fStream.Write(buffer, 0, bytesRead)

                                bytesRead = rStream.Read(buffer, 0, chunkSize)
                            End While

                        End Using
                    End If
                    WRes.Close()
                End Using

                Result.Status = True
                Result.StatusText = "File " & DownloadFile & " successfully downloaded"
                Return Result
            Else
                Result.Status = False
                Result.StatusText = "File " & DownloadFile & " does not exist"
                Return Result
            End If
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Failed to Download File " & ex.Message.ToString
            Return Result
        Finally
            ' Closes the response on the paths where an exception was thrown after it had been
            ' obtained but before the close inside the Using block.
            If Not IsNothing(WRes) Then WRes.Close()
            HttpWReq = Nothing
            WRes = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Called by the framework for each transfer connection. A certificate with any chain or name
    ''' problem, such as a self-signed one this machine does not trust, is refused, and the request
    ''' then fails with an exception that the transfer methods report as a failed file.
    ''' </summary>
    Private Function CheckRemoteserverCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Try

            Return sslPolicyErrors = SslPolicyErrors.None
            'true to accept the connection when the platform reports no certificate errors
        Catch ex As Exception
        Finally
        End Try
    End Function
#End Region

#Region "Storage"

    ''' <summary>
    ''' Reads every datastore, refreshing each before reading its summary so the free space is
    ''' current, and derives UsedStorage as capacity minus free space: a capacity of 500,000 with
    ''' 120,000 free gives 380,000 in the same unit. An exception at any point discards the partial
    ''' list and returns Nothing.
    ''' </summary>
    Public Function getDataStores() As List(Of vmDatastore)
        Dim EntityViews As New List(Of EntityViewBase)
        Dim DatastoreList As New List(Of vmDatastore)
        Try
            EntityViews = vmClient.FindEntityViews(GetType(Datastore), Nothing, Nothing, Nothing)
            If Not IsNothing(EntityViews) Then
                For Each Datastore As Datastore In EntityViews
                    Datastore.RefreshDatastore()
                    Dim nceDatastore As New vmDatastore
                    nceDatastore.Name = Datastore.Name
                    ' vmID is the datastore's managed object id, taken from the reference in its
                    ' summary.
                    nceDatastore.vmID = Datastore.Summary.Datastore.Value
                    nceDatastore.FreeStorage = Datastore.Summary.FreeSpace
                    nceDatastore.TotalStorage = Datastore.Summary.Capacity
                    nceDatastore.UsedStorage = nceDatastore.TotalStorage - nceDatastore.FreeStorage
                    DatastoreList.Add(nceDatastore)
                Next
            End If

            Return DatastoreList
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(EntityViews) Then
                EntityViews.Clear()
            End If
            EntityViews = Nothing
            DatastoreList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up one datastore by its summary reference value and returns its storage figures plus a
    ''' response time measured around the lookup call alone, so a search taking 85 ms gives response
    ''' 85. A found datastore gets Loss 0 and a Nothing search result Loss 100; an empty result list
    ''' returns Nothing, as does any exception. Only the first matching datastore is used.
    ''' </summary>
    Public Function getDatastoreData(DataStore As String) As StorageData
        Dim Filter As NameValueCollection = New NameValueCollection()
        Dim EntityViews As List(Of EntityViewBase)
        Try
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Filter.Add("Summary.Datastore", DataStore)
            EntityViews = vmClient.FindEntityViews(GetType(Datastore), Nothing, Filter, Nothing)
            ' The stopwatch stops before RefreshDatastore, so the refresh round trip is not part
            ' of the response time.
            sw.Stop()

            If Not IsNothing(EntityViews) Then
                For Each ds As Datastore In EntityViews
                    ds.RefreshDatastore()
                    Dim NewDataStorePerf As New StorageData
                    NewDataStorePerf.freestorage = ds.Summary.FreeSpace
                    NewDataStorePerf.totalstorage = ds.Summary.Capacity
                    NewDataStorePerf.usedstorage = NewDataStorePerf.totalstorage - NewDataStorePerf.freestorage
                    NewDataStorePerf.Loss = 0
                    NewDataStorePerf.response = CInt(sw.ElapsedMilliseconds)
                    Return NewDataStorePerf
                Next
            Else
                Dim NewDataStorePerf As New StorageData
                NewDataStorePerf.response = CInt(sw.ElapsedMilliseconds)
                NewDataStorePerf.Loss = 100
                Return NewDataStorePerf
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            EntityViews = Nothing
            Filter = Nothing
        End Try
    End Function
#End Region

#Region "Virtual Machine"

    ''' <summary>
    ''' Resolves the VM by managed object id and powers it on through StartVM, which targets the
    ''' VM's current host.
    ''' </summary>
    Public Function PowerOnGuestByMoref(ByVal vmId As String, Optional HostId As String = "") As Boolean
        Dim tmpGuest As VirtualMachine = Nothing
        Try
            tmpGuest = getVMByMoRef(vmId)
            If Not IsNothing(tmpGuest) Then
                Return StartVM(tmpGuest)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpGuest = Nothing
        End Try
    End Function
    Public Function PowerOnGuestByInstanceUUID(ByVal InstanceUUID As String, Optional HostId As String = "") As Boolean
        Dim tmpGuest As VirtualMachine = Nothing
        Try
            tmpGuest = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(tmpGuest) Then
                Return StartVM(tmpGuest)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpGuest = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Powers the VM on with its current runtime host as the target host. True only means the call
    ''' returned without an exception; any fault returns False.
    ''' </summary>
    Private Function StartVM(vm As VirtualMachine, Optional HostId As String = "") As Boolean
        Try
            If String.IsNullOrEmpty(HostId) Then
                vm.PowerOnVM(vm.Runtime.Host)
            Else
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resolves the VM by managed object id and hands it to PowerOffVM; an unknown id gives False.
    ''' </summary>
    Public Function PowerOffGuest(ByVal vmid As String) As Boolean
        Dim tmpGuest As VirtualMachine = Nothing
        Try
            tmpGuest = getVMByMoRef(vmid)
            If Not IsNothing(tmpGuest) Then
                Return PowerOffVM(tmpGuest)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpGuest = Nothing
        End Try
    End Function
    Public Function PowerOffGuestByInstanceUUID(ByVal InstanceUUID As String) As Boolean
        Dim tmpGuest As VirtualMachine = Nothing
        Try
            tmpGuest = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(tmpGuest) Then
                Return PowerOffVM(tmpGuest)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpGuest = Nothing
        End Try
    End Function
    ''' <summary>
    ''' PowerOffVM cuts power without asking the guest, unlike ShutDownVM, which goes through the
    ''' guest operating system; True only means no exception was thrown.
    ''' </summary>
    Private Function PowerOffVM(vm As VirtualMachine) As Boolean
        Try
            vm.PowerOffVM()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ShutdownGuestByInstannceUUID(ByVal InstanceUUID As String) As Boolean
        Dim tmpGuest As VirtualMachine = Nothing
        Try
            tmpGuest = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(tmpGuest) Then
                Return ShutDownVM(tmpGuest)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpGuest = Nothing
        End Try
    End Function
    Public Function ShutdownGuestByMoref(ByVal vmid As String) As Boolean
        Dim tmpGuest As VirtualMachine = Nothing
        Try
            tmpGuest = getVMByMoRef(vmid)
            If Not IsNothing(tmpGuest) Then
                Return ShutDownVM(tmpGuest)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpGuest = Nothing
        End Try
    End Function
    ''' <summary>
    ''' ShutdownGuest asks the guest operating system to shut down, which needs the guest tools to
    ''' respond; the call returning does not mean the VM is already off.
    ''' </summary>
    Private Function ShutDownVM(vm As VirtualMachine) As Boolean
        Try

            vm.ShutdownGuest()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function SuspendGuestByInstanceUUID(ByVal InstanceUUID As String) As Boolean
        Dim tmpGuest As VirtualMachine = Nothing
        Try
            tmpGuest = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(tmpGuest) Then
                Return SuspendVM(tmpGuest)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpGuest = Nothing
        End Try
    End Function
    Public Function StandbyGuest(ByVal vmId As String) As Boolean
        Dim tmpGuest As VirtualMachine = Nothing
        Try
            tmpGuest = getVMByMoRef(vmId)
            If Not IsNothing(tmpGuest) Then
                Return StandbyVM(tmpGuest)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpGuest = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Requests standby from the guest operating system; as with the other power helpers, False
    ''' means the call threw.
    ''' </summary>
    Private Function StandbyVM(ByVal vm As VirtualMachine) As Boolean
        Try
            vm.StandbyGuest()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Suspends the VM at the virtualization layer, saving its running state, without involving the
    ''' guest operating system.
    ''' </summary>
    Private Function SuspendVM(vm As VirtualMachine) As Boolean
        Try
            vm.SuspendVM()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function RestartGuest(ByVal vmId As String) As Boolean
        Dim tmpGuest As VirtualMachine = Nothing
        Try
            tmpGuest = getVMByMoRef(vmId)
            If Not IsNothing(tmpGuest) Then
                Return RestartVM(tmpGuest)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpGuest = Nothing
        End Try
    End Function
    Public Function RestartGuestByInstanceUUID(ByVal InstanceUUID As String) As Boolean
        Dim tmpGuest As VirtualMachine = Nothing
        Try
            tmpGuest = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(tmpGuest) Then
                Return RestartVM(tmpGuest)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpGuest = Nothing
        End Try
    End Function
    ''' <summary>
    ''' RebootGuest asks the guest operating system to restart rather than resetting the VM, so it
    ''' depends on the guest tools.
    ''' </summary>
    Private Function RestartVM(ByVal vm As VirtualMachine) As Boolean
        Try
            vm.RebootGuest()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same lookup pattern as getVMByInstanceUUID, filtering on Summary.Vm, the managed object id
    ''' that the moref-based power and snapshot methods take.
    ''' </summary>
    Public Function getVMByMoRef(ByVal vmID As String) As VirtualMachine
        Dim Filter As NameValueCollection = New NameValueCollection()
        Dim EntityViews As List(Of EntityViewBase) = New List(Of EntityViewBase)
        Try
            Filter.Add("Summary.Vm", vmID)
            EntityViews = vmClient.FindEntityViews(GetType(VirtualMachine), Nothing, Filter, Nothing)

            If Not IsNothing(EntityViews) Then
                Return EntityViews(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(EntityViews) Then
                EntityViews.Clear()
                EntityViews = Nothing
            End If
            Filter = Nothing
        End Try
    End Function
    Public Function getIPAddressesFromVM(ByVal VM As VirtualMachine) As String
        Dim nicresult As ManagedObjectReference()
        Try
            If Not IsNothing(VM) Then
                nicresult = VM.Network

            End If
        Catch ex As Exception
            Debug.WriteLine("")
        Finally
            nicresult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves the VM and converts it with getvmGuestFromVirtualMachine; a missing VM, a failed
    ''' conversion or an exception all give Nothing.
    ''' </summary>
    Public Function getvmGuestByInstanceUUID(ByVal vmInstanceUUID As String) As vmGuest
        Dim vm As VirtualMachine = Nothing
        Dim vmg As vmGuest = Nothing
        Try
            vm = getVMByInstanceUUID(vmInstanceUUID)
            If Not IsNothing(vm) Then
                vmg = getvmGuestFromVirtualMachine(vm)
                If Not IsNothing(vmg) Then
                    Return vmg
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            vm = Nothing
            vmg = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Every ByInstanceUUID method resolves its VM here. The filter matches
    ''' Summary.Config.InstanceUuid and the first match is used. No match, an empty result or an
    ''' exception all give Nothing. The Finally clears the search list only after EntityViews(0) was
    ''' taken, so the returned VM is unaffected.
    ''' </summary>
    Public Function getVMByInstanceUUID(ByVal vmInstaunceUUID As String) As VirtualMachine
        Dim Filter As NameValueCollection = New NameValueCollection()
        Dim EntityViews As List(Of EntityViewBase) = New List(Of EntityViewBase)
        Try
            Filter.Add("Summary.Config.InstanceUuid", vmInstaunceUUID)
            EntityViews = vmClient.FindEntityViews(GetType(VirtualMachine), Nothing, Filter, Nothing)

            If Not IsNothing(EntityViews) Then
                Return EntityViews(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(EntityViews) Then
                EntityViews.Clear()
                EntityViews = Nothing
            End If
            Filter = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses getVMByHostname, which matches the configured VM name, so the argument must be the
    ''' inventory name rather than the guest's network host name.
    ''' </summary>
    Public Function getvmGuestByHostname(ByVal Hostname As String) As vmGuest
        Dim vm As VirtualMachine = Nothing
        Dim vmg As vmGuest = Nothing
        Try
            vm = getVMByHostname(Hostname)
            If Not IsNothing(vm) Then
                vmg = getvmGuestFromVirtualMachine(vm)
                If Not IsNothing(vmg) Then
                    Return vmg
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            vm = Nothing
            vmg = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reconnects first when isConnected reports False, then returns the same state object as
    ''' getvmGuestInfostateByInstanceUUID. The extra Login runs only when isConnected could not
    ''' reconnect by itself, for example after a WebException, with no session manager or with no
    ''' client.
    ''' </summary>
    Public Function getvmGuestInfoOSTypeByInstanceUUID(InstanceUUID As String) As vmGuestInfoState
        Dim vm As VirtualMachine = Nothing
        Try
            If Not isConnected() Then
                Login(_Server, _vmCredential)
            End If
            vm = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(vm) Then
                Return getvmGuestInfoState(vm)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            vm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the guest family reported by the guest in StatusText with Status True; an empty
    ''' family gives Status False with empty text, and an unknown VM leaves Result as constructed.
    ''' </summary>
    Public Function getvmguestFamilyByInstanceUUID(InstanceUUID As String) As VMActionResult
        Dim vm As VirtualMachine = Nothing
        Dim Result As New VMActionResult
        Try
            If Not isConnected() Then
                Login(_Server, _vmCredential)
            End If
            vm = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(vm) Then
                If Not String.IsNullOrEmpty(vm.Guest.GuestFamily) Then
                    Result.Status = True
                    Result.StatusText = vm.Guest.GuestFamily
                Else
                    Result.Status = False
                    Result.StatusText = ""

                End If
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = ex.Message.ToString()
            Return Result
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Behaves the same as getvmGuestInfoOSTypeByInstanceUUID: reconnect if needed, resolve by
    ''' instance UUID, return getvmGuestInfoState or Nothing.
    ''' </summary>
    Public Function getvmGuestInfostateByInstanceUUID(InstanceUUID As String) As vmGuestInfoState
        Dim vm As VirtualMachine = Nothing
        Try
            If Not isConnected() Then
                Login(_Server, _vmCredential)
            End If
            vm = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(vm) Then
                Return getvmGuestInfoState(vm)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Collects power, guest and tools state plus one capability flag per operation. A flag is set
    ''' True only when checkForDisabledMethod does not find the matching vSphere method name, such
    ''' as PowerOnVM_Task, in the VM's disabled list; otherwise the flag keeps its default.
    ''' </summary>
    Public Function getvmGuestInfoState(vm As VirtualMachine) As vmGuestInfoState
        Try
            Dim NewvmgInfoState As New vmGuestInfoState

            NewvmgInfoState.GuestState = vm.Guest.GuestState
            NewvmgInfoState.PowerState = vm.Runtime.PowerState.ToString
            ' Reading .Value throws when the tools status is absent, so such a VM makes the whole
            ' call return Nothing.
            NewvmgInfoState.GuestToolState = vm.Guest.ToolsStatus.Value
            NewvmgInfoState.GuestToolsVersion = vm.Guest.ToolsVersion
            NewvmgInfoState.GuestVersion = vm.Config.Version
            ' vm.Snapshot is only set when the VM has snapshots, so its presence serves as the
            ' snapshot flag.
            If Not IsNothing(vm.Snapshot) Then
                Debug.WriteLine(" has snapshot")
                NewvmgInfoState.vmSnapShot = True
            End If

            If checkForDisabledMethod(vm, "PowerOnVM_Task") = False Then
                NewvmgInfoState.canPowerOn = True
            End If
            If checkForDisabledMethod(vm, "PowerOffVM_Task") = False Then
                NewvmgInfoState.canPowerOff = True
            End If
            If checkForDisabledMethod(vm, "RebootGuest") = False Then
                NewvmgInfoState.canRestart = True
            End If
            If checkForDisabledMethod(vm, "ShutdownGuest") = False Then
                NewvmgInfoState.canShutdown = True
            End If
            If checkForDisabledMethod(vm, "StandbyGuest") = False Then
                NewvmgInfoState.canStandby = True
            End If
            If checkForDisabledMethod(vm, "SuspendVM_Task") = False Then
                NewvmgInfoState.canSuspend = True
            End If


            Return NewvmgInfoState
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Flattens one VirtualMachine into a vmGuest: identifiers, state, versions, names, the host
    ''' reference, guest OS names, address lists, the snapshot flag and the same capability flags as
    ''' getvmGuestInfoState. Any property access that throws, such as a missing tools status read
    ''' through .Value, makes the whole result Nothing, so list builders like getVMsByState may add
    ''' Nothing entries.
    ''' </summary>
    Public Function getvmGuestFromVirtualMachine(vm As VirtualMachine) As vmGuest
        Try
            Dim NewvmGuest As New vmGuest
            NewvmGuest.vmMoref = vm.Summary.Vm.Value
            NewvmGuest.vmUUID = vm.Summary.Config.Uuid
            NewvmGuest.vmInstanceUUID = vm.Summary.Config.InstanceUuid
            NewvmGuest.GuestState = vm.Guest.GuestState
            NewvmGuest.GuestVersion = vm.Config.Version.ToString()
            NewvmGuest.PowerState = vm.Runtime.PowerState.ToString
            NewvmGuest.GuestToolState = vm.Guest.ToolsStatus.Value
            If Not String.IsNullOrEmpty(vm.Guest.ToolsVersion) Then
                NewvmGuest.GuestToolsVersion = vm.Guest.ToolsVersion.ToString
            Else
                NewvmGuest.GuestToolsVersion = ""
            End If
            NewvmGuest.GuestVersion = vm.Config.Version
            NewvmGuest.vmPath = vm.Summary.Config.VmPathName
            NewvmGuest.Name = vm.Name
            NewvmGuest.Hostname = vm.Guest.HostName
            ' Holds the managed object id of the VM's host from Runtime.Host, which is the form
            ' getVMHostByMoRef accepts.
            NewvmGuest.vmHostUUID = vm.Runtime.Host.Value.ToString

            If Not String.IsNullOrEmpty(vm.Guest.GuestFamily) Then
                NewvmGuest.GuestFamily = vm.Guest.GuestFamily
            End If

            If Not String.IsNullOrEmpty(vm.Guest.GuestFullName) Then
                NewvmGuest.RunningGuestOS = vm.Guest.GuestFullName.ToString

            Else
                NewvmGuest.RunningGuestOS = ""
            End If

            If Not String.IsNullOrEmpty(vm.Config.GuestFullName) Then
                NewvmGuest.ConfiguredGuestOS = vm.Config.GuestFullName.ToString

            Else
                NewvmGuest.ConfiguredGuestOS = ""
            End If
            ' Only addresses containing a dot are kept, and MACs come one per NIC; see the two
            ' helpers below.
            NewvmGuest.IPAddresses = returnGuestNicIPAddressFromVM(vm)
            NewvmGuest.MACAddresses = returnGuestNicMacAddressFromVM(vm)
            If Not IsNothing(vm.Snapshot) Then
                Debug.WriteLine(" has snapshot")
                NewvmGuest.vmSnapshot = True
            End If

            If checkForDisabledMethod(vm, "PowerOnVM_Task") = False Then
                NewvmGuest.canPowerOn = True
            End If
            If checkForDisabledMethod(vm, "PowerOffVM_Task") = False Then
                NewvmGuest.canPowerOff = True
            End If
            If checkForDisabledMethod(vm, "RebootGuest") = False Then
                NewvmGuest.canRestart = True
            End If
            If checkForDisabledMethod(vm, "ShutdownGuest") = False Then
                NewvmGuest.canShutdown = True
            End If
            If checkForDisabledMethod(vm, "StandbyGuest") = False Then
                NewvmGuest.canStandby = True
            End If
            If checkForDisabledMethod(vm, "SuspendVM_Task") = False Then
                NewvmGuest.canSuspend = True
            End If

            Return NewvmGuest
        Catch ex As Exception
            Debug.WriteLine("Error in getvmGuestFromVirtualMachine")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when DisableMethod exactly equals an entry of vm.DisabledMethod. A Nothing
    ''' VM gives False, and so does a Nothing DisabledMethod list, because ToArray then throws and
    ''' the Catch answers False; callers therefore treat an unknown list as allowing every
    ''' operation.
    ''' </summary>
    Public Function checkForDisabledMethod(vm As VirtualMachine, DisableMethod As String) As Boolean
        Try
            If Not IsNothing(vm) Then
                For Each method In vm.DisabledMethod.ToArray
                    If DisableMethod = method Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Filters on Summary.Config.Name, the VM's configured inventory name, and returns the first
    ''' match or Nothing.
    ''' </summary>
    Public Function getVMByHostname(ByVal Hostname As String) As VirtualMachine
        Dim Filter As NameValueCollection = New NameValueCollection()
        Dim EntityViews As List(Of EntityViewBase) = New List(Of EntityViewBase)
        Try
            Filter.Add("Summary.Config.Name", Hostname)
            EntityViews = vmClient.FindEntityViews(GetType(VirtualMachine), Nothing, Filter, Nothing)

            If Not IsNothing(EntityViews) Then
                Return EntityViews(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(EntityViews) Then
                EntityViews = Nothing
            End If
            Filter = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reconnects if needed, then returns every VM whose Runtime.PowerState matches VMState, such
    ''' as 'poweredOn', converted with getvmGuestFromVirtualMachine. An empty or Nothing VMState
    ''' drops the filter and returns all VMs, which getAllSnapshots relies on. An exception returns
    ''' Nothing, and a failed conversion adds a Nothing entry rather than skipping the VM.
    ''' </summary>
    Public Function getVMsByState(VMState As String) As List(Of vmGuest)
        Dim Filter As NameValueCollection = New NameValueCollection()
        Dim EntityViews As List(Of EntityViewBase) = New List(Of EntityViewBase)
        Dim VMList As New List(Of vmGuest)
        Try
            'Check if Loged in
            If Not isConnected() Then
                Login(_Server, _vmCredential)
            End If
            If Not String.IsNullOrEmpty(VMState) Then
                Filter.Add("Runtime.PowerState", VMState)
            Else
                ' A Nothing filter is passed to FindEntityViews as no property filter at all.
                Filter = Nothing
            End If
            EntityViews = vmClient.FindEntityViews(GetType(VirtualMachine), Nothing, Filter, Nothing)

            If Not IsNothing(EntityViews) Then

                For Each vm As VirtualMachine In EntityViews
                    ' vm.Config is read here for the debug line, so a VM whose Config is Nothing
                    ' throws and ends the whole listing with Nothing.
                    Debug.WriteLine("Name : " & vm.Name & ", Moref : " & vm.Summary.Vm.Value & ", InstanceUuid : " & vm.Config.InstanceUuid & " ,VMPath " & vm.Summary.Config.VmPathName)
                    VMList.Add(getvmGuestFromVirtualMachine(vm))
                Next

            End If
            Return VMList
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(EntityViews) Then
                EntityViews = Nothing
            End If
            If Not IsNothing(VMList) Then
                VMList = Nothing
            End If
            Filter = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reports host memory from the hardware memory size and the quick-stats usage, which is scaled
    ''' by 1024 twice to reach bytes: usage 2048 becomes 2,147,483,648, and with a memory size of
    ''' 8,589,934,592 the free memory is 6,442,450,944, used 25 percent and free 75 percent. A zero
    ''' on either side, a missing host or an exception gives Loss 100, with figures zeroed or left
    ''' at their defaults.
    ''' </summary>
    Public Function getHostMemPerf(UUID As String) As MemoryData
        Dim NewMemData As New MemoryData
        Dim nceHost As HostSystem = Nothing
        Try

            nceHost = getHostByUUID(UUID)

            If Not IsNothing(nceHost) Then
                Dim tmpPhysicalPerf = nceHost.Hardware.MemorySize
                Dim OSMemUsage As Long = nceHost.Summary.QuickStats.OverallMemoryUsage * 1024
                If tmpPhysicalPerf > 0 And OSMemUsage > 0 Then
                    Dim AggreatedMemoryUsageBytes As Long = OSMemUsage * 1024
                    Dim FreeMemory As Long = tmpPhysicalPerf - AggreatedMemoryUsageBytes
                    NewMemData.freememory = FreeMemory
                    NewMemData.totalmemory = tmpPhysicalPerf
                    NewMemData.usedmemory = AggreatedMemoryUsageBytes
                    ' CType to Integer rounds to the nearest whole number with halves going to the
                    ' even neighbor, so 62.5 becomes 62 and 63.5 becomes 64.
                    Dim tmpusedmemoryPercent = CType(AggreatedMemoryUsageBytes / tmpPhysicalPerf * 100, Integer)
                    Dim tmpfreememoryPercent = CType(FreeMemory / tmpPhysicalPerf * 100, Integer)
                    NewMemData.usedmemoryPercent = tmpusedmemoryPercent
                    NewMemData.freememoryPercent = tmpfreememoryPercent
                    ' LastCheck carries the used-memory percentage.
                    NewMemData.LastCheck = tmpusedmemoryPercent
                    NewMemData.Loss = 0
                Else
                    NewMemData.totalmemory = 0
                    NewMemData.freememory = 0
                    NewMemData.usedmemory = 0
                    NewMemData.usedmemoryPercent = 0
                    NewMemData.freememoryPercent = 0
                    NewMemData.Loss = 100
                    NewMemData.LastCheck = 0
                End If
                Return NewMemData

            Else
                NewMemData.Loss = 100
                Return NewMemData
            End If

        Catch ex As Exception
            NewMemData.Loss = 100
            Return NewMemData
        Finally
            nceHost = Nothing
            NewMemData = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Collects guest-reported addresses from every NIC, keeping only strings that contain a dot,
    ''' so IPv6 addresses written without dots are dropped while dotted IPv4 addresses are kept. The
    ''' list is empty when the VM is Nothing or the guest reports no NICs or addresses; an exception
    ''' returns what was gathered so far.
    ''' </summary>
    Public Function returnGuestNicIPAddressFromVM(VM As VirtualMachine) As List(Of String)
        Dim GuestNicInfo As New List(Of String)

        Try
            If Not IsNothing(VM) Then
                If Not IsNothing(VM.Guest.Net) Then
                    For i As Integer = 0 To VM.Guest.Net.Count - 1
                        Dim tmpnic = VM.Guest.Net(i)
                        If Not IsNothing(tmpnic) Then
                            If Not IsNothing(tmpnic.IpAddress) Then
                                For ip_address As Integer = 0 To tmpnic.IpAddress.Count - 1
                                    If tmpnic.IpAddress(ip_address).Contains(".") Then
                                        GuestNicInfo.Add(tmpnic.IpAddress(ip_address).ToString)
                                    End If

                                Next
                            End If
                        End If
                    Next


                End If

            End If
            Return GuestNicInfo
        Catch ex As Exception
            Debug.WriteLine("Error in returnGuestNicIPAddressFromVM " & ex.Message.ToString)
            Return GuestNicInfo

        Finally
            If Not IsNothing(GuestNicInfo) Then
                GuestNicInfo = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' One entry per guest NIC that reports a non-empty MAC, in the guest's NIC order; an empty
    ''' list when the VM is Nothing or no NICs are reported.
    ''' </summary>
    Public Function returnGuestNicMacAddressFromVM(VM As VirtualMachine) As List(Of String)
        Dim GuestNicInfo As New List(Of String)
        Try

            If Not IsNothing(VM) Then
                If Not IsNothing(VM.Guest.Net) Then

                    For i As Integer = 0 To VM.Guest.Net.Count - 1
                        Dim tmpnic = VM.Guest.Net(i)
                        If Not IsNothing(tmpnic) Then
                            If Not String.IsNullOrEmpty(tmpnic.MacAddress) Then
                                GuestNicInfo.Add(tmpnic.MacAddress.ToString)
                            End If
                        End If
                    Next


                End If

            End If
            Return GuestNicInfo
        Catch ex As Exception
            Debug.WriteLine("Error in returnGuestNicMacAddressFromVM " & ex.Message.ToString)
            Return GuestNicInfo

        Finally
            If Not IsNothing(GuestNicInfo) Then
                GuestNicInfo = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Computes host CPU use as a percentage of total core capacity. Usage is scaled by 1000 twice
    ''' to reach Hz and the capacity is cores times Hz: 4 cores at 2,000,000,000 Hz with usage 2000
    ''' give 2,000,000,000 / 8,000,000,000 * 100 = 25, stored in avgval with Loss 0. A missing host
    ''' or an exception returns Loss 100 with avgval at its default.
    ''' </summary>
    Public Function getHostCPUPerf(UUID As String) As CPUData
        Dim NewCPUData As New CPUData
        Dim nceHost As HostSystem = Nothing
        Try
            nceHost = getHostByUUID(UUID)
            If Not IsNothing(nceHost) Then
                Dim tmpnumCpuCores As Integer = nceHost.Hardware.CpuInfo.NumCpuCores
                Dim numCpuPackages As Integer = nceHost.Hardware.CpuInfo.NumCpuPackages
                Dim totalCpu As Long = nceHost.Hardware.CpuInfo.Hz
                Dim OSCPUUSage As Long = nceHost.Summary.QuickStats.OverallCpuUsage * 1000

                Dim usedCpu As Long = OSCPUUSage * 1000
                Dim freeCpu As Long = totalCpu - usedCpu

                ' With zero cores the division yields infinity or NaN and the Integer conversion
                ' throws, which ends in Loss 100.
                Dim used As Integer = CType(usedCpu / (tmpnumCpuCores * totalCpu) * 100, Integer)
                Dim free As Integer = 100 - used
                NewCPUData.avgval = used
                NewCPUData.Loss = 0
                Return NewCPUData
            Else
                NewCPUData.Loss = 100
                Return NewCPUData
            End If
        Catch ex As Exception
            NewCPUData.Loss = 100
            Return NewCPUData
        Finally
            NewCPUData = Nothing
            nceHost = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up one VM by a fixed managed object id, lists the metrics that VM offers over the last
    ''' eight minutes at a 300-second interval, and prints the CPU, memory and network counter
    ''' descriptions. It then queries one sample of a fixed counter id at interval 20 over the last
    ''' hour and prints the first value divided by 100. Server time from ServiceInstance.CurrentTime
    ''' anchors both windows. It returns Nothing and swallows every exception.
    ''' </summary>
    Public Function getPerf()
        Try
            'vmware host test
            'Check Guests
            Dim VM As VirtualMachine = getVMByMoRef("vm-18")

            ' A ServiceInstance reference is built by hand, with type and value both
            ' 'ServiceInstance', so the server clock can be read.
            Dim serviceInstanceMoref As ManagedObjectReference = New ManagedObjectReference()

            serviceInstanceMoref.Type = "ServiceInstance"
            serviceInstanceMoref.Value = "ServiceInstance"

            Dim svcInst As ServiceInstance = New ServiceInstance(vmClient, serviceInstanceMoref)

            Dim currentTime As Date = svcInst.CurrentTime()

            Dim PerfMoRef As ManagedObjectReference = vmClient.ServiceContent.PerfManager

            Dim mgrPerf As PerformanceManager = New PerformanceManager(vmClient, PerfMoRef)

            Dim availableMetrics As List(Of PerfMetricId) = New List(Of PerfMetricId)()

            availableMetrics = mgrPerf.QueryAvailablePerfMetric(VM.MoRef, currentTime.AddMinutes(-8), currentTime, 300).ToList()

            'this is to determine what Interval is in use against this mob
            For Each pmi As PerfMetricId In availableMetrics
                If pmi.CounterId = 143 Then
                    Debug.WriteLine("Instance : " & pmi.Instance.ToString)
                End If
            Next

            Dim PerfCounters As List(Of Integer) = New List(Of Integer)()
            PerfCounters = availableMetrics.Select(Function(o) o.CounterId).ToList

            Dim infoList As List(Of PerfCounterInfo) = New List(Of PerfCounterInfo)()

            infoList = mgrPerf.QueryPerfCounter(PerfCounters.ToArray).ToList


            Debug.WriteLine("CPU")
            For Each pci As PerfCounterInfo In infoList
                If pci.GroupInfo.Key = "cpu" And pci.NameInfo.Key = "usage" And pci.RollupType = PerfSummaryType.average Then
                    Debug.WriteLine("Perf.: " & pci.Key & " " & pci.GroupInfo.Key & "." & pci.NameInfo.Key & "." & pci.UnitInfo.Key & " " & pci.RollupType.ToString)
                End If
            Next


            Debug.WriteLine("Mem")

            For Each pci As PerfCounterInfo In infoList
                If pci.GroupInfo.Key = "mem" Then
                    Debug.WriteLine("Perf.: " & pci.Key & " " & pci.GroupInfo.Key & "." & pci.NameInfo.Key & "." & pci.UnitInfo.Key & " " & pci.RollupType.ToString)
                End If
            Next

            Debug.WriteLine("Net")

            For Each pci As PerfCounterInfo In infoList
                If pci.GroupInfo.Key = "net" Then
                    Debug.WriteLine("Perf.: " & pci.Key & " " & pci.GroupInfo.Key & "." & pci.NameInfo.Key & "." & pci.UnitInfo.Key & " " & pci.RollupType.ToString)
                End If
            Next

            Dim selectedPerfCounters As List(Of PerfCounterInfo) = infoList.Where(Function(p) p.GroupInfo.Label = "CPU").ToList()

            For Each selectedPc As PerfCounterInfo In selectedPerfCounters
                Dim v As Object = selectedPc
            Next

            Dim selectedPerfInfo = infoList.Where(Function(p) p.GroupInfo.Label = "CPU").Select(Function(p) New With {Key p.Key, Key p.NameInfo.Label, Key p.UnitInfo.Summary, p.Level, p.RollupType, p.StatsType})

            Dim crap As Object = selectedPerfInfo.OrderBy(Function(o) o.Key).ToList

            Debug.WriteLine("")

            For Each c In crap

                Try

                Catch ex As Exception
                    Debug.WriteLine("")
                End Try

            Next

            ' returnMetricIDFromList gives Nothing when the counter is not offered, and the query
            ' below then fails into the empty Catch.
            Dim PerfID = returnMetricIDFromList(availableMetrics, 143)

            Dim availMetricArray() As PerfQuerySpec = New PerfQuerySpec() {
                    New PerfQuerySpec() With {
                    .Entity = VM.MoRef,
                    .MetricId = New PerfMetricId() {
                    PerfID},
                    .MaxSample = 1,
                    .StartTime = currentTime.AddHours(-1),
                    .EndTime = currentTime,
                    .IntervalId = 20,
                    .Format = "normal"}
                    }

            Dim perfData As PerfEntityMetricBase() = mgrPerf.QueryPerf(availMetricArray)

            For Each pem As PerfEntityMetricBase In perfData
            Next

            Dim ts As PerfMetricIntSeries = CType(perfData(0), PerfEntityMetric).Value(0)
            Debug.WriteLine(ts.Value(0) / 100)

        Catch ex As Exception

        End Try


    End Function
    ''' <summary>
    ''' Returns the first entry with the given counter id; with no match or a Nothing list the
    ''' function ends without a Return and yields Nothing.
    ''' </summary>
    Public Function returnMetricIDFromList(PerfCounters As List(Of PerfMetricId), CounterID As Integer) As PerfMetricId
        Try
            For Each pmi As PerfMetricId In PerfCounters
                If pmi.CounterId = CounterID Then
                    Return pmi
                End If
            Next
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Host counterpart of the VM lookups: filters on Summary.Host, the host's managed object id,
    ''' and returns the first match or Nothing.
    ''' </summary>
    Private Function getHostByMoRef(ByVal HostID As String) As HostSystem
        Dim Filter As NameValueCollection = New NameValueCollection()
        Dim EntityViews As List(Of EntityViewBase) = New List(Of EntityViewBase)
        Try
            Filter.Add("Summary.Host", HostID)
            EntityViews = vmClient.FindEntityViews(GetType(HostSystem), Nothing, Filter, Nothing)

            If Not IsNothing(EntityViews) Then
                Return EntityViews(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            EntityViews = Nothing
            Filter = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Filters on Summary.Hardware.Uuid, the host's hardware UUID, which the performance and health
    ''' methods take as their argument; returns the first match or Nothing.
    ''' </summary>
    Private Function getHostByUUID(ByVal UUID As String) As HostSystem
        Dim Filter As NameValueCollection = New NameValueCollection()
        Dim EntityViews As List(Of EntityViewBase) = New List(Of EntityViewBase)
        Try
            Filter.Add("Summary.Hardware.Uuid", UUID)
            EntityViews = vmClient.FindEntityViews(GetType(HostSystem), Nothing, Filter, Nothing)

            If Not IsNothing(EntityViews) Then
                Return EntityViews(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            EntityViews = Nothing
            Filter = Nothing
        End Try
    End Function
    Public Function getVMHostByUUID(ByVal HostUUID As String) As vmHost
        Try
            Dim Host As HostSystem = getHostByUUID(HostUUID)
            If Not IsNothing(Host) Then
                Return HostSytemToVMHost(Host)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function getVMHostByMoRef(ByVal HostMoRef As String) As vmHost
        Try
            Dim Host As HostSystem = getHostByMoRef(HostMoRef)
            If Not IsNothing(Host) Then
                Return HostSytemToVMHost(Host)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fetches all hosts without a filter and returns the first one, so on a connection with
    ''' several hosts the server's ordering decides which host comes back.
    ''' </summary>
    Private Function getHostDirect(ByVal HostID As String) As HostSystem
        Dim Filter As NameValueCollection = New NameValueCollection()
        Dim EntityViews As List(Of EntityViewBase) = New List(Of EntityViewBase)
        Try
            EntityViews = vmClient.FindEntityViews(GetType(HostSystem), Nothing, Nothing, Nothing)

            If Not IsNothing(EntityViews) Then
                Return EntityViews(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            EntityViews = Nothing
            Filter = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Converts every host with HostSytemToVMHost, skipping hosts whose conversion returns Nothing;
    ''' an exception anywhere returns Nothing instead of a partial list.
    ''' </summary>
    Public Function getAllHosts() As List(Of vmHost)
        Dim EntityViews As List(Of EntityViewBase) = New List(Of EntityViewBase)
        Dim HostSystemList As New List(Of vmHost)

        Try
            EntityViews = vmClient.FindEntityViews(GetType(HostSystem), Nothing, Nothing, Nothing)
            If Not IsNothing(EntityViews) Then
                For Each ActiveHost As HostSystem In EntityViews
                    Debug.WriteLine("Name " & ActiveHost.Name & " " & ActiveHost.Summary.Hardware.Uuid)
                    Dim nceHost As vmHost = HostSytemToVMHost(ActiveHost)
                    If Not IsNothing(nceHost) Then
                        HostSystemList.Add(nceHost)
                    End If
                Next
            End If
            Return HostSystemList
        Catch ex As Exception
            Return Nothing
        Finally
            EntityViews = Nothing
            If Not IsNothing(HostSystemList) Then
                HostSystemList = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Builds a vmHost from the host summary and config. The IP address comes from the first
    ''' virtual NIC in the host's network config, or is empty when Config is Nothing; a host with no
    ''' virtual NICs throws there and the whole conversion gives Nothing. Name and Hostname both
    ''' receive the inventory name.
    ''' </summary>
    Private Function HostSytemToVMHost(ByVal Host As HostSystem) As vmHost
        Try
            If Not IsNothing(Host) Then
                Dim NewHost As New vmHost
                NewHost.vmMoref = Host.Summary.Host.Value
                NewHost.vmUUID = Host.Summary.Hardware.Uuid
                If Not IsNothing(Host.Config) Then
                    NewHost.IPAddress = Host.Config.Network.Vnic(0).Spec.Ip.IpAddress.ToString
                Else
                    NewHost.IPAddress = ""
                End If
                NewHost.vmHostRuntimeState = Host.Runtime.PowerState.ToString
                NewHost.vmHostState = Host.OverallStatus.ToString
                NewHost.Name = Host.Name
                NewHost.Hostname = Host.Name

                Return NewHost
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the host's overall status as an Integer inside an Object and writes CPU, memory,
    ''' storage and numeric sensor health to the debug output. A missing host or any exception, such
    ''' as a host without health runtime data, reaches End Function and yields Nothing.
    ''' </summary>
    Public Function getHostStatusByHostUUID(HostUUID As String)
        Dim nceHost As HostSystem = Nothing
        Dim Result As Integer

        Try
            nceHost = getHostByUUID(HostUUID)

            If Not IsNothing(nceHost) Then
                ' Assigning to the Integer stores the OverallStatus enum as its numeric value.
                Result = nceHost.Summary.OverallStatus
                Debug.WriteLine("")
                Debug.WriteLine("Host CPU Status")
                If Not IsNothing(nceHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.CpuStatusInfo) Then
                    For Each CPUINFO As HostHardwareElementInfo In nceHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.CpuStatusInfo
                        Debug.WriteLine("Host Hardware CPU Status : " & CPUINFO.Name & " " & CPUINFO.Status.ToString)
                    Next
                End If

                Debug.WriteLine("")
                Debug.WriteLine("Host Memory Status")
                If Not IsNothing(nceHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.MemoryStatusInfo) Then
                    For Each CPUINFO As HostHardwareElementInfo In nceHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.MemoryStatusInfo
                        Debug.WriteLine("Host Hardware Memory Status : " & CPUINFO.Name & " " & CPUINFO.Status.ToString)
                    Next
                End If

                Debug.WriteLine("")
                Debug.WriteLine("Host Storage Status")
                If Not IsNothing(nceHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.StorageStatusInfo) Then
                    For Each CPUINFO As HostStorageElementInfo In nceHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.StorageStatusInfo
                        Debug.WriteLine("Host Hardware Storage Status : " & CPUINFO.Name & " " & CPUINFO.Status.ToString)
                    Next
                End If

                Debug.WriteLine("")
                Debug.WriteLine("Host Sensors Status")
                If Not IsNothing(nceHost.Runtime.HealthSystemRuntime) Then
                    For Each sens As HostNumericSensorInfo In nceHost.Runtime.HealthSystemRuntime.SystemHealthInfo.NumericSensorInfo
                        Debug.WriteLine("Host Sensor Info " & sens.Name & " " & sens.HealthState.Summary & " " & sens.HealthState.Label)

                    Next
                End If

                Debug.WriteLine("Host System Health Status " & nceHost.Runtime.HealthSystemRuntime.SystemHealthInfo.ToString())
                Return Result

            End If
        Catch ex As Exception

        Finally
            nceHost = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Counts sensors by their health label: 'Green', 'Red', 'Yellow', and anything else as
    ''' unknown. With 10 green and 1 yellow sensors StatusText reads 'Green Status 10 Yellow Status
    ''' 1 Red Status 0 Unknown Status 0', and DataString holds the counts in the order green,
    ''' yellow, red, unknown. getHostHardwareHealthSensors returns a list on every path, so an
    ''' unknown host or a failed read gives Status True with four zeros rather than the failure
    ''' branch.
    ''' </summary>
    Public Function getHostHardwareHealthSensorStatus(ByVal HostUUID As String) As VMActionResult
        Dim Result As New VMActionResult
        Dim vmHostHardwareSensorList As List(Of vmHostHardwareHealthSensor)
        Dim GreenCount As Integer = 0
        Dim RedCount As Integer = 0
        Dim YellowCount As Integer = 0
        Dim UnkownCount As Integer = 0

        Try
            vmHostHardwareSensorList = getHostHardwareHealthSensors(HostUUID)
            If Not IsNothing(vmHostHardwareSensorList) Then
                For Each Sensor As vmHostHardwareHealthSensor In vmHostHardwareSensorList
                    Select Case Sensor.State
                        Case "Green"
                            GreenCount += 1
                        Case "Red"
                            RedCount += 1
                        Case "Yellow"
                            YellowCount += 1
                        Case Else
                            UnkownCount += 1
                    End Select
                Next
                Result.Status = True
                Result.StatusText = "Green Status " & GreenCount & " Yellow Status " & YellowCount & " Red Status " & RedCount & " Unknown Status " & UnkownCount
                Result.DataString.Add(GreenCount)
                Result.DataString.Add(YellowCount)
                Result.DataString.Add(RedCount)
                Result.DataString.Add(UnkownCount)

            Else
                Result.Status = False
                Result.StatusText = "Could not get Host Hardware Health Status"
            End If
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in getHostStatusSensorStatus " & ex.Message.ToString
            Return Result
        Finally
            vmHostHardwareSensorList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies each numeric sensor from the host's system health info into a
    ''' vmHostHardwareHealthSensor, using the health state's Label as State, which the status
    ''' counter above compares. A missing host or health runtime gives an empty list; an exception
    ''' part-way returns the sensors copied so far.
    ''' </summary>
    Public Function getHostHardwareHealthSensors(ByVal HostUUID As String) As List(Of vmHostHardwareHealthSensor)
        Dim nceHost As HostSystem = Nothing
        Dim vmHostHardwareSensorList As New List(Of vmHostHardwareHealthSensor)
        Try
            nceHost = getHostByUUID(HostUUID)
            If Not IsNothing(nceHost) Then
                If Not IsNothing(nceHost.Runtime.HealthSystemRuntime) Then
                    For Each sens As HostNumericSensorInfo In nceHost.Runtime.HealthSystemRuntime.SystemHealthInfo.NumericSensorInfo
                        Dim vmSensor As New vmHostHardwareHealthSensor
                        vmSensor.Name = sens.Name
                        vmSensor.Category = sens.SensorType
                        vmSensor.State = sens.HealthState.Label
                        vmSensor.BaseUnit = sens.BaseUnits
                        vmSensor.CurrentReading = sens.CurrentReading
                        vmHostHardwareSensorList.Add(vmSensor)
                    Next
                End If
            End If
            Return vmHostHardwareSensorList
        Catch ex As Exception
            Debug.WriteLine("Error in getHostHardwareHealthSensors " & ex.Message.ToString)
            Return vmHostHardwareSensorList
        Finally
            nceHost = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Describes each physical NIC of the host as an SNMP interface record: device name as
    ''' description and name, MAC as physical address, speed as SpeedMb times 1000 so 1000 becomes
    ''' 1,000,000, and the fixed value 1 for operational status, admin status and type. A missing
    ''' host gives an empty list, and an exception part-way returns the NICs recorded so far.
    ''' </summary>
    Public Function getPhysicalNicsFromHostByMoRef(ByVal HostID As String) As List(Of SNMP_Interface_status)
        Dim nceHost As HostSystem = Nothing

        Dim InterfaceStatus As New List(Of SNMP_Interface_status)
        Try
            nceHost = getHostByMoRef(HostID)
            If Not IsNothing(nceHost) Then
                Dim config = nceHost.ConfigManager
                Dim systemdude As ManagedObjectReference = config.NetworkSystem
                Dim networkSystem As New HostNetworkSystem(vmClient, systemdude)
                If Not IsNothing(nceHost.Config.Network.Pnic) Then

                    For Each nic As PhysicalNic In nceHost.Config.Network.Pnic

                        Dim pnicDevice(0) As String
                        pnicDevice(0) = nic.Device.ToString
                        Dim pnicHint As PhysicalNicHintInfo() = networkSystem.QueryNetworkHint(pnicDevice.ToArray)
                        Dim SNMPInterface As New SNMP_Interface_status
                        SNMPInterface.IfDescr = nic.Device
                        SNMPInterface.NodeIfName = nic.Device
                        SNMPInterface.IfSpeed = nic.LinkSpeed.SpeedMb * 1000
                        SNMPInterface.IfOperStatus = 1
                        SNMPInterface.IfAdminStatus = 1
                        SNMPInterface.IfType = 1
                        SNMPInterface.IfPhysAddress = nic.Mac.ToString
                        InterfaceStatus.Add(SNMPInterface)
                    Next
                End If
            End If
            Return InterfaceStatus
        Catch ex As Exception
            Debug.WriteLine("Error in getPhysicalNicsFromHost " & ex.Message.ToString)
            Return InterfaceStatus
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Creates a temporary event collector with an empty filter spec, sets its page size to 1000
    ''' and reads the latest page, so at most the 1000 newest events come back as their full
    ''' formatted messages. The page is already held locally when DestroyCollector runs, so the
    ''' messages stay readable after the collector is gone. An exception, including iterating a
    ''' Nothing page, returns Nothing.
    ''' </summary>
    Public Function getLatestEvents() As List(Of String)
        Try
            Dim spec As New EventFilterSpec()
            Dim eventMgrMor As ManagedObjectReference = vmContent.EventManager
            Dim eventMgr As New EventManager(vmClient, eventMgrMor)
            Dim ecollectorMoRef As ManagedObjectReference = eventMgr.CreateCollectorForEvents(spec)
            Dim ecollector As New EventHistoryCollector(vmClient, ecollectorMoRef)
            '  limit to a maximum:
            ecollector.SetCollectorPageSize(1000) ' arbitrary value

            '
            ' Get events
            '
            Dim events As VMware.Vim.Event() = ecollector.LatestPage
            ecollector.DestroyCollector()
            For Each event1 As VMware.Vim.Event In events
                Debug.WriteLine("")
            Next
            Return events.Select(Function(e) e.FullFormattedMessage).ToList()

        Catch ex As Exception
            Debug.WriteLine("")

        End Try
    End Function
#End Region

#Region "Snapshots"

    ''' <summary>
    ''' Lists every VM through getVMsByState with an empty state, then fills Snapshots for those
    ''' flagged vmSnapshot by looking each one up again by managed object id. A Nothing entry from a
    ''' failed conversion makes the property access throw, and the method then returns Nothing.
    ''' </summary>
    Public Function getAllSnapshots() As List(Of vmGuest)
        Dim vmList As List(Of vmGuest) = New List(Of vmGuest)
        Try
            vmList = getVMsByState("")
            For Each vm In vmList
                If vm.vmSnapshot = True Then
                    vm.Snapshots = getCurrentSnapshotsByvmID(vm.vmMoref.ToString)
                End If
            Next

            Return vmList
        Catch ex As Exception
            Return Nothing
        Finally
            vmList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves the VM by managed object id and delegates to getCurrentSnapshotsFromVM; an unknown
    ''' VM or an exception gives Nothing.
    ''' </summary>
    Public Function getCurrentSnapshotsByvmID(ByVal vmID As String) As List(Of vmSnapshotInfo)
        Dim vm As VirtualMachine = Nothing
        Try
            vm = getVMByMoRef(vmID)
            If Not IsNothing(vm) Then
                Return getCurrentSnapshotsFromVM(vm)

            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves the VM by instance UUID and delegates to getCurrentSnapshotsFromVM; an unknown VM
    ''' or an exception gives Nothing.
    ''' </summary>
    Public Function getCurrentSnapshotByVMUUID(ByVal UUID As String) As List(Of vmSnapshotInfo)
        Dim vm As VirtualMachine = Nothing
        Try
            vm = getVMByInstanceUUID(UUID)
            If Not IsNothing(vm) Then
                Return getCurrentSnapshotsFromVM(vm)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            vm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a list with one vmSnapshotInfo built from the VM's root snapshot list, or Nothing
    ''' when the VM has no snapshot info or an exception occurs, since those paths reach End
    ''' Function without a Return. SnapshotToSnapshotInfo returns inside its first loop pass, so the
    ''' single entry is the first root snapshot with its whole subtree.
    ''' </summary>
    Public Function getCurrentSnapshotsFromVM(Guest As VirtualMachine) As List(Of vmSnapshotInfo)
        Dim snap As VirtualMachineSnapshotInfo = Nothing
        Dim RootSnapShotTree As VirtualMachineSnapshotTree()
        Dim SnapshotInfoList As New List(Of vmSnapshotInfo)
        Try

            If Not IsNothing(Guest) Then

                'No snapshot of guest?
                If Not IsNothing(Guest.Snapshot) Then

                    'Get the "snapshot info object" from the guest object
                    snap = Guest.Snapshot

                    RootSnapShotTree = snap.RootSnapshotList.ToArray()

                    'Pass snapshots to be translated to our objects.
                    SnapshotInfoList.Add(SnapshotToSnapshotInfo(Guest, RootSnapShotTree))
                    Return SnapshotInfoList
                End If
            End If

        Catch ex As Exception

        Finally
            snap = Nothing
            RootSnapShotTree = Nothing
            SnapshotInfoList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Converts a snapshot tree node and, recursively, its children, giving each child the parent's
    ''' snapshot moref as ParrentSnapshotMoref. For a root A with children B and C, A.ChildSnapshots
    ''' holds B and C, both pointing back to A's moref, and their own children nest the same way.
    ''' Each child is passed as a one-element array, which is why returning on the first pass still
    ''' covers every child. An empty array reaches End Function and yields Nothing, and an exception
    ''' at any level makes that level return Nothing.
    ''' </summary>
    Public Function SnapshotToSnapshotInfo(guest As VirtualMachine, SnapshotTree As VirtualMachineSnapshotTree(), Optional ParrentSnapshot As String = "") As vmSnapshotInfo
        Try

            'Cycle though Trees
            For i As Integer = 0 To SnapshotTree.Count - 1

                Dim SnapshotInfo As New vmSnapshotInfo

                SnapshotInfo.Name = SnapshotTree(i).Name
                SnapshotInfo.Description = SnapshotTree(i).Description
                SnapshotInfo.SnapshotMoref = SnapshotTree(i).Snapshot.Value
                SnapshotInfo.vmMoref = SnapshotTree(i).Vm.Value
                SnapshotInfo.Createtime = SnapshotTree(i).CreateTime
                SnapshotInfo.vmUUID = guest.Config.InstanceUuid.ToString
                SnapshotInfo.vmName = guest.Name
                If Not String.IsNullOrEmpty(ParrentSnapshot) Then
                    SnapshotInfo.ParrentSnapshotMoref = ParrentSnapshot
                End If

                If Not IsNothing(SnapshotTree(i).ChildSnapshotList) Then
                    If (SnapshotTree(i).ChildSnapshotList.Count > 0) Then
                        SnapshotInfo.ChildSnapshots = New List(Of vmSnapshotInfo)
                        For ts As Integer = 0 To SnapshotTree(i).ChildSnapshotList.Count - 1
                            SnapshotInfo.ChildSnapshots.Add(SnapshotToSnapshotInfo(guest, New VirtualMachineSnapshotTree() {SnapshotTree(i).ChildSnapshotList(ts)}, SnapshotInfo.SnapshotMoref))
                        Next
                    End If
                End If
                Return SnapshotInfo
            Next

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Checks the UUID, then the snapshot name, before looking up the VM, and returns the new
    ''' snapshot's managed object id in StatusText on success. Memory and Quisce are passed straight
    ''' to CreateSnapshot as the include-memory and quiesce options. An unknown VM or an exception
    ''' gives Status False with a message.
    ''' </summary>
    Public Function CreateSnapshotByvmUUID(ByVal UUID As String, ByVal Name As String, ByVal Description As String, ByVal Memory As Boolean, ByVal Quisce As Boolean)
        Dim vm As VirtualMachine = Nothing
        Dim instmor As ManagedObjectReference
        Dim Result As New VMActionResult
        Try
            If String.IsNullOrEmpty(UUID) Then
                Result.Status = False
                Result.StatusText = "No VMware Guest UUID applied."
                Return Result
            ElseIf String.IsNullOrEmpty(Name) Then
                Result.Status = False
                Result.StatusText = "No Snapshot Name applied."
                Return Result
            End If

            vm = getVMByInstanceUUID(UUID)
            If Not IsNothing(vm) Then
                ' CreateSnapshot returns the reference of the new snapshot, whose Value becomes
                ' StatusText below.
                instmor = vm.CreateSnapshot(Name, Description, Memory, Quisce)
                Dim SnapShotUUID As String
                Dim NewSnapshotList As New List(Of vmSnapshotInfo)
                SnapShotUUID = instmor.Value.ToString()
                NewSnapshotList = getCurrentSnapshotByVMUUID(UUID)
                Debug.WriteLine("")
                Result.Status = True
                Result.StatusText = SnapShotUUID
                Return Result
            Else
                Result.Status = False
                Result.StatusText = "No Virtual Machine found with InstanceUUID " & UUID
                Return Result
            End If
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = "Error in CreateSnapshotByvmUUID " & ex.Message.ToString
            Return Result
        Finally
            vm = Nothing
            instmor = Nothing
        End Try
    End Function
#End Region

#Region "DataCenter"
    ''' <summary>
    ''' Converts every datacenter into a vmDatacenter holding the reference strings of its moref,
    ''' host folder and VM folder; an exception discards the list and returns Nothing.
    ''' </summary>
    Public Function getAllDatacenters() As List(Of vmDatacenter)
        Dim EntityViews As New List(Of EntityViewBase)
        Dim DatacenterList As New List(Of vmDatacenter)

        Try
            EntityViews = vmClient.FindEntityViews(GetType(Datacenter), Nothing, Nothing, Nothing)
            If Not IsNothing(EntityViews) Then
                For Each dataCenter As Datacenter In EntityViews
                    Debug.WriteLine("Name " & dataCenter.Name & " " & dataCenter.MoRef.Value.ToString())


                    Dim newVMWareDC As New vmDatacenter
                    newVMWareDC.vmMoref = dataCenter.MoRef.ToString
                    newVMWareDC.Name = dataCenter.Name
                    newVMWareDC.HostFolder = dataCenter.HostFolder.ToString
                    newVMWareDC.VMFolder = dataCenter.VmFolder.ToString
                    DatacenterList.Add(newVMWareDC)
                Next
            End If
            Return DatacenterList
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(EntityViews) Then
                EntityViews.Clear()
            End If
            EntityViews = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies each cluster's summary totals; only EffectiveMemory is scaled by 1024 twice, so 4096
    ''' becomes 4,294,967,296, while TotalMemory, TotalCpu and EffectiveCpu are copied as reported.
    ''' An exception returns Nothing.
    ''' </summary>
    Public Function getAllClusterComputeRessources() As List(Of vmCluster)
        Dim EntityViews As New List(Of EntityViewBase)
        Dim ClusterList As New List(Of vmCluster)
        Try
            EntityViews = vmClient.FindEntityViews(GetType(ClusterComputeResource), Nothing, Nothing, Nothing)
            If Not IsNothing(EntityViews) Then
                For Each cluster As ClusterComputeResource In EntityViews
                    Debug.WriteLine("Name " & cluster.Name & " " & cluster.MoRef.Value.ToString())
                    Dim newVMWareCs As New vmCluster
                    newVMWareCs.vmMoRef = cluster.MoRef.ToString
                    newVMWareCs.Name = cluster.Name
                    newVMWareCs.TotalCPU = cluster.Summary.TotalCpu
                    newVMWareCs.TotalMemory = cluster.Summary.TotalMemory
                    newVMWareCs.EffectiveCPU = cluster.Summary.EffectiveCpu
                    newVMWareCs.EffectiveMemory = cluster.Summary.EffectiveMemory * 1024 * 1024
                    newVMWareCs.EffectiveHosts = cluster.Summary.NumEffectiveHosts
                    ClusterList.Add(newVMWareCs)
                Next


            End If
            Return ClusterList
        Catch ex As Exception
            Debug.WriteLine("")
            Return Nothing
        Finally
            If Not IsNothing(EntityViews) Then
                EntityViews.Clear()
            End If
            EntityViews = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the raw Folder entity views without conversion, or Nothing after an exception.
    ''' </summary>
    Public Function getAllFolders()
        Dim filter As New NameValueCollection()
        Dim EntityViews As New List(Of EntityViewBase)

        Try
            EntityViews = vmClient.FindEntityViews(GetType(Folder), Nothing, Nothing, Nothing)
            Debug.WriteLine("")
            Return EntityViews

        Catch ex As Exception
            Debug.WriteLine("")

        End Try
    End Function
    ''' <summary>
    ''' Filters folders on MoRef.Value and returns the matching views unchanged; an exception yields
    ''' Nothing.
    ''' </summary>
    Public Function getFolderByFolderID(ByVal FolderID As String)
        Dim filter As New NameValueCollection()
        Dim EntityViews As New List(Of EntityViewBase)
        Try

            filter.Add("MoRef.Value", FolderID)

            EntityViews = vmClient.FindEntityViews(GetType(Folder), Nothing, filter, Nothing)
            Return EntityViews


        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Searches datacenters on the 'name' property and returns the first converted one. With no
    ''' match, indexing the empty list throws and the Catch returns Nothing, so Nothing stands for
    ''' both not found and errors.
    ''' </summary>
    Public Function getDatacenterByName(ByVal Name As String) As vmDatacenter
        Dim filter As New NameValueCollection()
        Dim EntityViews As New List(Of EntityViewBase)
        Dim DatacenterList As New List(Of vmDatacenter)

        Try
            filter.Add("name", Name)

            EntityViews = vmClient.FindEntityViews(GetType(Datacenter), Nothing, filter, Nothing)
            If Not IsNothing(EntityViews) Then
                For Each dataCenter As Datacenter In EntityViews
                    Debug.WriteLine("Name " & dataCenter.Name & " " & dataCenter.MoRef.Value.ToString())
                    Dim newVMWareDC As New vmDatacenter
                    newVMWareDC.vmMoref = dataCenter.MoRef.ToString
                    newVMWareDC.Name = dataCenter.Name
                    newVMWareDC.HostFolder = dataCenter.HostFolder.ToString
                    newVMWareDC.VMFolder = dataCenter.VmFolder.ToString
                    DatacenterList.Add(newVMWareDC)
                Next


            End If
            Return DatacenterList(0)
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(EntityViews) Then
                EntityViews.Clear()
            End If
            EntityViews = Nothing
        End Try
    End Function
    Public Function getClusters()
        Try

        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "Tools"
    ''' <summary>
    ''' Starts a tools upgrade with installer options, then fetches the VM again so the tools status
    ''' is read from a fresh view rather than the one taken before the upgrade. True means the fresh
    ''' status is not toolsOld; an unknown VM reaches Return Nothing, which converts to False, and
    ''' an exception also ends as False.
    ''' </summary>
    Public Function UpdatevVMwareToolsByvmguestUUID(ByVal UUID As String) As Boolean
        Dim vm As VirtualMachine = Nothing
        Try
            vm = getVMByInstanceUUID(UUID)
            If Not IsNothing(vm) Then
                ' Chr(34) inserts double quotes, so the option string reads /S /v"/qn REBOOT=R"
                ' with the inner options quoted as one argument.
                Dim mountTools As String = "/S /v" + Chr(34) + "/qn REBOOT=R" + Chr(34)

                vm.UpgradeTools(mountTools)
                'Check that installation was successful

                vm = getVMByInstanceUUID(UUID)
                If vm.Guest.ToolsStatus = VirtualMachineToolsStatus.toolsOld Then
                    Return False
                Else
                    Return True
                End If
                Debug.WriteLine("")
            Else

            End If
            Return Nothing
        Catch ex As Exception
            Debug.WriteLine("Error in UpdateVMwareToolsByvmGuestUUID " & ex.Message.ToString)

        Finally
            vm = Nothing
        End Try

    End Function
#End Region

End Class
