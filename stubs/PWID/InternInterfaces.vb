' Stand-in for the interface library PWID: the internal interfaces between the frame, the kernel
' and the device objects.
Imports PWID.Interfaces
Imports PWID.EventArgs

Namespace Intern.Interfaces

    Public Interface IPACTwareKernelInt
        ReadOnly Property DeviceObjectCollection As ReadOnlyCollection(Of IPACTwareDeviceInt)
    End Interface

    Public Interface IPACTwareDatabaseInt
        Function BeginTransaction() As String
        Sub EndTransaction(ByVal transid As String, ByVal success As Boolean)
    End Interface

    Public Interface IPACTwareUserAuthenticationInt
    End Interface

    Public Interface IPACTwareDeviceInt
        Inherits IPACTwareDevice
        Event CreatedNodeEvent As EventHandler(Of PACTwareEventProjectNodeArgs)
        Event DeletedNodeEvent As EventHandler(Of PACTwareEventProjectNodeArgs)
        Event MovedNodeEvent As EventHandler(Of PACTwareEventActionMoveProjectNodeArgs)
        Function BeginCreateNode(ByVal parent As IPACTwareProjectNode, ByVal cataloguenode As IPACTwareCatalogueNode, ByVal triggersetdeviceaddress As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndCreateNode(ByVal asyncResult As IAsyncResult) As IPACTwareProjectNode
        Function BeginCreateNodeFromClipboard(ByVal parent As IPACTwareProjectNode, ByVal clipboardnode As IPACTwareClipboardNode, ByVal isparent As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndCreateNodeFromClipboard(ByVal asyncResult As IAsyncResult) As IPACTwareProjectNode
        Function BeginExchangeProjectNode(ByVal node As IPACTwareProjectNode, ByVal cataloguenode As IPACTwareCatalogueNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndExchangeProjectNode(ByVal asyncResult As IAsyncResult) As IPACTwareProjectNode
        Function BeginMoveNode(ByVal node As IPACTwareProjectNode, ByVal newparent As IPACTwareProjectNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndMoveNode(ByVal asyncResult As IAsyncResult) As Boolean
    End Interface

    ''' <summary>Node-level actions of a project node; each completes on another thread.</summary>
    Public Interface IPACTwareProjectNodeInt
        Inherits IPACTwareProjectNode
        Function BeginConnect(ByVal invokeid As String, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndConnect(ByVal asyncResult As IAsyncResult) As Boolean
        Function BeginDisconnect(ByVal invokeid As String, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndDisconnect(ByVal asyncResult As IAsyncResult) As Boolean
        Function BeginUpload(ByVal invokeid As String, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndUpload(ByVal asyncResult As IAsyncResult) As Boolean
        Function BeginDownload(ByVal invokeid As String, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndDownload(ByVal asyncResult As IAsyncResult) As Boolean
        Function BeginRemove(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndRemove(ByVal asyncResult As IAsyncResult) As Boolean
    End Interface

End Namespace
