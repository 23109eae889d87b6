' Plant nodes through IPACTwarePlant: add, move, remove (veto, children first), find, changed flag, tree order before a save.
Imports System.Collections.Concurrent
Imports PWID.Exceptions

''' <summary>
''' Each test works on the plant of its own kernel through Begin/End wrappers and checks node order,
''' parents, vetoes and the database transactions.
''' </summary>
Public Class PlantTests
    Implements IDisposable

    Private m_Host As New KernelHost

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    Private ReadOnly Property Plant As IPACTwarePlant
        Get
            Return m_Host.Pwbo.Plant
        End Get
    End Property

    ''' <summary>
    ''' A parent of Nothing adds a root, and a previous of Nothing puts the node first among its
    ''' siblings. The call returns Nothing when the parent has been removed.
    ''' </summary>
    Private Function Add(ByVal parent As IPACTwarePlantNode, ByVal previous As IPACTwarePlantNode, ByVal caption As String, Optional ByVal projnode As IPACTwareProjectNode = Nothing) As IPACTwarePlantNode
        Return Plant.EndAddPlantNode(Plant.BeginAddPlantNode("", parent, previous, caption, Nothing, projnode, Nothing, Nothing))
    End Function

    Private Function Move(ByVal newparent As IPACTwarePlantNode, ByVal newprevious As IPACTwarePlantNode, ByVal node As IPACTwarePlantNode) As Boolean
        Return Plant.EndMovePlantNode(Plant.BeginMovePlantNode("", newparent, newprevious, node, Nothing, Nothing))
    End Function

    Private Function Remove(ByVal node As IPACTwarePlantNode) As Boolean
        Return Plant.EndRemovePlantNode(Plant.BeginRemovePlantNode("", node, Nothing, Nothing))
    End Function

    ''' <summary>Captions of the nodes, comma-separated.</summary>
    Private Shared Function Names(ByVal nodes As IEnumerable(Of IPACTwarePlantNode)) As String
        Return String.Join(",", nodes.Select(Function(n) n.Caption))
    End Function

    Private Function LastTransactionSucceeded() As Boolean
        ' Every plant operation ends one database transaction; this reads the result of the last
        ' one ended.
        Return m_Host.Database.EndedTransactions.Last.Value
    End Function

    <Fact>
    Public Sub AddPutsRootsAndChildrenRightAfterTheirPreviousAndGetPlantNodeFindsThem()
        Dim a As IPACTwarePlantNode = Add(Nothing, Nothing, "A")
        Add(Nothing, a, "B")
        Add(Nothing, a, "M")
        Dim c1 As IPACTwarePlantNode = Add(a, Nothing, "C1")
        Add(a, c1, "C2")
        Dim c3 As IPACTwarePlantNode = Add(a, c1, "C3")

        ' The collection holds every node, so roots are picked out by a missing parent. Each new
        ' node goes right after its previous: [A], then [A,B], then M after A gives [A,M,B].
        Assert.Equal("A,M,B", Names(Plant.Collection.Where(Function(n) n.Parent Is Nothing)))
        ' The children follow the same rule: C3, inserted after C1, comes before C2.
        Assert.Equal("C1,C3,C2", Names(a.Children))
        Assert.Same(a, c3.Parent)
        Assert.Same(c3, Plant.GetPlantNode(c3.Id))
        ' An unknown id gives Nothing instead of throwing.
        Assert.Null(Plant.GetPlantNode("unknown"))
        Assert.True(LastTransactionSucceeded())
    End Sub

    <Fact>
    Public Sub MoveBetweenParentsAndToTheRootRightAfterNewPrevious()
        Dim a As IPACTwarePlantNode = Add(Nothing, Nothing, "A")
        Dim b As IPACTwarePlantNode = Add(Nothing, a, "B")
        Dim c As IPACTwarePlantNode = Add(a, Nothing, "C")
        Dim d As IPACTwarePlantNode = Add(a, c, "D")

        ' Roots [A, B]: B to the root with previous Nothing goes first.
        Assert.True(Move(Nothing, Nothing, b))
        ' The collection is one flat list in position order, not a tree walk: moving B to the
        ' front of [A,B,C,D] gives B,A,C,D.
        Assert.Equal("B,A,C,D", Names(Plant.Collection))

        ' A child of A to the root after B leaves A's children.
        Assert.True(Move(Nothing, b, c))
        ' C moves to the position after B: B,C,A,D.
        Assert.Equal("B,C,A,D", Names(Plant.Collection))
        Assert.Null(c.Parent)
        Assert.Equal("D", Names(a.Children))

        ' D from A to B.
        Assert.True(Move(b, Nothing, d))
        Assert.Same(b, d.Parent)
        Assert.Empty(a.Children)
        Assert.Equal("D", Names(b.Children))
    End Sub

    <Fact>
    Public Sub AddVetoedThrowsValidCancelAddsNothingAndEndsTheTransactionFalse()
        AddHandler Plant.AddPlantNodeValidEvent, Sub(s, e) e.Cancel = True

        ' The veto surfaces as an exception from End.
        Assert.Throws(Of PACTwareExceptionValidCancel)(Sub() Add(Nothing, Nothing, "A"))

        Assert.Empty(Plant.Collection)
        ' Nothing was added, so the changed flag stays clear.
        Assert.False(Plant.Changed)
        Assert.False(LastTransactionSucceeded())
        ' The transaction is ended with False rather than left open.
        Assert.Empty(m_Host.Database.OpenTransactions)
    End Sub

    <Fact>
    Public Sub RemoveTakesTheChildrenFirst()
        Dim a As IPACTwarePlantNode = Add(Nothing, Nothing, "A")
        Dim c1 As IPACTwarePlantNode = Add(a, Nothing, "C1")
        Add(a, c1, "C2")
        Add(c1, Nothing, "G")
        ' The tree is A with children C1 (which has child G) and C2, plus a second root K.
        Add(Nothing, a, "K")
        Dim asked As New ConcurrentQueue(Of String)
        AddHandler Plant.RemovePlantNodeValidEvent, Sub(s, e) asked.Enqueue(e.PlantNode.Caption)

        Assert.True(Remove(a))

        ' The walk goes depth first, last child first, and asks about each node only after its
        ' subtree: C2, then G, then C1, then A.
        Assert.Equal("C2,G,C1,A", String.Join(",", asked))
        Assert.Equal("K", Names(Plant.Collection))
        Assert.True(LastTransactionSucceeded())

        ' A removed node is no parent for a new one.
        Assert.Null(Add(a, Nothing, "X"))
        Assert.Equal("K", Names(Plant.Collection))
    End Sub

    <Fact>
    Public Sub RemoveVetoedOnAChildStopsTheWalkAndKeepsThatChild()
        Dim a As IPACTwarePlantNode = Add(Nothing, Nothing, "A")
        Dim c1 As IPACTwarePlantNode = Add(a, Nothing, "C1")
        Add(a, c1, "C2")
        Dim g As IPACTwarePlantNode = Add(c1, Nothing, "G")
        Dim asked As New ConcurrentQueue(Of String)
        AddHandler Plant.RemovePlantNodeValidEvent,
            Sub(s, e)
                asked.Enqueue(e.PlantNode.Caption)
                If e.PlantNode Is c1 Then e.Cancel = True
            End Sub

        Assert.Throws(Of PACTwareExceptionValidCancel)(Sub() Remove(a))

        ' C2 and G went before the veto on C1; A was never asked.
        Assert.Equal("C2,G,C1", String.Join(",", asked))
        Assert.Contains(m_Host.UIKernel.Messages, Function(m) m.Contains("<C1>"))
        ' C2 and G were already removed when the veto came. C1 keeps its place under A, and A
        ' stays because it was never asked.
        Assert.Equal("A,C1", Names(Plant.Collection))
        Assert.Same(a, c1.Parent)
        Assert.Equal("C1", Names(a.Children))
        Assert.Same(c1, Plant.GetPlantNode(c1.Id))
        ' The vetoed node is not disposed and is still found by id.
        Assert.False(CType(c1, PWUtil5.clsBase).IsDisposed)
        Assert.False(LastTransactionSucceeded())
    End Sub

    <Fact>
    Public Sub SaveRebuildsTreeOrderAndClearsChangedUnlessTheNameIsTemporary()
        Dim changes As Integer = 0
        ' Interlocked is used because the event may be raised on another thread.
        AddHandler Plant.ChangedEvent, Sub(s, e) Interlocked.Increment(changes)
        Dim r1 As IPACTwarePlantNode = Add(Nothing, Nothing, "R1")
        Dim r2 As IPACTwarePlantNode = Add(Nothing, r1, "R2")
        Dim x As IPACTwarePlantNode = Add(r1, Nothing, "X")
        Add(r2, Nothing, "Z")
        Add(x, Nothing, "XX")
        Add(r1, x, "Y")
        Assert.True(Plant.Changed)
        ' Before a save, the collection is in insertion order.
        Assert.Equal("R1,R2,X,Z,XX,Y", Names(Plant.Collection))

        m_Host.Database.Save("~$temp", True)
        ' The save rebuilds tree order, each root followed by its subtree depth first: R1, X, XX,
        ' Y, R2, Z. Under a "~$" name the flag stays set.
        Assert.Equal("R1,X,XX,Y,R2,Z", Names(Plant.Collection))
        Assert.True(Plant.Changed)

        m_Host.Database.Save("project", True)
        Assert.False(Plant.Changed)
        ' The count is 2 after six adds: the event fires when the flag is set and when the save
        ' clears it, not once per add.
        Assert.Equal(2, changes)
    End Sub

    <Fact>
    Public Sub RemovingAProjectNodeDropsALeafPlantNodeAndKeepsAParentWithoutIt()
        Dim leafid As String = m_Host.AddNode("", DeviceObject.clsDeviceObject.CatalogueIdHARTCommunication)
        Dim parentid As String = m_Host.AddNode("", DeviceObject.clsDeviceObject.CatalogueIdHARTCommunication)
        Dim leaf As IPACTwarePlantNode = Add(Nothing, Nothing, "L", m_Host.Node(leafid))
        Dim parent As IPACTwarePlantNode = Add(Nothing, leaf, "P", m_Host.Node(parentid))
        ' P has a child, so it cannot simply be dropped when its project node goes.
        Dim child As IPACTwarePlantNode = Add(parent, Nothing, "C")

        Assert.True(m_Host.Project.EndRemoveProjectNode(m_Host.Project.BeginRemoveProjectNode("", leafid, Nothing, Nothing)))
        Assert.True(m_Host.Project.EndRemoveProjectNode(m_Host.Project.BeginRemoveProjectNode("", parentid, Nothing, Nothing)))

        ' Removing the leaf's project node removes that plant node. The parent stays and only
        ' loses its link. The test waits, which allows this to happen after End returns.
        Assert.True(KernelHost.WaitFor(Function() Plant.GetPlantNode(leaf.Id) Is Nothing AndAlso parent.ProjectNode Is Nothing))
        Assert.Same(parent, Plant.GetPlantNode(parent.Id))
        Assert.Equal("C", Names(parent.Children))
    End Sub
End Class
