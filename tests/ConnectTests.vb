' Connect one node or a list, the progress window, the changed-data dialog.
Imports System.Collections.Concurrent
Imports DevObj = DeviceObject.clsDeviceObject

Public Class ConnectTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a new host, and Dispose below ends it.
    ''' </summary>
    Private m_Host As New KernelHost
    ''' <summary>
    ''' A concurrent queue, because the event can be raised on another thread while the test reads
    ''' the queue.
    ''' </summary>
    Private ReadOnly m_Events As New ConcurrentQueue(Of PACTwareEventActionProjectNodeArgs)

    Public Sub New()
        ' The handler is attached in the constructor, so every ConnectNodeEvent of the test is
        ' kept in the order it was raised.
        AddHandler m_Host.Project.ConnectNodeEvent, Sub(s, e) m_Events.Enqueue(e)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    ''' <summary>
    ''' The concrete project class is needed for BeginConnectNodeList, which the tests call only
    ''' through this property.
    ''' </summary>
    Private ReadOnly Property Project As PWBO.clsProject
        Get
            Return CType(m_Host.Project, PWBO.clsProject)
        End Get
    End Property

    Private Function State(ByVal id As String) As PACTwareEnumNodeOnlineState
        Return m_Host.Node(id).OnlineState
    End Function

    ''' <summary>The result of the connect; False when End throws the device's exception.</summary>
    Private Function EndOrFalse(ByVal ar As IAsyncResult) As Boolean
        ' Only PACTwareException turns into False; any other exception still fails the test.
        Try
            Return m_Host.Project.EndConnectNode(ar)
        Catch ex As PWID.Exceptions.PACTwareException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first event reported for the node, or Nothing while none has come.
    ''' </summary>
    Private Function Reported(ByVal id As String) As PACTwareEventActionProjectNodeArgs
        Return m_Events.FirstOrDefault(Function(e) e.ProjectNode.Id = id)
    End Function

    ''' <summary>A communication node with two HART devices; the ids, root first.</summary>
    Private Function Tree() As String()
        Dim comm As String = m_Host.AddNode("", DevObj.CatalogueIdHARTCommunication)
        ' ids(0) is the communication node, ids(1) device A and ids(2) device B.
        Return {comm, m_Host.AddNode(comm, DevObj.CatalogueIdHARTDeviceA), m_Host.AddNode(comm, DevObj.CatalogueIdHARTDeviceB)}
    End Function

    ''' <summary>Starts a slow list connect of the tree and waits for its progress window.</summary>
    Private Function StartSlow(ByVal ids() As String) As IAsyncResult
        ' Delay is Shared on the device class; it is raised here so that the list is still
        ' connecting while the test inspects or cancels it.
        DevObj.Delay = 600
        Dim ar As IAsyncResult = Project.BeginConnectNodeList("", ids, False, True, Nothing, Nothing)
        ' With the last flag True a progress window opens, and the test waits for it before it
        ' goes on.
        Assert.True(KernelHost.WaitFor(Function() m_Host.UIKernel.Windows.Count = 1))
        Return ar
    End Function

    <Fact>
    Public Sub ConnectWithParentsConnectsTheParentFirstInTheProgressWindow()
        Dim ids() As String = Tree()
        ' Connecting device A with the third flag False also connects its parent first, while its
        ' sibling B stays offline; the events come in the order parent, then device.
        Assert.True(m_Host.Project.EndConnectNode(m_Host.Project.BeginConnectNode("", ids(1), False, True, Nothing, Nothing)))
        Assert.Equal(PACTwareEnumNodeOnlineState.Connected, State(ids(0)))
        Assert.Equal(PACTwareEnumNodeOnlineState.Connected, State(ids(1)))
        Assert.Equal(PACTwareEnumNodeOnlineState.Offline, State(ids(2)))
        Assert.True(KernelHost.WaitFor(Function() m_Events.Count = 2))
        Assert.Equal({ids(0), ids(1)}, m_Events.Select(Function(e) e.ProjectNode.Id).ToArray)
        Assert.True(m_Events.All(Function(e) e.Success))
        Dim window As Frame.clsWindow = Assert.Single(m_Host.UIKernel.Windows)
        ' The progress window closes on its own once the connect is done; the test allows 5000 for
        ' this.
        Assert.True(window.WaitClosed(5000))
    End Sub

    <Fact>
    Public Sub ConnectWithChildrenWithoutWindowConnectsTheWholeTree()
        Dim ids() As String = Tree()
        Dim gateway As String = m_Host.AddNode(ids(0), DevObj.CatalogueIdGateway)
        Dim profibus As String = m_Host.AddNode(gateway, DevObj.CatalogueIdProfibusDevice)
        ' With flags True and False the whole sub-tree connects, gateway and Profibus device
        ' included, and no window is opened.
        Assert.True(m_Host.Project.EndConnectNode(m_Host.Project.BeginConnectNode("", ids(0), True, False, Nothing, Nothing)))
        For Each id As String In ids.Concat({gateway, profibus})
            Assert.Equal(PACTwareEnumNodeOnlineState.Connected, State(id))
        Next
        Assert.Empty(m_Host.UIKernel.Windows)
    End Sub

    <Fact>
    Public Sub VetoCancelsTheWholeConnect()
        Dim ids() As String = Tree()
        AddHandler m_Host.Project.ConnectProjectNodeValidEvent, Sub(s, e) e.Cancel = (e.ProjectNode.Id = ids(2))
        Dim ar As IAsyncResult = m_Host.Project.BeginConnectNode("", ids(0), True, True, Nothing, Nothing)
        ' One veto, for device B only, makes End throw PACTwareExceptionValidCancel, and no node
        ' of the tree is left connected, not even those the veto did not name.
        Assert.Throws(Of PWID.Exceptions.PACTwareExceptionValidCancel)(Function() m_Host.Project.EndConnectNode(ar))
        Assert.True(ids.All(Function(id) State(id) = PACTwareEnumNodeOnlineState.Offline))
    End Sub

    <Fact>
    Public Sub DeviceFailureIsReportedInMessage228()
        Dim ids() As String = Tree()
        Dim ar As IAsyncResult = m_Host.Project.BeginConnectNode("", ids(1), True, True, Nothing, Nothing)
        ' A single connect whose device fails makes End throw, which EndOrFalse turns into False.
        Assert.False(EndOrFalse(ar))
        Assert.Equal(PACTwareEnumNodeOnlineState.Offline, State(ids(1)))
        ' Exactly one message is shown; it carries the device's own error text, and the event
        ' reports Success as False.
        Dim msg As String = Assert.Single(m_Host.UIKernel.Messages)
        Assert.StartsWith("Beim Verbindungsaufbau sind ein oder mehrere Fehler aufgetreten", msg)
        Assert.Contains("is not connected", msg)
        Assert.True(KernelHost.WaitFor(Function() Reported(ids(1)) IsNot Nothing))
        Assert.False(Reported(ids(1)).Success)

        ' A failed node that others follow in the list is listed too, and the list fails.
        Assert.False(m_Host.Project.EndConnectNode(Project.BeginConnectNodeList("", {ids(2), ids(0)}, True, True, Nothing, Nothing)))
        Assert.Equal(PACTwareEnumNodeOnlineState.Connected, State(ids(0)))
        Assert.Contains(m_Host.Node(ids(2)).Caption & ": ", m_Host.UIKernel.Messages.Last)
    End Sub

    <Fact>
    Public Sub ClosingTheWindowAsks204AndYesCancelsTheNodesLeft()
        Dim ids() As String = Tree()
        Dim ar As IAsyncResult = StartSlow(ids)
        Dim window As Frame.clsWindow = m_Host.UIKernel.Windows(0)
        ' SetNextAnswer sets the answer to the next question: No keeps the window open and the
        ' connect running, Yes closes it, and each attempt asks the same question once.
        m_Host.UIKernel.SetNextAnswer(PACTwareEnumMessageReturn.No)
        Assert.False(window.CloseByUser())
        m_Host.UIKernel.SetNextAnswer(PACTwareEnumMessageReturn.Yes)
        Assert.True(window.CloseByUser())
        Assert.Equal({"Wollen Sie den Verbindungsaufbau wirklich unterbrechen?", "Wollen Sie den Verbindungsaufbau wirklich unterbrechen?"}, m_Host.UIKernel.Messages.Take(2).ToArray)
        ' The node that was done before the Yes stays connected; the devices left stay offline and
        ' are reported with Success False.
        Assert.False(m_Host.Project.EndConnectNode(ar))
        Assert.Equal(PACTwareEnumNodeOnlineState.Connected, State(ids(0)))
        For Each id As String In {ids(1), ids(2)}
            Assert.Equal(PACTwareEnumNodeOnlineState.Offline, State(id))
            Assert.False(Reported(id).Success)
        Next
    End Sub

    <Fact>
    Public Sub CancelConnectStopsARunningList()
        Dim ids() As String = Tree()
        Dim ar As IAsyncResult = StartSlow(ids)
        ' CancelConnect on the running list returns True; its End then gives False and both
        ' devices stay offline.
        Assert.True(m_Host.Project.CancelConnect(ar))
        Assert.False(m_Host.Project.EndConnectNode(ar))
        Assert.Equal(PACTwareEnumNodeOnlineState.Offline, State(ids(1)))
        Assert.Equal(PACTwareEnumNodeOnlineState.Offline, State(ids(2)))
    End Sub

    <Fact>
    Public Sub ProgressActionReportsTheCancelOnceTheUserClosedItsWindow()
        ' A progress action with a step function that always gives True; Start opens the only
        ' window, and SetState returns True until the user has closed that window.
        Dim action As New PWBO.clsProgressAction(Function(state, data) True, Nothing, "T")
        action.Max = 2
        Assert.True(action.Start())
        Assert.True(action.SetState(1, "a"))
        Assert.True(Assert.Single(m_Host.UIKernel.Windows).CloseByUser())
        Assert.False(action.SetState(2, "b"))
        action.Dispose()
    End Sub

    ''' <summary>The colour of the left LED, drawn as the control paints itself; UI thread.</summary>
    Private Shared Function LeftLed(ByVal led As Control) As Drawing.Color
        ' Renders the control as it paints itself and reads one pixel; with a width of 100 and a
        ' height of 20, x is CInt((50 - 10) / 2 - 2) + 5 = 23 and y is CInt(10 - 5) + 5 = 10.
        Using bmp As New Drawing.Bitmap(led.Width, led.Height)
            led.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, led.Width, led.Height))
            Return bmp.GetPixel(CInt((led.Width / 2 - 10) / 2 - 2) + 5, CInt(led.Height / 2 - 5) + 5)
        End Using
    End Function

    <Fact>
    Public Sub ProgressWindowShowsTitleStateBlinksAndCancels()
        Dim ids() As String = Tree()
        Dim ar As IAsyncResult = StartSlow(ids)
        Dim window As Frame.clsWindow = m_Host.UIKernel.Windows(0)
        Dim ctrl As PWBO.ctrlProgress = Assert.IsType(Of PWBO.ctrlProgress)(window.Control)
        Dim led As Control = ctrl.Controls.OfType(Of PWBO.ctrlLEDIndicator).Single
        Dim title As String = "", text As String = "", first As Drawing.Color
        ' Every read of the form or its controls goes through clsUIThread.Invoke, because the
        ' controls belong to the UI thread.
        Frame.clsUIThread.Invoke(Sub() first = LeftLed(led))
        Assert.True(KernelHost.WaitFor(Function()
                                           Frame.clsUIThread.Invoke(Sub() title = window.Form.Text)
                                           Return title = "Verbindung aufbauen"
                                       End Function))
        Frame.clsUIThread.Invoke(Sub() text = ctrl.lblState.Text)
        ' While the first node of the list connects, the state label shows the caption of the
        ' communication node.
        Assert.Equal(m_Host.Node(ids(0)).Caption, text)
        Dim now As Drawing.Color = first
        ' The colour changes from the one read at the start, so the LED blinks while the connect
        ' runs.
        Assert.True(KernelHost.WaitFor(Function()
                                           Frame.clsUIThread.Invoke(Sub() now = LeftLed(led))
                                           Return now <> first
                                       End Function))
        ' Cancel while the first node connects asks 204; Yes: no further node may start.
        m_Host.UIKernel.SetNextAnswer(PACTwareEnumMessageReturn.Yes)
        ' The Yes answer is set before the click, so Cancel asks its question and gets Yes;
        ' afterwards the devices not yet connected stay offline and the window closes.
        Frame.clsUIThread.Invoke(Sub() ctrl.btCancel.PerformClick())
        Assert.Contains(m_Host.UIKernel.Messages, Function(m) m.EndsWith("Wollen Sie den Verbindungsaufbau wirklich unterbrechen?"))
        Assert.False(m_Host.Project.EndConnectNode(ar))
        Assert.Equal(PACTwareEnumNodeOnlineState.Offline, State(ids(1)))
        Assert.Equal(PACTwareEnumNodeOnlineState.Offline, State(ids(2)))
        Assert.True(window.WaitClosed(5000))
    End Sub

    ''' <summary>Shows the changed-data dialog and clicks the button chosen on the UI thread.</summary>
    Private Function ShowChanged(ByVal click As Func(Of PWBO.ctrlChanged, Button)) As Frame.clsWindow
        Dim ctrl As PWBO.ctrlChanged = Nothing
        ' The control is created on the UI thread, then shown with the kernel as its source.
        Frame.clsUIThread.Invoke(Sub() ctrl = New PWBO.ctrlChanged)
        Dim window As Frame.clsWindow = m_Host.UIKernel.ShowWindow(ctrl, m_Host.Kernel)
        Frame.clsUIThread.Invoke(Sub() click(ctrl).PerformClick())
        Return window
    End Function

    <Fact>
    Public Sub ChangedDialogAnswersAndCloses()
        ' The expected AskChangedState for each button: Yes 2, No 1, Cancel 0.
        Dim answers As New Dictionary(Of Integer, Func(Of PWBO.ctrlChanged, Button)) From {
            {2, Function(c) c.btYes}, {1, Function(c) c.btNo}, {0, Function(c) c.btCancel}}
        ' It starts at -1, which none of the three buttons sets, so a click that sets nothing
        ' fails the first check.
        m_Host.Kernel.AskChangedState = -1
        For Each answer In answers
            Dim window As Frame.clsWindow = ShowChanged(answer.Value)
            Assert.True(window.WaitClosed(5000))
            Assert.Equal(answer.Key, m_Host.Kernel.AskChangedState)
            Assert.Equal("QuaneVel Daten geändert", window.Form.Text)
        Next
    End Sub

    <Fact>
    Public Sub ChangedDialogHelpHandsFileAndTopicToTheViewer()
        Dim output As String = Path.Combine(m_Host.Folder, "help.txt")
        Dim viewer As String = Path.Combine(m_Host.Folder, "viewer.sh")
        ' The script writes its arguments to a temporary file and then renames it, so the test
        ' never reads a file that is only half written; it needs sh and chmod.
        File.WriteAllText(viewer, "#!/bin/sh" & vbLf & "echo ""$@"" > '" & output & ".tmp' && mv '" & output & ".tmp' '" & output & "'" & vbLf)
        Process.Start("chmod", "+x '" & viewer & "'").WaitForExit()
        Dim old As String = Environment.GetEnvironmentVariable("MONO_HELP_VIEWER")
        ' The help viewer is taken from MONO_HELP_VIEWER here; the Finally block restores the old
        ' value.
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", viewer)
        Try
            Dim window As Frame.clsWindow = ShowChanged(Function(c) c.btHelp)
            Assert.True(KernelHost.WaitFor(Function() File.Exists(output)))
            Dim args As String = File.ReadAllText(output)
            ' The viewer gets the help file in the host folder and the topic; Help leaves the
            ' dialog open.
            Assert.Contains(m_Host.Folder & "1031.chm", args)
            Assert.Contains("PWHandbuch4.htm#pgfId=48015", args)
            Assert.False(window.IsClosed)
        Finally
            Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", old)
        End Try
    End Sub
End Class
