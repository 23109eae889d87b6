' Copy a node tree to the clipboard, read it back, clear it; paste a clipboard tree.
Imports System.Linq
Imports DevObj = DeviceObject.clsDeviceObject

Public Class ClipboardTests
    Implements IDisposable

    Private m_Host As New KernelHost

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    Private ReadOnly Property Clip As IPACTwareClipboard
        Get
            Return m_Host.Pwbo.Clipboard
        End Get
    End Property

    ''' <summary>
    ''' The End call takes the IAsyncResult that Begin returns, so Copy comes back only when the
    ''' copy is done, with the id of the new clipboard root node.
    ''' </summary>
    Private Function Copy(ByVal id As String) As String
        Return Clip.EndAddProjectNode(Clip.BeginAddProjectNode("", m_Host.Node(id), Nothing, Nothing))
    End Function

    ''' <summary>
    ''' Pastes the clipboard node clipid under parentid, where "" puts it at the top level, and
    ''' waits for the result; the id of the new project node, or "" when the paste is refused.
    ''' </summary>
    Private Function Paste(ByVal parentid As String, ByVal clipid As String) As String
        Return m_Host.Project.EndAddProjectNodeFromClipboard(m_Host.Project.BeginAddProjectNodeFromClipboard("", parentid, clipid, Nothing, Nothing))
    End Function

    ''' <summary>Collects the project nodes of every AddProjectNodeEvent from now on.</summary>
    Private Function CollectAdded() As List(Of IPACTwareProjectNode)
        ' Each handler call locks the list, because events can arrive while the test thread reads
        ' it; the handler stays attached for the rest of the test.
        Dim col As New List(Of IPACTwareProjectNode)
        AddHandler m_Host.Project.AddProjectNodeEvent, Sub(s, e)
                                                           SyncLock col
                                                               col.Add(e.ProjectNode)
                                                           End SyncLock
                                                       End Sub
        Return col
    End Function

    <Fact>
    Public Sub CopyReadsBackByIdAndTagAndClearEmptiesClipboardAndSelection()
        Dim comm As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        Dim dev As String = m_Host.AddNode(comm, DevObj.CatalogueIdHARTDeviceA)

        ' Copying comm also copies its child dev, so the clipboard then holds two nodes.
        Dim rootid As String = Copy(comm)
        Dim root As IPACTwareClipboardNode = Clip.GetClipboardNode(rootid)
        Assert.Equal(m_Host.Node(comm).Tagname, root.Tagname)
        Dim bytag = Clip.GetClipboardtNodeByTag(m_Host.Node(dev).Tagname)
        Assert.Equal(1, bytag.Count)
        ' The parent and child links of clipboard nodes lead to the same node objects that the
        ' lookups give, not to copies of them.
        Assert.Same(root, bytag(0).Parents(0))
        Assert.Same(bytag(0), root.Children.Single())
        Assert.Equal(2, Clip.Collection.Count)
        ' The selected clipboard node is checked through WaitFor rather than at once, because the
        ' selection may follow the copy only later.
        Assert.True(KernelHost.WaitFor(Function() m_Host.Pwbo.SelectedClipboardNode Is root))

        ' After Clear, the old clipboard ids no longer resolve and the selection is cleared.
        Assert.True(Clip.EndClear(Clip.BeginClear("", Nothing, Nothing)))
        Assert.Empty(Clip.Collection)
        Assert.Null(Clip.GetClipboardNode(rootid))
        Assert.True(KernelHost.WaitFor(Function() m_Host.Pwbo.SelectedClipboardNode Is Nothing))
    End Sub

    <Fact>
    Public Sub SelectionFollowsTheLastCopyOrClear()
        ' the selection a copy starts must not overtake the next copy's or clear's
        Dim a As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        Dim b As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        ' Sixty rounds, so that a selection from an earlier copy that lands late shows up: after
        ' copying a then b, b's root must stay selected; after copying a then clearing, nothing
        ' may stay selected.
        For i As Integer = 1 To 60
            Copy(a)
            Dim broot As IPACTwareClipboardNode = Clip.GetClipboardNode(Copy(b))
            Assert.True(Settled(Function() m_Host.Pwbo.SelectedClipboardNode Is broot), "copy " & i)
            Copy(a)
            Clip.EndClear(Clip.BeginClear("", Nothing, Nothing))
            Assert.True(Settled(Function() m_Host.Pwbo.SelectedClipboardNode Is Nothing), "clear " & i)
        Next
    End Sub

    ''' <summary>The condition comes true and still holds a moment later.</summary>
    Private Shared Function Settled(ByVal condition As Func(Of Boolean)) As Boolean
        ' WaitFor alone would pass at the first moment the condition holds; the second check after
        ' 25 ms fails if a late selection from an earlier copy replaced it in between.
        If Not KernelHost.WaitFor(condition) Then Return False
        Thread.Sleep(25)
        Return condition()
    End Function

    <Fact>
    Public Sub CopyReplacesThePreviousCopyAndKeepsWhatWasCopied()
        Dim device As DevObj = CType(m_Host.Kernel.DeviceObjectCollection(0), DevObj)
        Dim first As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        ' This copy is only kept so that the next copy can be shown to drop it.
        Dim firstclip As String = Copy(first)
        Dim comm As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        Dim tag As String = m_Host.Node(comm).Tagname
        device.SetNodeData(m_Host.Node(comm), "copied")

        Dim clipid As String = Copy(comm)
        ' The new copy replaces the old one, and comm has no children, so exactly one clipboard
        ' node remains.
        Assert.Null(Clip.GetClipboardNode(firstclip))
        Assert.Equal(1, Clip.Collection.Count)

        ' The node is changed and then removed after the copy, yet the clipboard node keeps the
        ' tag and the data "copied", and a paste at the top level still rebuilds it from them.
        device.SetNodeData(m_Host.Node(comm), "changed")
        Assert.True(m_Host.Project.EndRemoveProjectNode(m_Host.Project.BeginRemoveProjectNode("", comm, Nothing, Nothing)))
        Assert.Null(m_Host.Node(comm))

        Dim node As IPACTwareClipboardNode = Clip.GetClipboardNode(clipid)
        Assert.Equal(tag, node.Tagname)
        Assert.Equal("copied", node.Data)
        Dim pasted As IPACTwareProjectNode = m_Host.Node(Paste("", clipid))
        Assert.Equal(tag, pasted.Tagname)
        Assert.Equal("copied", pasted.Data)
    End Sub

    <Fact>
    Public Sub PasteCreatesTheTreeParentsBeforeChildrenUnderTheRightParents()
        ' comm -> (gateway -> profibus), HART device A
        Dim comm As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        Dim gw As String = m_Host.AddNode(comm, DevObj.CatalogueIdGateway)
        Dim pb As String = m_Host.AddNode(gw, DevObj.CatalogueIdProfibusDevice)
        Dim dev As String = m_Host.AddNode(comm, DevObj.CatalogueIdHARTDeviceA)
        ' The tags are in the order comm, gateway, dev, profibus, so indexes 0 to 3 in parenttag
        ' below refer to these nodes.
        Dim tags() As String = {comm, gw, dev, pb}.Select(Function(id) m_Host.Node(id).Tagname).ToArray
        Dim clipid As String = Copy(comm)
        ' Collecting starts after the copy, so only the nodes that the paste adds are counted.
        Dim added As List(Of IPACTwareProjectNode) = CollectAdded()

        Dim newid As String = Paste("", clipid)
        ' Events may come after End returns, so the test waits for four and then asserts that
        ' there are exactly four.
        Assert.True(KernelHost.WaitFor(Function() added.Count >= 4))
        Assert.Equal(4, added.Count)
        ' The first event is the pasted root: its id is the one Paste returned, it differs from
        ' the copied node, and it has no parent because it went to the top level.
        Assert.Equal(newid, added(0).Id)
        Assert.NotEqual(comm, newid)
        Assert.Empty(added(0).Parents)
        Assert.Equal(tags.OrderBy(Function(t) t), added.Select(Function(n) n.Tagname).OrderBy(Function(t) t))
        ' each new node under the new node made from its copied parent, which came before it
        Dim parenttag As New Dictionary(Of String, String) From {{tags(1), tags(0)}, {tags(2), tags(0)}, {tags(3), tags(1)}}
        For i As Integer = 1 To 3
            Dim parent As IPACTwareProjectNode = added(i).Parents(0)
            ' For each later node, its parent must already be among the earlier events and carry
            ' the tag of the copied parent; for example, the node tagged like profibus must hang
            ' under the node tagged like the gateway.
            Assert.InRange(added.IndexOf(parent), 0, i - 1)
            Assert.Equal(parenttag(added(i).Tagname), parent.Tagname)
        Next

        ' a sub-tree of the copy pasted under a parent that fits
        Dim gwclip As String = Clip.GetClipboardtNodeByTag(tags(1)).Single().Id
        ' The clipboard still holds the tree after the first paste, so its gateway sub-tree can be
        ' pasted again, this time under the original comm node, and it brings its profibus child
        ' along.
        Dim subid As String = Paste(comm, gwclip)
        Assert.Equal(comm, m_Host.Node(subid).Parents(0).Id)
        Assert.Equal(tags(3), m_Host.Node(subid).Children.Single().Tagname)
    End Sub

    <Fact>
    Public Sub PasteUnderParentThatDoesNotFitShows201AndUnknownIdGivesNothing()
        Dim comm As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        Dim gw As String = m_Host.AddNode(comm, DevObj.CatalogueIdGateway)
        Dim dev As String = m_Host.AddNode(comm, DevObj.CatalogueIdHARTDeviceA)
        Dim clipid As String = Copy(dev)
        Dim count As Integer = m_Host.Project.Collection.Count

        ' A HART device pasted under the gateway is refused: Paste gives "", a message names the
        ' device, and the project keeps its node count.
        Assert.Equal("", Paste(gw, clipid))
        Assert.Contains(m_Host.UIKernel.Messages, Function(m) m.Contains("""HART Device A"" kann an dieser Stelle nicht eingefügt werden"))
        Assert.Equal(count, m_Host.Project.Collection.Count)

        Dim messages As Integer = m_Host.UIKernel.Messages.Count
        ' An unknown clipboard id also gives "", but without adding any message.
        Assert.Equal("", Paste(comm, "{no such clipboard node}"))
        Assert.Equal(count, m_Host.Project.Collection.Count)
        Assert.Equal(messages, m_Host.UIKernel.Messages.Count)
    End Sub
End Class
