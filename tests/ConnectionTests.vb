Imports Xunit
Imports FGGeneral
Imports nsvmwaretest

''' <summary>
''' One infrastructure's connection, and the shared list of them.
''' </summary>
Public Class ConnectionTests

    ''' <summary>
    ''' Builds a connection with only its infrastructure configuration set. The shared-list test
    ''' checks duplicates by ID alone, so two entries can share an ID while their hostnames differ.
    ''' </summary>
    Private Shared Function Connection(ID As String, Hostname As String) As vmInfrastructureConnection
        Return New vmInfrastructureConnection With {.Infrastructure = New vmInfrastructureConfiguration With {.vmInfrastructureID = ID, .Hostname = Hostname}}
    End Function

    <Fact>
    Public Sub InitConnectsToTheSampleServer()
        ' Sample.Server copies the sample inventory under this name before Init runs, so Init
        ' finds a server. The sample holds two hosts, which gives the count of two.
        Dim Example As vmInfrastructureConnection = Connection("infra-1", Sample.Server("vcenter.example"))
        Example.Init()
        Assert.True(Example.ConnectionState)
        Assert.Equal(2, Example.vmAgent.getAllHosts().Count)
        ' No sample copy exists for this name, so Init fails and ConnectionState stays false.
        Dim Unknown As vmInfrastructureConnection = Connection("infra-2", "nowhere.example")
        Unknown.Init()
        Assert.False(Unknown.ConnectionState)
    End Sub

    <Fact>
    Public Sub TheSharedListTakesEachInfrastructureOnce()
        ' The list is shared by every test, so it is cleared first to make the counts below exact.
        vmInfrastructureConnections.vmInfrastructureConnectionList.Clear()
        Assert.True(vmInfrastructureConnections.vmInfrastructure_AddConnection(Connection("infra-1", "vcenter.example")))
        Assert.True(vmInfrastructureConnections.vmInfrastructure_AddConnection(Connection("infra-2", "vcenter2.example")))
        ' A repeated ID is refused even with a different hostname.
        Assert.False(vmInfrastructureConnections.vmInfrastructure_AddConnection(Connection("infra-1", "vcenter3.example")))
        Assert.Equal(2, vmInfrastructureConnections.vmInfrastructure_ConnectionCount())
        Assert.True(vmInfrastructureConnections.vmInfrastructure_RemoveConnection("infra-1"))
        ' Removing an ID that is not in the list returns false and leaves the list unchanged.
        Assert.False(vmInfrastructureConnections.vmInfrastructure_RemoveConnection("infra-9"))
        Assert.Equal({"infra-2"}, vmInfrastructureConnections.vmInfrastructureConnectionList.Select(Function(c) c.Infrastructure.vmInfrastructureID))
    End Sub
End Class
