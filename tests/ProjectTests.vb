' Add from the catalogue, exchange, move, find nodes, the device object's own node changes.
Imports System.Collections.Concurrent
Imports System.Linq
Imports DeviceObject

''' <summary>
''' xUnit creates a new instance for each test, so every test gets its own KernelHost and project,
''' and Dispose releases that host when the test ends.
''' </summary>
Public Class ProjectTests
    Implements IDisposable

    Private m_Host As New KernelHost

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    Private ReadOnly Property Project As IPACTwareProject
        Get
            Return m_Host.Project
        End Get
    End Property

    ''' <summary>
    ''' Adds a HART communication node at the root, since the parent id is empty. It returns the new
    ''' node id, or an empty string when the add is refused.
    ''' </summary>
    Private Function Comm() As String
        Return m_Host.AddNode("", clsDeviceObject.CatalogueIdHARTCommunication)
    End Function

    ''' <summary>
    ''' Asks for a HART device A under the given parent. An empty result means the add was refused,
    ''' and the tests check for that.
    ''' </summary>
    Private Function HartA(ByVal parentid As String) As String
        Return m_Host.AddNode(parentid, clsDeviceObject.CatalogueIdHARTDeviceA)
    End Function

    ''' <summary>
    ''' Reads only the first entry of the node's parent list.
    ''' </summary>
    Private Function ParentId(ByVal id As String) As String
        Return m_Host.Node(id).Parents(0).Id
    End Function

    ''' <summary>
    ''' Runs the asynchronous move to completion at once, with no callback or state. The Boolean
    ''' from the End call tells whether the node moved.
    ''' </summary>
    Private Function Move(ByVal id As String, ByVal newparentid As String) As Boolean
        Return Project.EndMoveProjectNode(Project.BeginMoveProjectNode("m", id, newparentid, Nothing, Nothing))
    End Function

    ''' <summary>
    ''' Runs the exchange to completion in the same way. It returns the id of the replacement node,
    ''' or an empty string when the exchange is refused.
    ''' </summary>
    Private Function Exchange(ByVal id As String, ByVal catalogueid As String) As String
        Return Project.EndExchangeProjectNode(Project.BeginExchangeProjectNode("x", id, catalogueid, Nothing, Nothing))
    End Function

    <Fact>
    Public Sub AddFromCatalogueAddsUnderTheParentAndReportsTheCreatedNode()
        ' The queue collects the handler's arguments safely, whichever thread raises the event.
        Dim added As New ConcurrentQueue(Of PACTwareEventActionProjectNodeArgs)
        AddHandler Project.AddProjectNodeEvent, Sub(s, e) added.Enqueue(e)

        Dim commid As String = Comm()
        Dim aid As String = HartA(commid)

        Assert.NotEqual("", aid)
        Assert.Equal(commid, ParentId(aid))
        ' Only successful reports are compared. They arrive in the order of the adds: the
        ' communication node first, then the device.
        Assert.Equal({commid, aid}, added.Where(Function(e) e.Success).Select(Function(e) e.ProjectNode.Id).ToArray)
        Assert.True(Project.Changed)
        ' A successful add leaves no message for the user.
        Assert.Empty(m_Host.UIKernel.Messages)
    End Sub

    <Fact>
    Public Sub AddFromCatalogueChecksTheProtocolAndClimbsToTheFirstAncestorThatFits()
        ' A HART device is refused at the root, with message 201 naming it.
        Assert.Equal("", HartA(""))
        ' The refusal produces exactly one message, and no node is created at all.
        Assert.Contains("HART Device A", Assert.Single(m_Host.UIKernel.Messages))
        Assert.Empty(Project.Collection)

        ' A HART device asked under another HART device lands under the communication node.
        Dim commid As String = Comm()
        ' The requested parent is the new device A node, but the next assertion finds B one level
        ' up, under the communication node.
        Dim bid As String = m_Host.AddNode(HartA(commid), clsDeviceObject.CatalogueIdHARTDeviceB)
        Assert.NotEqual("", bid)
        Assert.Equal(commid, ParentId(bid))
    End Sub

    <Fact>
    Public Sub AddFromCatalogueVetoRefusesWithMessage201OnlyWhenVerbose()
        Dim commid As String = Comm()
        ' The handler cancels every later add in this test, so the node count below stays at the
        ' communication node alone.
        AddHandler Project.AddProjectNodeValidEvent, Sub(s, e) e.Cancel = True

        Assert.Equal("", HartA(commid))
        Assert.Contains("HART Device A", Assert.Single(m_Host.UIKernel.Messages))

        Dim proj As PWBO.clsProject = CType(Project, PWBO.clsProject)
        ' The add is called on the concrete project class with both flags False. The vetoed add
        ' then returns an empty string and adds no second message.
        Dim ar As IAsyncResult = proj.BeginAddProjectNodeFromCatalogue("", commid, clsDeviceObject.CatalogueIdHARTDeviceA, False, False, Nothing, Nothing)
        Assert.Equal("", Project.EndAddProjectNodeFromCatalogue(ar))
        Assert.Single(m_Host.UIKernel.Messages)
        Assert.Equal(1, Project.Collection.Count)
    End Sub

    <Fact>
    Public Sub ExchangeReplacesTheNodeInItsPlaceUnderTheParent()
        Dim commid As String = Comm()
        Dim a1 As String = HartA(commid)
        Dim a2 As String = HartA(commid)

        Dim newid As String = Exchange(a1, clsDeviceObject.CatalogueIdHARTDeviceB)

        Assert.NotEqual("", newid)
        ' The old node is gone: its id no longer resolves.
        Assert.Null(m_Host.Node(a1))
        Assert.Equal(clsDeviceObject.CatalogueIdHARTDeviceB, m_Host.Node(newid).CatalogueObject.Id)
        Assert.Equal({newid, a2}, m_Host.Node(commid).Children.Select(Function(n) n.Id).ToArray)
    End Sub

    <Fact>
    Public Sub ExchangeRefusesAnUnfittingParentAndEndsAVetoWithValidCancel()
        Dim commid As String = Comm()
        Dim aid As String = HartA(commid)

        ' The communication node does not support the Profibus device.
        Assert.Equal("", Exchange(aid, clsDeviceObject.CatalogueIdProfibusDevice))
        ' A refused exchange leaves the original node and its catalogue entry untouched.
        Assert.Equal(clsDeviceObject.CatalogueIdHARTDeviceA, m_Host.Node(aid).CatalogueObject.Id)

        AddHandler Project.ExchangeProjectNodeValidEvent, Sub(s, e) e.Cancel = True
        ' Unlike the vetoed add, which returned an empty string, a vetoed exchange throws. The
        ' communication node and device A both remain.
        Assert.Throws(Of PWID.Exceptions.PACTwareExceptionValidCancel)(Function() Exchange(aid, clsDeviceObject.CatalogueIdHARTDeviceB))
        Assert.NotNull(m_Host.Node(aid))
        Assert.Equal(2, Project.Collection.Count)
    End Sub

    <Fact>
    Public Sub MoveMovesUnderTheNewParentInATransactionAndReportsBothParents()
        Dim moved As New ConcurrentQueue(Of PACTwareEventActionMoveProjectNodeArgs)
        AddHandler Project.MoveProjectNodeEvent, Sub(s, e) moved.Enqueue(e)
        Dim comm1 As String = Comm()
        Dim comm2 As String = Comm()
        Dim aid As String = HartA(comm1)

        Assert.True(Move(aid, comm2))

        Assert.Equal(comm2, ParentId(aid))
        Assert.Empty(m_Host.Node(comm1).Children)
        ' Exactly one transaction has ended, with the value True, and none is left open.
        Assert.True(Assert.Single(m_Host.Database.EndedTransactions).Value)
        Assert.Empty(m_Host.Database.OpenTransactions)
        Dim m As PACTwareEventActionMoveProjectNodeArgs = Assert.Single(moved)
        Assert.True(m.Success)
        Assert.Equal(comm1, m.OldParent.Id)
        Assert.Equal(comm2, m.NewParent.Id)
    End Sub

    <Fact>
    Public Sub MoveRefusesAConnectedNodeAnUnfittingParentAndAVeto()
        Dim comm1 As String = Comm()
        Dim comm2 As String = Comm()
        Dim aid As String = HartA(comm1)
        Dim bid As String = HartA(comm2)
        ' The communication node and its device A are connected before the moves are tried.
        For Each id As String In {comm1, aid}
            Dim n As IPACTwareProjectNodeInt = CType(m_Host.Node(id), IPACTwareProjectNodeInt)
            Assert.True(n.EndConnect(n.BeginConnect("", False, Nothing, Nothing)))
        Next

        ' Moving the connected device returns False instead of throwing, and the node stays where
        ' it was.
        Assert.False(Move(aid, comm2))
        Assert.Equal(comm1, ParentId(aid))

        ' A HART device supports no protocol, so it cannot take another HART device.
        Assert.False(Move(bid, aid))
        Assert.Equal(comm2, ParentId(bid))

        AddHandler Project.MoveProjectNodeValidEvent, Sub(s, e) e.Cancel = True
        ' A vetoed move throws, as the vetoed exchange did. Across all three refused moves, no
        ' transaction was ended.
        Assert.Throws(Of PWID.Exceptions.PACTwareExceptionValidCancel)(Function() Move(bid, comm1))
        Assert.Equal(comm2, ParentId(bid))
        Assert.Empty(m_Host.Database.EndedTransactions)
    End Sub

    <Fact>
    Public Sub FindsNodesByIdAndEveryNodeByTag()
        Dim commid As String = Comm()
        Dim aid As String = HartA(commid)
        ' A pasted copy (of the node and its child) keeps the tags, so two nodes share each tag.
        Dim clipid As String = m_Host.Pwbo.Clipboard.EndAddProjectNode(m_Host.Pwbo.Clipboard.BeginAddProjectNode("", m_Host.Node(commid), Nothing, Nothing))
        Dim copyid As String = Project.EndAddProjectNodeFromClipboard(Project.BeginAddProjectNodeFromClipboard("", "", clipid, Nothing, Nothing))
        Assert.NotEqual("", copyid)
        Dim tag As String = m_Host.Node(commid).Tagname

        Assert.Equal(aid, Project.GetProjectNode(aid).Id)
        Assert.Null(Project.GetProjectNode("{unknown}"))
        ' Both sides are sorted, so only the set of ids is compared, not the order in which the
        ' project returns them.
        Assert.Equal({commid, copyid}.OrderBy(Function(i) i), Project.GetProjectNodeByTag(tag).Select(Function(n) n.Id).OrderBy(Function(i) i))
        Assert.Empty(Project.GetProjectNodeByTag("no such tag"))
        Dim all As String() = Project.Collection.Select(Function(n) n.Id).ToArray
        ' Four nodes: the communication node, device A, and a copy of each.
        Assert.Equal(4, all.Length)
        Assert.Contains(aid, all)
        ' SortedCollection holds the same nodes as Collection. Its own order is not checked here.
        Assert.Equal(all.OrderBy(Function(i) i), Project.SortedCollection.Select(Function(n) n.Id).OrderBy(Function(i) i))
    End Sub

    <Fact>
    Public Sub ANodeTheDeviceMovesOnItsOwnIsReportedAndMarksTheProjectChanged()
        Dim moved As New ConcurrentQueue(Of PACTwareEventActionMoveProjectNodeArgs)
        Dim changed As Integer = 0
        AddHandler Project.MoveProjectNodeEvent, Sub(s, e) moved.Enqueue(e)
        AddHandler Project.ChangedEvent, Sub(s, e) Interlocked.Increment(changed)
        Dim comm1 As String = Comm()
        Dim comm2 As String = Comm()
        Dim aid As String = HartA(comm1)
        ' Saving clears Changed. The counter is then reset so that change events raised during
        ' setup are not counted.
        m_Host.Database.Save("project", True)
        Assert.False(Project.Changed)
        changed = 0

        ' The device object at index 0 of the kernel's collection is used.
        Dim device As clsDeviceObject = CType(m_Host.Kernel.DeviceObjectCollection(0), clsDeviceObject)
        ' The move is made by the device object directly, not through the project. Even so, the
        ' project reports exactly one move and raises ChangedEvent once.
        device.MoveNode(m_Host.Node(aid), m_Host.Node(comm2))

        Dim m As PACTwareEventActionMoveProjectNodeArgs = Assert.Single(moved)
        Assert.Equal(aid, m.ProjectNode.Id)
        Assert.Equal(comm1, m.OldParent.Id)
        Assert.Equal(comm2, m.NewParent.Id)
        Assert.True(Project.Changed)
        Assert.Equal(1, changed)
    End Sub

    <Fact>
    Public Sub ANodeTheDeviceRemovesOnItsOwnLeavesTheProjectWithAnEmptyInvokeId()
        Dim removed As New ConcurrentQueue(Of PACTwareEventActionProjectNodeArgs)
        AddHandler Project.RemoveProjectNodeEvent, Sub(s, e) removed.Enqueue(e)
        Dim commid As String = Comm()
        Dim aid As String = HartA(commid)
        Dim keep As String = Comm()

        Dim n As IPACTwareProjectNodeInt = CType(m_Host.Node(commid), IPACTwareProjectNodeInt)
        ' Removing the communication node also removes its child device, and EndRemove reports
        ' success.
        Assert.True(n.EndRemove(n.BeginRemove("", Nothing, Nothing)))

        ' The removal events may still be arriving after EndRemove returns, so the test waits
        ' until it has seen both.
        Assert.True(KernelHost.WaitFor(Function() removed.Count = 2))
        ' The child is reported before its parent.
        Assert.Equal({aid, commid}, removed.Select(Function(e) e.ProjectNode.Id).ToArray)
        Assert.All(removed, Sub(e) Assert.Equal("", e.InvokeId))
        ' Only the untouched communication node remains in the project.
        Assert.Equal({keep}, Project.Collection.Select(Function(x) x.Id).ToArray)
    End Sub
End Class
