Imports System.IO
Imports Xunit
Imports FGGeneral

''' <summary>
''' The agent's guest jobs on web01 of the sample, each test on a server of its own.
''' </summary>
Public Class GuestTests
    ''' <summary>
    ''' One guest account is shared by all these tests. Tests that need a refusal build their own
    ''' credentials.
    ''' </summary>
    Private Shared ReadOnly Cred As New DeviceCredential With {.Domain = "example", .Username = "administrator", .Password = "Guest-Pass-18"}

    <Fact>
    Public Sub StartsAndStopsAWindowsService()
        ' Each test uses its own server name, so changes to guest files, processes and directories
        ' stay within that test.
        Dim Agent = Sample.Agent("guest-service.example")
        ' The executable must exist in the guest file tree; a later test shows that a missing
        ' program cannot be run. Empty content is enough.
        Sample.GuestFile("guest-service.example", Sample.Web01, "C/Windows/System32/net.exe", {})
        Dim Started As VMActionResult = Agent.StartWindowsServiceInGuestByInstanceUUID(Sample.Web01, Cred, "nswinagent")
        Dim Stopped As VMActionResult = Agent.StopWindowsServiceInGuestByInstanceUUID(Sample.Web01, Cred, "nswinagent")
        Assert.True(Started.Status, Started.StatusText)
        Assert.True(Stopped.Status, Stopped.StatusText)
        ' The service is started and stopped by running net.exe, so both commands remain in the
        ' guest's process list. Each shows the quoted full path in lower case, followed by start
        ' or stop and the service name.
        Dim CmdLines = Agent.getAllRunningProcessesInGuestByInstanceUUID(Sample.Web01, Cred).Select(Function(p) p.CmdLine).ToList()
        Assert.Contains("""C:\windows\system32\net.exe"" start nswinagent", CmdLines)
        Assert.Contains("""C:\windows\system32\net.exe"" stop nswinagent", CmdLines)
    End Sub

    <Fact>
    Public Sub RunsAProcess()
        Dim Agent = Sample.Agent("guest-run.example")
        Sample.GuestFile("guest-run.example", Sample.Web01, "C/Tools/job.exe", {})
        Dim Result As VMActionResult = Agent.RunProcessInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Tools\job.exe", "-x", "")
        Assert.True(Result.Status, Result.StatusText)
        ' The new process is found by file name alone. Its owner joins the credential's domain and
        ' user with a backslash, and its command line is the quoted path followed by the
        ' arguments.
        Dim Process As vmProcessInfo = Agent.getAllRunningProcessesInGuestByInstanceUUID(Sample.Web01, Cred).Single(Function(p) p.ProcessName = "job.exe")
        Assert.Equal("example\administrator", Process.Owner)
        Assert.Equal("""C:\Tools\job.exe"" -x", Process.CmdLine)
    End Sub

    <Fact>
    Public Sub StopsAProcessByPid()
        Dim Agent = Sample.Agent("guest-stop.example")
        ' PID 2316 already runs in the sample guest, so no setup is needed. After it stops, both a
        ' check and a second stop on the same PID fail.
        Dim Stopped As VMActionResult = Agent.StopRunningProcessInGuestByInstanceUUID(Sample.Web01, Cred, 2316)
        Assert.True(Stopped.Status, Stopped.StatusText)
        Assert.Equal("Stopped ProcessID : 2316", Stopped.StatusText)
        Assert.False(Agent.CheckIfExistRunningProcessIDInGuestByInstanceUUID(Sample.Web01, Cred, 2316).Status)
        Assert.False(Agent.StopRunningProcessInGuestByInstanceUUID(Sample.Web01, Cred, 2316).Status)
    End Sub

    <Fact>
    Public Sub ChecksAProcessByPidAndByName()
        Dim Agent = Sample.Agent("guest-check.example")
        ' PID 812 exists in the sample and 813 does not.
        Assert.True(Agent.CheckIfExistRunningProcessIDInGuestByInstanceUUID(Sample.Web01, Cred, 812).Status)
        Assert.False(Agent.CheckIfExistRunningProcessIDInGuestByInstanceUUID(Sample.Web01, Cred, 813).Status)
        ' The name lookup ignores case and returns the matching PIDs as strings in DataString. It
        ' needs the full file name: "svchost" without the extension is not found.
        Dim ByName As VMActionResult = Agent.checkIfExistRunningProcessInGuestByInstanceUUID(Sample.Web01, Cred, "SVCHOST.EXE")
        Assert.True(ByName.Status, ByName.StatusText)
        Assert.Equal({"812"}, ByName.DataString)
        Assert.False(Agent.checkIfExistRunningProcessInGuestByInstanceUUID(Sample.Web01, Cred, "svchost").Status)
    End Sub

    <Fact>
    Public Sub ListsProcesses()
        Dim Processes As List(Of vmProcessInfo) = Sample.Agent("guest-list.example").getAllRunningProcessesInGuestByInstanceUUID(Sample.Web01, Cred)
        ' The sample guest runs three processes, returned in this order.
        Assert.Equal({4L, 812L, 2316L}, Processes.Select(Function(p) p.ProcessID))
        Dim System As vmProcessInfo = Processes(0)
        Assert.Equal("System", System.ProcessName)
        ' The System process has an empty command line and no end time.
        Assert.Equal("", System.CmdLine)
        Assert.Null(System.EndTime)
    End Sub

    <Fact>
    Public Sub ReadsAFilesExistenceAndMetadata()
        Dim Agent = Sample.Agent("guest-file.example")
        ' Five bytes are written so the size has a known value, and the returned local path
        ' supplies the timestamp to compare.
        Dim Local As String = Sample.GuestFile("guest-file.example", Sample.Web01, "C/Temp/app.log", {1, 2, 3, 4, 5})
        ' The existence check ignores case in both the directory and the file name.
        Assert.True(Agent.CheckFileExistInGuestByInstanceUUID(Sample.Web01, Cred, "c:\temp\APP.log").Status)
        Dim Metadata As VMFileMetadata = Agent.getFileInfoFromFileInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Temp\app.log")
        ' Metadata.Path holds only the file name, not the full guest path.
        Assert.Equal("app.log", Metadata.Path)
        Assert.Equal(5L, Metadata.Size)
        Assert.Equal(File.GetLastWriteTimeUtc(Local), Metadata.ModificationTime.Value)
    End Sub

    <Fact>
    Public Sub CreatesChecksAndDeletesADirectory()
        Dim Agent = Sample.Agent("guest-dir.example")
        ' The flag here is True. The missing-path test further down shows that, with False, a
        ' directory whose parent is missing is not created.
        Dim Created As VMActionResult = Agent.CreateDirectoryInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Temp\Logs", True)
        ' The status text keeps the program's spelling and must match it exactly.
        Assert.Equal("Created directory Succesfully C:\Temp\Logs", Created.StatusText)
        ' The directory check tolerates different case and a trailing backslash.
        Assert.True(Agent.CheckDirectoryExistInGuestByInstanceUUID(Sample.Web01, Cred, "C:\temp\logs\").Status)
        Dim Deleted As VMActionResult = Agent.DeleteDirectoryInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Temp\Logs", False)
        Assert.Equal("Deleted directory Succesfully C:\Temp\Logs", Deleted.StatusText)
        Assert.False(Agent.CheckDirectoryExistInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Temp\Logs").Status)
    End Sub

    <Fact>
    Public Sub ListsADirectorysFiles()
        Dim Agent = Sample.Agent("guest-listfiles.example")
        Sample.GuestFile("guest-listfiles.example", Sample.Web01, "C/Temp/Logs/a.log", {1})
        Sample.GuestFile("guest-listfiles.example", Sample.Web01, "C/Temp/Logs/b.log", {2})
        Sample.GuestFile("guest-listfiles.example", Sample.Web01, "C/Temp/Logs/Old/c.log", {3})
        ' Only files directly in the directory are listed, as full guest paths, so c.log in the
        ' Old subfolder is left out.
        Assert.Equal({"C:\Temp\Logs\a.log", "C:\Temp\Logs\b.log"}, Agent.getFileListInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Temp\Logs"))
    End Sub

    <Fact>
    Public Sub DeletesAFile()
        Dim Agent = Sample.Agent("guest-delete.example")
        Dim Local As String = Sample.GuestFile("guest-delete.example", Sample.Web01, "C/Temp/app.log", {1})
        Dim Deleted As VMActionResult = Agent.DeleteFileInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Temp\app.log")
        Assert.Equal("Deleted file Succesfully C:\Temp\app.log", Deleted.StatusText)
        ' Deleting through the agent removes the backing file from the local guest tree.
        Assert.False(File.Exists(Local))
    End Sub

    <Fact>
    Public Sub UploadsAndDownloadsFilesByteForByte()
        Dim Agent = Sample.Agent("guest-transfer.example")
        Agent.CreateDirectoryInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Drop", True)
        ' A fresh working folder under the sample root keeps this test's files apart from every
        ' other test's.
        Dim Work As String = Directory.CreateDirectory(Path.Combine(Sample.Root, "transfer-" & Guid.NewGuid().ToString("N"))).FullName
        ' An upper bound of 20000 gives 20001 bytes, and seed 7 makes the content the same on
        ' every run.
        Dim Content(20000) As Byte
        Call New Random(7).NextBytes(Content)
        File.WriteAllBytes(Path.Combine(Work, "setup.msi"), Content)
        ' Takes a list of local files and the guest target directory, which was created above.
        Dim Uploaded As VMActionResult = Agent.UploadFilesToGuestByInstanceUUID(Sample.Web01, New List(Of String) From {Path.Combine(Work, "setup.msi")}, "C:\Drop", Cred)
        Assert.Contains("successfully uploaded", Uploaded.StatusText)
        Dim Back As String = Directory.CreateDirectory(Path.Combine(Work, "back")).FullName
        ' The download target is first filled with 30001 zero bytes. The final equality therefore
        ' shows that the download replaces the file completely rather than leaving trailing bytes
        ' behind.
        File.WriteAllBytes(Path.Combine(Back, "setup.msi"), New Byte(30000) {})
        Dim Downloaded As VMActionResult = Agent.DownloadFilesFromGuestByInstanceUUID(Sample.Web01, New List(Of String) From {"C:\Drop\setup.msi"}, Back, Cred)
        Assert.Contains("successfully downloaded", Downloaded.StatusText)
        Assert.Equal(Content, File.ReadAllBytes(Path.Combine(Back, "setup.msi")))
    End Sub

    <Fact>
    Public Sub VerifiesACredential()
        Dim Agent = Sample.Agent("guest-verify.example")
        Assert.True(Agent.verifyVMGuestConnection(Sample.Web01, Cred).Status)
        ' The domain and user are the same, but a different password must fail with an
        ' authentication message.
        Dim Refused As VMActionResult = Agent.verifyVMGuestConnection(Sample.Web01, New DeviceCredential With {.Domain = "example", .Username = "administrator", .Password = "Guest-Pass-21"})
        Assert.False(Refused.Status)
        Assert.Contains("Failed to authenticate", Refused.StatusText)
    End Sub

    <Fact>
    Public Sub AWrongGuestAccountOrAPoweredOffGuestIsRefused()
        Dim Agent = Sample.Agent("guest-refused.example")
        ' No domain is set, so the account does not match. The file check fails, and the process
        ' listing comes back empty rather than raising an error.
        Dim Wrong As New DeviceCredential With {.Username = "administrator", .Password = "Guest-Pass-18"}
        Sample.GuestFile("guest-refused.example", Sample.Web01, "C/Temp/app.log", {1})
        Assert.False(Agent.CheckFileExistInGuestByInstanceUUID(Sample.Web01, Wrong, "C:\Temp\app.log").Status)
        Assert.Empty(Agent.getAllRunningProcessesInGuestByInstanceUUID(Sample.Web01, Wrong))
        ' db01 is powered off, so the guest connection is refused because of the VM's state.
        Dim Off As VMActionResult = Agent.verifyVMGuestConnection(Sample.Db01, New DeviceCredential With {.Username = "root", .Password = "Guest-Pass-25"})
        Assert.False(Off.Status)
        Assert.Contains("not allowed in the current state", Off.StatusText)
    End Sub

    <Fact>
    Public Sub AMissingFileOrDirectoryIsReported()
        Dim Agent = Sample.Agent("guest-missing.example")
        Assert.False(Agent.CheckFileExistInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Temp\none.log").Status)
        ' A missing file gives Nothing for its metadata, not a result with a false status.
        Assert.Null(Agent.getFileInfoFromFileInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Temp\none.log"))
        Assert.False(Agent.CheckDirectoryExistInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Temp\None").Status)
        Assert.False(Agent.DeleteFileInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Temp\none.log").Status)
        ' A program that is not in the guest file tree cannot be run.
        Assert.False(Agent.RunProcessInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Tools\none.exe", "", "").Status)
        ' With the flag False, the missing parent A is not created, so B cannot be made.
        Assert.False(Agent.CreateDirectoryInGuestByInstanceUUID(Sample.Web01, Cred, "C:\Temp\A\B", False).Status)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("50123456-9999-4a1b-9c2d-000000009999")>
    Public Sub AnEmptyOrUnknownUUIDIsReported(UUID As String)
        ' Both an empty UUID and one absent from the sample must be handled without an exception:
        ' each call reports failure or returns Nothing.
        Dim Agent = Sample.Agent("guest-uuid.example")
        Assert.False(Agent.verifyVMGuestConnection(UUID, Cred).Status)
        Assert.False(Agent.CheckFileExistInGuestByInstanceUUID(UUID, Cred, "C:\Temp\app.log").Status)
        Assert.False(Agent.StopRunningProcessInGuestByInstanceUUID(UUID, Cred, 812).Status)
        Assert.Null(Agent.getFileInfoFromFileInGuestByInstanceUUID(UUID, Cred, "C:\Temp\app.log"))
    End Sub
End Class
