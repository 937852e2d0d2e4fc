' Runs an interactive console tool against a virtual infrastructure server. Main logs the shared
' vmAgent in with the three command-line arguments, shows a numbered menu, runs one listing or
' maintenance routine, then disconnects. Most routines read hosts, guests, snapshots, clusters,
' datacenters or sensors from vmAgent and print them. A second group works through
' ConnectToServer.mgr, a management-server channel that must be opened first with
' ConnectToServerWithChannel: device discovery, and installing, updating or removing an agent
' inside a chosen guest. Errors mostly end the current routine quietly in its own Catch, and agent
' error events reach the console through vmAgentStatus.
Imports FGGeneral
Imports System.IO
Imports System.Reflection
Imports nsvmware

Module Module1
  ''' <summary>
  ''' The one agent session shared by every listing routine. Main logs it in before any of them
  ''' runs, and HostPerf logs it back in with Server and vmCredential when the connection drops.
  ''' </summary>
  Private vmAgent As New VMwareAgent
  ''' <summary>
  ''' Main fills this credential from the command line and HostPerf reuses it to reconnect, so both
  ''' logins use the same account.
  ''' </summary>
  Private vmCredential As New DeviceCredential
  Private getSnapshot As String = "snapshot-981"
  ''' <summary>
  ''' Main overwrites Server, Username and Password with the three command-line arguments before
  ''' logging in, so these initial values never reach Main's login.
  ''' </summary>
  Private Username As String = "example\administrator"
  Private Password As String = "<password>"
  Private Server As String = "vcenter.example"
  Private Action As String = ""
  Private vmList As List(Of vmGuest)
  Private vmHostList As List(Of vmHost)
  ''' <summary>
  ''' ListDatacenters fills this field. The routines that work with guest or host lists declare
  ''' locals named vmList and vmHostList, which hide the fields of those names.
  ''' </summary>
  Private vmDatacenterList As List(Of vmDatacenter)

  ''' <summary>
  ''' Control runs through the argument check, then login, then one menu choice, then Disconnect.
  ''' Only one action runs per start of the program.
  ''' </summary>
  Sub Main()
    ' Any count other than exactly three arguments prints the usage text and exits without
    ' connecting. The listed actions can be chosen only from the menu after login.
    If My.Application.CommandLineArgs.Count <> 3 Then
      Console.WriteLine("Evtelin VMware Actions")
      Console.WriteLine("")
      Console.WriteLine("Missing Commandlineargs")
      Console.WriteLine("nsvmwaretest <vcenter server> <username> <password> (optional <action>")
      Console.WriteLine("By issue an action then it is possible to pass data to a file.")
      Console.WriteLine("")
      Console.WriteLine("-- Actions -- ")
      Console.WriteLine("Hosts")
      Console.WriteLine("guests")
      Console.WriteLine("snapshots")
      Console.WriteLine("Datacentes")

    Else

      Server = My.Application.CommandLineArgs(0)
      Username = My.Application.CommandLineArgs(1)
      Password = My.Application.CommandLineArgs(2)
      vmCredential.Username = Username
      vmCredential.Password = Password
      ' The handler is attached before Login, so error events raised during login and during every
      ' later action are written to the console.
      AddHandler vmAgent.ErrorMessage, AddressOf vmAgentStatus
      If vmAgent.isConnected = False Then

      End If
      ' When Login returns False, the agent's StatusMessage is printed to show why, and nothing
      ' else runs.
      If vmAgent.Login(Server, vmCredential) Then
        Console.WriteLine("Evtelin VMware Actions")
        Console.WriteLine("")
        Console.WriteLine(" 1 : List Hosts")
        Console.WriteLine(" 2 : List VM's")
        Console.WriteLine(" 3 : List VM's with snapshots")
        Console.WriteLine(" 4 : List Datacenters")
        Console.WriteLine(" 5 : List Clusters")
        Console.WriteLine(" 6 : List VM by IP")
        Console.WriteLine(" 7 : List VM By InstanceUUID")
        Console.WriteLine(" 8 : List Running VM, where VMtools needs Upgrade")
        Console.WriteLine(" 9 : List Hosts Status")
        Console.WriteLine(" 10 : List Hosts Hardware Health Sensors")
        Console.WriteLine(" 11 : List Hosts Hardware Health Status")
        Console.WriteLine(" 12 : List Hosts Hardware Health Status Not Green")
        Console.WriteLine("")
        Console.Write("Choose which action you want to run ")
        ' The typed line is matched as an exact string against "1" to "13". Text with spaces
        ' around it, or anything else, falls to Case Else, which disconnects and returns.
        Action = Console.ReadLine
        Console.WriteLine("")
        Select Case Action
          Case "1"
            Call ListHosts()
          Case "2"
            Call ListVMs()
          Case "3"
            Call ListAllVMsWithSnaphosts()
          Case "4"
            Call ListDatacenters()
          Case "5"
            Call ListClusters()
          Case "6"
            Console.WriteLine("")
            Console.Write("Find VM by Ip Address : ")
            Dim searchIP As String
            searchIP = Console.ReadLine
            Call getVMByIP(searchIP)
          Case "7"
            Console.WriteLine("")
            Console.Write("Find VM by InstanceUUID : ")
            Dim InstanceUUID As String
            InstanceUUID = Console.ReadLine
            Call getVMByInstanceUUID(InstanceUUID)
          Case "8"
            ' The helper returns every powered-on VM. Only at print time is the list narrowed to
            ' guests whose GuestToolState is "2", so that filter lives here.
            Dim runningVms As List(Of vmGuest) = ListAllRunningVMsWichNeedsVMtoolsUpgrade()
            If IsNothing(runningVms) = False Then
              For Each vm In runningVms
                Select Case vm.GuestToolState
                  Case "2"
                    Console.WriteLine("Name " + vm.Name + " " + vm.vmInstanceUUID)
                End Select
              Next
              Console.WriteLine("Update VMTools by Instance UUID : ")
              Dim UUID As String
              UUID = Console.ReadLine()
              ' The typed UUID goes to the agent as entered, with no check that it was among the
              ' printed guests.
              vmAgent.UpdatevVMwareToolsByvmguestUUID(UUID)
              Debug.WriteLine("")
            End If
          Case "9"
            Call ListHosts()
            Debug.WriteLine("")
          Case "10"
            Call ListHosthardwareHealth()
          Case "11"
            Call getHosthardwareHealth()
          Case "12"
            Call ListHosthardwareHealthNotGreen()
          ' Choice 13 is not on the printed menu. It runs HostPerf, which loops until an
          ' exception, so the Disconnect after this Select is not reached on that path.
          Case "13"
            Call HostPerf()
          ' An unknown choice disconnects and returns here.
          Case Else
            Console.WriteLine("Wrong choice")
            vmAgent.Disconnect()
            Return
        End Select
        ' Every choice that returns normally ends with this single Disconnect.
        vmAgent.Disconnect()

      Else
        Console.WriteLine("Failed to connect to server")
        Console.WriteLine(vmAgent.StatusMessage)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Opens the management-server channel, lists its infrastructure configurations, lets the user
  ''' pick one, discovers that configuration's VMs, lets the user pick a guest, then runs one agent
  ''' or snapshot action on it. Any exception, including bad numeric input, ends here with only its
  ''' message printed.
  ''' </summary>
  Sub TestvmInfrastructureConnection()
    Dim autodiscovery As Boolean = True
    Dim MyCurrentConnectionDescription As String = ""
    Try
      Dim vmRunningGuestList As New List(Of String)
      vmRunningGuestList.Add("C:\agentinstall\")
      vmRunningGuestList.Add("c:\inetpub\logs\")
      vmRunningGuestList.Add("C:\Program Files(x86)\Evtelin\Windows Agent\")
      vmRunningGuestList.Add("C:\Program Files(x86)\Evtelin Windows Agent\")
      ConnectToServer.ConnectToServerWithChannel("10.1.101.215", "", "", 3897, 3898)
      If Not IsNothing(ConnectToServer.mgr) Then
        Dim vmInfrastructureList As New List(Of vmInfrastructureConfiguration)
        vmInfrastructureList = ConnectToServer.mgr.vm_getAllvmInfrastructureConfigurations()
        ' The numbering starts at 1 so that the typed choice minus one indexes the list.
        Dim cnt As Integer = 1
        If Not IsNothing(vmInfrastructureList) Then
          For Each MyInfra In vmInfrastructureList
            Select Case MyInfra.Enabled
              Case False
                Console.WriteLine(cnt & " : " & MyInfra.Description & " (Disabled)")
              Case True
                Console.WriteLine(cnt & " : " & MyInfra.Description)
              Case Else

            End Select
            cnt = cnt + 1
          Next
        End If
        Console.WriteLine("")
        Console.Write("Select Connection ")
        ' The typed line is converted implicitly to Integer, so non-numeric text throws and
        ' reaches the Catch. With three configurations printed, typing 2 selects index 1, and
        ' typing 4 throws an out-of-range error.
        Dim w As Integer = Console.ReadLine()
        Dim SelectedConnection As vmInfrastructureConfiguration = vmInfrastructureList(w - 1)
        Console.WriteLine("")
        ' Discovery is keyed by the chosen configuration's vmInfrastructureID, with an empty
        ' string as the second argument.
        Dim vmList As List(Of vmGuest) = ConnectToServer.mgr.vm_DiscoverVMsFromVirtualInfrastructureConnection(SelectedConnection.vmInfrastructureID, "")
        Dim e As Integer = 1
        For Each v In vmList
          Console.WriteLine(e & " : " & v.Name + " " + v.GuestFamily)
          e += 1
        Next
        Console.WriteLine("")
        Console.Write("Select VM ")
        ' e is reused here as the guest choice, and the same one-based to zero-based rule applies:
        ' typing 1 selects vmList(0).
        e = Console.ReadLine()
        Dim SelectedVMGuest As vmGuest = vmList(e - 1)
        Dim Cred As New DeviceCredential
        Cred.Username = "administrator"
        Cred.Password = "<password>"
        Cred.Domain = "example"
        Console.WriteLine("")
        Console.WriteLine("Select Evtelin Action")
        Console.WriteLine("")
        Console.WriteLine("1. Install Evtelin Agent")
        Console.WriteLine("2. Uninstall Evtelin Agent")
        Console.WriteLine("3. Update Evtelin Agent")
        Console.WriteLine("4. Create Snapshot")
        Console.WriteLine("")
        Dim ch As String = Console.ReadLine()
        Select Case ch
          Case "1"
            Call InstallAgentInguest(SelectedVMGuest, Cred)
            Debug.WriteLine("")
          Case "2"
            ' Uninstall uses the credential stored for the registered device instead of Cred. If
            ' the device or its credential is not found, nothing runs.
            Dim di As vmInfrastructureDevice = ConnectToServer.mgr.vm_getInfrastructureDeviceByInstanceUUID(SelectedVMGuest.vmInstanceUUID)
            If IsNothing(di) = False Then
              Dim cr As DeviceCredential = ConnectToServer.mgr.GetDeviceCredential(di.DeviceCredentialID)
              If IsNothing(cr) = False Then
                Dim ic As VMActionResult = UninstallEvtelinAgentInGuest(SelectedVMGuest, cr, "c:\program files (x86)\evtelin\windows agent")
              End If
            End If
            Debug.WriteLine("")
          Case "3"
            Call UpdateAgentInguest(SelectedVMGuest, Cred)
            Debug.WriteLine("")
          ' The snapshot action first logs the shared vmAgent in to a separate server with
          ' CredentialType 2. It then creates a snapshot named with the current date and time,
          ' passing both boolean options as False.
          Case "4"
            Dim vcredential As New DeviceCredential
            vcredential.Username = "administrator@vsphere.local"
            vcredential.Password = "<password>"
            vcredential.CredentialType = 2
            vmAgent.Login("10.1.101.206", vcredential)
            vmAgent.CreateSnapshotByvmUUID(SelectedVMGuest.vmInstanceUUID, "Test Snapshot " + Date.Now.ToString, "", False, False)
          Case Else

        End Select

      End If

    Catch ex As Exception
      Console.WriteLine(ex.Message.ToString)
    End Try

  End Sub
  ''' <summary>
  ''' The sequence depends on whether the install directory exists in the guest. If it exists, the
  ''' files are uploaded, the installer runs and the service is started. If it does not, the
  ''' directory is only created, so a second run is needed to find it and install. Upload failure
  ''' prints its text and stops. Later results are not reported.
  ''' </summary>
  Sub InstallAgentInguest(SelectedVMguest As vmGuest, Cred As DeviceCredential)
    Dim SourcePath As String = "c:\AgentInstall\v3"
    Dim InstallPath As String = "c:\program files (x86)\evtelin\windows agent"
    Try
      Dim InstallDirExist As VMActionResult = ConnectToServer.mgr.vm_checkIfDirExistInvmGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, InstallPath, Cred)
      If InstallDirExist.Status = True Then
        Dim vmFiles As New List(Of String)
        ' Directory.GetFiles takes only the top-level files of SourcePath; a missing source
        ' folder throws, and the Catch prints its message.
        vmFiles.AddRange(Directory.GetFiles(SourcePath))
        Dim UploadResult As VMActionResult = ConnectToServer.mgr.vm_UploadFilesToGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, vmFiles, InstallPath, Cred)
        If UploadResult.Status = True Then

        Else
          Console.WriteLine("Failed to upload files " + UploadResult.StatusText)
          Return
        End If
        ' The installer runs only after a successful upload.
        Dim InstallResult As VMActionResult = ConnectToServer.mgr.vm_RunProcessInGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, Cred, InstallPath + "\nsagentservice2.exe", "-i", "")
        ' The three-second pause separates the installer run from the service start. InstallResult
        ' is not inspected, so the start is attempted whatever the installer reported.
        System.Threading.Thread.Sleep(3000)
        Dim StartServiceResult As VMActionResult = ConnectToServer.mgr.vm_StartWindowsServiceInvmGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, "nswinagent", Cred)
      Else
        ' The directory is created with the flag set to True, and the method ends without
        ' uploading anything.
        Dim CreateDirResult As VMActionResult = ConnectToServer.mgr.vm_createDirectoryInvmGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, "c:\program files (x86)\Evtelin\Windows Agent", True, Cred)
        If CreateDirResult.Status = True Then

        End If
      End If
    Catch ex As Exception
      Console.WriteLine("Error in InstallAgentInguest " + ex.Message.ToString)
    End Try
  End Sub
  ''' <summary>
  ''' An exception anywhere in the sequence ends it with Status False and the exception's
  ''' message in StatusText.
  ''' </summary>
  Function UninstallEvtelinAgentInGuest(SelectedVMguest As vmGuest, Cred As DeviceCredential, UninstallPath As String) As VMActionResult
    ' The passed UninstallPath is replaced here, so every call works on this one folder whatever
    ' the caller supplies.
    UninstallPath = "c:\program files (x86)\evtelin\windows agent"
    Dim Result As New VMActionResult
    ' Holds the process ID read from the running-process check. It stays 0 when no single process
    ' was matched.
    Dim ProcesID As Long = 0
    Try
      Dim InstallDirExist As VMActionResult = ConnectToServer.mgr.vm_checkIfDirExistInvmGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, UninstallPath, Cred)
      If InstallDirExist.Status = True Then
        Dim agentServices2Exist As VMActionResult = ConnectToServer.mgr.vm_checkIfFileExistInvmGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, UninstallPath + "\nsagentservice2.exe", Cred)
        ' When the folder exists but the executable does not, no step runs and Result is returned
        ' exactly as it was constructed.
        If agentServices2Exist.Status = True Then
          ' DataString carries the IDs of matching processes. Only exactly one match leads to the
          ' service stop. Zero or several matches skip the stop and go straight to the uninstall.
          Dim RunningServices2 As VMActionResult = ConnectToServer.mgr.vm_checkIfExistRunningProcessInguestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, Cred, "nsagentservice2.exe")
          If IsNothing(RunningServices2) = False Then
            If RunningServices2.Status = True Then
              If RunningServices2.DataString.Count = 1 Then
                ' The string ID is converted implicitly to Long. Non-numeric text throws, and the
                ' Catch reports it through Result.
                ProcesID = RunningServices2.DataString(0)
                Dim IsRunningAgain As VMActionResult = ConnectToServer.mgr.vm_checkIfExistRunningProcessIDInguestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, Cred, ProcesID)
                Debug.WriteLine("")
                Dim StopServiceResult As VMActionResult = ConnectToServer.mgr.vm_StopWindowsServiceInvmGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, "nswinagent", Cred)
                ' Ten seconds pass after the stop request before its result is checked and the
                ' same process ID is queried again.
                System.Threading.Thread.Sleep(10000)
                If StopServiceResult.Status = True Then

                Else
                  Result.Status = False
                  Result.StatusText = "Failed to Stop Service " + StopServiceResult.StatusText
                End If
                Dim IsRunning As VMActionResult = ConnectToServer.mgr.vm_checkIfExistRunningProcessIDInguestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, Cred, ProcesID)
                Debug.WriteLine("")
              End If
            End If
          End If
          ' The uninstall runs whether or not the stop succeeded; both failures only record text
          ' in Result.
          Dim UnInstallResult As VMActionResult = ConnectToServer.mgr.vm_RunProcessInGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, Cred, UninstallPath + "\nsagentservice2.exe", "-u", UninstallPath)
          If UnInstallResult.Status = True Then

          Else
            Result.Status = False
            Result.StatusText = "Failed to Uninstall Service " + UnInstallResult.StatusText
          End If
          ' Another ten-second pause separates the uninstall command from deleting the folder and
          ' its contents (recursive flag True).
          System.Threading.Thread.Sleep(10000)
          Dim DeleteAction As VMActionResult = ConnectToServer.mgr.vm_deleteDirectoryInvmGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, UninstallPath, True, Cred)
          ' A successful delete reports "Uninstall Successfull" only when neither the stop nor
          ' the uninstall recorded a failure.
          If DeleteAction.Status = True Then
            ' StatusText is still empty only when neither the stop nor the uninstall set a failure
            ' message. That emptiness is what promotes the result to success.
            If String.IsNullOrEmpty(Result.StatusText) Then
              Result.Status = True
              Result.StatusText = "Uninstall Successfull"
            End If
          Else
            Result.Status = False
            Result.StatusText = "Failed to delete Directory and files " + DeleteAction.StatusText
          End If
        End If
      Else
        Result.Status = False
        Result.StatusText = "Installation files does Not exist"
      End If

      Return Result
    Catch ex As Exception
      Result.Status = False
      Result.StatusText = "Error in UninstallEvtelinAgentInGuest " + ex.Message.ToString
      Return Result
    End Try
  End Function
  Function StopNSWinagentService() As VMActionResult
    Try

    Catch ex As Exception

    End Try
  End Function
  ''' <summary>
  ''' Follows the same directory-check, upload, install and start sequence as InstallAgentInguest.
  ''' First it reads file metadata for the existing executable directly through vmAgent, so vmAgent
  ''' must already be logged in. An exception there aborts the routine before anything is uploaded.
  ''' </summary>
  Sub UpdateAgentInguest(SelectedVMguest As vmGuest, Cred As DeviceCredential)
    Dim SourcePath As String = "c:\AgentInstall\v3"
    Dim InstallPath As String = "c:\program files (x86)\evtelin\windows agent"
    Try
      Dim EvtelinAgentServiceVersion As FGGeneral.VMFileMetadata = vmAgent.getFileInfoFromFileInGuestByInstanceUUID(SelectedVMguest.vmInstanceUUID, Cred, InstallPath + "\nsagentservice2.exe")
      Dim InstallDirExist As VMActionResult = ConnectToServer.mgr.vm_checkIfDirExistInvmGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, InstallPath, Cred)
      If InstallDirExist.Status = True Then
        Dim vmFiles As New List(Of String)
        vmFiles.AddRange(Directory.GetFiles(SourcePath))
        Dim UploadResult As VMActionResult = ConnectToServer.mgr.vm_UploadFilesToGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, vmFiles, InstallPath, Cred)
        If UploadResult.Status = True Then

        Else
          Console.WriteLine("Failed to upload files " + UploadResult.StatusText)
          Return
        End If
        ' The installer runs with "-i" after a successful upload, and its result is not checked
        ' before the service start.
        Dim InstallResult As VMActionResult = ConnectToServer.mgr.vm_RunProcessInGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, Cred, InstallPath + "\nsagentservice2.exe", "-i", "")
        System.Threading.Thread.Sleep(3000)
        Dim StartServiceResult As VMActionResult = ConnectToServer.mgr.vm_StartWindowsServiceInvmGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, "nswinagent", Cred)
      Else
        ' When the folder is missing, the update only creates it and uploads nothing.
        Dim CreateDirResult As VMActionResult = ConnectToServer.mgr.vm_createDirectoryInvmGuestByInstanceUUID(SelectedVMguest.vmInfrastructureID, SelectedVMguest.vmInstanceUUID, "c:\program files (x86)\Evtelin\Windows Agent", True, Cred)
        If CreateDirResult.Status = True Then

        End If
      End If
    Catch ex As Exception
      Console.WriteLine("Error in UpdateAgentInguest " + ex.Message.ToString)
    End Try
  End Sub
  ''' <summary>
  ''' Stops and then restarts the guest service through vmAgent, with a 200 ms gap between the two
  ''' calls. Any exception is swallowed.
  ''' </summary>
  Sub TestAutomation()
    Try
      Dim UUID As String = "5008b08c-a16f-0381-0137-c38c1d739ea6"
      Dim Cred As New DeviceCredential
      Cred.Domain = "example"
      Cred.Username = "administrator"
      Cred.Password = "<password>"

      vmAgent.StopWindowsServiceInGuestByInstanceUUID(UUID, Cred, "nswinagent")
      System.Threading.Thread.Sleep(200)
      vmAgent.StartWindowsServiceInGuestByInstanceUUID(UUID, Cred, "nswinagent")
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Prints each cluster's host count, CPU and memory. In the Finally block the list is cleared and
  ''' released whether or not an exception occurred.
  ''' </summary>
  Sub ListClusters()
    Dim ClusterList As New List(Of vmCluster)


    Try
      Console.WriteLine("Getting information about VMware Clusters")
      ClusterList = vmAgent.getAllClusterComputeRessources()
      If IsNothing(ClusterList) = False Then
        For Each c In ClusterList
          Dim AssignedCPU As Integer = 0
          Dim Assignedmemory As Integer = 0
          ' "Used" is total minus effective. A cluster with TotalCPU 20000 and EffectiveCPU 15000
          ' prints Used CPU 5000. Memory is derived the same way and then formatted by
          ' CalcBytesToString.
          Dim EffectiveCPU As Long = c.TotalCPU - c.EffectiveCPU
          Dim EffectiveMemory As Long = c.TotalMemory - c.EffectiveMemory
          Console.WriteLine("Cluster : " + c.Name)
          Console.WriteLine("Hosts : " & c.EffectiveHosts)
          Console.WriteLine("CPU : " & c.TotalCPU & " Used CPU : " & EffectiveCPU)
          Console.WriteLine("Memory : " + FGGeneral.mdSyslogFunctions.CalcBytesToString(c.TotalMemory) + " Used Memory  " + FGGeneral.mdSyslogFunctions.CalcBytesToString(EffectiveMemory))
          Console.WriteLine("")

        Next

      End If
    Catch ex As Exception
      Console.WriteLine("Error in ListClusters " + ex.Message.ToString)
    Finally
      If IsNothing(ClusterList) = False Then ClusterList.Clear()
      ClusterList = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' Converts guests into DiscoveredDevice records. Each record keeps the guest name as DNSName,
  ''' the first IP and the first MAC, and puts the instance UUID into VirtualInfrastructureID.
  ''' Without an IP, IPAddress is left unset; without a MAC, MacAddress becomes an empty string.
  ''' </summary>
  Function vmGuestsToDiscoveredDevices(vms As List(Of vmGuest)) As List(Of DiscoveredDevice)
    Dim vmDevices As New List(Of DiscoveredDevice)
    Try
      For Each v In vms
        Dim vmDevice As New DiscoveredDevice
        vmDevice.DNSName = v.Name
        If v.IPAddresses.Count > 0 Then
          vmDevice.IPAddress = v.IPAddresses(0)
        End If
        If v.MACAddresses.Count > 0 Then
          vmDevice.MacAddress = v.MACAddresses(0)
        Else
          vmDevice.MacAddress = ""
        End If
        vmDevice.VirtualInfrastructureID = v.vmInstanceUUID
        vmDevice.Active = True
        vmDevice.WMIOperatingSystem = v.RunningGuestOS
        vmDevices.Add(vmDevice)
      Next
      Return vmDevices
    Catch ex As Exception
      ' On an exception partway through, the devices already converted are returned rather than
      ' nothing.
      Return vmDevices
    Finally
      ' The Return value is captured before Finally runs, so setting the local to Nothing here
      ' does not change the list the caller receives.
      vmDevices = Nothing
    End Try
  End Function
  ''' <summary>
  ''' Opens a channel to the local management server, then repeats discovery for one fixed
  ''' connection ID every ten seconds without end. Each pass runs on a thread-pool task but is
  ''' awaited at once with Wait, so the loop still blocks. A failure inside the task surfaces from
  ''' Wait, is caught, and ends the loop.
  ''' </summary>
  Sub DiscoverVMs()
    Dim DiscoveredVMs As New List(Of vmGuest)
    Try
      ConnectToServer.ConnectToServerWithChannel("localhost", "", "", 3897, 3898)
      While True
        Dim disc As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub()
                                                                      DiscoveredVMs = ConnectToServer.mgr.vm_DiscoverVMsFromVirtualInfrastructureConnection("5388B21F-D468-4F4E-9CEC-A33E4200C27E", "")
                                                                    End Sub)
        disc.Wait()
        If IsNothing(DiscoveredVMs) = False Then
          Debug.WriteLine("Got VMS " & DiscoveredVMs.Count)
        Else
          Debug.WriteLine("Got no VMS")
        End If
        Threading.Thread.Sleep(10000)
      End While

    Catch ex As Exception
      Debug.WriteLine("")
    End Try

  End Sub
  ''' <summary>
  ''' Uses ConnectToServer.mgr without opening a channel itself, so a channel must already be open.
  ''' Each discovered guest and host is added when its instance UUID is unknown and updated
  ''' otherwise. Stored guest IDs are lowercased, while host IDs are stored as received.
  ''' </summary>
  Sub DiscoverVirtualInfrastructureFromConnection()
    Dim vmList As List(Of vmGuest)
    Dim vmHostList As List(Of vmHost)
    Try

      vmList = ConnectToServer.mgr.vm_DiscoverVMsFromVirtualInfrastructureConnection("154D966C-3DBE-4C12-A6FF-4E044C5F4321", "")
      vmHostList = ConnectToServer.mgr.vm_DiscoverHostsFromVirtualInfrastructureConnection("154D966C-3DBE-4C12-A6FF-4E044C5F4321")
      For Each v In vmList
        Dim vmDevice As New vmInfrastructureDevice
        vmDevice.vmInstanceUUID = v.vmInstanceUUID.ToLower
        vmDevice.vmInfrastructureID = v.vmInfrastructureID.ToLower
        ' Only a Nothing hostname falls back to the VM name. An empty string is not Nothing and is
        ' stored as it is.
        If IsNothing(v.Hostname) = True Then
          vmDevice.Hostname = v.Name
        Else
          vmDevice.Hostname = v.Hostname
        End If
        vmDevice.IPAddresses = v.IPAddresses
        vmDevice.PowerState = v.PowerState
        vmDevice.GuestState = v.GuestState
        vmDevice.GuestToolsState = v.GuestToolState
        vmDevice.GuestToolsVersion = v.GuestToolsVersion
        vmDevice.GuestSnapshots = v.vmSnapshot
        vmDevice.ConfiguredOS = v.ConfiguredGuestOS
        vmDevice.RunningOS = v.RunningGuestOS
        ' The existence check uses the UUID as discovered, while the record being saved holds the
        ' lowercased form.
        If ConnectToServer.mgr.vm_checkIfExistInfrastructureDeviceByInstanceUUID(v.vmInstanceUUID) = False Then
          ConnectToServer.mgr.vm_AddInfrastructureDevice(vmDevice)
        Else
          ConnectToServer.mgr.vm_UpdatevmInfrastructureDeviceByInstanceUUIDAndInfrastructureID(vmDevice)
        End If

      Next
      For Each vh In vmHostList
        Dim vmH As New vmInfrastructureHost
        vmH.Hostname = vh.Name
        vmH.HostState = vh.vmHostState
        vmH.PowerState = vh.vmHostRuntimeState
        vmH.vmInfrastructureID = vh.vmInfrastructureID
        vmH.vmInstanceUUID = vh.vmUUID
        vmH.IPAddress = vh.IPAddress
        If ConnectToServer.mgr.vm_checkIfExistInfrastructureHostByInstanceUUID(vh.vmUUID) = False Then
          ConnectToServer.mgr.vm_AddInfrastructureHost(vmH)
        Else
          ConnectToServer.mgr.vm_UpdatevmInfrastructureHostByInstanceUUIDAndInfrastructureID(vmH)
        End If
      Next
    Catch ex As Exception
      Console.WriteLine("Error in DiscoverVirtualInfrastructureFromConnection " + ex.Message.ToString)
    End Try
  End Sub


  ''' <summary>
  ''' Passes an empty state filter, while ListAllRunningVMsWichNeedsVMtoolsUpgrade passes
  ''' "poweredOn". An exception such as a Nothing list ends the listing silently.
  ''' </summary>
  Sub ListVMs()
    Try
      Dim vmList As List(Of vmGuest)
      vmList = vmAgent.getVMsByState("")
      For Each v In vmList
        Console.WriteLine("Name " + v.Name)
        Console.WriteLine("Power State " + v.PowerState)
        Console.WriteLine("Guest State " + v.GuestState)
        Console.WriteLine("OS Running " + v.RunningGuestOS)
        Console.WriteLine("OS Config " + v.ConfiguredGuestOS)
        Console.WriteLine("VM Path " + v.vmPath)
        Console.WriteLine("Moref " + v.vmMoref)
        Console.WriteLine("VMUID " + v.vmUUID)
        Console.WriteLine("InstanceUUID " + v.vmInstanceUUID)
        If v.IPAddresses.Count > 0 Then
          For Each ip In v.IPAddresses
            Console.WriteLine("IP " + ip)
          Next
        End If
        Console.WriteLine("")
      Next
    Catch ex As Exception

    End Try
  End Sub
  ''' <summary>
  ''' Matches the typed address by exact string equality against every address of every VM. A VM
  ''' listing the same address twice is printed twice.
  ''' </summary>
  Sub getVMByIP(IPAddress As String)
    Try
      Dim vmList As List(Of vmGuest)
      vmList = vmAgent.getVMsByState("")
      Console.WriteLine("")
      For Each v In vmList
        If v.IPAddresses.Count > 0 Then
          For Each ip In v.IPAddresses
            If ip = IPAddress Then
              Call ShowVMToConsole(v)
            End If
          Next
        End If
      Next
    Catch ex As Exception

    End Try
  End Sub
  ''' <summary>
  ''' Prints nothing but a blank line when the agent finds no guest with that instance UUID.
  ''' </summary>
  Sub getVMByInstanceUUID(InstanceUUID As String)
    Try
      Dim foundVM As vmGuest = vmAgent.getvmGuestByInstanceUUID(InstanceUUID)

      If IsNothing(foundVM) = False Then
        ShowVMToConsole(foundVM)
      End If

      Console.WriteLine("")

    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Prints the same fields as ListVMs, with guest state before power state. A Nothing IPAddresses
  ''' list throws and is swallowed after the earlier lines are printed.
  ''' </summary>
  Sub ShowVMToConsole(vm As vmGuest)
    Try
      Console.WriteLine("Name " + vm.Name)
      Console.WriteLine("Guest State " + vm.GuestState)
      Console.WriteLine("Power State " + vm.PowerState)
      Console.WriteLine("OS Running " + vm.RunningGuestOS)
      Console.WriteLine("OS Config " + vm.ConfiguredGuestOS)
      Console.WriteLine("VM Path " + vm.vmPath)
      Console.WriteLine("Moref " + vm.vmMoref)
      Console.WriteLine("VMUID " + vm.vmUUID)
      Console.WriteLine("InstanceUUID " + vm.vmInstanceUUID)
      If vm.IPAddresses.Count > 0 Then
        For Each ip In vm.IPAddresses
          Console.WriteLine("IP " + ip)
        Next
      End If
    Catch ex As Exception

    End Try

  End Sub
  ''' <summary>
  ''' The host status integer is cast to the library's ManagedEntityStatus enumeration so that its
  ''' name is printed instead of the number.
  ''' </summary>
  Sub ListHosts()
    Dim vmHostList As List(Of vmHost)
    Try


      vmHostList = vmAgent.getAllHosts()
      For Each vmhost In vmHostList
        Console.WriteLine(vmhost.Hostname + " " + vmhost.IPAddress + " " + vmhost.Name + " " + vmhost.vmHostRuntimeState + " " + vmhost.vmMoref + " " + vmhost.vmUUID)
        Dim hostStatus As Integer = vmAgent.getHostStatusByHostUUID(vmhost.vmUUID)
        Console.WriteLine("Host Status : " & CType(hostStatus, VMware.Vim.ManagedEntityStatus).ToString)
      Next
    Catch ex As Exception
      Debug.WriteLine("")
    End Try
  End Sub
  ''' <summary>
  ''' For every host, prints each sensor's name, category, reading, unit and state. A Nothing sensor
  ''' list is reported by host name rather than treated as an error.
  ''' </summary>
  Sub ListHosthardwareHealth()
    Dim vmHostList As List(Of vmHost)
    Try
      vmHostList = vmAgent.getAllHosts()
      For Each vmhost In vmHostList
        Console.WriteLine(vmhost.Hostname + " " + vmhost.IPAddress + " " + vmhost.Name + " " + vmhost.vmHostRuntimeState + " " + vmhost.vmMoref + " " + vmhost.vmUUID)
        Dim sensors As List(Of vmHostHardwareHealthSensor) = vmAgent.getHostHardwareHealthSensors(vmhost.vmUUID)
        If IsNothing(sensors) = False Then
          For Each s In sensors
            Console.WriteLine(s.Name + " " + s.Category + " " + s.CurrentReading + " " + s.BaseUnit + " " + s.State)
          Next
        Else
          Console.WriteLine("No Sensors retrieved from " + vmhost.Name)
        End If
        Console.WriteLine("")
      Next
      Debug.WriteLine("")
    Catch ex As Exception

    End Try
  End Sub
  ''' <summary>
  ''' Prints only the sensors whose State is anything other than the exact text "Green", and still
  ''' prints the header line for every host.
  ''' </summary>
  Sub ListHosthardwareHealthNotGreen()
    Dim vmHostList As List(Of vmHost)

    Try
      vmHostList = vmAgent.getAllHosts()
      For Each vmhost In vmHostList

        Console.WriteLine(vmhost.Hostname + " " + vmhost.IPAddress + " " + vmhost.Name + " " + vmhost.vmHostRuntimeState + " " + vmhost.vmMoref + " " + vmhost.vmUUID)
        Dim sensors As List(Of vmHostHardwareHealthSensor) = vmAgent.getHostHardwareHealthSensors(vmhost.vmUUID)
        If IsNothing(sensors) = False Then
          For Each s In sensors
            If s.State <> "Green" Then
              Console.WriteLine(s.Name + " " + s.Category + " " + s.CurrentReading + " " + s.BaseUnit + " " + s.State)
            End If
          Next
        Else
          Console.WriteLine("No Sensors retrieved from " + vmhost.Name)
        End If
        Console.WriteLine("")
      Next
      Debug.WriteLine("")
    Catch ex As Exception

    End Try
  End Sub
  ''' <summary>
  ''' The overall status is read from DataString positions 0 to 3 as the Green, Yellow, Red and
  ''' Unknown counts. Fewer than four entries throw, and the Catch ends the loop for all remaining
  ''' hosts.
  ''' </summary>
  Sub getHosthardwareHealth()
    Dim vmHostList As List(Of vmHost)

    Try

      vmHostList = vmAgent.getAllHosts()
      For Each myHost In vmHostList

        Console.WriteLine(myHost.Hostname + " " + myHost.IPAddress + " " + myHost.Name + " " + myHost.vmHostRuntimeState + " " + myHost.vmMoref + " " + myHost.vmUUID)
        Console.WriteLine("")
        Dim HostHardwareHealthOverallState As VMActionResult = vmAgent.getHostHardwareHealthSensorStatus(myHost.vmUUID)
        If IsNothing(HostHardwareHealthOverallState) = False Then
          If IsNothing(HostHardwareHealthOverallState.DataString) = False Then
            Console.WriteLine("Green " + HostHardwareHealthOverallState.DataString(0) + " Yellow=" + HostHardwareHealthOverallState.DataString(1) + " Red=" + HostHardwareHealthOverallState.DataString(2) + " Unknown=" + HostHardwareHealthOverallState.DataString(3))
          End If
        End If
        Console.WriteLine("")
      Next
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Stores the result in the module-level vmDatacenterList before printing each name.
  ''' </summary>
  Sub ListDatacenters()
    Try
      vmDatacenterList = vmAgent.getAllDatacenters()
      If IsNothing(vmDatacenterList) = False Then
        For Each d In vmDatacenterList
          Console.WriteLine("Datacenter : " & d.Name)
        Next
      End If
    Catch ex As Exception

    End Try
  End Sub
  ''' <summary>
  ''' Fetches current snapshots only for VMs whose vmSnapshot flag is True, gathers them into one
  ''' list, then prints each through ShowSnapshotInfo, which walks their children.
  ''' </summary>
  Sub ListAllVMsWithSnaphosts()
    Try
      Dim vmList As New List(Of vmGuest)
      vmList = vmAgent.getVMsByState("")
      If IsNothing(vmList) = False Then
        Dim vmSnaps As New List(Of vmSnapshotInfo)
        For Each v In vmList
          If v.vmSnapshot = True Then
            vmSnaps.AddRange(vmAgent.getCurrentSnapshotsByvmID(v.vmMoref))
          End If
        Next
        If IsNothing(vmSnaps) = False Then
          For Each snap In vmSnaps
            ShowSnapshotInfo(snap)
          Next

        End If
        Debug.WriteLine("")

      End If

    Catch ex As Exception
    End Try
  End Sub
  ''' <summary>
  ''' Returns every powered-on VM unfiltered, and Main narrows the list by tools state. When an
  ''' exception occurs, the function ends without a Return, so the caller gets Nothing, which Main
  ''' checks.
  ''' </summary>
  Function ListAllRunningVMsWichNeedsVMtoolsUpgrade() As List(Of vmGuest)
    Dim toUpdateVMs As New List(Of vmGuest)
    Dim vmRunningList As List(Of vmGuest)
    Try
      vmRunningList = vmAgent.getVMsByState("poweredOn")
      If IsNothing(vmRunningList) = False Then
        For Each r In vmRunningList
          toUpdateVMs.Add(r)
        Next
        Debug.WriteLine("")
      End If
      Return toUpdateVMs
    Catch ex As Exception
      toUpdateVMs = Nothing
      vmRunningList = Nothing
    Finally

    End Try
  End Function
  ''' <summary>
  ''' Prints one snapshot, then calls itself for each child, giving a depth-first walk of the
  ''' snapshot tree. An exception in a child is caught inside that call, so the parent goes on to
  ''' its remaining children.
  ''' </summary>
  Sub ShowSnapshotInfo(snap As vmSnapshotInfo, Optional ParrentSnapShot As String = "")
    Try
      Console.WriteLine("vmName : " + snap.vmName)
      Console.WriteLine("vmUUID : " + snap.vmUUID)
      Console.WriteLine("SnapshotName : " + snap.Name)
      Console.WriteLine("Created : " + snap.Createtime.ToString)
      Console.WriteLine("Created Local : " + snap.Createtime.ToLocalTime.ToString)
      Console.WriteLine("Snaphot Moref : " + snap.SnapshotMoref)
      If String.IsNullOrEmpty(snap.ParrentSnapshotMoref) = False Then
        Console.WriteLine("Parrent Snapshot Moref : " + snap.ParrentSnapshotMoref)
      End If
      Dim Snapshottime As TimeSpan = Date.Now.Subtract(snap.Createtime)
      ' The age is measured from the creation time converted to local time. A snapshot created at
      ' 10:00 UTC reads 12:00 on a UTC+2 machine, so at 13:00 local time the printed age is one
      ' hour.
      Dim SnapshottimeLocal As TimeSpan = Date.Now.Subtract(snap.Createtime.ToLocalTime)
      Console.WriteLine("Snapshot Time " + FGGeneral.mdSyslogFunctions.getPrettyTimeFromTimeSpan(SnapshottimeLocal))
      Console.WriteLine("")
      If IsNothing(snap.ChildSnapshots) = False Then
        If snap.ChildSnapshots.Count > 0 Then
          For Each CS In snap.ChildSnapshots
            ShowSnapshotInfo(CS, snap.SnapshotMoref)
          Next
        End If
      End If

    Catch ex As Exception

    End Try

  End Sub
  ''' <summary>
  ''' Repeats every 20 seconds without end. When the agent is connected, it prints each host's CPU
  ''' average and memory figures and calls MonitorStorage once per host, so every datastore is
  ''' reported once for each host in each cycle. When not connected, it only logs in again with the
  ''' module's Server and vmCredential. Any exception ends the loop.
  ''' </summary>
  Sub HostPerf()
    Dim vmHosts As List(Of vmHost)
    Try


      While True


        If vmAgent.isConnected = True Then
          vmHosts = vmAgent.getAllHosts

          For Each vmHost In vmHosts
            Dim vmInfo As VMCalculatedPerfData
            Dim hostuuid As String = vmHost.vmUUID
            Dim hostmoref As String = vmHost.vmMoref
            Dim hostCPU As CPUData
            Dim hostMemory As MemoryData

            hostCPU = vmAgent.getHostCPUPerf(hostuuid)
            hostMemory = vmAgent.getHostMemPerf(hostuuid)
            Console.WriteLine("CPU " & hostCPU.avgval)
            Console.WriteLine("[Mem Used : " + FGGeneral.mdSyslogFunctions.CalcBytesShortSizeDescr(hostMemory.usedmemory) + "]" +
                              " [Mem Free : " + FGGeneral.mdSyslogFunctions.CalcBytesShortSizeDescr(hostMemory.freememory) + "]" +
                              " [Mem Used % : " & hostMemory.usedmemoryPercent & "%]" &
                              " [Mem Free % : " & hostMemory.freememoryPercent & "]" &
                              " Loss : " & hostMemory.Loss)
            MonitorStorage()
          Next
        Else
          vmAgent.Login(Server, vmCredential)
        End If
        System.Threading.Thread.Sleep(20000)
      End While
    Catch ex As Exception
    End Try


  End Sub
  ''' <summary>
  ''' Reads every datastore's figures and writes them to Debug output rather than the console. An
  ''' exception stops the remaining datastores of that call.
  ''' </summary>
  Sub MonitorStorage()
    Dim datastoreList As List(Of vmDatastore)
    Try
      datastoreList = vmAgent.getDataStores()
      For Each datastore In datastoreList
        Dim storges As StorageData = vmAgent.getDatastoreData(datastore.vmID)
        ' Both percentages are fractions of totalstorage rounded into a Long. With 250 used and
        ' 750 free out of 1000, the output is Used 25 and Free 75.
        Dim storagePercent As Long = storges.usedstorage / storges.totalstorage * 100
        Dim storageAvailable As Long = storges.freestorage / storges.totalstorage * 100
        Debug.WriteLine("Storage Total : " + FGGeneral.mdSyslogFunctions.CalcBytes(storges.totalstorage) + " Used : " + FGGeneral.mdSyslogFunctions.CalcBytes(storges.usedstorage) + " Free : " + FGGeneral.mdSyslogFunctions.CalcBytes(storges.freestorage) + " Free " & storageAvailable & "% Used " & storagePercent & "% Loss " & storges.Loss & "%")
      Next
    Catch ex As Exception

    End Try
  End Sub


  ''' <summary>
  ''' Receives the agent's ErrorMessage events, as wired in Main, and writes each message to the
  ''' console.
  ''' </summary>
  Private Sub vmAgentStatus(Message As String)
    Try
      Console.WriteLine(Message)
    Catch ex As Exception

    End Try
  End Sub
End Module
