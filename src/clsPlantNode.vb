' SKELETON — replaced by the real class (issue 5).
Imports PWID.Interfaces
Public Class clsPlantNode
    Inherits PWUtil5.clsPWBase
    Implements IPACTwarePlantNode
    Public Sub New(parent As IPACTwarePlantNode, caption As String, icon As System.Drawing.Icon, projnode As IPACTwareProjectNode)
    End Sub
    Friend Sub AddChild(node As IPACTwarePlantNode, previous As IPACTwarePlantNode)
    End Sub
    Friend Sub RemoveChild(node As IPACTwarePlantNode)
    End Sub
    Friend Sub RemoveParent()
    End Sub
    Friend Sub SetParent(newparent As IPACTwarePlantNode, newprevious As IPACTwarePlantNode)
    End Sub
    Friend Sub RemoveProjectNode()
    End Sub
    Public ReadOnly Property Caption As String Implements IPACTwarePlantNode.Caption
    Public ReadOnly Property Parent As IPACTwarePlantNode Implements IPACTwarePlantNode.Parent
    Public ReadOnly Property Children As System.Collections.ObjectModel.ReadOnlyCollection(Of IPACTwarePlantNode) Implements IPACTwarePlantNode.Children
    Public ReadOnly Property ProjectNode As IPACTwareProjectNode Implements IPACTwarePlantNode.ProjectNode
    Private ReadOnly Property PlantNodeId As String Implements IPACTwareDescriptor.Id
        Get
            Return Id
        End Get
    End Property
End Class
