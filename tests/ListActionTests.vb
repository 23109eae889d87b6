' Disconnect, download, upload and remove project nodes, one node or a list.
Imports System.Collections.Concurrent
Imports PWID.Exceptions
Imports DevObj = DeviceObject.clsDeviceObject

''' <summary>
''' Each test builds project trees from the catalogue, records the node-action events it subscribes
''' to, and checks their order, their success flags, the messages shown and the online states.
''' </summary>
Public Class ListActionTests
    Implements IDisposable

    Private m_Host As New KernelHost
    ''' <summary>The action events raised, in order.</summary>
    Private m_Events As New ConcurrentQueue(Of PACTwareEventActionProjectNodeArgs)

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    ''' <summary>
    ''' The list variants of the node actions are called through the concrete project class.
    ''' </summary>
    Private ReadOnly Property Prj As PWBO.clsProject
        Get
            Return CType(m_Host.Project, PWBO.clsProject)
        End Get
    End Property

    ''' <summary>
    ''' The handler matches every node-action event, so one method can serve disconnect, download,
    ''' upload and remove through AddressOf.
    ''' </summary>
    Private Sub Collect(sender As Object, e As PACTwareEventActionProjectNodeArgs)
        m_Events.Enqueue(e)
    End Sub

    ''' <summary>Ids of the nodes of the events with this success, in order.</summary>
    Private Function Ids(success As Boolean) As String()
        ' Ids keeps the queue order, so its result shows the order in which the nodes were
        ' handled.
        Return m_Events.Where(Function(e) e.Success = success).Select(Function(e) e.ProjectNode.Id).ToArray
    End Function

    ''' <summary>A communication root, a gateway under it and a Profibus device under that; connected when asked.</summary>
    Private Function Tree(Optional connect As Boolean = False) As String()
        ' Each node is added under the id returned for the previous one, giving a chain of depth
        ' three: communication root, then gateway, then Profibus device.
        Dim comm As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        Dim gw As String = m_Host.AddNode(comm, DevObj.CatalogueIdGateway)
        Dim pd As String = m_Host.AddNode(gw, DevObj.CatalogueIdProfibusDevice)
        ' Connecting only the root is enough for the whole chain, as the disconnect tests find all
        ' three nodes online afterwards.
        If connect Then Assert.True(m_Host.Project.EndConnectNode(m_Host.Project.BeginConnectNode("", comm, True, False, Nothing, Nothing)))
        Return {comm, gw, pd}
    End Function

    Private Function State(id As String) As PACTwareEnumNodeOnlineState
        Return m_Host.Node(id).OnlineState
    End Function

    Private Function Shown(fragment As String) As String
        ' Returns Nothing when no message contains the fragment, so Assert.NotNull(Shown(...))
        ' checks that a message was shown.
        Return m_Host.UIKernel.Messages.FirstOrDefault(Function(m) m.Contains(fragment))
    End Function

#Region "Disconnect"
    <Fact>
    Public Sub DisconnectOfANodeDisconnectsItsChildrenFirst()
        Dim t As String() = Tree(True)
        AddHandler m_Host.Project.DisconnectNodeEvent, AddressOf Collect
        Assert.True(m_Host.Project.EndDisconnectNode(m_Host.Project.BeginDisconnectNode("i", t(0), True, Nothing, Nothing)))
        ' The order is device, gateway, root: a parent is disconnected only after all its
        ' children.
        Assert.Equal({t(2), t(1), t(0)}, Ids(True))
        Assert.All(t, Sub(id) Assert.Equal(PACTwareEnumNodeOnlineState.Offline, State(id)))
    End Sub

    <Fact>
    Public Sub DisconnectListNamingAChildBeforeItsParentStillDisconnectsChildrenFirst()
        Dim t As String() = Tree(True)
        AddHandler m_Host.Project.DisconnectNodeEvent, AddressOf Collect
        ' The list names the gateway before its root. The nodes are still handled children first,
        ' each only once, and without any message.
        Assert.True(Prj.EndDisconnectNodeList(Prj.BeginDisconnectNodeList("i", {t(1), t(0)}, True, Nothing, Nothing)))
        Assert.Equal({t(2), t(1), t(0)}, Ids(True))
        Assert.Empty(m_Host.UIKernel.Messages)
    End Sub

    <Fact>
    Public Sub DisconnectVetoedByTheValidEventDisconnectsNothing()
        Dim t As String() = Tree(True)
        ' The veto targets the gateway, which lies inside the requested root's subtree.
        AddHandler m_Host.Project.DisconnectProjectNodeValidEvent, Sub(s, e) e.Cancel = e.ProjectNode.Id = t(1)
        AddHandler m_Host.Project.DisconnectNodeEvent, AddressOf Collect
        Dim ar As IAsyncResult = Prj.BeginDisconnectNodeList("i", {t(0)}, True, Nothing, Nothing)
        ' The veto ends the whole list before any node is disconnected: End throws, no event is
        ' raised and the device stays connected.
        Assert.Throws(Of PACTwareExceptionValidCancel)(Function() Prj.EndDisconnectNodeList(ar))
        Assert.Empty(m_Events)
        Assert.Equal(PACTwareEnumNodeOnlineState.Connected, State(t(2)))
    End Sub

    ''' <summary>After the first device is disconnected the driver moves the other, connected one under its gateway, so the device refuses that gateway.</summary>
    <Fact>
    Public Sub DeviceRefusalAsks221AndNoStopsTheRest229ListsTheErrors()
        Dim t As String() = Tree()
        ' A second gateway with its own device is added under the same root, so the root has two
        ' branches.
        Dim pd2 As String = m_Host.AddNode(m_Host.AddNode(t(0), DevObj.CatalogueIdGateway), DevObj.CatalogueIdProfibusDevice)
        ' Connecting the root brings both branches online.
        Prj.EndConnectNodeList(Prj.BeginConnectNodeList("", {t(0)}, True, False, Nothing, Nothing))
        Dim dev As DevObj = CType(m_Host.Kernel.DeviceObjectCollection(0), DevObj)
        AddHandler m_Host.Project.DisconnectNodeEvent, Sub(s, e)
                                                           m_Events.Enqueue(e)
                                                           ' On the first disconnect event only, the handler
                                                           ' moves whichever device was not just disconnected
                                                           ' under the gateway of the one that was. That
                                                           ' gateway then has a connected child, and the device
                                                           ' refuses to disconnect it.
                                                           If m_Events.Count = 1 Then dev.MoveNode(m_Host.Node(If(e.ProjectNode.Id = pd2, t(2), pd2)), e.ProjectNode.Parents(0))
                                                       End Sub
        ' The queued No answers question 221 after the refusal, so the remaining nodes are not
        ' disconnected.
        m_Host.UIKernel.SetNextAnswer(PACTwareEnumMessageReturn.No)
        Assert.False(Prj.EndDisconnectNodeList(Prj.BeginDisconnectNodeList("i", {t(0)}, True, Nothing, Nothing)))
        Assert.NotNull(Shown("Die Verbindung zum Gerät konnte nicht geschlossen werden"))
        ' The gateway that refused is the parent of the device disconnected first.
        Dim refused As IPACTwareProjectNode = m_Events.First.ProjectNode.Parents(0)
        Assert.Contains(refused.Caption, Shown("Beim Verbindungsabbau"))
        ' The refused gateway, then the other device, gateway and the root cancelled.
        Assert.Equal(refused.Id, Ids(False).First)
        Assert.Equal(4, Ids(False).Length)
        ' The root's disconnect was cancelled, so it stays connected.
        Assert.Equal(PACTwareEnumNodeOnlineState.Connected, State(t(0)))
    End Sub

    <Fact>
    Public Sub CancelDisconnectCancelsTheNodesLeft()
        Dim t As String() = Tree(True)
        AddHandler m_Host.Project.DisconnectNodeEvent, AddressOf Collect
        ' A delay of 300 per device operation keeps the walk running long enough to cancel it
        ' after the first node. The host's Dispose sets the delay back to 0.
        DevObj.Delay = 300
        Dim ar As IAsyncResult = m_Host.Project.BeginDisconnectNode("i", t(0), False, Nothing, Nothing)
        ' The first event is the device, the deepest node, so the cancel arrives while the gateway
        ' or the root is still pending.
        Assert.True(KernelHost.WaitFor(Function() m_Events.Count = 1))
        Assert.True(m_Host.Project.CancelDisconnect(ar))
        Assert.False(m_Host.Project.EndDisconnectNode(ar))
        ' The gateway may have started before the cancel; the root is cancelled either way.
        Assert.Equal(3, m_Events.Count)
        Assert.Equal(t(2), Ids(True).First)
        Assert.Equal(t(0), Ids(False).Last)
        Assert.Equal(PACTwareEnumNodeOnlineState.Connected, State(t(0)))
    End Sub
#End Region

#Region "Download, upload"
    <Fact>
    Public Sub DownloadOfAConnectedNodeWithChildrenDownloadsEach()
        Dim t As String() = Tree(True)
        AddHandler m_Host.Project.DownloadNodeEvent, AddressOf Collect
        Assert.True(m_Host.Project.EndDownloadNode(m_Host.Project.BeginDownloadNode("i", t(0), True, True, Nothing, Nothing)))
        ' Download reports root, gateway and device in that order: parent first, unlike
        ' disconnect.
        Assert.Equal(t, Ids(True))
        Assert.Empty(m_Host.UIKernel.Messages)
    End Sub

    <Fact>
    Public Sub DownloadOfAnOfflineNodeAsks205YesConnectsNoFailsAndWithoutVerboseFails()
        Dim a As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        ' Two separate roots that were never connected.
        Dim b As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        AddHandler m_Host.Project.DownloadNodeEvent, AddressOf Collect
        ' Answers are consumed in order: Yes to question 205 for a (connect and download), No for
        ' b.
        m_Host.UIKernel.SetNextAnswer(PACTwareEnumMessageReturn.Yes)
        m_Host.UIKernel.SetNextAnswer(PACTwareEnumMessageReturn.No)
        ' The list returns False because b fails, even though a succeeds.
        Assert.False(Prj.EndDownloadNodeList(Prj.BeginDownloadNodeList("i", {a, b}, False, True, Nothing, Nothing)))
        ' Question 205 is asked once for each offline node.
        Assert.Equal(2, m_Host.UIKernel.Messages.Where(Function(m) m.StartsWith("Es besteht keine Verbindung")).Count)
        Assert.Equal({a}, Ids(True))
        Assert.Equal({b}, Ids(False))
        Assert.Equal(PACTwareEnumNodeOnlineState.Connected, State(a))
        Dim errors As String = Shown("Beim Schreiben der Gerätedaten")
        ' The error summary lists b's caption.
        Assert.Contains(m_Host.Node(b).Caption, errors)
        ' The caption followed by a colon would mark an entry in the failure list, so this checks
        ' that a, which succeeded, is not listed.
        Assert.DoesNotContain(m_Host.Node(a).Caption & ":", errors)
        ' Without verbose no question: the node fails.
        Dim count As Integer = m_Host.UIKernel.Messages.Count
        Assert.False(m_Host.Project.EndDownloadNode(m_Host.Project.BeginDownloadNode("i", b, False, False, Nothing, Nothing)))
        ' No message was added, so the offline node fails without a question.
        Assert.Equal(count, m_Host.UIKernel.Messages.Count)
        Assert.Equal(PACTwareEnumNodeOnlineState.Offline, State(b))
    End Sub

    <Fact>
    Public Sub UploadUploadsConnectedNodesAndLists226ForTheFailedOnes()
        Dim t As String() = Tree(True)
        Dim off As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        AddHandler m_Host.Project.UploadNodeEvent, AddressOf Collect
        m_Host.UIKernel.SetNextAnswer(PACTwareEnumMessageReturn.No)
        ' Uploading the gateway raises success events for the root and the gateway but none for
        ' the device below the gateway. The offline root fails because the queued No declines to
        ' connect it.
        Assert.False(Prj.EndUploadNodeList(Prj.BeginUploadNodeList("i", {t(1), off}, False, True, Nothing, Nothing)))
        Assert.Equal({t(0), t(1)}, Ids(True))
        Assert.Equal({off}, Ids(False))
        ' The failed node is named in message 226, the list of upload errors.
        Assert.Contains(m_Host.Node(off).Caption, Shown("Beim Laden der Gerätedaten"))
    End Sub

    <Fact>
    Public Sub ClosingTheUploadWindowAsks214And219AndStopsWithoutWaiting()
        Dim t As String() = Tree(True)
        AddHandler m_Host.Project.UploadNodeEvent, AddressOf Collect
        ' A delay of 1000 keeps the upload running while the window is closed.
        DevObj.Delay = 1000
        Dim n As Integer = m_Host.UIKernel.Windows.Count
        Dim ar As IAsyncResult = m_Host.Project.BeginUploadNode("i", t(0), True, True, Nothing, Nothing)
        ' A new window in the kernel's list is the upload's progress window, which is then at
        ' index n.
        Assert.True(KernelHost.WaitFor(Function() m_Host.UIKernel.Windows.Count > n))
        ' Lets the UI thread finish START (its progress step pumps messages) so the root's upload runs.
        Thread.Sleep(100)
        ' One queued Yes answers the first question (214); the test checks that both questions
        ' were shown.
        m_Host.UIKernel.SetNextAnswer(PACTwareEnumMessageReturn.Yes)
        m_Host.UIKernel.Windows(n).CloseByUser()
        ' The 600 ms limit is shorter than one device step of 1000 ms, so the operation must end
        ' without waiting for the running step.
        Assert.True(ar.AsyncWaitHandle.WaitOne(600))
        Assert.False(m_Host.Project.EndUploadNode(ar))
        Assert.NotNull(Shown("Wollen Sie den Upload abbrechen"))
        Assert.NotNull(Shown("Wollen Sie den Upload trotzdem stoppen"))
        ' All three nodes are reported as failed, root first.
        Assert.Equal(t, Ids(False))
    End Sub
#End Region

#Region "Remove"
    <Fact>
    Public Sub RemoveTakesTheChildrenAlongAndEndsTheTransaction()
        Dim t As String() = Tree()
        AddHandler m_Host.Project.RemoveProjectNodeEvent, AddressOf Collect
        ' Removing the gateway also removes the device below it, and the device goes first.
        Assert.True(m_Host.Project.EndRemoveProjectNode(m_Host.Project.BeginRemoveProjectNode("i", t(1), Nothing, Nothing)))
        Assert.Equal({t(2), t(1)}, Ids(True))
        ' Only the requested node's event carries the caller's invoke id; the child removed with
        ' it reports "".
        Assert.Equal({"", "i"}, m_Events.Select(Function(e) e.InvokeId).ToArray)
        Assert.Equal({t(0)}, m_Host.Project.Collection.Select(Function(n) n.Id).ToArray)
        ' The removal runs in one database transaction, which ends with success, and none are left
        ' open.
        Assert.True(m_Host.Database.EndedTransactions.Single.Value)
        Assert.Empty(m_Host.Database.OpenTransactions)
    End Sub

    <Fact>
    Public Sub RemoveVetoedOrAnswered202NoKeepsTheNode()
        Dim t As String() = Tree()
        ' The veto targets the only node in the first list.
        AddHandler m_Host.Project.RemoveProjectNodeValidEvent, Sub(s, e) e.Cancel = e.ProjectNode.Id = t(2)
        Dim ar As IAsyncResult = Prj.BeginRemoveProjectNodeList("i", {t(2)}, True, Nothing, Nothing)
        ' A veto makes End throw instead of returning False.
        Assert.Throws(Of PACTwareExceptionValidCancel)(Sub() Prj.EndRemoveProjectNodeList(ar))
        m_Host.UIKernel.SetNextAnswer(PACTwareEnumMessageReturn.No)
        ' The queued No answers question 202, so the gateway and its device are kept.
        Prj.EndRemoveProjectNodeList(Prj.BeginRemoveProjectNodeList("i", {t(1)}, True, Nothing, Nothing))
        Assert.NotNull(Shown("wirklich entfernen"))
        Assert.Equal(3, m_Host.Project.Collection.Count)
        ' Both attempts ended their transactions without success, and neither left one open.
        Assert.False(m_Host.Database.EndedTransactions.Any(Function(x) x.Value))
        Assert.Empty(m_Host.Database.OpenTransactions)
    End Sub

    ''' <summary>A connected node is refused by the device; once offline, a new remove reports its own invoke id.</summary>
    <Fact>
    Public Sub RemoveRefusedByTheDeviceKeepsTheNodeShows203AndALaterRemoveHasItsOwnInvokeId()
        Dim t As String() = Tree(True)
        AddHandler m_Host.Project.RemoveProjectNodeEvent, AddressOf Collect
        ' The device refuses to remove a node that is still connected: End returns False, the node
        ' stays, message 203 is shown and the transaction ends without success.
        Assert.False(m_Host.Project.EndRemoveProjectNode(m_Host.Project.BeginRemoveProjectNode("first", t(2), Nothing, Nothing)))
        Assert.NotNull(m_Host.Node(t(2)))
        Assert.NotNull(Shown("Das Gerät konnte nicht entfernt werden"))
        Assert.False(m_Host.Database.EndedTransactions.Single.Value)
        Assert.True(m_Host.Project.EndDisconnectNode(m_Host.Project.BeginDisconnectNode("", t(2), False, Nothing, Nothing)))
        Assert.True(m_Host.Project.EndRemoveProjectNode(m_Host.Project.BeginRemoveProjectNode("second", t(2), Nothing, Nothing)))
        ' The refused attempt raised no remove event, so the only event is the later one, with its
        ' own invoke id.
        Assert.Equal("second", m_Events.Single.InvokeId)
    End Sub

    <Fact>
    Public Sub RemovedProjectNodeIsForgottenByThePlant()
        Dim t As String() = Tree()
        Dim plant As IPACTwarePlant = m_Host.Pwbo.Plant
        ' This plant node is linked to the device, which is removed together with its gateway.
        Dim leaf As IPACTwarePlantNode = plant.EndAddPlantNode(plant.BeginAddPlantNode("", Nothing, Nothing, "leaf", Nothing, m_Host.Node(t(2)), Nothing, Nothing))
        Dim other As IPACTwarePlantNode = plant.EndAddPlantNode(plant.BeginAddPlantNode("", Nothing, Nothing, "other", Nothing, m_Host.Node(t(0)), Nothing, Nothing))
        Assert.True(m_Host.Project.EndRemoveProjectNode(m_Host.Project.BeginRemoveProjectNode("i", t(1), Nothing, Nothing)))
        ' Only the plant node linked to the surviving root remains.
        Assert.Equal({other}, plant.Collection.ToArray)
    End Sub
#End Region
End Class
