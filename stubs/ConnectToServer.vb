' Stand-in for the management server's client (ConnectToServer). The management server
' commands other machines and is not rebuilt: no management server can be reached here, so
' ConnectToServerWithChannel leaves mgr as Nothing, which its callers check or catch.
Imports FGGeneral

''' <summary>
''' The management server's calls that Module1 makes.
''' </summary>
Public Interface IManagementServer
    Function vm_getAllvmInfrastructureConfigurations() As List(Of vmInfrastructureConfiguration)
    Function vm_DiscoverVMsFromVirtualInfrastructureConnection(vmInfrastructureID As String, Filter As String) As List(Of vmGuest)
    Function vm_DiscoverHostsFromVirtualInfrastructureConnection(vmInfrastructureID As String) As List(Of vmHost)
    Function vm_getInfrastructureDeviceByInstanceUUID(InstanceUUID As String) As vmInfrastructureDevice
    Function vm_checkIfExistInfrastructureDeviceByInstanceUUID(InstanceUUID As String) As Boolean
    Sub vm_AddInfrastructureDevice(Device As vmInfrastructureDevice)
    Sub vm_UpdatevmInfrastructureDeviceByInstanceUUIDAndInfrastructureID(Device As vmInfrastructureDevice)
    Function vm_checkIfExistInfrastructureHostByInstanceUUID(InstanceUUID As String) As Boolean
    Sub vm_AddInfrastructureHost(Host As vmInfrastructureHost)
    Sub vm_UpdatevmInfrastructureHostByInstanceUUIDAndInfrastructureID(Host As vmInfrastructureHost)
    Function GetDeviceCredential(DeviceCredentialID As String) As DeviceCredential
    Function vm_checkIfDirExistInvmGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Path As String, Cred As DeviceCredential) As VMActionResult
    Function vm_checkIfFileExistInvmGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Path As String, Cred As DeviceCredential) As VMActionResult
    Function vm_createDirectoryInvmGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Path As String, CreateParentDirectories As Boolean, Cred As DeviceCredential) As VMActionResult
    Function vm_deleteDirectoryInvmGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Path As String, Recursive As Boolean, Cred As DeviceCredential) As VMActionResult
    Function vm_UploadFilesToGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Files As List(Of String), PathInGuest As String, Cred As DeviceCredential) As VMActionResult
    Function vm_RunProcessInGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Cred As DeviceCredential, Path As String, Arguments As String, WorkingDirectory As String) As VMActionResult
    Function vm_checkIfExistRunningProcessInguestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Cred As DeviceCredential, ProcessName As String) As VMActionResult
    Function vm_checkIfExistRunningProcessIDInguestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, Cred As DeviceCredential, ProcessID As Long) As VMActionResult
    Function vm_StartWindowsServiceInvmGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, ServiceName As String, Cred As DeviceCredential) As VMActionResult
    Function vm_StopWindowsServiceInvmGuestByInstanceUUID(vmInfrastructureID As String, InstanceUUID As String, ServiceName As String, Cred As DeviceCredential) As VMActionResult
End Interface

Public Class ConnectToServer
    Public Shared mgr As IManagementServer

    Public Shared Sub ConnectToServerWithChannel(Server As String, Username As String, Password As String, Port As Integer, ChannelPort As Integer)
        mgr = Nothing
    End Sub
End Class
