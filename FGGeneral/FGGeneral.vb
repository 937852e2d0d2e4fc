''' <summary>
''' Plain data classes passed between the management-server interface and its callers. They describe
''' virtual guests, hosts, snapshots, datastores, clusters, infrastructure entries, credentials and
''' the outcome of guest actions. A module turns byte counts and time spans into display text. The
''' classes hold only auto-properties and no logic, so whoever fills them decides what each value
''' means. List properties declared As New start as empty lists, while vmGuest.Snapshots starts as
''' Nothing. vmSnapshotInfo refers to its parent by reference string but holds its children
''' directly, so a snapshot set forms a tree.
''' </summary>
Public Class DeviceCredential
    Public Property Username As String
    Public Property Password As String
    Public Property Domain As String
    Public Property CredentialType As Integer
End Class

Public Class VMActionResult
    Public Property Status As Boolean
    Public Property StatusText As String
    ''' <summary>
    ''' Starts as an empty list, so callers can add to it or enumerate it without a null check; the
    ''' same holds for every property declared As New in this file.
    ''' </summary>
    Public Property DataString As New List(Of String)
End Class

Public Class vmGuest
    Public Property vmInfrastructureID As String
    Public Property vmMoref As String
    Public Property vmUUID As String
    Public Property vmInstanceUUID As String
    Public Property vmHostUUID As String
    Public Property vmPath As String
    Public Property Name As String
    Public Property Hostname As String
    Public Property PowerState As String
    Public Property GuestState As String
    Public Property GuestVersion As String
    Public Property GuestFamily As String
    Public Property GuestToolState As String
    Public Property GuestToolsVersion As String
    Public Property RunningGuestOS As String
    Public Property ConfiguredGuestOS As String
    Public Property IPAddresses As New List(Of String)
    Public Property MACAddresses As New List(Of String)
    Public Property vmSnapshot As Boolean
    ''' <summary>
    ''' Unlike IPAddresses and MACAddresses, this list is not created with the object, so it is
    ''' Nothing until it is assigned and must be checked before use.
    ''' </summary>
    Public Property Snapshots As List(Of vmSnapshotInfo)
    Public Property canPowerOn As Boolean
    Public Property canPowerOff As Boolean
    Public Property canRestart As Boolean
    Public Property canShutdown As Boolean
    Public Property canStandby As Boolean
    Public Property canSuspend As Boolean
End Class

Public Class vmGuestInfoState
    Public Property PowerState As String
    Public Property GuestState As String
    Public Property GuestVersion As String
    Public Property GuestToolState As String
    Public Property GuestToolsVersion As String
    Public Property vmSnapShot As Boolean
    Public Property canPowerOn As Boolean
    Public Property canPowerOff As Boolean
    Public Property canRestart As Boolean
    Public Property canShutdown As Boolean
    Public Property canStandby As Boolean
    Public Property canSuspend As Boolean
End Class

Public Class vmProcessInfo
    Public Property ProcessID As Long
    Public Property ProcessName As String
    Public Property Owner As String
    Public Property CmdLine As String
    Public Property ExitCode As Integer
    Public Property StartTime As Date
    ''' <summary>
    ''' Nullable, so a process record can carry no end time at all, while StartTime always holds a
    ''' date.
    ''' </summary>
    Public Property EndTime As Date?
End Class

Public Class VMFileMetadata
    Public Property Path As String
    Public Property Size As Long
    Public Property ModificationTime As Date?
End Class

Public Class vmDatastore
    Public Property vmID As String
    Public Property Name As String
    Public Property TotalStorage As Long
    Public Property FreeStorage As Long
    Public Property UsedStorage As Long
End Class

Public Class StorageData
    Public Property totalstorage As Long
    Public Property freestorage As Long
    Public Property usedstorage As Long
    Public Property response As Integer
    Public Property Loss As Integer
End Class

Public Class MemoryData
    Public Property totalmemory As Long
    Public Property freememory As Long
    Public Property usedmemory As Long
    Public Property usedmemoryPercent As Integer
    Public Property freememoryPercent As Integer
    Public Property LastCheck As Integer
    Public Property Loss As Integer
End Class

Public Class CPUData
    Public Property avgval As Integer
    Public Property Loss As Integer
End Class

Public Class VMCalculatedPerfData
End Class

Public Class vmHost
    Public Property vmInfrastructureID As String
    Public Property vmMoref As String
    Public Property vmUUID As String
    Public Property vmInstanceUUID As String
    Public Property Name As String
    Public Property Hostname As String
    Public Property IPAddress As String
    Public Property vmHostRuntimeState As String
    Public Property vmHostState As String
End Class

Public Class vmHostHardwareHealthSensor
    Public Property Name As String
    Public Property Category As String
    Public Property CurrentReading As String
    Public Property BaseUnit As String
    Public Property State As String
End Class

Public Class SNMP_Interface_status
    Public Property IfDescr As String
    Public Property NodeIfName As String
    Public Property IfSpeed As Long
    Public Property IfOperStatus As Integer
    Public Property IfAdminStatus As Integer
    Public Property IfType As Integer
    Public Property IfPhysAddress As String
End Class

Public Class vmSnapshotInfo
    Public Property Name As String
    Public Property Description As String
    Public Property SnapshotMoref As String
    ''' <summary>
    ''' Holds the parent's reference string rather than the parent object, while ChildSnapshots
    ''' below holds the child objects themselves, so walking up the tree means looking the reference
    ''' up.
    ''' </summary>
    Public Property ParrentSnapshotMoref As String
    Public Property vmMoref As String
    Public Property vmUUID As String
    Public Property vmName As String
    Public Property Createtime As Date
    ''' <summary>
    ''' Each snapshot owns its children, so a snapshot history nests to any depth below its root
    ''' entries.
    ''' </summary>
    Public Property ChildSnapshots As New List(Of vmSnapshotInfo)
End Class

Public Class vmDatacenter
    Public Property vmMoref As String
    Public Property Name As String
    Public Property HostFolder As String
    Public Property VMFolder As String
End Class

Public Class vmCluster
    Public Property vmMoRef As String
    Public Property Name As String
    Public Property TotalCPU As Long
    Public Property EffectiveCPU As Long
    Public Property TotalMemory As Long
    Public Property EffectiveMemory As Long
    Public Property EffectiveHosts As Integer
End Class

Public Class vmInfrastructureConfiguration
    Public Property vmInfrastructureID As String
    Public Property Description As String
    Public Property Hostname As String
    Public Property Enabled As Boolean
End Class

Public Class vmInfrastructureDevice
    Public Property vmInfrastructureID As String
    Public Property vmInstanceUUID As String
    Public Property DeviceCredentialID As String
    Public Property Hostname As String
    Public Property IPAddresses As New List(Of String)
    Public Property PowerState As String
    Public Property GuestState As String
    Public Property GuestToolsState As String
    Public Property GuestToolsVersion As String
    Public Property GuestSnapshots As Boolean
    Public Property ConfiguredOS As String
    Public Property RunningOS As String
End Class

Public Class vmInfrastructureHost
    Public Property vmInfrastructureID As String
    Public Property vmInstanceUUID As String
    Public Property Hostname As String
    Public Property IPAddress As String
    Public Property HostState As String
    Public Property PowerState As String
End Class

Public Class DiscoveredDevice
    Public Property DNSName As String
    Public Property IPAddress As String
    Public Property MacAddress As String
    Public Property VirtualInfrastructureID As String
    Public Property WMIOperatingSystem As String
    Public Property Active As Boolean
End Class

Public Module mdSyslogFunctions

    ''' <summary>
    ''' Formats a byte count in 1024 steps, e.g. 1610612736 gives "1.5 GB".
    ''' </summary>
    Public Function CalcBytes(Bytes As Double) As String
        Dim Units() As String = {"Bytes", "KB", "MB", "GB", "TB", "PB"}
        Dim UnitIndex As Integer = 0
        ' Divides until the value is under 1024 or the last unit is reached: 1610612736 goes to
        ' 1572864 KB, then 1536 MB, then 1.5 GB and stops. Past PB it divides no further, so 2^60
        ' bytes prints as "1024 PB". Math.Abs lets negative values scale too, so -2048 gives "-2
        ' KB".
        While Math.Abs(Bytes) >= 1024 AndAlso UnitIndex < Units.Length - 1
            Bytes = Bytes / 1024
            UnitIndex += 1
        End While
        ' The 0.## format rounds to at most two decimals and drops trailing zeros, so 1536 gives
        ' "1.5 KB" and 1000 gives "1000 Bytes"; the decimal separator follows the current culture.
        Return Bytes.ToString("0.##") & " " & Units(UnitIndex)
    End Function

    Public Function CalcBytesToString(Bytes As Double) As String
        ' Gives exactly the text of CalcBytes.
        Return CalcBytes(Bytes)
    End Function

    Public Function CalcBytesShortSizeDescr(Bytes As Double) As String
        ' Also gives exactly the text of CalcBytes; no shorter form is produced.
        Return CalcBytes(Bytes)
    End Function

    ''' <summary>
    ''' Days, hours, minutes and seconds, leaving out leading parts that are zero,
    ''' e.g. "2 days 3 hours 4 minutes 5 seconds" or "4 minutes 5 seconds".
    ''' </summary>
    Public Function getPrettyTimeFromTimeSpan(Span As TimeSpan) As String
        ' Uses whole components only: milliseconds are dropped and days are not capped, so 400
        ' days stays "400 days". A negative span yields negative parts, e.g. minus 90 seconds
        ' gives "-1 minutes -30 seconds".
        Dim Values() As Integer = {Span.Days, Span.Hours, Span.Minutes, Span.Seconds}
        ' The unit names are always plural, so one day prints as "1 days".
        Dim Names() As String = {"days", "hours", "minutes", "seconds"}
        Dim First As Integer = 0
        ' Skips only leading zeros and never the seconds slot, so TimeSpan.Zero gives "0 seconds".
        ' Zeros after the first nonzero part stay, e.g. 1 day and 5 minutes gives "1 days 0 hours
        ' 5 minutes 0 seconds".
        While First < Values.Length - 1 AndAlso Values(First) = 0
            First += 1
        End While
        ' The range starts at the first kept slot and runs to the end: for 4 minutes 5 seconds
        ' First is 2, so indexes 2 and 3 give "4 minutes 5 seconds".
        Return String.Join(" ", Enumerable.Range(First, Values.Length - First).Select(Function(i) Values(i) & " " & Names(i)))
    End Function

End Module

