' Stand-in for the interface library PWID: the interfaces through which the frame, the kernel
' and the device objects call each other. Only what the kernel and the stand-ins use.
Imports PWID.Classes
Imports PWID.Enumerations
Imports PWID.EventArgs

Namespace Interfaces

    Public Interface IPACTwareDescriptor
        ReadOnly Property Id As String
    End Interface

    Public Interface IPACTwareFactory
        Function FactoryLoadObject() As Object
    End Interface

    Public Interface IPACTwareAsyncActionProvider
    End Interface

    Public Interface IPACTwareErrorHandler
    End Interface

    Public Interface IPACTwareLog
    End Interface

    Public Interface IPACTwareAction
    End Interface

    Public Interface IPACTwareAction2
        Inherits IPACTwareAction
    End Interface

    Public Interface IPACTwareDiagnosis2
        ReadOnly Property Active As Boolean
    End Interface

#Region "Catalogue and device objects"
    Public Interface IPACTwareCatalogueNode
        Inherits IPACTwareDescriptor
        ReadOnly Property Name As String
        ReadOnly Property ProgId As String
        ReadOnly Property DtmRootPath As String
        ReadOnly Property Visible As Boolean
        Function BeginSetVisible(ByVal invokeid As String, ByVal visible As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndSetVisible(ByVal asyncResult As IAsyncResult) As Boolean
        ReadOnly Property RequiredProtocols As ReadOnlyCollection(Of PACTwareProtocol)
        ReadOnly Property SupportedProtocols As ReadOnlyCollection(Of PACTwareProtocol)
        Function UseCaseSupported(ByVal usecase As PACTwareEnumDeviceUseCase) As Boolean
        ReadOnly Property DeviceObject As IPACTwareDevice
    End Interface

    Public Interface IPACTwareCatalogue
        ReadOnly Property Collection As ReadOnlyCollection(Of IPACTwareCatalogueNode)
    End Interface

    Public Interface IPACTwareUpdateManager
        ReadOnly Property UpdateCatalogue As IPACTwareCatalogue
    End Interface

    ''' <summary>A device object: a plug-in that wraps device drivers.</summary>
    Public Interface IPACTwareDevice
        Inherits IPACTwareDescriptor
        ReadOnly Property CatalogueNodes As ReadOnlyCollection(Of IPACTwareCatalogueNode)
    End Interface
#End Region

#Region "Project"
    Public Interface IPACTwareProjectNode
        Inherits IPACTwareDescriptor
        ReadOnly Property Tagname As String
        ReadOnly Property Caption As String
        ReadOnly Property Visible As Boolean
        ReadOnly Property Data As String
        ReadOnly Property Parents As ReadOnlyCollection(Of IPACTwareProjectNode)
        ReadOnly Property Children As ReadOnlyCollection(Of IPACTwareProjectNode)
        ReadOnly Property CatalogueObject As IPACTwareCatalogueNode
        ReadOnly Property OnlineState As PACTwareEnumNodeOnlineState
        ReadOnly Property ChangeState As PACTwareEnumNodeChangeState
        Event ChangeStateEvent As EventHandler(Of PACTwareEventBaseArgs)
    End Interface

    Public Interface IPACTwareProject
        Event AddProjectNodeEvent As EventHandler(Of PACTwareEventActionProjectNodeArgs)
        Event AddProjectNodeValidEvent As EventHandler(Of PACTwareEventCancelBaseArgs)
        Function BeginAddProjectNodeFromCatalogue(ByVal invokeid As String, ByVal parentid As String, ByVal catalogueid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function BeginAddProjectNodeFromCatalogue(ByVal invokeid As String, ByVal parentid As String, ByVal catalogueid As String, ByVal triggersetdeviceaddress As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndAddProjectNodeFromCatalogue(ByVal asyncResult As IAsyncResult) As String
        Function BeginAddProjectNodeFromClipboard(ByVal invokeid As String, ByVal parentid As String, ByVal clipboardnodeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndAddProjectNodeFromClipboard(ByVal asyncResult As IAsyncResult) As String
        ReadOnly Property Changed As Boolean
        Event ChangedEvent As EventHandler(Of PACTwareEventBaseArgs)
        ReadOnly Property Collection As ReadOnlyCollection(Of IPACTwareProjectNode)
        Function BeginConnectNode(ByVal invokeid As String, ByVal id As String, ByVal childrenflag As Boolean, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndConnectNode(ByVal asyncResult As IAsyncResult) As Boolean
        Function CancelConnect(ByVal asyncResult As IAsyncResult) As Boolean
        Event ConnectNodeEvent As EventHandler(Of PACTwareEventActionProjectNodeArgs)
        Event ConnectProjectNodeValidEvent As EventHandler(Of PACTwareEventCancelProjectNodeArgs)
        Function BeginDisconnectNode(ByVal invokeid As String, ByVal id As String, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndDisconnectNode(ByVal asyncResult As IAsyncResult) As Boolean
        Function CancelDisconnect(ByVal asyncResult As IAsyncResult) As Boolean
        Event DisconnectNodeEvent As EventHandler(Of PACTwareEventActionProjectNodeArgs)
        Event DisconnectProjectNodeValidEvent As EventHandler(Of PACTwareEventCancelProjectNodeArgs)
        Function BeginDownloadNode(ByVal invokeid As String, ByVal id As String, ByVal childrenflag As Boolean, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndDownloadNode(ByVal asyncResult As IAsyncResult) As Boolean
        Function CancelDownload(ByVal asyncResult As IAsyncResult) As Boolean
        Event DownloadNodeEvent As EventHandler(Of PACTwareEventActionProjectNodeArgs)
        Function BeginExchangeProjectNode(ByVal invokeid As String, ByVal id As String, ByVal catalogueid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndExchangeProjectNode(ByVal asyncResult As IAsyncResult) As String
        Event ExchangeProjectNodeEvent As EventHandler(Of PACTwareEventActionProjectNodeArgs)
        Event ExchangeProjectNodeValidEvent As EventHandler(Of PACTwareEventCancelProjectNodeArgs)
        Function GetProjectNode(ByVal id As String) As IPACTwareProjectNode
        Function GetProjectNodeByTag(ByVal tagname As String) As ReadOnlyCollection(Of IPACTwareProjectNode)
        Function BeginMoveProjectNode(ByVal invokeid As String, ByVal id As String, ByVal newparentid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndMoveProjectNode(ByVal asyncResult As IAsyncResult) As Boolean
        Event MoveProjectNodeEvent As EventHandler(Of PACTwareEventActionMoveProjectNodeArgs)
        Event MoveProjectNodeValidEvent As EventHandler(Of PACTwareEventCancelProjectNodeArgs)
        ReadOnly Property Name As String
        Event NameChangeEvent As EventHandler(Of PACTwareEventBaseArgs)
        Function BeginRemoveProjectNode(ByVal invokeid As String, ByVal id As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndRemoveProjectNode(ByVal asyncResult As IAsyncResult) As Boolean
        Event RemoveProjectNodeEvent As EventHandler(Of PACTwareEventActionProjectNodeArgs)
        Event RemoveProjectNodeValidEvent As EventHandler(Of PACTwareEventCancelProjectNodeArgs)
        ReadOnly Property SortedCollection As ReadOnlyCollection(Of IPACTwareProjectNode)
        Function BeginSortProjectNodes(ByVal invokeid As String, ByVal id As String, ByVal sortascending As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndSortProjectNodes(ByVal asyncResult As IAsyncResult) As Boolean
        Event SortProjectNodesEvent As EventHandler(Of PACTwareEventActionProjectNodeArgs)
        Function BeginTriggerProjectChange(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndTriggerProjectChange(ByVal asyncResult As IAsyncResult) As Boolean
        Event TriggerProjectChangeEvent As EventHandler(Of PACTwareEventActionBaseArgs)
        Function BeginUploadNode(ByVal invokeid As String, ByVal id As String, ByVal childrenflag As Boolean, ByVal verbose As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndUploadNode(ByVal asyncResult As IAsyncResult) As Boolean
        Function CancelUpload(ByVal asyncResult As IAsyncResult) As Boolean
        Event UploadNodeEvent As EventHandler(Of PACTwareEventActionProjectNodeArgs)
    End Interface

    Public Interface IPACTwareProject2
        Inherits IPACTwareProject
    End Interface
#End Region

#Region "Clipboard"
    Public Interface IPACTwareClipboardNode
        Inherits IPACTwareDescriptor
        ReadOnly Property Tagname As String
        ReadOnly Property Data As String
        ReadOnly Property CatalogueObject As IPACTwareCatalogueNode
        ReadOnly Property Parents As ReadOnlyCollection(Of IPACTwareClipboardNode)
        ReadOnly Property Children As ReadOnlyCollection(Of IPACTwareClipboardNode)
    End Interface

    Public Interface IPACTwareClipboard
        Event AddClipboardNodeEvent As EventHandler(Of PACTwareEventActionClipboardNodeArgs)
        Function BeginAddProjectNode(ByVal invokeid As String, ByVal projectnode As IPACTwareProjectNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndAddProjectNode(ByVal asyncResult As IAsyncResult) As String
        Function BeginClear(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndClear(ByVal asyncResult As IAsyncResult) As Boolean
        Event ClearEvent As EventHandler(Of PACTwareEventActionBaseArgs)
        ReadOnly Property Collection As ReadOnlyCollection(Of IPACTwareClipboardNode)
        Function GetClipboardNode(ByVal id As String) As IPACTwareClipboardNode
        Function GetClipboardtNodeByTag(ByVal tagname As String) As ReadOnlyCollection(Of IPACTwareClipboardNode)
    End Interface
#End Region

#Region "Plant"
    Public Interface IPACTwarePlantNode
        Inherits IPACTwareDescriptor
        ReadOnly Property Caption As String
        ReadOnly Property Parent As IPACTwarePlantNode
        ReadOnly Property Children As ReadOnlyCollection(Of IPACTwarePlantNode)
        ReadOnly Property ProjectNode As IPACTwareProjectNode
    End Interface

    Public Interface IPACTwarePlant
        Event AddPlantNodeEvent As EventHandler(Of PACTwareEventActionPlantNodeArgs)
        Event AddPlantNodeValidEvent As EventHandler(Of PACTwareEventAddPlantNodeValidArgs)
        Event MovePlantNodeEvent As EventHandler(Of PACTwareEventActionPlantNodeArgs)
        Event RemovePlantNodeEvent As EventHandler(Of PACTwareEventActionPlantNodeArgs)
        Event RemovePlantNodeValidEvent As EventHandler(Of PACTwareEventRemovePlantNodeValidArgs)
        Event ChangedEvent As EventHandler(Of PACTwareEventBaseArgs)
        ReadOnly Property Changed As Boolean
        ReadOnly Property Collection As ReadOnlyCollection(Of IPACTwarePlantNode)
        Function GetPlantNode(ByVal id As String) As IPACTwarePlantNode
        Function BeginAddPlantNode(ByVal invokeid As String, ByVal parent As IPACTwarePlantNode, ByVal previous As IPACTwarePlantNode, ByVal caption As String, ByVal icon As System.Drawing.Icon, ByVal projnode As IPACTwareProjectNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndAddPlantNode(ByVal asyncResult As IAsyncResult) As IPACTwarePlantNode
        Function BeginMovePlantNode(ByVal invokeid As String, ByVal newparent As IPACTwarePlantNode, ByVal newprevious As IPACTwarePlantNode, ByVal node As IPACTwarePlantNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndMovePlantNode(ByVal asyncResult As IAsyncResult) As Boolean
        Function BeginRemovePlantNode(ByVal invokeid As String, ByVal node As IPACTwarePlantNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndRemovePlantNode(ByVal asyncResult As IAsyncResult) As Boolean
    End Interface
#End Region

#Region "Kernel"
    Public Interface IPACTwareKernel
        ReadOnly Property Project As IPACTwareProject
        ReadOnly Property Plant As IPACTwarePlant
        ReadOnly Property Clipboard As IPACTwareClipboard
        ReadOnly Property Catalogue As IPACTwareCatalogue
        ReadOnly Property Diagnosis As IPACTwareDiagnosis2
        ReadOnly Property UpdateManager As IPACTwareUpdateManager
        ReadOnly Property SelectedClipboardNode As IPACTwareClipboardNode
        Function BeginSetSelectedClipboardNode(ByVal invokeid As String, ByVal node As IPACTwareClipboardNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndSetSelectedClipboardNode(ByVal asyncResult As IAsyncResult) As Boolean
    End Interface

    Public Interface IPACTwareLoadAction
        Function BeginAddActionProvider(ByVal invokeid As String, ByVal provider As IPACTwareAsyncActionProvider, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndAddActionProvider(ByVal asyncResult As IAsyncResult) As Boolean
        Event AddActionProviderEvent As EventHandler(Of PACTwareEventActionBaseArgs)
        Function BeginRemoveActionProvider(ByVal invokeid As String, ByVal provider As IPACTwareAsyncActionProvider, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndRemoveActionProvider(ByVal asyncResult As IAsyncResult) As Boolean
        Event RemoveActionProviderEvent As EventHandler(Of PACTwareEventActionBaseArgs)
        Function BeginGetPersistentData(ByVal invokeid As String, ByVal descriptor As IPACTwareDescriptor, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndGetPersistentData(ByVal asyncResult As IAsyncResult) As String
        Event GetPersistentDataEvent As EventHandler(Of PACTwareEventActionPersistentDataArgs)
        Function BeginSetPersistentData(ByVal invokeid As String, ByVal descriptor As IPACTwareDescriptor, ByVal data As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndSetPersistentData(ByVal asyncResult As IAsyncResult) As Boolean
        Event SetPersistentDataEvent As EventHandler(Of PACTwareEventActionBaseArgs)
    End Interface

    ''' <summary>How the frame gets the kernel's control for a window.</summary>
    Public Interface IPACTwareControlInformation
        Function GetControl(ByVal controlid As String) As System.Windows.Forms.Control
    End Interface
#End Region

#Region "Frame"
    Public Interface IPACTwareSystemInformation
        ReadOnly Property Path As String
        ReadOnly Property CommonAppSettingsPath As String
        ReadOnly Property LocalMachineRegistryPath As String
    End Interface

    Public Interface IPACTwareDatabase
        Event UpdatedEvent As EventHandler(Of PACTwareEventActionProjectArgs)
        Event BeforeSaveEvent As EventHandler(Of PACTwareEventBaseArgs)
        Event AfterSaveEvent As EventHandler(Of PACTwareEventActionProjectArgs)
    End Interface

    Public Interface IPACTwareWindow
        Inherits IPACTwareDescriptor
        Event UnloadValidEvent As EventHandler(Of PACTwareEventCancelBaseArgs)
        Function BeginProgress(ByVal progress As Single, ByVal state As String, ByVal callback As AsyncCallback, ByVal asyncstate As Object) As IAsyncResult
        Function BeginSetCaption(ByVal invokeid As String, ByVal caption As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function BeginUnload(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndUnload(ByVal asyncResult As IAsyncResult) As Boolean
    End Interface

    Public Interface IPACTwareUIKernel
        Function BeginShowProgressWindow(ByVal invokeid As String, ByVal source As IPACTwareDescriptor, ByVal title As String, ByVal loadedhandler As EventHandler(Of PACTwareEventWindowArgs), ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndShowProgressWindow(ByVal asyncResult As IAsyncResult) As String
        Function BeginShowMessageBox(ByVal invokeid As String, ByVal source As IPACTwareDescriptor, ByVal text As String, ByVal caption As String, ByVal buttons As PACTwareEnumMessageTypes, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Function EndShowMessageBox(ByVal asyncResult As IAsyncResult) As PACTwareEnumMessageReturn
    End Interface

    ''' <summary>Runs a delegate on the frame's GUI thread.</summary>
    Public Interface IPACTwareGUIThreadInvoker
        Function BeginInvoke(ByVal method As [Delegate], ByVal args() As Object) As IAsyncResult
    End Interface
#End Region

End Namespace
