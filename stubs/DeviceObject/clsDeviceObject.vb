' Stand-in for a device-driver plug-in (for the kernel's tests and example): the device object
' the kernel loads, with its fixed catalogue and the project nodes it creates.

Public Class clsDeviceObject
    Implements IPACTwareDeviceInt

#Region "Constants"
    Public Const DeviceObjectId As String = "{24D40D91-6CAD-4053-B42F-A2A92CFA88C6}"
    Public Const CatalogueIdHARTCommunication As String = "{B349116D-8646-4C6D-9B38-916FBA86594D}"
    Public Const CatalogueIdGateway As String = "{214E4228-13ED-40EB-A142-F5BEFF5BCFE0}"
    Public Const CatalogueIdHARTDeviceA As String = "{FE5B4E79-2A74-45FC-80FA-8429A7299507}"
    Public Const CatalogueIdHARTDeviceB As String = "{9DABDC0D-4C9A-4243-A124-6D17DEEC02D1}"
    Public Const CatalogueIdProfibusDevice As String = "{9AB70CCA-1BCB-470E-99F3-84622854293F}"
#End Region

#Region "Fields"
    Private Shared m_Delay As Integer = 0
    Private m_Lock As New Object
    Private m_CatalogueNodes As ReadOnlyCollection(Of IPACTwareCatalogueNode)
    Private m_Counter As Integer = 0
#End Region

#Region "Constructor"
    Public Sub New()
        Dim hart As New PACTwareProtocol("HART")
        Dim profibus As New PACTwareProtocol("Profibus")
        Dim none() As PACTwareProtocol = {}
        Dim project() As PACTwareEnumDeviceUseCase = {PACTwareEnumDeviceUseCase.Project}
        Dim exchange() As PACTwareEnumDeviceUseCase = {PACTwareEnumDeviceUseCase.Project, PACTwareEnumDeviceUseCase.ExchangeDevice}

        Dim col As New List(Of IPACTwareCatalogueNode)
        col.Add(New clsCatalogueNode(Me, CatalogueIdHARTCommunication, "HART Communication", "DeviceObject.HARTCommunication", none, {hart}, project))
        col.Add(New clsCatalogueNode(Me, CatalogueIdGateway, "HART-Profibus Gateway", "DeviceObject.Gateway", {hart}, {profibus}, project))
        col.Add(New clsCatalogueNode(Me, CatalogueIdHARTDeviceA, "HART Device A", "DeviceObject.HARTDeviceA", {hart}, none, exchange))
        col.Add(New clsCatalogueNode(Me, CatalogueIdHARTDeviceB, "HART Device B", "DeviceObject.HARTDeviceB", {hart}, none, exchange))
        col.Add(New clsCatalogueNode(Me, CatalogueIdProfibusDevice, "Profibus Device", "DeviceObject.ProfibusDevice", {profibus}, none, project))
        m_CatalogueNodes = New ReadOnlyCollection(Of IPACTwareCatalogueNode)(col)
    End Sub
#End Region

#Region "Public settings and actions"
    ''' <summary>Delay in ms before each Begin action completes (default 0), for slow tests.</summary>
    Public Shared Property Delay As Integer
        Get
            Return m_Delay
        End Get
        Set(ByVal value As Integer)
            m_Delay = value
        End Set
    End Property

    ''' <summary>The driver moves a node on its own: re-parents it and raises MovedNodeEvent.</summary>
    Public Sub MoveNode(ByVal node As IPACTwareProjectNode, ByVal newparent As IPACTwareProjectNode)
        Dim moved As clsProjectNode = ToNode(node)
        Dim oldparent As clsProjectNode = Reparent(moved, ToNode(newparent))
        RaiseEvent MovedNodeEvent(Me, New PACTwareEventActionMoveProjectNodeArgs("", True, Nothing, moved, oldparent, newparent))
    End Sub

    ''' <summary>The driver changes a node's data on its own: the node becomes Changed and raises ChangeStateEvent.</summary>
    Public Sub SetNodeData(ByVal node As IPACTwareProjectNode, ByVal data As String)
        ToNode(node).SetData(data)
    End Sub
#End Region

#Region "IPACTwareDevice"
    Public ReadOnly Property Id As String Implements IPACTwareDescriptor.Id
        Get
            Return DeviceObjectId
        End Get
    End Property

    Public ReadOnly Property CatalogueNodes As ReadOnlyCollection(Of IPACTwareCatalogueNode) Implements IPACTwareDevice.CatalogueNodes
        Get
            Return m_CatalogueNodes
        End Get
    End Property
#End Region

#Region "IPACTwareDeviceInt"
    Public Event CreatedNodeEvent As EventHandler(Of PACTwareEventProjectNodeArgs) Implements IPACTwareDeviceInt.CreatedNodeEvent
    Public Event DeletedNodeEvent As EventHandler(Of PACTwareEventProjectNodeArgs) Implements IPACTwareDeviceInt.DeletedNodeEvent
    Public Event MovedNodeEvent As EventHandler(Of PACTwareEventActionMoveProjectNodeArgs) Implements IPACTwareDeviceInt.MovedNodeEvent

    Public Function BeginCreateNode(ByVal parent As IPACTwareProjectNode, ByVal cataloguenode As IPACTwareCatalogueNode, ByVal triggersetdeviceaddress As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareDeviceInt.BeginCreateNode
        Return clsAsyncAction(Of IPACTwareProjectNode).Start(Function() CreateNode(parent, cataloguenode, Nothing, ""), Delay, callback, state)
    End Function

    Public Function EndCreateNode(ByVal asyncResult As IAsyncResult) As IPACTwareProjectNode Implements IPACTwareDeviceInt.EndCreateNode
        Return clsAsyncAction(Of IPACTwareProjectNode).EndAction(asyncResult)
    End Function

    Public Function BeginCreateNodeFromClipboard(ByVal parent As IPACTwareProjectNode, ByVal clipboardnode As IPACTwareClipboardNode, ByVal isparent As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareDeviceInt.BeginCreateNodeFromClipboard
        Return clsAsyncAction(Of IPACTwareProjectNode).Start(Function()
                                                                 If clipboardnode Is Nothing Then
                                                                     Throw New PWID.Exceptions.PACTwareException("No clipboard node to create a project node from.")
                                                                 End If
                                                                 Return CreateNode(parent, clipboardnode.CatalogueObject, clipboardnode.Tagname, clipboardnode.Data)
                                                             End Function, Delay, callback, state)
    End Function

    Public Function EndCreateNodeFromClipboard(ByVal asyncResult As IAsyncResult) As IPACTwareProjectNode Implements IPACTwareDeviceInt.EndCreateNodeFromClipboard
        Return clsAsyncAction(Of IPACTwareProjectNode).EndAction(asyncResult)
    End Function

    Public Function BeginExchangeProjectNode(ByVal node As IPACTwareProjectNode, ByVal cataloguenode As IPACTwareCatalogueNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareDeviceInt.BeginExchangeProjectNode
        Return clsAsyncAction(Of IPACTwareProjectNode).Start(Function() ExchangeNode(node, cataloguenode), Delay, callback, state)
    End Function

    Public Function EndExchangeProjectNode(ByVal asyncResult As IAsyncResult) As IPACTwareProjectNode Implements IPACTwareDeviceInt.EndExchangeProjectNode
        Return clsAsyncAction(Of IPACTwareProjectNode).EndAction(asyncResult)
    End Function

    ''' <summary>Re-parents without an event: the kernel raises its own.</summary>
    Public Function BeginMoveNode(ByVal node As IPACTwareProjectNode, ByVal newparent As IPACTwareProjectNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareDeviceInt.BeginMoveNode
        Return clsAsyncAction(Of Boolean).Start(Function()
                                                    Reparent(ToNode(node), ToNode(newparent))
                                                    Return True
                                                End Function, Delay, callback, state)
    End Function

    Public Function EndMoveNode(ByVal asyncResult As IAsyncResult) As Boolean Implements IPACTwareDeviceInt.EndMoveNode
        Return clsAsyncAction(Of Boolean).EndAction(asyncResult)
    End Function
#End Region

#Region "Tree"
    ''' <summary>The one lock that guards the tree of this device object's nodes.</summary>
    Friend ReadOnly Property SyncRoot As Object
        Get
            Return m_Lock
        End Get
    End Property

    ''' <summary>Creates a node under parent (root when Nothing) and raises CreatedNodeEvent.
    ''' A tagname of Nothing gives the catalogue name plus a running number.</summary>
    Private Function CreateNode(ByVal parent As IPACTwareProjectNode, ByVal cataloguenode As IPACTwareCatalogueNode, ByVal tagname As String, ByVal data As String) As IPACTwareProjectNode
        If cataloguenode Is Nothing Then
            Throw New PWID.Exceptions.PACTwareException("No catalogue node to create a project node from.")
        End If
        Dim parentnode As clsProjectNode = ToNode(parent)
        Dim node As clsProjectNode
        SyncLock m_Lock
            If tagname Is Nothing Then
                m_Counter += 1
                tagname = cataloguenode.Name & "_" & m_Counter.ToString
            End If
            node = New clsProjectNode(Me, cataloguenode, tagname, data)
            Attach(node, parentnode, -1)
        End SyncLock
        RaiseEvent CreatedNodeEvent(Me, New PACTwareEventProjectNodeArgs(node))
        Return node
    End Function

    ''' <summary>Replaces node by a new node of cataloguenode's type in the same place, with the
    ''' same tag, data and children; raises CreatedNodeEvent (new) and DeletedNodeEvent (old).</summary>
    Private Function ExchangeNode(ByVal node As IPACTwareProjectNode, ByVal cataloguenode As IPACTwareCatalogueNode) As IPACTwareProjectNode
        Dim oldnode As clsProjectNode = ToNode(node)
        If oldnode Is Nothing OrElse cataloguenode Is Nothing Then
            Throw New PWID.Exceptions.PACTwareException("Exchange needs a project node and a catalogue node.")
        End If
        Dim newnode As clsProjectNode
        SyncLock m_Lock
            newnode = New clsProjectNode(Me, cataloguenode, oldnode.Tagname, oldnode.Data)
            Dim parent As clsProjectNode = oldnode.m_Parent
            Dim index As Integer = -1
            If parent IsNot Nothing Then index = parent.m_Children.IndexOf(oldnode)
            Detach(oldnode)
            Attach(newnode, parent, index)
            For Each child As clsProjectNode In oldnode.m_Children
                child.m_Parent = newnode
                newnode.m_Children.Add(child)
            Next
            oldnode.m_Children.Clear()
        End SyncLock
        RaiseEvent CreatedNodeEvent(Me, New PACTwareEventProjectNodeArgs(newnode))
        RaiseEvent DeletedNodeEvent(Me, New PACTwareEventProjectNodeArgs(oldnode))
        Return newnode
    End Function

    ''' <summary>Removes node and its descendants (fails when one of them is connected) and raises
    ''' DeletedNodeEvent for each, children before their parent.</summary>
    Friend Function RemoveNode(ByVal node As clsProjectNode) As Boolean
        Dim removed As New List(Of clsProjectNode)
        SyncLock m_Lock
            If node.IsConnectedTree() Then
                Throw New PWID.Exceptions.PACTwareException("Cannot remove '" & node.Tagname & "': the node or one of its children is connected.")
            End If
            Detach(node)
            CollectChildrenFirst(node, removed)
        End SyncLock
        For Each n As clsProjectNode In removed
            RaiseEvent DeletedNodeEvent(Me, New PACTwareEventProjectNodeArgs(n))
        Next
        Return True
    End Function

    Private Sub CollectChildrenFirst(ByVal node As clsProjectNode, ByVal col As List(Of clsProjectNode))
        For Each child As clsProjectNode In node.m_Children
            CollectChildrenFirst(child, col)
        Next
        col.Add(node)
    End Sub

    ''' <summary>Moves node under newparent (root when Nothing); returns the old parent.</summary>
    Private Function Reparent(ByVal node As clsProjectNode, ByVal newparent As clsProjectNode) As clsProjectNode
        If node Is Nothing Then
            Throw New PWID.Exceptions.PACTwareException("No project node to move.")
        End If
        Dim oldparent As clsProjectNode
        SyncLock m_Lock
            Dim p As clsProjectNode = newparent
            While p IsNot Nothing
                If p Is node Then
                    Throw New PWID.Exceptions.PACTwareException("Cannot move '" & node.Tagname & "' below itself.")
                End If
                p = p.m_Parent
            End While
            oldparent = node.m_Parent
            Detach(node)
            Attach(node, newparent, -1)
        End SyncLock
        Return oldparent
    End Function

    ''' <summary>Under the lock: adds node to parent's children (at index, or last when -1).</summary>
    Private Sub Attach(ByVal node As clsProjectNode, ByVal parent As clsProjectNode, ByVal index As Integer)
        node.m_Parent = parent
        If parent IsNot Nothing Then
            If index < 0 Then
                parent.m_Children.Add(node)
            Else
                parent.m_Children.Insert(index, node)
            End If
        End If
    End Sub

    ''' <summary>Under the lock: takes node out of its parent's children.</summary>
    Private Sub Detach(ByVal node As clsProjectNode)
        If node.m_Parent IsNot Nothing Then
            node.m_Parent.m_Children.Remove(node)
            node.m_Parent = Nothing
        End If
    End Sub

    Private Shared Function ToNode(ByVal node As IPACTwareProjectNode) As clsProjectNode
        If node Is Nothing Then Return Nothing
        Dim n As clsProjectNode = TryCast(node, clsProjectNode)
        If n Is Nothing Then
            Throw New PWID.Exceptions.PACTwareException("'" & node.Tagname & "' is not a project node of this device object.")
        End If
        Return n
    End Function
#End Region

End Class
