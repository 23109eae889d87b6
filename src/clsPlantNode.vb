Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel
Imports System.Drawing

Imports PWID
Imports PWID.Interfaces
Imports PWUtil5

'''-----------------------------------------------------------------------------
''' Project	 : PACTware BO
''' Class	 : clsPlantNode
''' 
'''-----------------------------------------------------------------------------
''' <summary>
''' implementation of the interface IPACTwarePlantNode.
''' </summary>
''' <remarks>
''' A node of the plant tree. clsPlant creates it and keeps every node in its flat list; the
''' tree shape lives in Parent and Children of the nodes. Id is the new GUID that clsPWBase
''' gives every instance.
''' </remarks>
'''-----------------------------------------------------------------------------
Public Class clsPlantNode : Inherits clsPWBase
  Implements IPACTwarePlantNode

  ' Children in their order. The list object is never replaced, so it is also the lock object
  ' for every access to the children.
  Private ReadOnly m_Children As List(Of IPACTwarePlantNode) = New List(Of IPACTwarePlantNode)

  Private m_Parent As IPACTwarePlantNode = Nothing
  Private m_Caption As String = ""
  Private m_ProjectNode As IPACTwareProjectNode = Nothing

#Region " Constructor "

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Creates a node.
  ''' </summary>
  ''' <param name="parent">parent node, Nothing for a root-level node</param>
  ''' <param name="caption">caption of the node</param>
  ''' <param name="icon">icon of the node</param>
  ''' <param name="projnode">project node shown by the node, or Nothing</param>
  ''' <remarks>
  ''' The parent is only recorded here. The node does not enter the parent's Children: that is
  ''' done by the parent's AddChild, which clsPlant calls right after with the previous node, so
  ''' the child is added once and in its place.
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Public Sub New(ByVal parent As IPACTwarePlantNode, ByVal caption As String, ByVal icon As Icon, ByVal projnode As IPACTwareProjectNode)
    MyBase.New()

    Me.m_Parent = parent
    Me.m_Caption = caption
    Me.m_ProjectNode = projnode
  End Sub

#End Region ' Constructor

#Region " Tree "

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Adds a child right after previous, or as the first child when previous is Nothing or not
  ''' one of the children.
  ''' </summary>
  ''' <param name="node">the child, a clsPlantNode</param>
  ''' <param name="previous">the child to follow, or Nothing</param>
  ''' <remarks>
  ''' A node that already is a child is taken out first, so it is moved and never held twice.
  ''' The child's Parent is set to this node.
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Friend Sub AddChild(ByVal node As IPACTwarePlantNode, ByVal previous As IPACTwarePlantNode)
    Dim childnode As clsPlantNode = CType(node, clsPlantNode)

    SyncLock (Me.m_Children)
      Me.m_Children.Remove(childnode)

      ' IndexOf gives -1 for Nothing or a node that is not a child, so the child goes first.
      Dim count As Integer = -1

      If (previous IsNot Nothing) Then
        count = Me.m_Children.IndexOf(previous)
      End If

      Me.m_Children.Insert(count + 1, childnode)
      childnode.m_Parent = Me
    End SyncLock
  End Sub

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Removes a child. Its Parent becomes Nothing when it was this node.
  ''' </summary>
  ''' <param name="node">the child</param>
  '''-----------------------------------------------------------------------------
  Friend Sub RemoveChild(ByVal node As IPACTwarePlantNode)
    Dim childnode As clsPlantNode = TryCast(node, clsPlantNode)

    SyncLock (Me.m_Children)
      Me.m_Children.Remove(node)

      If (childnode IsNot Nothing) AndAlso (childnode.m_Parent Is Me) Then
        childnode.m_Parent = Nothing
      End If
    End SyncLock
  End Sub

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Detaches the node from its parent: it leaves the parent's Children and Parent becomes
  ''' Nothing. Nothing happens for a node without parent.
  ''' </summary>
  '''-----------------------------------------------------------------------------
  Friend Sub RemoveParent()
    Dim parent As clsPlantNode = TryCast(Me.m_Parent, clsPlantNode)

    If (parent IsNot Nothing) Then
      parent.RemoveChild(Me)
    End If

    Me.m_Parent = Nothing
  End Sub

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Moves the node below newparent, right after newprevious, or as its first child when
  ''' newprevious is Nothing.
  ''' </summary>
  ''' <param name="newparent">the new parent, a clsPlantNode; Nothing only detaches</param>
  ''' <param name="newprevious">the child of newparent to follow, or Nothing</param>
  ''' <remarks>
  ''' With the same parent the node only changes its place among its siblings. Otherwise it
  ''' leaves its current parent first. newparent is cast before anything changes, so a failing
  ''' cast leaves the node where it was.
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Friend Sub SetParent(ByVal newparent As IPACTwarePlantNode, ByVal newprevious As IPACTwarePlantNode)
    Dim parent As clsPlantNode = CType(newparent, clsPlantNode)

    If (parent IsNot Me.m_Parent) Then
      Me.RemoveParent()
    End If

    If (parent IsNot Nothing) Then
      parent.AddChild(Me, newprevious)
    End If
  End Sub

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Drops the reference to the project node. ProjectNode is Nothing afterwards.
  ''' </summary>
  '''-----------------------------------------------------------------------------
  Friend Sub RemoveProjectNode()
    Me.m_ProjectNode = Nothing
  End Sub

#End Region ' Tree

#Region " IPACTwarePlantNode Implementation "

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Caption of the node.
  ''' </summary>
  '''-----------------------------------------------------------------------------
  Public ReadOnly Property Caption() As String Implements IPACTwarePlantNode.Caption
    Get
      Return Me.m_Caption
    End Get
  End Property

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Parent node, Nothing for a root-level node.
  ''' </summary>
  '''-----------------------------------------------------------------------------
  Public ReadOnly Property Parent() As IPACTwarePlantNode Implements IPACTwarePlantNode.Parent
    Get
      Return Me.m_Parent
    End Get
  End Property

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Children in their order.
  ''' </summary>
  ''' <returns>a copy taken under the lock, so callers can iterate it while the tree
  ''' changes; empty, never Nothing</returns>
  '''-----------------------------------------------------------------------------
  Public ReadOnly Property Children() As ReadOnlyCollection(Of IPACTwarePlantNode) Implements IPACTwarePlantNode.Children
    Get
      Dim coll As List(Of IPACTwarePlantNode) = Nothing

      SyncLock (Me.m_Children)
        coll = New List(Of IPACTwarePlantNode)(Me.m_Children)
      End SyncLock

      Return coll.AsReadOnly
    End Get
  End Property

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Project node shown by the node, Nothing when none or after RemoveProjectNode.
  ''' </summary>
  '''-----------------------------------------------------------------------------
  Public ReadOnly Property ProjectNode() As IPACTwareProjectNode Implements IPACTwarePlantNode.ProjectNode
    Get
      Return Me.m_ProjectNode
    End Get
  End Property

#End Region ' IPACTwarePlantNode Implementation

End Class
