' Stand-in for VMware's vSphere SDK (VMware.Vim.dll) and the vCenter server behind it: guest
' operations. A VM's file system is the folder guests/<InstanceUuid>/ beside the server's
' inventory.xml; its accounts and processes are the inventory's. Transfers go through a
' loopback HttpListener started on first use.
Imports System.IO
Imports System.Net

Public Class NamePasswordAuthentication
    Public Property Username As String
    Public Property Password As String
End Class

Public Class GuestProgramSpec
    Public Property ProgramPath As String
    Public Property Arguments As String
    Public Property WorkingDirectory As String
End Class

Public Class GuestProcessInfo
    Public Property Pid As Long
    Public Property Name As String
    Public Property Owner As String
    Public Property CmdLine As String
    Public Property StartTime As Date
    Public Property EndTime As Date?
    Public Property ExitCode As Integer?
End Class

Public Enum GuestFileType
    file
    directory
End Enum

Public Class GuestFileAttributes
    Public Property ModificationTime As Date?
    Public Property AccessTime As Date?
End Class

Public Class GuestFileInfo
    Public Property Path As String
    Public Property Type As String
    Public Property Size As Long
    Public Property Attributes As GuestFileAttributes
End Class

Public Class GuestListFileInfo
    Public Property Files As GuestFileInfo()
End Class

Public Class FileTransferInformation
    Public Property Url As String
End Class

Public Class GuestOperationsManager
    Inherits ViewBase
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        MyBase.New(Client, MoRef)
    End Sub
    Public ReadOnly Property ProcessManager As New ManagedObjectReference("GuestProcessManager", "guestOperationsProcessManager")
    Public ReadOnly Property FileManager As New ManagedObjectReference("GuestFileManager", "guestOperationsFileManager")
    Public ReadOnly Property AuthManager As New ManagedObjectReference("GuestAuthManager", "guestOperationsAuthManager")
End Class

''' <summary>
''' What every guest call shares: the VM must be powered on and accept the account.
''' </summary>
Public Class GuestViewBase
    Inherits ViewBase
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        MyBase.New(Client, MoRef)
    End Sub

    Friend Function GuestVm(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication) As VirtualMachine
        Dim Server As StandInServer = Me.Server()
        SyncLock Server
            Dim Target As VirtualMachine = Server.Entity(Vm)
            If Target.Runtime.PowerState <> VirtualMachinePowerState.poweredOn Then
                Throw New VimException("The operation is not allowed in the current state.")
            End If
            If Not Server.Inventory.GuestAccounts.Any(Function(a) a.Vm = Vm.Value AndAlso String.Equals(a.Username, Auth.Username, StringComparison.OrdinalIgnoreCase) AndAlso a.Password = Auth.Password) Then
                Throw New VimException("Failed to authenticate with the guest operating system using the supplied credentials.")
            End If
            Return Target
        End SyncLock
    End Function

    ''' <summary>
    ''' The local path of a Windows guest path: either separator, the drive letter a folder,
    ''' each segment matched ignoring case; segments that do not exist are kept as given.
    ''' </summary>
    Friend Function LocalPath(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication, GuestPath As String) As String
        Dim Target As VirtualMachine = GuestVm(Vm, Auth)
        Dim Local As String = Path.Combine(Me.Server().Folder, "guests", Target.Summary.Config.InstanceUuid)
        For Each Segment As String In GuestPath.Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
            Segment = Segment.TrimEnd(":"c)
            Dim Existing As String = Nothing
            If Directory.Exists(Local) Then
                Existing = Directory.EnumerateFileSystemEntries(Local).FirstOrDefault(Function(e) String.Equals(Path.GetFileName(e), Segment, StringComparison.OrdinalIgnoreCase))
            End If
            Local = If(Existing, Path.Combine(Local, Segment))
        Next
        Return Local
    End Function
End Class

Public Class GuestAuthManager
    Inherits GuestViewBase
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        MyBase.New(Client, MoRef)
    End Sub

    Public Sub ValidateCredentialsInGuest(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication)
        GuestVm(Vm, Auth)
    End Sub
End Class

Public Class GuestProcessManager
    Inherits GuestViewBase
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        MyBase.New(Client, MoRef)
    End Sub

    ''' <summary>
    ''' Only records a new process entry, with the next Pid for that VM (1001 for the first), and
    ''' never runs the program, so the entry gets no end time or exit code. This is unlike vSphere,
    ''' which starts the program in the guest.
    ''' </summary>
    Public Function StartProgramInGuest(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication, Spec As GuestProgramSpec) As Long
        If Not File.Exists(LocalPath(Vm, Auth, Spec.ProgramPath)) Then Throw New VimException("File " & Spec.ProgramPath & " was not found")
        Dim Server As StandInServer = Me.Server()
        SyncLock Server
            Dim Process As New StandInGuestProcess With {
                .Vm = Vm.Value,
                .Pid = Server.Inventory.GuestProcesses.Where(Function(p) p.Vm = Vm.Value).Select(Function(p) p.Pid).DefaultIfEmpty(1000).Max() + 1,
                .Name = Spec.ProgramPath.Split({"\"c, "/"c}).Last(),
                .Owner = Auth.Username,
                .CmdLine = """" & Spec.ProgramPath & """ " & Spec.Arguments,
                .StartTime = Date.UtcNow}
            Server.Inventory.GuestProcesses.Add(Process)
            Return Process.Pid
        End SyncLock
    End Function

    ''' <summary>The VM's processes, or those of the given Pids.</summary>
    Public Function ListProcessesInGuest(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication, Pids As Long()) As GuestProcessInfo()
        GuestVm(Vm, Auth)
        Dim Server As StandInServer = Me.Server()
        SyncLock Server
            Return Server.Inventory.GuestProcesses.Where(Function(p) p.Vm = Vm.Value AndAlso (Pids Is Nothing OrElse Pids.Contains(p.Pid))).ToArray()
        End SyncLock
    End Function

    Public Sub TerminateProcessInGuest(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication, Pid As Long)
        GuestVm(Vm, Auth)
        Dim Server As StandInServer = Me.Server()
        SyncLock Server
            ' Removes the entry outright, so the process stops appearing in ListProcessesInGuest
            ' at once. This is unlike vSphere, which keeps recently ended processes listed with
            ' their exit code for a while.
            If Server.Inventory.GuestProcesses.RemoveAll(Function(p) p.Vm = Vm.Value AndAlso p.Pid = Pid) = 0 Then
                Throw New VimException("Process " & Pid & " was not found")
            End If
        End SyncLock
    End Sub
End Class

Public Class GuestFileManager
    Inherits GuestViewBase
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        MyBase.New(Client, MoRef)
    End Sub

    ''' <summary>
    ''' A directory's entries, at most MaxResults (50 when not given) from Index on, or the one
    ''' file FilePath names.
    ''' </summary>
    Public Function ListFilesInGuest(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication, FilePath As String, Index As Integer?, MaxResults As Integer?, MatchPattern As String) As GuestListFileInfo
        Dim Local As String = LocalPath(Vm, Auth, FilePath)
        Dim Entries As IEnumerable(Of String)
        If File.Exists(Local) Then
            Entries = {Local}
        ElseIf Directory.Exists(Local) Then
            ' MatchPattern is never applied here, so every entry in the page is listed, unlike
            ' vSphere, which returns only names matching the pattern.
            Entries = Directory.EnumerateFileSystemEntries(Local).OrderBy(Function(e) e).Skip(If(Index, 0)).Take(If(MaxResults, 50))
        Else
            Throw New VimException("File " & FilePath & " was not found")
        End If
        Return New GuestListFileInfo With {.Files = Entries.Select(Function(e)
                                                                     Dim IsFile As Boolean = File.Exists(e)
                                                                     Return New GuestFileInfo With {
                                                                         .Path = Path.GetFileName(e),
                                                                         .Type = If(IsFile, GuestFileType.file, GuestFileType.directory).ToString(),
                                                                         .Size = If(IsFile, New FileInfo(e).Length, 0),
                                                                         .Attributes = New GuestFileAttributes With {.ModificationTime = File.GetLastWriteTimeUtc(e), .AccessTime = File.GetLastAccessTimeUtc(e)}}
                                                                 End Function).ToArray()}
    End Function

    Public Sub MakeDirectoryInGuest(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication, DirectoryPath As String, CreateParentDirectories As Boolean)
        Dim Local As String = LocalPath(Vm, Auth, DirectoryPath)
        If Directory.Exists(Local) OrElse File.Exists(Local) Then Throw New VimException("File " & DirectoryPath & " already exists")
        If Not CreateParentDirectories AndAlso Not Directory.Exists(Path.GetDirectoryName(Local)) Then Throw New VimException("File " & DirectoryPath & " was not found")
        Directory.CreateDirectory(Local)
    End Sub

    Public Sub DeleteDirectoryInGuest(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication, DirectoryPath As String, Recursive As Boolean)
        Dim Local As String = LocalPath(Vm, Auth, DirectoryPath)
        If Not Directory.Exists(Local) Then Throw New VimException("File " & DirectoryPath & " was not found")
        If Not Recursive AndAlso Directory.EnumerateFileSystemEntries(Local).Any() Then Throw New VimException("Directory " & DirectoryPath & " is not empty")
        Directory.Delete(Local, Recursive)
    End Sub

    Public Sub DeleteFileInGuest(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication, FilePath As String)
        Dim Local As String = LocalPath(Vm, Auth, FilePath)
        If Not File.Exists(Local) Then Throw New VimException("File " & FilePath & " was not found")
        File.Delete(Local)
    End Sub

    ''' <summary>The URL a PUT of the file's content goes to.</summary>
    Public Function InitiateFileTransferToGuest(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication, GuestFilePath As String, FileAttributes As GuestFileAttributes, FileSize As Long, Overwrite As Boolean) As String
        ' FileAttributes and FileSize are not used, so the written file keeps the times of the
        ' upload, unlike vSphere, which applies the given attributes to the file.
        Dim Local As String = LocalPath(Vm, Auth, GuestFilePath)
        If Not Directory.Exists(Path.GetDirectoryName(Local)) OrElse Directory.Exists(Local) Then Throw New VimException("File " & GuestFilePath & " was not found")
        If File.Exists(Local) AndAlso Not Overwrite Then Throw New VimException("File " & GuestFilePath & " already exists")
        Return GuestTransfers.Register(Local, "PUT")
    End Function

    Public Function InitiateFileTransferFromGuest(Vm As ManagedObjectReference, Auth As NamePasswordAuthentication, GuestFilePath As String) As FileTransferInformation
        Dim Local As String = LocalPath(Vm, Auth, GuestFilePath)
        If Not File.Exists(Local) Then Throw New VimException("File " & GuestFilePath & " was not found")
        Return New FileTransferInformation With {.Url = GuestTransfers.Register(Local, "GET")}
    End Function
End Class

''' <summary>
''' The transfer URLs: each names one guest file and the one method it takes.
''' </summary>
Friend Module GuestTransfers
    Private Listener As HttpListener
    Private BaseUrl As String
    Private ReadOnly Transfers As New Dictionary(Of String, KeyValuePair(Of String, String))

    Friend Function Register(Local As String, Method As String) As String
        SyncLock Transfers
            If Listener Is Nothing Then
                Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
                Probe.Start()
                BaseUrl = "http://127.0.0.1:" & DirectCast(Probe.LocalEndpoint, IPEndPoint).Port & "/guestFile/"
                Probe.Stop()
                Listener = New HttpListener
                Listener.Prefixes.Add(BaseUrl)
                Listener.Start()
                Dim Worker As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
                Worker.Start()
            End If
            Dim Token As String = Guid.NewGuid().ToString("N")
            Transfers(Token) = New KeyValuePair(Of String, String)(Local, Method)
            Return BaseUrl & Token
        End SyncLock
    End Function

    Private Sub Serve()
        While True
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Transfer As KeyValuePair(Of String, String) = Nothing
            Dim Known As Boolean
            SyncLock Transfers
                Known = Transfers.TryGetValue(Context.Request.Url.Segments.Last(), Transfer)
            End SyncLock
            Try
                If Not Known OrElse Transfer.Value <> Context.Request.HttpMethod Then
                    Context.Response.StatusCode = 404
                ElseIf Transfer.Value = "PUT" Then
                    Using Target As FileStream = File.Create(Transfer.Key)
                        Context.Request.InputStream.CopyTo(Target)
                    End Using
                Else
                    Using Source As FileStream = File.OpenRead(Transfer.Key)
                        Context.Response.ContentLength64 = Source.Length
                        Source.CopyTo(Context.Response.OutputStream)
                    End Using
                End If
            Catch ex As IOException
                Context.Response.StatusCode = 500
            End Try
            Context.Response.Close()
        End While
    End Sub
End Module
