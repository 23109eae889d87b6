' Stand-in for a device-driver plug-in (for the kernel's tests and example): a project node the
' device object created, with its node-level actions.

Public Class clsProjectNode
    Implements IPACTwareProjectNodeInt

#Region "Fields"
    Private m_Device As clsDeviceObject
    Private m_Id As String
    Private m_Tagname As String
    Private m_Data As String = ""
    Private m_CatalogueObject As IPACTwareCatalogueNode
    Private m_OnlineState As PACTwareEnumNodeOnlineState = PACTwareEnumNodeOnlineState.Offline
    Private m_ChangeState As PACTwareEnumNodeChangeState = PACTwareEnumNodeChangeState.Unchanged
    ' The tree; changed only under the device object's lock.
    Friend m_Parent As clsProjectNode = Nothing
    Friend m_Children As New List(Of clsProjectNode)
#End Region

#Region "Constructor"
    Friend Sub New(ByVal device As clsDeviceObject, ByVal cataloguenode As IPACTwareCatalogueNode, ByVal tagname As String, ByVal data As String)
        m_Device = device
        m_Id = Guid.NewGuid.ToString("B").ToUpper
        m_CatalogueObject = cataloguenode
        m_Tagname = tagname
        If data IsNot Nothing Then m_Data = data
    End Sub
#End Region

#Region "IPACTwareProjectNode"
    Public ReadOnly Property Id As String Implements IPACTwareDescriptor.Id
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property Tagname As String Implements IPACTwareProjectNode.Tagname
        Get
            Return m_Tagname
        End Get
    End Property

    Public ReadOnly Property Caption As String Implements IPACTwareProjectNode.Caption
        Get
            Return m_Tagname
        End Get
    End Property

    Public ReadOnly Property Visible As Boolean Implements IPACTwareProjectNode.Visible
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property Data As String Implements IPACTwareProjectNode.Data
        Get
            Return m_Data
        End Get
    End Property

    ''' <summary>A snapshot: no node or the one parent.</summary>
    Public ReadOnly Property Parents As ReadOnlyCollection(Of IPACTwareProjectNode) Implements IPACTwareProjectNode.Parents
        Get
            Dim col As New List(Of IPACTwareProjectNode)
            SyncLock m_Device.SyncRoot
                If m_Parent IsNot Nothing Then col.Add(m_Parent)
            End SyncLock
            Return New ReadOnlyCollection(Of IPACTwareProjectNode)(col)
        End Get
    End Property

    ''' <summary>A snapshot of the children, in order.</summary>
    Public ReadOnly Property Children As ReadOnlyCollection(Of IPACTwareProjectNode) Implements IPACTwareProjectNode.Children
        Get
            Dim col As New List(Of IPACTwareProjectNode)
            SyncLock m_Device.SyncRoot
                For Each child As clsProjectNode In m_Children
                    col.Add(child)
                Next
            End SyncLock
            Return New ReadOnlyCollection(Of IPACTwareProjectNode)(col)
        End Get
    End Property

    Public ReadOnly Property CatalogueObject As IPACTwareCatalogueNode Implements IPACTwareProjectNode.CatalogueObject
        Get
            Return m_CatalogueObject
        End Get
    End Property

    Public ReadOnly Property OnlineState As PACTwareEnumNodeOnlineState Implements IPACTwareProjectNode.OnlineState
        Get
            Return m_OnlineState
        End Get
    End Property

    Public ReadOnly Property ChangeState As PACTwareEnumNodeChangeState Implements IPACTwareProjectNode.ChangeState
        Get
            Return m_ChangeState
        End Get
    End Property

    Public Event ChangeStateEvent As EventHandler(Of PACTwareEventBaseArgs) Implements IPACTwareProjectNode.ChangeStateEvent
#End Region

#Region "IPACTwareProjectNodeInt"
    Public Function BeginConnect(ByVal invokeid As String, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareProjectNodeInt.BeginConnect
        Return clsAsyncAction(Of Boolean).Start(AddressOf DoConnect, clsDeviceObject.Delay, callback, state)
    End Function

    Public Function EndConnect(ByVal asyncResult As IAsyncResult) As Boolean Implements IPACTwareProjectNodeInt.EndConnect
        Return clsAsyncAction(Of Boolean).EndAction(asyncResult)
    End Function

    Public Function BeginDisconnect(ByVal invokeid As String, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareProjectNodeInt.BeginDisconnect
        Return clsAsyncAction(Of Boolean).Start(AddressOf DoDisconnect, clsDeviceObject.Delay, callback, state)
    End Function

    Public Function EndDisconnect(ByVal asyncResult As IAsyncResult) As Boolean Implements IPACTwareProjectNodeInt.EndDisconnect
        Return clsAsyncAction(Of Boolean).EndAction(asyncResult)
    End Function

    Public Function BeginUpload(ByVal invokeid As String, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareProjectNodeInt.BeginUpload
        Return clsAsyncAction(Of Boolean).Start(Function() DoTransfer("Upload"), clsDeviceObject.Delay, callback, state)
    End Function

    Public Function EndUpload(ByVal asyncResult As IAsyncResult) As Boolean Implements IPACTwareProjectNodeInt.EndUpload
        Return clsAsyncAction(Of Boolean).EndAction(asyncResult)
    End Function

    Public Function BeginDownload(ByVal invokeid As String, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareProjectNodeInt.BeginDownload
        Return clsAsyncAction(Of Boolean).Start(Function() DoTransfer("Download"), clsDeviceObject.Delay, callback, state)
    End Function

    Public Function EndDownload(ByVal asyncResult As IAsyncResult) As Boolean Implements IPACTwareProjectNodeInt.EndDownload
        Return clsAsyncAction(Of Boolean).EndAction(asyncResult)
    End Function

    Public Function BeginRemove(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareProjectNodeInt.BeginRemove
        Return clsAsyncAction(Of Boolean).Start(Function() m_Device.RemoveNode(Me), clsDeviceObject.Delay, callback, state)
    End Function

    Public Function EndRemove(ByVal asyncResult As IAsyncResult) As Boolean Implements IPACTwareProjectNodeInt.EndRemove
        Return clsAsyncAction(Of Boolean).EndAction(asyncResult)
    End Function
#End Region

#Region "Actions"
    Private Function DoConnect() As Boolean
        SyncLock m_Device.SyncRoot
            If m_Parent IsNot Nothing AndAlso m_Parent.m_OnlineState <> PACTwareEnumNodeOnlineState.Connected Then
                Throw New PWID.Exceptions.PACTwareException("Cannot connect '" & m_Tagname & "': its parent '" & m_Parent.m_Tagname & "' is not connected.")
            End If
            m_OnlineState = PACTwareEnumNodeOnlineState.Connected
        End SyncLock
        Return True
    End Function

    Private Function DoDisconnect() As Boolean
        SyncLock m_Device.SyncRoot
            For Each child As clsProjectNode In m_Children
                If child.m_OnlineState = PACTwareEnumNodeOnlineState.Connected Then
                    Throw New PWID.Exceptions.PACTwareException("Cannot disconnect '" & m_Tagname & "': its child '" & child.m_Tagname & "' is connected.")
                End If
            Next
            m_OnlineState = PACTwareEnumNodeOnlineState.Offline
        End SyncLock
        Return True
    End Function

    ''' <summary>Upload and download: succeed when connected and leave the node's state.</summary>
    Private Function DoTransfer(ByVal action As String) As Boolean
        If m_OnlineState <> PACTwareEnumNodeOnlineState.Connected Then
            Throw New PWID.Exceptions.PACTwareException(action & " of '" & m_Tagname & "' failed: the node is not connected.")
        End If
        Return True
    End Function

    ''' <summary>True when this node or one of its descendants is connected (under the lock).</summary>
    Friend Function IsConnectedTree() As Boolean
        If m_OnlineState = PACTwareEnumNodeOnlineState.Connected Then Return True
        For Each child As clsProjectNode In m_Children
            If child.IsConnectedTree() Then Return True
        Next
        Return False
    End Function

    ''' <summary>Sets the data, marks the node changed and raises ChangeStateEvent.</summary>
    Friend Sub SetData(ByVal data As String)
        SyncLock m_Device.SyncRoot
            m_Data = data
            m_ChangeState = PACTwareEnumNodeChangeState.Changed
        End SyncLock
        RaiseEvent ChangeStateEvent(Me, New PACTwareEventBaseArgs)
    End Sub
#End Region

End Class
