Imports System.Collections.ObjectModel

Imports PWID.Interfaces
Imports PWUtil5


''' <summary>
''' Copy of one project node, taken when the node is copied to the clipboard. It holds its own id,
''' the tag, the catalogue object and the data, so a paste gives what was copied even after the
''' source node changed or was removed.
''' </summary>
Public Class clsProjectNodeClipboard
    Inherits clsPWBase
    Implements IPACTwareClipboardNode

#Region "Member variables"
    Private m_Tagname As String = ""
    Private m_Data As String = ""
    Private m_CatalogueObject As IPACTwareCatalogueNode = Nothing

    ''' <summary>
    ''' Empty for the root of a copied tree, else the one clipboard parent.
    ''' </summary>
    Private m_ParentCol As New List(Of IPACTwareClipboardNode)

    ''' <summary>
    ''' Children in the order their constructors ran. It is also the lock object for the
    ''' children.
    ''' </summary>
    Private m_ChildCol As New List(Of IPACTwareClipboardNode)
#End Region 'Member variables

#Region "Constructor / dispose"
    ''' <summary>
    ''' Copies the node's values and adds this node to the end of the parent's children. The
    ''' node's own children are not copied here; the clipboard adds them afterwards.
    ''' </summary>
    ''' <param name="node">Project node to copy.</param>
    ''' <param name="parent">Clipboard parent, Nothing for the root of the copied tree.</param>
    Public Sub New(node As IPACTwareProjectNode, parent As clsProjectNodeClipboard)
        MyBase.New()

        ' No Try/Catch: a node that cannot be copied must fail the clipboard add, not leave a
        ' half-filled copy in the clipboard.
        If node Is Nothing Then
            Throw New ArgumentNullException("node")
        End If

        m_Tagname = node.Tagname
        m_Data = node.Data
        m_CatalogueObject = node.CatalogueObject

        If parent IsNot Nothing Then
            m_ParentCol.Add(parent)
            parent.AddChild(Me)
        End If
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Try
            PWDebug.TraceIn()

            m_CatalogueObject = Nothing
            m_ParentCol.Clear()
            SyncLock m_ChildCol
                m_ChildCol.Clear()
            End SyncLock

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        Return True
    End Function
#End Region 'Constructor / dispose

#Region "Internal subs"
    ''' <summary>
    ''' Called from the child's constructor.
    ''' </summary>
    Private Sub AddChild(ByVal child As clsProjectNodeClipboard)
        SyncLock m_ChildCol
            m_ChildCol.Add(child)
        End SyncLock
    End Sub
#End Region 'Internal subs

#Region "Interface IPACTwareClipboardNode"
    ''' <summary>
    ''' Tag of the node when it was copied.
    ''' </summary>
    Public ReadOnly Property Tagname As String Implements IPACTwareClipboardNode.Tagname
        Get
            Return m_Tagname
        End Get
    End Property

    ''' <summary>
    ''' Data of the node when it was copied.
    ''' </summary>
    Public ReadOnly Property Data As String Implements IPACTwareClipboardNode.Data
        Get
            Return m_Data
        End Get
    End Property

    ''' <summary>
    ''' Catalogue object of the node when it was copied. Nothing after Dispose.
    ''' </summary>
    Public ReadOnly Property CatalogueObject As IPACTwareCatalogueNode Implements IPACTwareClipboardNode.CatalogueObject
        Get
            Return m_CatalogueObject
        End Get
    End Property

    ''' <summary>
    ''' Empty for the root, else the clipboard parent as the only item. Empty after Dispose.
    ''' </summary>
    Public ReadOnly Property Parents As ReadOnlyCollection(Of IPACTwareClipboardNode) Implements IPACTwareClipboardNode.Parents
        Get
            Return New List(Of IPACTwareClipboardNode)(m_ParentCol).AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Returns a copy taken under the lock, so a child added later does not change it. Empty after
    ''' Dispose.
    ''' </summary>
    Public ReadOnly Property Children As ReadOnlyCollection(Of IPACTwareClipboardNode) Implements IPACTwareClipboardNode.Children
        Get
            SyncLock m_ChildCol
                Return New List(Of IPACTwareClipboardNode)(m_ChildCol).AsReadOnly
            End SyncLock
        End Get
    End Property
#End Region 'Interface IPACTwareClipboardNode
End Class
