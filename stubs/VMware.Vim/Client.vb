' Stand-in for VMware's vSphere SDK (VMware.Vim.dll) and the vCenter server behind it:
' the client, its session and the views every call goes through. The server is in-process,
' see Server.vb.
Imports System.Collections.Specialized
Imports System.Reflection

Public Enum CommunicationProtocol
    HTTPS
End Enum

Public Class VimException
    Inherits Exception
    Public Sub New(Message As String)
        MyBase.New(Message)
    End Sub
End Class

Public Class ManagedObjectReference
    <Xml.Serialization.XmlAttribute> Public Property Type As String
    <Xml.Serialization.XmlAttribute> Public Property Value As String

    Public Sub New()
    End Sub
    Public Sub New(Type As String, Value As String)
        Me.Type = Type
        Me.Value = Value
    End Sub
    Public Overrides Function ToString() As String
        Return Type & "-" & Value
    End Function
End Class

Public Class UserSession
    Public Property Key As String
    Public Property UserName As String
    Public Property LoginTime As Date
End Class

Public Class ServiceContent
    Public Property RootFolder As New ManagedObjectReference("Folder", "group-d1")
    Public Property SessionManager As New ManagedObjectReference("SessionManager", "SessionManager")
    Public Property EventManager As New ManagedObjectReference("EventManager", "EventManager")
    Public Property PerfManager As New ManagedObjectReference("PerformanceManager", "PerfMgr")
    Public Property GuestOperationsManager As New ManagedObjectReference("GuestOperationsManager", "guestOperationsManager")
End Class

Public Interface VimClient
    ReadOnly Property ServiceContent As ServiceContent
    Sub Logout()
    Sub Disconnect()
End Interface

Public Class VimClientImpl
    Implements VimClient

    Private _Server As StandInServer
    Private _Session As UserSession
    Private _ServiceContent As ServiceContent

    Public ReadOnly Property ServiceContent As ServiceContent Implements VimClient.ServiceContent
        Get
            Return _ServiceContent
        End Get
    End Property

    ''' <summary>
    ''' Opens the server's state; a server without a folder under VIM_STANDIN_DIR does not
    ''' answer. A new connection starts without a session.
    ''' </summary>
    Public Function Connect(Server As String, Protocol As CommunicationProtocol, Port As Integer) As ServiceContent
        _Server = StandInServer.Open(Server)
        _Session = Nothing
        _ServiceContent = New ServiceContent
        Return _ServiceContent
    End Function

    Public Function Login(Username As String, Password As String) As UserSession
        If _Server Is Nothing Then Throw New VimException("Not connected to a server")
        _Session = _Server.Login(Username, Password)
        Return _Session
    End Function

    Public Sub Logout() Implements VimClient.Logout
        Dim Server As StandInServer = RequireSession()
        SyncLock Server
            Server.Sessions.Remove(_Session)
        End SyncLock
        _Session = Nothing
    End Sub

    Public Sub Disconnect() Implements VimClient.Disconnect
        If _Server Is Nothing Then Throw New VimException("Not connected to a server")
        _Server = Nothing
        _Session = Nothing
    End Sub

    ''' <summary>
    ''' The server this client is logged in to; throws when it is not connected or its session
    ''' has ended.
    ''' </summary>
    Friend Function RequireSession() As StandInServer
        If _Server Is Nothing Then Throw New VimException("Not connected to a server")
        SyncLock _Server
            If _Session Is Nothing OrElse Not _Server.Sessions.Contains(_Session) Then Throw New VimException("The session is not authenticated.")
        End SyncLock
        Return _Server
    End Function

    Friend ReadOnly Property UserName As String
        Get
            Return _Session.UserName
        End Get
    End Property

    ''' <summary>
    ''' Views of the entities of ViewType whose every filter entry matches, or Nothing. A filter
    ''' key is a dotted property path; the value must equal the whole property ignoring case (a
    ''' reference compares its Value).
    ''' </summary>
    Public Function FindEntityViews(ViewType As Type, BeginEntity As ManagedObjectReference, Filter As NameValueCollection, Properties As String()) As List(Of EntityViewBase)
        Dim Server As StandInServer = RequireSession()
        Dim Found As New List(Of EntityViewBase)
        SyncLock Server
            For Each Entity As EntityViewBase In Server.Entities.Where(Function(e) ViewType.IsInstanceOfType(e))
                If Filter Is Nothing OrElse Filter.AllKeys.All(Function(Key) Matches(Entity, Key, Filter(Key))) Then
                    Found.Add(Entity.View(Me))
                End If
            Next
        End SyncLock
        If Found.Count = 0 Then Return Nothing
        Return Found
    End Function

    Private Shared Function Matches(Entity As Object, PropertyPath As String, Wanted As String) As Boolean
        Dim Current As Object = Entity
        For Each Name As String In PropertyPath.Split("."c)
            Dim Member As PropertyInfo = Current.GetType().GetProperty(Name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If Member Is Nothing Then Return False
            Current = Member.GetValue(Current)
            If Current Is Nothing Then Return False
        Next
        Dim Text As String = If(TypeOf Current Is ManagedObjectReference, DirectCast(Current, ManagedObjectReference).Value, Current.ToString())
        Return String.Equals(Text, Wanted, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

''' <summary>
''' A client-side view of one server object.
''' </summary>
Public Class ViewBase
    <Xml.Serialization.XmlIgnore> Public Property Client As VimClient
    Public Property MoRef As ManagedObjectReference

    Public Sub New()
    End Sub
    Public Sub New(Client As VimClient, MoRef As ManagedObjectReference)
        Me.Client = Client
        Me.MoRef = MoRef
    End Sub

    ''' <summary>
    ''' The views read the server when they are asked, so there is nothing to load.
    ''' </summary>
    Public Sub UpdateViewData()
    End Sub

    Friend Function Server() As StandInServer
        Return DirectCast(Client, VimClientImpl).RequireSession()
    End Function
End Class

''' <summary>
''' An inventory entity. FindEntityViews hands out copies taken at the time of the call, as
''' a view holds what the server had when it was read.
''' </summary>
Public Class EntityViewBase
    Inherits ViewBase
    Public Property Name As String

    Friend Function View(Client As VimClient) As EntityViewBase
        Dim Serializer As New Xml.Serialization.XmlSerializer(Me.GetType())
        Using Buffer As New IO.MemoryStream
            Serializer.Serialize(Buffer, Me)
            Buffer.Position = 0
            Dim Copy As EntityViewBase = Serializer.Deserialize(Buffer)
            Copy.Client = Client
            Return Copy
        End Using
    End Function
End Class
