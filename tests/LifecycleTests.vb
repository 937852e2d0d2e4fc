Imports Xunit
Imports FGGeneral

''' <summary>
''' Power, snapshots, tools, events, folders, host status, NICs and performance, each test on a
''' server of its own.
''' </summary>
Public Class LifecycleTests

    <Fact>
    Public Sub PowersOnAVMThatIsOff()
        ' Each power test has its own server copy because power changes persist in that copy's
        ' inventory.
        Dim Agent = Sample.Agent("power-on.example")
        ' db01 starts powered off in the sample.
        Assert.True(Agent.PowerOnGuestByInstanceUUID(Sample.Db01))
        Dim Vm As vmGuest = Agent.getvmGuestByInstanceUUID(Sample.Db01)
        Assert.Equal("poweredOn", Vm.PowerState)
        ' The capability flags follow the new state: a powered-on VM cannot be powered on again
        ' but can be shut down.
        Assert.False(Vm.canPowerOn)
        Assert.True(Vm.canShutdown)
    End Sub

    <Fact>
    Public Sub PowersOffAVMThatIsOn()
        Dim Agent = Sample.Agent("power-off.example")
        Assert.True(Agent.PowerOffGuestByInstanceUUID(Sample.Web01))
        Dim Vm As vmGuest = Agent.getvmGuestByInstanceUUID(Sample.Web01)
        Assert.Equal("poweredOff", Vm.PowerState)
        Assert.True(Vm.canPowerOn)
        Assert.False(Vm.canPowerOff)
    End Sub

    <Fact>
    Public Sub ShutsDownAGuest()
        Dim Agent = Sample.Agent("power-shutdown.example")
        ' Shutting down the guest moves its guest state to notRunning.
        Assert.True(Agent.ShutdownGuestByInstannceUUID(Sample.App01))
        Assert.Equal("notRunning", Agent.getvmGuestByInstanceUUID(Sample.App01).GuestState)
    End Sub

    <Fact>
    Public Sub SuspendsAVM()
        Dim Agent = Sample.Agent("power-suspend.example")
        Assert.True(Agent.SuspendGuestByInstanceUUID(Sample.App01))
        ' The info-state view reports the new power state and the matching capability flags after
        ' the suspend.
        Dim Info As vmGuestInfoState = Agent.getvmGuestInfostateByInstanceUUID(Sample.App01)
        Assert.Equal("suspended", Info.PowerState)
        Assert.False(Info.canSuspend)
        Assert.True(Info.canPowerOn)
    End Sub

    <Fact>
    Public Sub PutsAGuestIntoStandby()
        Dim Agent = Sample.Agent("power-standby.example")
        ' StandbyGuest takes a moref rather than a UUID. The result is read back through app01's
        ' UUID.
        Assert.True(Agent.StandbyGuest("vm-21"))
        Assert.Equal("standby", Agent.getvmGuestByInstanceUUID(Sample.App01).GuestState)
    End Sub

    <Fact>
    Public Sub RestartsAGuest()
        Dim Agent = Sample.Agent("power-restart.example")
        Assert.True(Agent.RestartGuestByInstanceUUID(Sample.Web01))
        ' The restart is observed only through the event list.
        Assert.Contains("web01 guest OS is restarted", Agent.getLatestEvents())
    End Sub

    <Fact>
    Public Sub APowerChangeTheStateRefusesReturnsFalse()
        Dim Agent = Sample.Agent("power-refused.example")
        ' web01 is already on, so powering it on again returns False. The moref-based calls and
        ' the unknown UUID also return False without an exception, and web01 stays powered on.
        Assert.False(Agent.PowerOnGuestByInstanceUUID(Sample.Web01))
        Assert.False(Agent.PowerOffGuest("vm-25"))
        Assert.False(Agent.ShutdownGuestByMoref("vm-25"))
        Assert.False(Agent.RestartGuest("vm-25"))
        Assert.False(Agent.PowerOnGuestByInstanceUUID("50123456-9999-4a1b-9c2d-000000009999"))
        Assert.Equal("poweredOn", Agent.getvmGuestByInstanceUUID(Sample.Web01).PowerState)
    End Sub

    <Fact>
    Public Sub ListsSnapshotsByVMMoref()
        ' The current snapshot tree of vm-18 has one root with one child, and the child records
        ' the root's moref as its parent.
        Dim Root As vmSnapshotInfo = Sample.Agent("snapshots-moref.example").getCurrentSnapshotsByvmID("vm-18").Single()
        Assert.Equal("Before patch", Root.Name)
        Dim Child As vmSnapshotInfo = Root.ChildSnapshots.Single()
        Assert.Equal("snapshot-102", Child.SnapshotMoref)
        Assert.Equal("snapshot-101", Child.ParrentSnapshotMoref)
    End Sub

    <Fact>
    Public Sub ListsSnapshotsByUUID()
        Dim Agent = Sample.Agent("snapshots-uuid.example")
        Assert.Equal("web01", Agent.getCurrentSnapshotByVMUUID(Sample.Web01).Single().vmName)
        ' A VM with no snapshots gives Nothing, not an empty list.
        Assert.Null(Agent.getCurrentSnapshotByVMUUID(Sample.App01))
    End Sub

    <Fact>
    Public Sub ListsAllVMsWithTheirSnapshots()
        Dim Vms As List(Of vmGuest) = Sample.Agent("snapshots-all.example").getAllSnapshots()
        ' All three VMs are returned, and vmSnapshot is set only for web01.
        Assert.Equal({"web01"}, Vms.Where(Function(v) v.vmSnapshot).Select(Function(v) v.Name))
        Assert.Equal("Before patch", Vms.Single(Function(v) v.vmSnapshot).Snapshots.Single().Name)
        Assert.Equal(3, Vms.Count)
    End Sub

    <Fact>
    Public Sub CreatesASnapshotUnderTheCurrentOne()
        Dim Agent = Sample.Agent("snapshot-create.example")
        Dim Result As VMActionResult = Agent.CreateSnapshotByvmUUID(Sample.Web01, "Nightly", "", False, False)
        Assert.True(Result.Status, Result.StatusText)
        ' On success StatusText carries the new snapshot's moref. Numbering continues server-wide
        ' after the sample's 102, so this is 103 and the next one, on another VM, is 104.
        Assert.Equal("snapshot-103", Result.StatusText)
        ' The new snapshot goes under the current snapshot-102, two levels below the root.
        Dim Nightly As vmSnapshotInfo = Agent.getCurrentSnapshotByVMUUID(Sample.Web01).Single().ChildSnapshots.Single().ChildSnapshots.Single()
        Assert.Equal("Nightly", Nightly.Name)
        Assert.Equal("snapshot-102", Nightly.ParrentSnapshotMoref)
        Assert.Equal("snapshot-104", Agent.CreateSnapshotByvmUUID(Sample.App01, "First", "", False, False).StatusText)
        ' On a VM with no snapshots, the new one becomes the only root.
        Assert.Equal("First", Agent.getCurrentSnapshotByVMUUID(Sample.App01).Single().Name)
    End Sub

    <Fact>
    Public Sub ASnapshotWithoutNameOrVMIsRefused()
        Dim Agent = Sample.Agent("snapshot-refused.example")
        ' An empty name is refused with a fixed message.
        Dim NoName As VMActionResult = Agent.CreateSnapshotByvmUUID(Sample.Web01, "", "", False, False)
        Assert.False(NoName.Status)
        Assert.Equal("No Snapshot Name applied.", NoName.StatusText)
        ' An unknown UUID is refused with a message that names the UUID.
        Dim NoVm As VMActionResult = Agent.CreateSnapshotByvmUUID("50123456-9999-4a1b-9c2d-000000009999", "Nightly", "", False, False)
        Assert.False(NoVm.Status)
        Assert.Equal("No Virtual Machine found with InstanceUUID 50123456-9999-4a1b-9c2d-000000009999", NoVm.StatusText)
    End Sub

    <Fact>
    Public Sub UpgradesVMwareTools()
        Dim Agent = Sample.Agent("tools.example")
        Assert.True(Agent.UpdatevVMwareToolsByvmguestUUID(Sample.App01))
        Dim Vm As vmGuest = Agent.getvmGuestByInstanceUUID(Sample.App01)
        ' After the upgrade the tool state and version are both reported as strings. The same call
        ' on db01 returns False.
        Assert.Equal("3", Vm.GuestToolState)
        Assert.Equal("12352", Vm.GuestToolsVersion)
        Assert.False(Agent.UpdatevVMwareToolsByvmguestUUID(Sample.Db01))
    End Sub

    <Fact>
    Public Sub ListsTheLatestEvents()
        Dim Agent = Sample.Agent("events.example")
        Agent.CreateSnapshotByvmUUID(Sample.Web01, "Nightly", "", False, False)
        Dim Events As List(Of String) = Agent.getLatestEvents()
        ' Only two events are listed: the login made when the agent was set up, then the snapshot
        ' just created.
        Assert.Equal({"User administrator@vsphere.local logged in", "Created snapshot Nightly of web01"}, Events)
    End Sub

    <Fact>
    Public Sub ListsFoldersAllAndById()
        Dim Agent = Sample.Agent("folders.example")
        Dim All As List(Of VMware.Vim.EntityViewBase) = Agent.getAllFolders()
        ' The sample has exactly two folders, vm and host, in this order.
        Assert.Equal({"vm", "host"}, All.Select(Function(f) f.Name))
        Dim One As List(Of VMware.Vim.EntityViewBase) = Agent.getFolderByFolderID("group-h4")
        Assert.Equal("host", One.Single().Name)
        ' Lookup by ID returns a one-item list, and an unknown ID gives Nothing.
        Assert.Null(Agent.getFolderByFolderID("group-x9"))
    End Sub

    <Fact>
    Public Sub ReadsAHostsStatus()
        Dim Agent = Sample.Agent("host-status.example")
        ' The two sample hosts report different status numbers, and an unknown host UUID gives
        ' Nothing.
        Assert.Equal(1, Agent.getHostStatusByHostUUID(Sample.Esx01))
        Assert.Equal(2, Agent.getHostStatusByHostUUID("4c4c4544-0012-3510-8052-b4c04f4b3132"))
        Assert.Null(Agent.getHostStatusByHostUUID("4c4c4544-9999-3510-8052-b4c04f4b3132"))
    End Sub

    <Fact>
    Public Sub ListsAHostsPhysicalNics()
        Dim Nics As List(Of SNMP_Interface_status) = Sample.Agent("nics.example").getPhysicalNicsFromHostByMoRef("host-10")
        Assert.Equal({"vmnic0", "vmnic1"}, Nics.Select(Function(n) n.IfDescr))
        Assert.Equal({1000000L, 10000000L}, Nics.Select(Function(n) n.IfSpeed))
        Assert.Equal("ec:f4:bb:00:10:01", Nics(1).IfPhysAddress)
    End Sub

    <Fact>
    Public Sub FindsADatacenterByName()
        Dim Agent = Sample.Agent("datacenter.example")
        ' The name lookup ignores case. vmMoref and HostFolder are the type name, a hyphen and the
        ' moref.
        Dim Datacenter As vmDatacenter = Agent.getDatacenterByName("datacenter1")
        Assert.Equal("Datacenter-datacenter-2", Datacenter.vmMoref)
        Assert.Equal("Folder-group-h4", Datacenter.HostFolder)
        Assert.Null(Agent.getDatacenterByName("Datacenter9"))
    End Sub

    <Fact>
    Public Sub DumpsPerformanceCounters()
        Dim Agent = Sample.Agent("perf.example")
        ' getPerf writes only to trace output, which DebugOutput captures by adding a listener for
        ' the length of the call.
        Dim Output As String = Sample.DebugOutput(Sub() Agent.getPerf())
        Assert.Contains("Perf.: 143 cpu.usage.percent average", Output)
        Assert.Contains("Perf.: 24 mem.usage.percent average", Output)
        Assert.Contains("Perf.: 146 net.usage.kiloBytesPerSecond average", Output)
        ' The number is formatted with the current culture, so its expected text is built the same
        ' way.
        Assert.Contains((25.34).ToString(), Output)
    End Sub
End Class
