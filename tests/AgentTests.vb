Imports Xunit
Imports FGGeneral
Imports nsvmware

''' <summary>
''' The agent's session and its lookups of VMs, hosts and datastores, each test on a server of
''' its own.
''' </summary>
Public Class AgentTests

    <Fact>
    Public Sub StaysConnectedAndLogsInOnceMoreWhenTheSessionEnds()
        ' Each test names its own server because StandInServer.Open keeps one state per inventory
        ' file for the whole process. Without that, the sessions and events of one test would show
        ' up in another.
        Dim Agent = Sample.Agent("session.example")
        Assert.True(Agent.isConnected())
        Dim FirstKey As String = Agent.vmUserSession.Key
        Assert.Equal("SessionerManager Connected " & FirstKey, Agent.StatusMessage)
        ' This ends the session behind the agent's back. The next isConnected is expected to log
        ' in again and get a new session key.
        Agent.vmClient.Logout()
        Assert.True(Agent.isConnected())
        Assert.Equal("Reconnect Success " & Agent.vmUserSession.Key, Agent.StatusMessage)
        Assert.NotEqual(FirstKey, Agent.vmUserSession.Key)
    End Sub

    <Fact>
    Public Sub ListsSessionsAndDisconnectEndsOne()
        Dim First = Sample.Agent("sessions.example")
        ' Both agents open the same shared server state, so the second agent's session list holds
        ' the first agent's session too.
        Dim Second = Sample.Agent("sessions.example")
        Dim Output As String = Sample.DebugOutput(Sub() Second.ListSessions(Second.vmSessionMgr))
        Assert.Contains(First.vmUserSession.Key & " administrator@vsphere.local ", Output)
        Assert.Contains(Second.vmUserSession.Key & " administrator@vsphere.local ", Output)
        ' After Disconnect only the second session is left in the server's list.
        Assert.True(First.Disconnect())
        Assert.Equal({Second.vmUserSession.Key}, Second.vmSessionMgr.SessionList.Select(Function(s) s.Key))
    End Sub

    <Fact>
    Public Sub ALoginIsRefusedWithItsReason()
        Dim Agent As New VMwareAgent
        Dim Cred As New DeviceCredential With {.Username = Sample.User, .Password = "wrong"}
        Dim Messages As New List(Of String)
        AddHandler Agent.ErrorMessage, Sub(Message) Messages.Add(Message)
        Assert.False(Agent.Login(Sample.Server("refused.example"), Cred))
        Assert.Equal("Failed to connect to refused.example", Agent.StatusMessage)
        Assert.Equal({"Cannot complete login due to an incorrect user name or password."}, Messages)
        Assert.False(Agent.Login("nowhere.example", New DeviceCredential With {.Username = Sample.User, .Password = Sample.Password}))
        ' An empty server name and missing credentials each set a status message of their own.
        Assert.False(Agent.Login("", Cred))
        Assert.Equal("No Servername submitted, please submit an IP Address or Hostname", Agent.StatusMessage)
        Assert.False(Agent.Login("refused.example", Nothing))
        Assert.Equal("No Credentials submitted, please submit Credentials", Agent.StatusMessage)
        ' None of the refused logins leaves the agent connected.
        Assert.False(Agent.isConnected())
    End Sub

    <Fact>
    Public Sub ReadsDatastores()
        Dim Agent = Sample.Agent("datastores.example")
        Dim Datastore1 As vmDatastore = Agent.getDataStores().Single(Function(d) d.Name = "datastore1")
        Assert.Equal(408021893120L, Datastore1.UsedStorage)
        ' Datastores are looked up by moref. An unknown moref is expected to give a result with
        ' Loss 100 rather than throw.
        Dim Figures As StorageData = Agent.getDatastoreData("datastore-32")
        Assert.Equal(549755813888L, Figures.usedstorage)
        Assert.Equal(0, Figures.Loss)
        Assert.Equal(100, Agent.getDatastoreData("datastore-99").Loss)
    End Sub

    <Fact>
    Public Sub FindsVMsByMorefAndByName()
        Dim Agent = Sample.Agent("find.example")
        Assert.Equal(Sample.App01, Agent.getVMByMoRef("vm-21").Summary.Config.InstanceUuid)
        Assert.Equal("vm-25", Agent.getvmGuestByHostname("db01").vmMoref)
        ' Unknown morefs and host names give Nothing rather than an error.
        Assert.Null(Agent.getVMByMoRef("vm-99"))
        Assert.Null(Agent.getvmGuestByHostname("db99"))
    End Sub

    <Fact>
    Public Sub ListsVMsByPowerStateWithTheirAddresses()
        Dim Agent = Sample.Agent("state.example")
        ' The power state is passed as the enum's name, and db01 is expected to be the only
        ' powered-off VM.
        Assert.Equal({"db01"}, Agent.getVMsByState("poweredOff").Select(Function(v) v.Name))
        Dim Web01 As vmGuest = Agent.getVMsByState("poweredOn").Single(Function(v) v.Name = "web01")
        Assert.Equal({"192.0.2.21"}, Web01.IPAddresses)
        Assert.Equal({"00:50:56:9a:00:18"}, Web01.MACAddresses)
        ' vmHostUUID holds the host's moref here, not a UUID.
        Assert.Equal("host-10", Web01.vmHostUUID)
    End Sub

    <Fact>
    Public Sub ReadsAGuestsInfoStateOSTypeAndFamily()
        Dim Agent = Sample.Agent("guestinfo.example")
        Dim App01 As vmGuestInfoState = Agent.getvmGuestInfostateByInstanceUUID(Sample.App01)
        Assert.Equal("2", App01.GuestToolState)
        Assert.False(App01.vmSnapShot)
        Assert.Equal("poweredOff", Agent.getvmGuestInfoOSTypeByInstanceUUID(Sample.Db01).PowerState)
        Assert.Equal("linuxGuest", Agent.getvmguestFamilyByInstanceUUID(Sample.Db01).StatusText)
        ' A UUID that matches no VM gives Nothing.
        Assert.Null(Agent.getvmGuestInfostateByInstanceUUID("50123456-9999-4a1b-9c2d-000000009999"))
    End Sub

    <Fact>
    Public Sub FindsHostsByUUIDAndByMoref()
        Dim Agent = Sample.Agent("hosts.example")
        ' A host found by hardware UUID reports its moref in vmMoref.
        Assert.Equal("host-10", Agent.getVMHostByUUID(Sample.Esx01).vmMoref)
        Dim Esx02 As vmHost = Agent.getVMHostByMoRef("host-12")
        Assert.Equal("192.0.2.12", Esx02.IPAddress)
        Assert.Equal("yellow", Esx02.vmHostState)
    End Sub

    <Fact>
    Public Sub AnUnknownHostIsReported()
        Dim Agent = Sample.Agent("unknown-host.example")
        Const Unknown As String = "4c4c4544-9999-3510-8052-b4c04f4b3132"
        Assert.Null(Agent.getVMHostByUUID(Unknown))
        ' For an unknown host, the performance lookups report Loss 100 and the sensor and NIC
        ' lookups return empty results, none of them throwing.
        Assert.Equal(100, Agent.getHostCPUPerf(Unknown).Loss)
        Assert.Equal(100, Agent.getHostMemPerf(Unknown).Loss)
        Assert.Empty(Agent.getHostHardwareHealthSensors(Unknown))
        Assert.Empty(Agent.getPhysicalNicsFromHostByMoRef("host-99"))
    End Sub
End Class
