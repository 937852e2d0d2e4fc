' Stand-in for VMware's vSphere SDK (VMware.Vim.dll) and the vCenter server behind it: the
' server's managers for sessions, events, time, performance and host networking.

Public Class SessionManager
    Inherits ViewBase
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        MyBase.New(Client, MoRef)
    End Sub

    Public ReadOnly Property SessionList As UserSession()
        Get
            Dim Server As StandInServer = Me.Server()
            SyncLock Server
                Return Server.Sessions.ToArray()
            End SyncLock
        End Get
    End Property

    Public Function SessionIsActive(SessionID As String, UserName As String) As Boolean
        Return SessionList.Any(Function(s) s.Key = SessionID AndAlso String.Equals(s.UserName, UserName, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

#Region "Events"
Public Class [Event]
    Public Property CreatedTime As Date
    Public Property UserName As String
    Public Property FullFormattedMessage As String
End Class

Public Class EventDescription
End Class

Public Enum EventFilterSpecRecursionOption
    all
End Enum

Public Class EventFilterSpecByEntity
    Public Property Entity As ManagedObjectReference
    Public Property Recursion As EventFilterSpecRecursionOption
End Class

Public Class EventFilterSpec
    Public Property Entity As EventFilterSpecByEntity
End Class

Public Class EventManager
    Inherits ViewBase
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        MyBase.New(Client, MoRef)
    End Sub

    Public ReadOnly Property Description As New EventDescription

    ''' <summary>
    ''' Filter is ignored, so every collector pages through all of the server's events. In vSphere
    ''' the filter limits them to the given entity.
    ''' </summary>
    Public Function CreateCollectorForEvents(Filter As EventFilterSpec) As ManagedObjectReference
        Dim Server As StandInServer = Me.Server()
        SyncLock Server
            Server.CollectorCount += 1
            Dim Collector As New ManagedObjectReference("EventHistoryCollector", "collector-" & Server.CollectorCount)
            Server.CollectorPageSizes(Collector.Value) = 10
            Return Collector
        End SyncLock
    End Function
End Class

Public Class EventHistoryCollector
    Inherits ViewBase
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        MyBase.New(Client, MoRef)
    End Sub

    Public Sub SetCollectorPageSize(MaxCount As Integer)
        Dim Server As StandInServer = Me.Server()
        SyncLock Server
            Server.CollectorPageSizes(MoRef.Value) = MaxCount
        End SyncLock
    End Sub

    Public Sub DestroyCollector()
        Dim Server As StandInServer = Me.Server()
        SyncLock Server
            Server.CollectorPageSizes.Remove(MoRef.Value)
        End SyncLock
    End Sub

    ''' <summary>The newest events, at most the page size, oldest first.</summary>
    Public ReadOnly Property LatestPage As [Event]()
        Get
            Dim Server As StandInServer = Me.Server()
            SyncLock Server
                Dim PageSize As Integer = Server.CollectorPageSizes(MoRef.Value)
                Return Server.Events.Skip(Math.Max(0, Server.Events.Count - PageSize)).ToArray()
            End SyncLock
        End Get
    End Property
End Class
#End Region

Public Class ServiceInstance
    Inherits ViewBase
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        MyBase.New(Client, MoRef)
    End Sub

    ''' <summary>
    ''' The time comes from this machine's UTC clock, not from a server's.
    ''' </summary>
    Public Function CurrentTime() As Date
        Server()
        Return Date.UtcNow
    End Function
End Class

#Region "Performance"
Public Enum PerfSummaryType
    average
End Enum

Public Enum PerfStatsType
    absolute
    rate
End Enum

Public Class PerfMetricId
    Public Property CounterId As Integer
    Public Property Instance As String
End Class

Public Class PerfCounterInfo
    Public Property Key As Integer
    Public Property NameInfo As ElementDescription
    Public Property GroupInfo As ElementDescription
    Public Property UnitInfo As ElementDescription
    Public Property RollupType As PerfSummaryType
    Public Property StatsType As PerfStatsType
    Public Property Level As Integer?
End Class

Public Class PerfQuerySpec
    Public Property Entity As ManagedObjectReference
    Public Property MetricId As PerfMetricId()
    Public Property StartTime As Date?
    Public Property EndTime As Date?
    Public Property MaxSample As Integer?
    Public Property IntervalId As Integer?
    Public Property Format As String
End Class

Public Class PerfEntityMetricBase
End Class

Public Class PerfEntityMetric
    Inherits PerfEntityMetricBase
    Public Property Value As PerfMetricSeries()
End Class

Public Class PerfMetricSeries
End Class

Public Class PerfMetricIntSeries
    Inherits PerfMetricSeries
    Public Property Value As Long()
End Class

Public Class PerformanceManager
    Inherits ViewBase
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        MyBase.New(Client, MoRef)
    End Sub

    ''' <summary>The counters the server holds samples of for the entity.</summary>
    Public Function QueryAvailablePerfMetric(Entity As ManagedObjectReference, BeginTime As Date?, EndTime As Date?, IntervalId As Integer?) As PerfMetricId()
        Dim Server As StandInServer = Me.Server()
        Return Server.Inventory.PerfSeries.Where(Function(s) s.Entity = Entity.Value).Select(Function(s) New PerfMetricId With {.CounterId = s.CounterId, .Instance = s.Instance}).ToArray()
    End Function

    Public Function QueryPerfCounter(CounterId As Integer()) As PerfCounterInfo()
        Dim Server As StandInServer = Me.Server()
        Return Server.Inventory.PerfCounters.Where(Function(c) CounterId.Contains(c.Key)).ToArray()
    End Function

    ''' <summary>
    ''' For each spec the samples of its entity and metrics in (StartTime, EndTime], the newest
    ''' MaxSample of them.
    ''' </summary>
    Public Function QueryPerf(QuerySpec As PerfQuerySpec()) As PerfEntityMetricBase()
        Dim Server As StandInServer = Me.Server()
        Dim Result As New List(Of PerfEntityMetricBase)
        For Each Spec As PerfQuerySpec In QuerySpec
            Dim SeriesList As New List(Of PerfMetricSeries)
            For Each Series As StandInPerfSeries In Server.Inventory.PerfSeries.Where(Function(s) s.Entity = Spec.Entity.Value AndAlso (Spec.IntervalId Is Nothing OrElse s.Interval = Spec.IntervalId) AndAlso Spec.MetricId.Any(Function(m) m.CounterId = s.CounterId AndAlso m.Instance = s.Instance))
                ' Sample times are counted back from OpenedAt. With Interval 20 and five values,
                ' the oldest is taken 80 seconds before. Format is ignored, and each result holds
                ' only integer series with no sample times or entity, unlike vSphere's
                ' PerfEntityMetric.
                Dim Samples As List(Of Long) = Series.Values.Where(Function(v, i) InWindow(Server.OpenedAt.AddSeconds(-(Series.Values.Length - 1 - i) * Series.Interval), Spec)).ToList()
                If Spec.MaxSample IsNot Nothing Then Samples = Samples.Skip(Math.Max(0, Samples.Count - Spec.MaxSample.Value)).ToList()
                SeriesList.Add(New PerfMetricIntSeries With {.Value = Samples.ToArray()})
            Next
            Result.Add(New PerfEntityMetric With {.Value = SeriesList.ToArray()})
        Next
        Return Result.ToArray()
    End Function

    Private Shared Function InWindow(Taken As Date, Spec As PerfQuerySpec) As Boolean
        Return (Spec.StartTime Is Nothing OrElse Taken > Spec.StartTime.Value) AndAlso (Spec.EndTime Is Nothing OrElse Taken <= Spec.EndTime.Value)
    End Function
End Class
#End Region

Public Class PhysicalNicHintInfo
    Public Property Device As String
End Class

Public Class HostNetworkSystem
    Inherits ViewBase
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        MyBase.New(Client, MoRef)
    End Sub

    ''' <summary>A hint for each of the host's physical NICs that is asked for.</summary>
    Public Function QueryNetworkHint(Device As String()) As PhysicalNicHintInfo()
        Dim Server As StandInServer = Me.Server()
        Dim Host As HostSystem = Server.Inventory.Hosts.First(Function(h) h.ConfigManager.NetworkSystem.Value = MoRef.Value)
        Return Device.Select(Function(d)
                                 If Not Host.Config.Network.Pnic.Any(Function(p) p.Device = d) Then Throw New VimException("The physical NIC " & d & " was not found")
                                 Return New PhysicalNicHintInfo With {.Device = d}
                             End Function).ToArray()
    End Function
End Class
