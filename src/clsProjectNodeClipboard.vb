' SKELETON — replaced by the real class (issue 6).
Imports PWID.Interfaces
Public Class clsProjectNodeClipboard
    Inherits PWUtil5.clsPWBase
    Implements IPACTwareClipboardNode
    Public Sub New(node As IPACTwareProjectNode, parent As clsProjectNodeClipboard)
    End Sub
    Public ReadOnly Property Tagname As String Implements IPACTwareClipboardNode.Tagname
    Public ReadOnly Property Data As String Implements IPACTwareClipboardNode.Data
    Public ReadOnly Property CatalogueObject As IPACTwareCatalogueNode Implements IPACTwareClipboardNode.CatalogueObject
    Public ReadOnly Property Parents As System.Collections.ObjectModel.ReadOnlyCollection(Of IPACTwareClipboardNode) Implements IPACTwareClipboardNode.Parents
    Public ReadOnly Property Children As System.Collections.ObjectModel.ReadOnlyCollection(Of IPACTwareClipboardNode) Implements IPACTwareClipboardNode.Children
    Private ReadOnly Property ClipId As String Implements IPACTwareDescriptor.Id
        Get
            Return Id
        End Get
    End Property
End Class
