' Stand-in for VMware's vSphere SDK (VMware.Vim.dll) and the vCenter server behind it: the
' inventory's entities and their data objects, as the server's inventory.xml holds them.

Public Enum ManagedEntityStatus
    gray
    green
    yellow
    red
End Enum

Public Enum VirtualMachinePowerState
    poweredOff
    poweredOn
    suspended
End Enum

Public Enum VirtualMachineToolsStatus
    toolsNotInstalled
    toolsNotRunning
    toolsOld
    toolsOk
End Enum

Public Enum HostSystemPowerState
    poweredOn
End Enum

Public Class ElementDescription
    Public Property Key As String
    Public Property Label As String
    Public Property Summary As String
End Class

#Region "Virtual machines"
Public Class VirtualMachine
    Inherits EntityViewBase
    Public Property Runtime As VirtualMachineRuntimeInfo
    Public Property Guest As GuestInfo
    Public Property Config As VirtualMachineConfigInfo
    Public Property Summary As VirtualMachineSummary
    Public Property Snapshot As VirtualMachineSnapshotInfo
    Public Property Network As ManagedObjectReference()
    Public Property DisabledMethod As String()

    ''' <summary>
    ''' Host is ignored here and the VM's Runtime.Host is left as it was; in vSphere this argument
    ''' names the host to power the VM on.
    ''' </summary>
    Public Sub PowerOnVM(Host As ManagedObjectReference)
        ChangePowerState("PowerOnVM_Task", VirtualMachinePowerState.poweredOn, "running", "is powered on")
    End Sub
    Public Sub PowerOffVM()
        ChangePowerState("PowerOffVM_Task", VirtualMachinePowerState.poweredOff, "notRunning", "is powered off")
    End Sub
    ''' <summary>
    ''' ShutdownGuest, RebootGuest and StandbyGuest change the power state and log their event at
    ''' once. In vSphere these calls only ask the guest OS to act and return before it has.
    ''' </summary>
    Public Sub ShutdownGuest()
        ChangePowerState("ShutdownGuest", VirtualMachinePowerState.poweredOff, "notRunning", "guest OS is shut down")
    End Sub
    Public Sub RebootGuest()
        ChangePowerState("RebootGuest", VirtualMachinePowerState.poweredOn, "running", "guest OS is restarted")
    End Sub
    Public Sub StandbyGuest()
        ChangePowerState("StandbyGuest", VirtualMachinePowerState.suspended, "standby", "guest OS is put into standby")
    End Sub
    Public Sub SuspendVM()
        ChangePowerState("SuspendVM_Task", VirtualMachinePowerState.suspended, "notRunning", "is suspended")
    End Sub

    ''' <summary>
    ''' A refused call throws a VimException with a plain message, where vSphere reports a typed
    ''' fault such as InvalidPowerState. The change is made on the server's copy found by MoRef, and
    ''' the call waits for nothing, as no task is created.
    ''' </summary>
    Private Sub ChangePowerState(Method As String, PowerState As VirtualMachinePowerState, GuestState As String, Message As String)
        Dim Server As StandInServer = Me.Server()
        SyncLock Server
            Dim Target As VirtualMachine = Server.Entity(MoRef)
            If Target.DisabledMethod.Contains(Method) Then
                Throw New VimException("The attempted operation cannot be performed in the current state (" & Target.Runtime.PowerState.ToString() & ").")
            End If
            Target.Runtime.PowerState = PowerState
            Target.Guest.GuestState = GuestState
            Target.DisabledMethod = DisabledMethods(PowerState)
            Server.LogEvent(Client, Target.Name & " " & Message)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The methods a VM in this power state refuses.
    ''' </summary>
    Friend Shared Function DisabledMethods(PowerState As VirtualMachinePowerState) As String()
        Select Case PowerState
            Case VirtualMachinePowerState.poweredOn
                Return {"PowerOnVM_Task"}
            Case VirtualMachinePowerState.poweredOff
                Return {"PowerOffVM_Task", "SuspendVM_Task", "ShutdownGuest", "RebootGuest", "StandbyGuest"}
            Case Else
                Return {"SuspendVM_Task", "ShutdownGuest", "RebootGuest", "StandbyGuest"}
        End Select
    End Function

    ''' <summary>
    ''' Adds the snapshot under the current one, or as a root when there is none, and makes it
    ''' current.
    ''' </summary>
    Public Function CreateSnapshot(Name As String, Description As String, Memory As Boolean, Quiesce As Boolean) As ManagedObjectReference
        Dim Server As StandInServer = Me.Server()
        SyncLock Server
            Dim Target As VirtualMachine = Server.Entity(MoRef)
            ' Memory and Quiesce are ignored, so no memory state is saved and the guest is not
            ' quiesced. Snapshot numbers continue from the highest on any VM of the server; for
            ' example, snapshot-3 on one VM and none elsewhere make the next one snapshot-4.
            Dim Number As Integer = Server.Entities.OfType(Of VirtualMachine).Where(Function(v) v.Snapshot IsNot Nothing).SelectMany(Function(v) VirtualMachineSnapshotTree.Flatten(v.Snapshot.RootSnapshotList)).Select(Function(t) CInt(t.Snapshot.Value.Split("-"c).Last())).DefaultIfEmpty(0).Max() + 1
            Dim Node As New VirtualMachineSnapshotTree With {.Snapshot = New ManagedObjectReference("VirtualMachineSnapshot", "snapshot-" & Number), .Vm = Target.MoRef, .Name = Name, .Description = Description, .CreateTime = Date.UtcNow, .ChildSnapshotList = {}}
            If Target.Snapshot Is Nothing Then Target.Snapshot = New VirtualMachineSnapshotInfo With {.RootSnapshotList = {}}
            Dim Parent As VirtualMachineSnapshotTree = VirtualMachineSnapshotTree.Flatten(Target.Snapshot.RootSnapshotList).FirstOrDefault(Function(t) t.Snapshot.Value = Target.Snapshot.CurrentSnapshot?.Value)
            If Parent Is Nothing Then
                Target.Snapshot.RootSnapshotList = Target.Snapshot.RootSnapshotList.Append(Node).ToArray()
            Else
                Parent.ChildSnapshotList = Parent.ChildSnapshotList.Append(Node).ToArray()
            End If
            Target.Snapshot.CurrentSnapshot = Node.Snapshot
            Server.LogEvent(Client, "Created snapshot " & Name & " of " & Target.Name)
            Return Node.Snapshot
        End SyncLock
    End Function

    ''' <summary>
    ''' InstallerOptions is ignored, and the tools report toolsOk with the inventory's version at
    ''' once rather than after an upgrade task.
    ''' </summary>
    Public Sub UpgradeTools(InstallerOptions As String)
        Dim Server As StandInServer = Me.Server()
        SyncLock Server
            Dim Target As VirtualMachine = Server.Entity(MoRef)
            If Target.Runtime.PowerState <> VirtualMachinePowerState.poweredOn Then
                Throw New VimException("The operation is not allowed in the current state.")
            End If
            Target.Guest.ToolsStatus = VirtualMachineToolsStatus.toolsOk
            Target.Guest.ToolsVersion = Server.Inventory.ToolsVersion
            Server.LogEvent(Client, "Upgraded VMware Tools on " & Target.Name & " to version " & Server.Inventory.ToolsVersion)
        End SyncLock
    End Sub
End Class

Public Class VirtualMachineRuntimeInfo
    Public Property Host As ManagedObjectReference
    Public Property PowerState As VirtualMachinePowerState
End Class

Public Class GuestInfo
    Public Property GuestState As String
    Public Property ToolsStatus As VirtualMachineToolsStatus?
    Public Property ToolsVersion As String
    Public Property GuestFamily As String
    Public Property GuestFullName As String
    Public Property HostName As String
    Public Property Net As GuestNicInfo()
End Class

Public Class GuestNicInfo
    Public Property MacAddress As String
    Public Property IpAddress As String()
End Class

Public Class VirtualMachineConfigInfo
    Public Property Version As String
    Public Property InstanceUuid As String
    Public Property GuestFullName As String
End Class

Public Class VirtualMachineSummary
    Public Property Vm As ManagedObjectReference
    Public Property Config As VirtualMachineConfigSummary
End Class

Public Class VirtualMachineConfigSummary
    Public Property Name As String
    Public Property Uuid As String
    Public Property InstanceUuid As String
    Public Property VmPathName As String
End Class

Public Class VirtualMachineSnapshotInfo
    Public Property CurrentSnapshot As ManagedObjectReference
    Public Property RootSnapshotList As VirtualMachineSnapshotTree()
End Class

Public Class VirtualMachineSnapshotTree
    Public Property Snapshot As ManagedObjectReference
    Public Property Vm As ManagedObjectReference
    Public Property Name As String
    Public Property Description As String
    Public Property CreateTime As Date
    Public Property ChildSnapshotList As VirtualMachineSnapshotTree()

    Friend Shared Iterator Function Flatten(Trees As VirtualMachineSnapshotTree()) As IEnumerable(Of VirtualMachineSnapshotTree)
        For Each Tree As VirtualMachineSnapshotTree In If(Trees, {})
            Yield Tree
            For Each Child As VirtualMachineSnapshotTree In Flatten(Tree.ChildSnapshotList)
                Yield Child
            Next
        Next
    End Function
End Class
#End Region

#Region "Hosts"
Public Class HostSystem
    Inherits EntityViewBase
    Public Property OverallStatus As ManagedEntityStatus
    Public Property Summary As HostListSummary
    Public Property Hardware As HostHardwareInfo
    Public Property Config As HostConfigInfo
    Public Property ConfigManager As HostConfigManager
    Public Property Runtime As HostRuntimeInfo
End Class

Public Class HostListSummary
    Public Property Host As ManagedObjectReference
    Public Property OverallStatus As ManagedEntityStatus
    Public Property Hardware As HostHardwareSummary
    Public Property QuickStats As HostListSummaryQuickStats
End Class

Public Class HostHardwareSummary
    Public Property Uuid As String
End Class

Public Class HostListSummaryQuickStats
    ''' <summary>MHz</summary>
    Public Property OverallCpuUsage As Integer
    ''' <summary>MB</summary>
    Public Property OverallMemoryUsage As Integer
End Class

Public Class HostHardwareInfo
    Public Property MemorySize As Long
    Public Property CpuInfo As HostCpuInfo
End Class

Public Class HostCpuInfo
    Public Property NumCpuPackages As Short
    Public Property NumCpuCores As Short
    Public Property Hz As Long
End Class

Public Class HostConfigInfo
    Public Property Network As HostNetworkInfo
End Class

Public Class HostNetworkInfo
    Public Property Vnic As HostVirtualNic()
    Public Property Pnic As PhysicalNic()
End Class

Public Class HostVirtualNic
    Public Property Spec As HostVirtualNicSpec
End Class

Public Class HostVirtualNicSpec
    Public Property Ip As HostIpConfig
End Class

Public Class HostIpConfig
    Public Property IpAddress As String
End Class

Public Class PhysicalNic
    Public Property Device As String
    Public Property Mac As String
    Public Property LinkSpeed As PhysicalNicLinkInfo
End Class

Public Class PhysicalNicLinkInfo
    Public Property SpeedMb As Integer
End Class

Public Class HostConfigManager
    Public Property NetworkSystem As ManagedObjectReference
End Class

Public Class HostRuntimeInfo
    Public Property PowerState As HostSystemPowerState
    Public Property HealthSystemRuntime As HealthSystemRuntime
End Class

Public Class HealthSystemRuntime
    Public Property SystemHealthInfo As HostSystemHealthInfo
    Public Property HardwareStatusInfo As HostHardwareStatusInfo
End Class

Public Class HostSystemHealthInfo
    Public Property NumericSensorInfo As HostNumericSensorInfo()
End Class

Public Class HostNumericSensorInfo
    Public Property Name As String
    Public Property HealthState As ElementDescription
    Public Property CurrentReading As Long
    Public Property BaseUnits As String
    Public Property SensorType As String
End Class

Public Class HostHardwareStatusInfo
    Public Property CpuStatusInfo As HostHardwareElementInfo()
    Public Property MemoryStatusInfo As HostHardwareElementInfo()
    Public Property StorageStatusInfo As HostStorageElementInfo()
End Class

Public Class HostHardwareElementInfo
    Public Property Name As String
    Public Property Status As ElementDescription
End Class

Public Class HostStorageElementInfo
    Inherits HostHardwareElementInfo
End Class
#End Region

#Region "Datastores, datacenters, clusters, folders"
Public Class Datastore
    Inherits EntityViewBase
    Public Property Summary As DatastoreSummary

    ''' <summary>
    ''' The stand-in's figures are always current: there is nothing to refresh.
    ''' </summary>
    Public Sub RefreshDatastore()
        Server()
    End Sub
End Class

Public Class DatastoreSummary
    Public Property Datastore As ManagedObjectReference
    Public Property Capacity As Long
    Public Property FreeSpace As Long
End Class

Public Class Datacenter
    Inherits EntityViewBase
    Public Property HostFolder As ManagedObjectReference
    Public Property VmFolder As ManagedObjectReference
End Class

Public Class ClusterComputeResource
    Inherits EntityViewBase
    Public Property Summary As ComputeResourceSummary
End Class

Public Class ComputeResourceSummary
    ''' <summary>MHz</summary>
    Public Property TotalCpu As Integer
    ''' <summary>bytes</summary>
    Public Property TotalMemory As Long
    ''' <summary>MHz</summary>
    Public Property EffectiveCpu As Integer
    ''' <summary>MB</summary>
    Public Property EffectiveMemory As Long
    Public Property NumEffectiveHosts As Integer
End Class

Public Class Folder
    Inherits EntityViewBase
End Class
#End Region
