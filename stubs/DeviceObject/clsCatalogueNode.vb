' Stand-in for a device-driver plug-in (for the kernel's tests and example): a catalogue node,
' one device type the device object offers.

Public Class clsCatalogueNode
    Implements IPACTwareCatalogueNode

#Region "Fields"
    Private m_Device As clsDeviceObject
    Private m_Id As String
    Private m_Name As String
    Private m_ProgId As String
    Private m_DtmRootPath As String
    Private m_Visible As Boolean = True
    Private m_RequiredProtocols As ReadOnlyCollection(Of PACTwareProtocol)
    Private m_SupportedProtocols As ReadOnlyCollection(Of PACTwareProtocol)
    Private m_UseCases As List(Of PACTwareEnumDeviceUseCase)
#End Region

#Region "Constructor"
    Friend Sub New(ByVal device As clsDeviceObject, ByVal id As String, ByVal name As String, ByVal progid As String,
                   ByVal required() As PACTwareProtocol, ByVal supported() As PACTwareProtocol,
                   ByVal usecases() As PACTwareEnumDeviceUseCase)
        m_Device = device
        m_Id = id
        m_Name = name
        m_ProgId = progid
        m_DtmRootPath = "DeviceObject\" & progid
        m_RequiredProtocols = New ReadOnlyCollection(Of PACTwareProtocol)(New List(Of PACTwareProtocol)(required))
        m_SupportedProtocols = New ReadOnlyCollection(Of PACTwareProtocol)(New List(Of PACTwareProtocol)(supported))
        m_UseCases = New List(Of PACTwareEnumDeviceUseCase)(usecases)
    End Sub
#End Region

#Region "IPACTwareCatalogueNode"
    Public ReadOnly Property Id As String Implements IPACTwareDescriptor.Id
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IPACTwareCatalogueNode.Name
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property ProgId As String Implements IPACTwareCatalogueNode.ProgId
        Get
            Return m_ProgId
        End Get
    End Property

    Public ReadOnly Property DtmRootPath As String Implements IPACTwareCatalogueNode.DtmRootPath
        Get
            Return m_DtmRootPath
        End Get
    End Property

    Public ReadOnly Property Visible As Boolean Implements IPACTwareCatalogueNode.Visible
        Get
            Return m_Visible
        End Get
    End Property

    Public Function BeginSetVisible(ByVal invokeid As String, ByVal visible As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareCatalogueNode.BeginSetVisible
        Return clsAsyncAction(Of Boolean).Start(Function()
                                                    m_Visible = visible
                                                    Return True
                                                End Function, 0, callback, state)
    End Function

    Public Function EndSetVisible(ByVal asyncResult As IAsyncResult) As Boolean Implements IPACTwareCatalogueNode.EndSetVisible
        Return clsAsyncAction(Of Boolean).EndAction(asyncResult)
    End Function

    Public ReadOnly Property RequiredProtocols As ReadOnlyCollection(Of PACTwareProtocol) Implements IPACTwareCatalogueNode.RequiredProtocols
        Get
            Return m_RequiredProtocols
        End Get
    End Property

    Public ReadOnly Property SupportedProtocols As ReadOnlyCollection(Of PACTwareProtocol) Implements IPACTwareCatalogueNode.SupportedProtocols
        Get
            Return m_SupportedProtocols
        End Get
    End Property

    Public Function UseCaseSupported(ByVal usecase As PACTwareEnumDeviceUseCase) As Boolean Implements IPACTwareCatalogueNode.UseCaseSupported
        Return m_UseCases.Contains(usecase)
    End Function

    Public ReadOnly Property DeviceObject As IPACTwareDevice Implements IPACTwareCatalogueNode.DeviceObject
        Get
            Return m_Device
        End Get
    End Property
#End Region

End Class
