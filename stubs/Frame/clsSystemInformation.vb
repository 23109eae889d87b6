' Stand-in for the frame program's part "system information" (for the kernel's tests and example).

''' <summary>
''' The folders and registry path the frame hands to the kernel, as given by whoever creates it
''' (CommonAppSettingsPath ends with a separator: that is the caller's job).
''' </summary>
Public Class clsSystemInformation
    Implements IPACTwareSystemInformation

#Region "Fields"
    Private m_Path As String
    Private m_CommonAppSettingsPath As String
    Private m_LocalMachineRegistryPath As String
#End Region

#Region "Constructor"
    Public Sub New(ByVal path As String, ByVal commonappsettingspath As String, ByVal localmachineregistrypath As String)
        m_Path = path
        m_CommonAppSettingsPath = commonappsettingspath
        m_LocalMachineRegistryPath = localmachineregistrypath
    End Sub
#End Region

#Region "IPACTwareSystemInformation"
    Public ReadOnly Property Path As String Implements IPACTwareSystemInformation.Path
        Get
            Return m_Path
        End Get
    End Property

    Public ReadOnly Property CommonAppSettingsPath As String Implements IPACTwareSystemInformation.CommonAppSettingsPath
        Get
            Return m_CommonAppSettingsPath
        End Get
    End Property

    Public ReadOnly Property LocalMachineRegistryPath As String Implements IPACTwareSystemInformation.LocalMachineRegistryPath
        Get
            Return m_LocalMachineRegistryPath
        End Get
    End Property
#End Region

End Class
