Imports Xunit
Imports System.IO

''' <summary>
''' The console program, started as the README starts it and answered on standard input.
''' </summary>
Public Class ConsoleTests
    ''' <summary>
    ''' Resolving the name once also makes sure the sample copy exists before any process starts.
    ''' </summary>
    Private Shared ReadOnly Server As String = Sample.Server("vcenter.example")

    ''' <summary>
    ''' Runs the built program under mono and wraps each argument in double quotes, so an argument
    ''' with spaces stays one argument. Standard input and output are redirected so a test can
    ''' script the menu and read what it prints. MONO_IOMAP set to "all" lets mono resolve file
    ''' paths case-insensitively and with either slash.
    ''' </summary>
    Private Shared Function Start(ParamArray Arguments() As String) As Process
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "nsvmwaretest.exe") & """ " & String.Join(" ", Arguments.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(Info)
    End Function

    Private Shared Function Run(Input As String, ParamArray Arguments() As String) As String
        Using Program As Process = Start(Arguments)
            ' All input is written and standard input is closed before reading, so the program
            ' reaches end of input after the last answer instead of waiting for more.
            Program.StandardInput.Write(Input)
            Program.StandardInput.Close()
            ' Reading to the end before WaitForExit keeps the program from blocking on a full
            ' output pipe.
            Dim Output As String = Program.StandardOutput.ReadToEnd()
            Program.WaitForExit()
            Return Output
        End Using
    End Function

    Private Shared Function Menu(ParamArray Answers() As String) As String
        ' Joins the answers with line feeds and adds a final one, so Menu("6", x) sends "6", a
        ' line feed, x and a line feed. It also supplies the correct server, user and password.
        Return Run(String.Join(vbLf, Answers) & vbLf, Server, Sample.User, Sample.Password)
    End Function

    <Fact>
    Public Sub WrongArgumentCountPrintsUsage()
        ' With only two arguments the program prints its usage line and never reaches the menu.
        Dim Output As String = Run("", Server, Sample.User)
        Assert.Contains("nsvmwaretest <vcenter server> <username> <password>", Output)
        Assert.DoesNotContain("Choose which action", Output)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        ' The server and user are correct, but the password is not.
        Dim Output As String = Run("", Server, Sample.User, "wrong")
        Assert.Contains("Failed to connect to server", Output)
        Assert.Contains("incorrect user name or password", Output)
    End Sub

    <Fact>
    Public Sub UnknownServerIsRefused()
        ' No sample copy exists under this name, so the connection cannot be made.
        Dim Output As String = Run("", "nowhere.example", Sample.User, Sample.Password)
        Assert.Contains("Failed to connect to server", Output)
        Assert.Contains("Failed to connect to nowhere.example", Output)
    End Sub

    <Theory>
    <InlineData("1")>
    <InlineData("9")>
    Public Sub ListsHosts(Choice As String)
        ' Choices 1 and 9 both print the host listing. Each line gives the name, an address, the
        ' name again, the power state, the moref and the host UUID.
        Dim Output As String = Menu(Choice)
        Assert.Contains("esx01.example 192.0.2.11 esx01.example poweredOn host-10 " & Sample.Esx01, Output)
        Assert.Contains("esx02.example 192.0.2.12 esx02.example poweredOn host-12 4c4c4544-0012-3510-8052-b4c04f4b3132", Output)
    End Sub

    <Fact>
    Public Sub ListsVMs()
        Dim Output As String = Menu("2")
        Assert.Contains("Name web01" & Environment.NewLine & "Power State poweredOn", Output)
        Assert.Contains("InstanceUUID " & Sample.App01 & Environment.NewLine & "IP 192.0.2.22", Output)
        Assert.Contains("Name db01" & Environment.NewLine & "Power State poweredOff", Output)
        ' Link-local IPv6 addresses must be left out of the VM listing.
        Assert.DoesNotContain("fe80::", Output)
    End Sub

    <Fact>
    Public Sub ListsSnapshotTrees()
        Dim Output As String = Menu("3")
        Assert.Contains("SnapshotName : Before patch", Output)
        ' These labels keep the program's own spelling and must match it exactly.
        Assert.Contains("Snaphot Moref : snapshot-102" & Environment.NewLine & "Parrent Snapshot Moref : snapshot-101", Output)
        ' The snapshot age depends on when the test runs, so only the shape of the text is
        ' matched.
        Assert.Matches("Snapshot Time \d+ days \d+ hours \d+ minutes \d+ seconds", Output)
    End Sub

    <Fact>
    Public Sub ListsDatacenters()
        Assert.Contains("Datacenter : Datacenter1", Menu("4"))
    End Sub

    <Fact>
    Public Sub ListsClusters()
        Dim Output As String = Menu("5")
        Assert.Contains("Cluster : Cluster1" & Environment.NewLine & "Hosts : 2", Output)
        Assert.Contains("CPU : 57600 Used CPU : 6400", Output)
        Assert.Contains("Memory : 128 GB Used Memory  8 GB", Output)
        ' Uses a separate server copy because its inventory file is rewritten below. Without the
        ' Singleline option, the pattern removes text from the opening Summary tag to the last
        ' closing one on the same line.
        Dim NoSummary As String = Sample.Server("cluster-nosummary.example")
        Dim Inventory As String = Path.Combine(Sample.Root, NoSummary, "inventory.xml")
        File.WriteAllText(Inventory, Text.RegularExpressions.Regex.Replace(File.ReadAllText(Inventory), "<Summary><TotalCpu>.*</Summary>", ""))
        Using Program As Process = Start(NoSummary, Sample.User, Sample.Password)
            Program.StandardInput.WriteLine("5")
            Program.StandardInput.Close()
            Program.StandardOutput.ReadToEnd()
            Program.WaitForExit()
            ' Only the exit code is checked: a cluster with no summary must not make the program
            ' fail.
            Assert.Equal(0, Program.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub FindsVMByIP()
        ' Choice 6 is followed by the address to search for, and only the matching VM is printed.
        Dim Output As String = Menu("6", "192.0.2.22")
        Assert.Contains("Name app01", Output)
        Assert.DoesNotContain("Name web01", Output)
    End Sub

    <Fact>
    Public Sub FindsVMByInstanceUUID()
        ' Choice 7 is followed by the UUID. db01 is powered off, so its guest state reads
        ' notRunning.
        Dim Output As String = Menu("7", Sample.Db01)
        Assert.Contains("Name db01" & Environment.NewLine & "Guest State notRunning", Output)
        Assert.DoesNotContain("Name app01", Output)
    End Sub

    <Fact>
    Public Sub ListsVMsWhoseToolsAreOldThenUpgradesOne()
        ' Choice 8 lists the VMs whose tools are out of date, only app01 here, and then asks for a
        ' UUID to upgrade.
        Dim Output As String = Menu("8", Sample.App01)
        Assert.Contains("Name app01 " & Sample.App01, Output)
        Assert.DoesNotContain("Name web01", Output)
        Assert.Contains("Update VMTools by Instance UUID", Output)
    End Sub

    <Fact>
    Public Sub ListsHostSensors()
        Dim Output As String = Menu("10")
        Assert.Contains("Fan 1 fan 480000 RPM Green", Output)
        Assert.Contains("Power Supply 2 power 0 Watts Red", Output)
    End Sub

    <Fact>
    Public Sub CountsHostSensorsByColour()
        Dim Output As String = Menu("11")
        ' Gives the counts for the two hosts: one has three green sensors, and the other has one
        ' green, one yellow and one red.
        Assert.Contains("Green 3 Yellow=0 Red=0 Unknown=0", Output)
        Assert.Contains("Green 1 Yellow=1 Red=1 Unknown=0", Output)
    End Sub

    <Fact>
    Public Sub ListsSensorsThatAreNotGreen()
        Dim Output As String = Menu("12")
        Assert.Contains("Fan 3 fan 120000 RPM Yellow", Output)
        Assert.Contains("Power Supply 2 power 0 Watts Red", Output)
        ' Only the text from the first menu prompt onward is searched, and none of it may name a
        ' green sensor.
        Assert.DoesNotContain("Green", Output.Substring(Output.IndexOf("Choose which action")))
    End Sub

    <Fact>
    Public Sub PollsHostPerformance()
        ' Choice 13 keeps polling and never returns to the menu. The test reads line by line until
        ' two memory lines have arrived and then kills the process instead of waiting for it to
        ' exit.
        Using Program As Process = Start(Server, Sample.User, Sample.Password)
            Program.StandardInput.WriteLine("13")
            Dim Lines As New List(Of String)
            While Lines.Where(Function(l) l.StartsWith("[Mem Used")).Count() < 2
                Lines.Add(Program.StandardOutput.ReadLine())
            End While
            Program.Kill()
            Assert.Contains("CPU 25", Lines)
            ' Two successive samples. 24 GB used of 64 GB is 37.5%, printed as 38%. 48 GB of 64 GB
            ' is 75%.
            Assert.Contains("[Mem Used : 24 GB] [Mem Free : 40 GB] [Mem Used % : 38%] [Mem Free % : 62] Loss : 0", Lines)
            Assert.Contains("[Mem Used : 48 GB] [Mem Free : 16 GB] [Mem Used % : 75%] [Mem Free % : 25] Loss : 0", Lines)
        End Using
    End Sub

    <Fact>
    Public Sub UnknownChoiceIsRefused()
        ' 14 is beyond the last menu entry.
        Assert.Contains("Wrong choice", Menu("14"))
    End Sub
End Class
