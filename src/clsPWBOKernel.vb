Imports PWID
Imports PWID.Interfaces
Imports PWID.Enumerations
Imports PWID.EventArgs
Imports PWID.Intern.Interfaces
Imports PWUtil5
Imports System.Collections.ObjectModel

''' <summary>
''' The start of the kernel: the frame hands over what it owns, and the kernel loads the device
''' objects, fills the catalogue and makes project, plant and clipboard.
''' </summary>
Partial Public Class clsPWBO

#Region "Declarations"

    Private Const CDEVICEOBJECTS_KEY As String = "DeviceObjects"

    Private m_DeviceObjectCol As List(Of IPACTwareDeviceInt)
    Private m_CatalogueStateRestore As clsCatalogueStateRestore
    Private m_Project As clsProject
    Private m_Plant As clsPlant
    Private m_Clipboard As clsProjectClipboard
    Private m_SelectedClipboardNode As IPACTwareClipboardNode

    ''' <summary>
    ''' Answer of the changed-data dialog: 2 yes, 1 no, 0 cancel. The frame reads it after the
    ''' dialog closed.
    ''' </summary>
    Public AskChangedState As Integer

#End Region

#Region "Constructor/destructor"

    Public Sub New(ByVal systeminformation As IPACTwareSystemInformation, ByVal uikernel As IPACTwareUIKernel, ByVal guiinvoke As IPACTwareGUIThreadInvoker, ByVal database As IPACTwareDatabase)
        MyBase.New()

        PWBO = Me
        PWBOPriv = Me
        PWBOInt = Me
        PWDB = database
        PWDBInt = CType(database, IPACTwareDatabaseInt)
        PACTwareSystemInformation = systeminformation
        PWPOUiKernel = uikernel
        PWPOGuiInvoke = guiinvoke
        MainLanguage = New clsLanguage(systeminformation.Path, CDEFLANGUAGEID)

        m_PersDataCol = New Dictionary(Of String, String)
        m_LoadActionCol = New List(Of IPACTwareAsyncActionProvider)

        LoadDeviceObjects()

        ' The catalogue is the catalogue nodes of all device objects, with the visibility stored
        ' at the last Dispose.
        m_CatalogueCol = New List(Of IPACTwareCatalogueNode)
        For Each dev As IPACTwareDeviceInt In m_DeviceObjectCol
            m_CatalogueCol.AddRange(dev.CatalogueNodes)
        Next
        m_CatalogueStateRestore = New clsCatalogueStateRestore
        m_CatalogueStateRestore.UpdateDeviceCatalogue(m_CatalogueCol)

        ' The project subscribes to the device objects' events, so they are loaded first.
        m_Project = New clsProject
        m_Plant = New clsPlant
        m_Clipboard = New clsProjectClipboard
    End Sub

    ''' <summary>
    ''' Loads every device object registered under DeviceObjects\name. One that does not load is
    ''' reported by LoadObject and left out.
    ''' </summary>
    Private Sub LoadDeviceObjects()
        Try
            PWDebug.TraceIn()
            m_DeviceObjectCol = New List(Of IPACTwareDeviceInt)
            For Each name As String In clsRegistry.GetSubKeyNames(Microsoft.Win32.Registry.LocalMachine, PACTwareSystemInformation.LocalMachineRegistryPath, CDEVICEOBJECTS_KEY)
                Dim dev As IPACTwareDeviceInt = TryCast(LoadObject(CDEVICEOBJECTS_KEY & "\" & name, GetType(IPACTwareDeviceInt).Name), IPACTwareDeviceInt)
                If Not dev Is Nothing Then
                    m_DeviceObjectCol.Add(dev)
                End If
            Next
            If m_DeviceObjectCol.Count = 0 Then
                ShowMessage(ERR_NO_PWDO_FOUND, PACTwareEnumMessageTypes.Err)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Try
            PWDebug.TraceIn()
            m_CatalogueStateRestore.UpdateStateListe(m_CatalogueCol)
            m_CatalogueStateRestore.Dispose()
            m_Clipboard.Dispose()
            m_Plant.Dispose()
            m_Project.Dispose()
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return True
    End Function

#End Region

#Region "IPACTwareKernel"

    Public ReadOnly Property Project As IPACTwareProject Implements IPACTwareKernel.Project
        Get
            Return m_Project
        End Get
    End Property

    Public ReadOnly Property Plant As IPACTwarePlant Implements IPACTwareKernel.Plant
        Get
            Return m_Plant
        End Get
    End Property

    Public ReadOnly Property Clipboard As IPACTwareClipboard Implements IPACTwareKernel.Clipboard
        Get
            Return m_Clipboard
        End Get
    End Property

    Public ReadOnly Property Catalogue As IPACTwareCatalogue Implements IPACTwareKernel.Catalogue
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Diagnosis As IPACTwareDiagnosis2 Implements IPACTwareKernel.Diagnosis
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' No diagnosis runs in this kernel.
    ''' </summary>
    Private ReadOnly Property DiagnosisActive As Boolean Implements IPACTwareDiagnosis2.Active
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' No update manager ships with this kernel.
    ''' </summary>
    Public ReadOnly Property UpdateManager As IPACTwareUpdateManager Implements IPACTwareKernel.UpdateManager
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property SelectedClipboardNode As IPACTwareClipboardNode Implements IPACTwareKernel.SelectedClipboardNode
        Get
            Return m_SelectedClipboardNode
        End Get
    End Property

    Private Sub ActionSetSelectedClipboardNode(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            CType(DirectCast(state, ActionParameter).AsyncResult, AsyncResult(Of Boolean)).SetAsCompleted(True, False)
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The node is taken at the call, so the selections of the clipboard, which are not awaited,
    ''' keep the order of their calls.
    ''' </summary>
    Public Function BeginSetSelectedClipboardNode(ByVal invokeid As String, ByVal node As IPACTwareClipboardNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareKernel.BeginSetSelectedClipboardNode
        m_SelectedClipboardNode = node
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), invokeid), AddressOf ActionSetSelectedClipboardNode)
    End Function

    Public Function EndSetSelectedClipboardNode(ByVal asyncResult As IAsyncResult) As Boolean Implements IPACTwareKernel.EndSetSelectedClipboardNode
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

#End Region

#Region "IPACTwareKernelInt"

    Public ReadOnly Property DeviceObjectCollection As ReadOnlyCollection(Of IPACTwareDeviceInt) Implements IPACTwareKernelInt.DeviceObjectCollection
        Get
            Return m_DeviceObjectCol.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Opens a transaction of the database and returns its id.
    ''' </summary>
    Friend Function DoTransactionStart() As String
        Return PWDBInt.BeginTransaction()
    End Function

    Friend Sub DoTransactionEnd(ByVal transid As String, ByVal success As Boolean)
        PWDBInt.EndTransaction(transid, success)
    End Sub

#End Region

#Region "IPACTwareControlInformation"

    ''' <summary>
    ''' A new control for the window the frame opens; Nothing for an id the kernel does not know.
    ''' </summary>
    Public Function GetControl(ByVal controlid As String) As Control Implements IPACTwareControlInformation.GetControl
        If controlid = CUI_PROGRESS Then
            Return New ctrlProgress
        End If
        Return Nothing
    End Function

#End Region

#Region "IPACTwareLoadAction"

    ''' <summary>
    ''' Add action provider
    ''' </summary>
    ''' <param name="state">Action parameter</param>
    Private Sub ActionAddActionProvider(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim blnResult As Boolean = False
            Dim param As ActionParameterResult1(Of IPACTwareAsyncActionProvider) = state
            Dim asyncResult As AsyncResult(Of Boolean) = param.AsyncResult
            Dim err As Exception = Nothing
            Try
                ' Adding a provider that is registered already gives False, not an error.
                If Not Me.m_LoadActionCol.Contains(param.Result1) Then
                    Me.m_LoadActionCol.Add(param.Result1)
                    blnResult = True
                End If
            Catch ex As Exception
                err = ex
            End Try
            RaiseEvent AddActionProviderEvent(Me, New PACTwareEventActionBaseArgs(param.InvokeId, blnResult, err))
            If Not err Is Nothing Then
                asyncResult.SetAsCompleted(err, False)
            Else
                asyncResult.SetAsCompleted(blnResult, False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Public Function BeginAddActionProvider(ByVal invokeid As String, ByVal provider As IPACTwareAsyncActionProvider, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareLoadAction.BeginAddActionProvider
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IPACTwareAsyncActionProvider)(New AsyncResult(Of Boolean)(callback, state), invokeid, provider), AddressOf ActionAddActionProvider)
    End Function

    Public Function EndAddActionProvider(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareLoadAction.EndAddActionProvider
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public Event AddActionProviderEvent As EventHandler(Of PACTwareEventActionBaseArgs) Implements IPACTwareLoadAction.AddActionProviderEvent

#End Region

End Class
