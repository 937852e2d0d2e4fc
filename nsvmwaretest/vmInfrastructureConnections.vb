' Tracks VMware infrastructure logins in one shared, process-wide list. A
' vmInfrastructureConnection holds an infrastructure configuration, creates an agent in Init, and
' records whether the login succeeded. Infrastructure must be set before Init is called. The
' shared class adds a connection only when its infrastructure ID is not already listed, removes
' every entry with a given ID, and reports how many are held.
Imports nsvmware
Public Class vmInfrastructureConnection
    Public Infrastructure As FGGeneral.vmInfrastructureConfiguration
    Public vmAgent As VMwareAgent

    Private _ConnectionState As Boolean
    Public ReadOnly Property ConnectionState As Boolean
        Get
            Return _ConnectionState
        End Get
    End Property

    Sub Init()
        Try
            Dim Cred As New FGGeneral.DeviceCredential
            Cred.Username = "administrator@vsphere.local"
            Cred.Password = "<password>"

            vmAgent = New VMwareAgent
            ' ConnectionState holds only the Login result, and any exception, including a missing
            ' Infrastructure, leaves it False.
            _ConnectionState = vmAgent.Login(Infrastructure.Hostname, Cred)

        Catch ex As Exception
            _ConnectionState = False
        End Try
    End Sub
End Class

Public Class vmInfrastructureConnections
    Public Shared vmInfrastructureConnectionList As New List(Of vmInfrastructureConnection)

    Shared Function vmInfrastructure_AddConnection(vmConnection As vmInfrastructureConnection) As Boolean
        Try
            ' Duplicate IDs are rejected so each ID is added at most once. An exception falls
            ' through the Try, so the function returns False.
            If checkIfInfrastructureIDExist(vmConnection.Infrastructure.vmInfrastructureID) Then Return False
            vmInfrastructureConnectionList.Add(vmConnection)
            Return True
        Catch ex As Exception

        End Try
    End Function

    Shared Function vmInfrastructure_RemoveConnection(vmInfrastructureID As String) As Boolean
        Try
            If Not checkIfInfrastructureIDExist(vmInfrastructureID) Then Return False
            ' RemoveAll deletes every match, so duplicates placed directly into the public list
            ' also go.
            vmInfrastructureConnectionList.RemoveAll(Function(c) c.Infrastructure.vmInfrastructureID = vmInfrastructureID)
            Return True
        Catch ex As Exception

        End Try
    End Function

    Shared Function vmInfrastructure_ConnectionCount() As Integer
        Try
            Return vmInfrastructureConnectionList.Count
        Catch ex As Exception
        End Try
    End Function

    Private Shared Function checkIfInfrastructureIDExist(vmInfrastructureID As String) As Boolean
        Try
            For Each vmConnection In vmInfrastructureConnectionList
                ' The loop stops at the first match. An exception, such as a listed connection
                ' with no Infrastructure, counts as not found.
                If vmConnection.Infrastructure.vmInfrastructureID = vmInfrastructureID Then Return True
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function


End Class
