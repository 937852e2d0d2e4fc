' Stand-in for VMware's vSphere SDK (VMware.Vim.dll) and the vCenter server behind it: the
' server itself. Its state is read from $VIM_STANDIN_DIR/<server>/inventory.xml once per
' process and shared by every client of that server in the process.
Imports System.IO
Imports System.Xml.Serialization

<XmlRoot("Inventory")>
Public Class StandInInventory
    ''' <summary>The VMware Tools version an upgrade installs.</summary>
    Public Property ToolsVersion As String
    Public Property Users As New List(Of StandInAccount)
    Public Property GuestAccounts As New List(Of StandInAccount)
    Public Property GuestProcesses As New List(Of StandInGuestProcess)
    Public Property VirtualMachines As New List(Of VirtualMachine)
    Public Property Hosts As New List(Of HostSystem)
    Public Property Datastores As New List(Of Datastore)
    Public Property Datacenters As New List(Of Datacenter)
    Public Property Clusters As New List(Of ClusterComputeResource)
    Public Property Folders As New List(Of Folder)
    Public Property PerfCounters As New List(Of PerfCounterInfo)
    Public Property PerfSeries As New List(Of StandInPerfSeries)
End Class

''' <summary>
''' A vCenter user, or with Vm set an account of that VM's guest OS.
''' </summary>
Public Class StandInAccount
    <XmlAttribute> Public Property Vm As String
    <XmlAttribute> Public Property Username As String
    <XmlAttribute> Public Property Password As String
End Class

Public Class StandInGuestProcess
    Inherits GuestProcessInfo
    <XmlAttribute> Public Property Vm As String
End Class

''' <summary>
''' Samples of one counter of one entity, oldest first, every Interval seconds; the newest is
''' taken when the server's state is opened.
''' </summary>
Public Class StandInPerfSeries
    <XmlAttribute> Public Property Entity As String
    <XmlAttribute> Public Property CounterId As Integer
    <XmlAttribute> Public Property Instance As String = ""
    <XmlAttribute> Public Property Interval As Integer
    Public Property Values As Long()
End Class

Friend Class StandInServer
    Private Shared ReadOnly OpenServers As New Dictionary(Of String, StandInServer)

    Friend Inventory As StandInInventory
    Friend Folder As String
    Friend OpenedAt As Date
    Friend ReadOnly Sessions As New List(Of UserSession)
    Friend ReadOnly Events As New List(Of [Event])
    Friend ReadOnly CollectorPageSizes As New Dictionary(Of String, Integer)
    Friend CollectorCount As Integer

    ''' <summary>
    ''' State is opened once per inventory file and then lives only in memory. Logins, power changes
    ''' and snapshots are never written back, so each new process starts again from the file, unlike
    ''' a real server.
    ''' </summary>
    Friend Shared Function Open(Server As String) As StandInServer
        Dim Folder As String = Path.GetFullPath(Path.Combine(If(Environment.GetEnvironmentVariable("VIM_STANDIN_DIR"), ""), Server))
        Dim InventoryFile As String = Path.Combine(Folder, "inventory.xml")
        If Not File.Exists(InventoryFile) Then Throw New Net.WebException("Unable to connect to the remote server " & Server)
        SyncLock OpenServers
            If Not OpenServers.ContainsKey(InventoryFile) Then
                ' OpenedAt is the time of every series' newest sample, so samples age with the
                ' process rather than with the file.
                Dim NewServer As New StandInServer With {.Folder = Folder, .OpenedAt = Date.UtcNow}
                Using Reader As FileStream = File.OpenRead(InventoryFile)
                    NewServer.Inventory = New XmlSerializer(GetType(StandInInventory)).Deserialize(Reader)
                End Using
                For Each Vm As VirtualMachine In NewServer.Inventory.VirtualMachines
                    Vm.DisabledMethod = VirtualMachine.DisabledMethods(Vm.Runtime.PowerState)
                Next
                OpenServers(InventoryFile) = NewServer
            End If
            Return OpenServers(InventoryFile)
        End SyncLock
    End Function

    Friend Function Login(Username As String, Password As String) As UserSession
        SyncLock Me
            Dim User As StandInAccount = Inventory.Users.FirstOrDefault(Function(u) String.Equals(u.Username, Username, StringComparison.OrdinalIgnoreCase) AndAlso u.Password = Password)
            If User Is Nothing Then Throw New VimException("Cannot complete login due to an incorrect user name or password.")
            Dim Session As New UserSession With {.Key = Guid.NewGuid().ToString(), .UserName = User.Username, .LoginTime = Date.UtcNow}
            Sessions.Add(Session)
            Events.Add(New [Event] With {.CreatedTime = Date.UtcNow, .UserName = User.Username, .FullFormattedMessage = "User " & User.Username & " logged in"})
            Return Session
        End SyncLock
    End Function

    Friend Sub LogEvent(Client As VimClient, Message As String)
        Dim UserName As String = DirectCast(Client, VimClientImpl).UserName
        Events.Add(New [Event] With {.CreatedTime = Date.UtcNow, .UserName = UserName, .FullFormattedMessage = Message})
    End Sub

    Friend Function Entities() As IEnumerable(Of EntityViewBase)
        Return Inventory.VirtualMachines.Cast(Of EntityViewBase).Concat(Inventory.Hosts).Concat(Inventory.Datastores).Concat(Inventory.Datacenters).Concat(Inventory.Clusters).Concat(Inventory.Folders)
    End Function

    Friend Function Entity(MoRef As ManagedObjectReference) As EntityViewBase
        Dim Found As EntityViewBase = Entities().FirstOrDefault(Function(e) e.MoRef.Value = MoRef?.Value)
        If Found Is Nothing Then Throw New VimException("The object has already been deleted or has not been completely created")
        Return Found
    End Function
End Class
