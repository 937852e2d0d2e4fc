Imports Xunit
Imports System.IO
Imports FGGeneral
Imports nsvmware

''' <summary>
''' The sample vCenter, copied once per run into a temp folder that VIM_STANDIN_DIR points at.
''' Each server name gets its own copy, so a test that changes a server's state takes a name
''' of its own.
''' </summary>
Public Module Sample
    Public Const User As String = "administrator@vsphere.local"
    Public Const Password As String = "<password>"
    Public Const Web01 As String = "50123456-0018-4a1b-9c2d-000000000018"
    Public Const App01 As String = "50123456-0021-4a1b-9c2d-000000000021"
    Public Const Db01 As String = "50123456-0025-4a1b-9c2d-000000000025"
    Public Const Esx01 As String = "4c4c4544-0010-3510-8052-b4c04f4b3130"

    Public ReadOnly Root As String = CreateRoot()

    Private Function CreateRoot() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "vcenter-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("VIM_STANDIN_DIR", Folder)
        Return Folder
    End Function

    ''' <summary>A copy of the sample under this server name, made on first use.</summary>
    Public Function Server(Name As String) As String
        SyncLock Root
            If Not Directory.Exists(Path.Combine(Root, Name)) Then
                Directory.CreateDirectory(Path.Combine(Root, Name))
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "vcenter", "vcenter.example", "inventory.xml"), Path.Combine(Root, Name, "inventory.xml"))
            End If
        End SyncLock
        Return Name
    End Function

    ''' <summary>
    ''' Writes a file into a VM's guest file system on the server; the path is relative to the
    ''' guest's root, e.g. "C/Temp/app.log".
    ''' </summary>
    Public Function GuestFile(ServerName As String, InstanceUUID As String, RelativePath As String, Content As Byte()) As String
        Dim Local As String = Path.Combine(Root, ServerName, "guests", InstanceUUID, RelativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(Local))
        File.WriteAllBytes(Local, Content)
        Return Local
    End Function

    ''' <summary>What the action writes to the debug output.</summary>
    Public Function DebugOutput(Action As Action) As String
        Dim Writer As New StringWriter
        Dim Listener As New TextWriterTraceListener(Writer)
        Trace.Listeners.Add(Listener)
        Try
            Action()
        Finally
            Trace.Listeners.Remove(Listener)
        End Try
        Return Writer.ToString()
    End Function

    ''' <summary>An agent logged in to a fresh copy of the sample under this server name.</summary>
    Public Function Agent(ServerName As String) As VMwareAgent
        Dim NewAgent As New VMwareAgent
        Assert.True(NewAgent.Login(Server(ServerName), New DeviceCredential With {.Username = User, .Password = Password}), NewAgent.StatusMessage)
        Return NewAgent
    End Function
End Module
