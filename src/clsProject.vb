' Keeps the list of nodes in the open project and carries out the asynchronous project operations
' exposed through IPACTwareProject: adding nodes from the catalogue or the clipboard, connecting,
' disconnecting, downloading, uploading, exchanging, moving and removing them. Most Begin methods
' pack their arguments into a PWUtil5 action parameter and hand a private Action method to
' AsyncResultFactory.StartAction. That Action method validates the request, lets listeners veto it
' through a cancellable Valid event, then calls a catalogue node's device object or a project
' helper class, and completes the AsyncResult that the matching End method reads. Nodes enter the
' list only through DoOnAddProjectNodeCallback and leave it only through NodeDestroyed, both
' driven by device events and both under m_LockObject. Between StartProjectLoad and
' EndProjectLoad, add notifications are queued and then raised in order, while database update and
' save events set the project name and the change flag.
Imports System.Collections.ObjectModel
Imports PWUtil5
Imports PWID
Imports PWID.Classes
Imports PWID.Interfaces
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWID.EventArgs
Imports PWID.Intern
Imports PWID.Intern.Interfaces

''' <summary>
''' Shared state is the node list, the pending-removal map and the deferred add queue, all guarded
''' by m_LockObject. Every event in this class is raised after that lock is released, so handlers
''' never run while it is held and may call back into Collection or GetProjectNode.
''' </summary>
Public Class clsProject
    Inherits PWUtil5.clsPWBase
    Implements IPACTwareProject2

#Region "Definitions"

#End Region

#Region "Globals"

    ''' <summary>
    ''' Nodes currently in the project, in the order they were added. Readers get copies through
    ''' Collection and SortedCollection, and lookups by id or tag scan it linearly under the lock.
    ''' Dispose sets it to Nothing; after that Collection returns an empty list, and GetProjectNode
    ''' catches the resulting NullReferenceException and returns Nothing.
    ''' </summary>
    Private m_ProjectCollection As List(Of IPACTwareProjectNode) = Nothing
    ''' <summary>
    ''' Written only through the ProjectName setter, which the database update and after-save
    ''' handlers call; read back by the Name property.
    ''' </summary>
    Private m_ProjectName As String
    ''' <summary>
    ''' Maps a node id to the invoke id of the remove request that targets it.
    ''' ActionRemoveProjectNode fills it and NodeDestroyed consumes it, so the removal event carries
    ''' the caller's invoke id. A node deleted without such an entry is reported with an empty
    ''' invoke id.
    ''' </summary>
    Private m_DelRefIdCol As PWUtil5.clsCollection

    ''' <summary>
    ''' Value reported by the Changed property. It is changed only through SetChangeFlag, so every
    ''' transition raises ChangedEvent.
    ''' </summary>
    Private m_Changed As Boolean

    ''' <summary>
    ''' Set True whenever nodes are added, removed or moved, and cleared by a successful save or by
    ''' a database update of a named project. Unlike m_Changed it is written directly and raises no
    ''' event.
    ''' </summary>
    Private m_ProjectChanged As Boolean

    ''' <summary>
    ''' Non-Nothing only between StartProjectLoad and EndProjectLoad. While it exists, add
    ''' notifications are queued here instead of being raised.
    ''' </summary>
    Private m_ProjectLoadDeferredCallbackCol As List(Of PACTwareEventActionProjectNodeArgs) = Nothing

    Private m_LockObject As Object = New Object

#End Region

#Region "Constructor/destructor"

    ''' <summary>
    ''' Subscribes to the devices that are in PWBOInt.DeviceObjectCollection at the moment the
    ''' constructor runs. No other place in this class subscribes, so a device object added later
    ''' does not feed this node list.
    ''' </summary>
    Public Sub New()
        m_DelRefIdCol = New PWUtil5.clsCollection
        m_ProjectCollection = New List(Of IPACTwareProjectNode)
        m_Changed = False

        For Each dev As Intern.Interfaces.IPACTwareDeviceInt In PWBOInt.DeviceObjectCollection
            AddHandler dev.CreatedNodeEvent, AddressOf DeviceObject_CreatedNodeEvent
            AddHandler dev.DeletedNodeEvent, AddressOf DeviceObject_DeletedNodeEvent
            AddHandler dev.MovedNodeEvent, AddressOf DeviceObject_MovedNodeEvent
        Next


        'using .NET events to synchronize project data control and device data control
        AddHandler PWDB.UpdatedEvent, AddressOf Database_UpdatedEvent
        AddHandler PWDB.AfterSaveEvent, AddressOf Database_AfterSaveEvent
    End Sub

    ''' <summary>
    ''' Unsubscribes from the same device and database events the constructor attached. When
    ''' disposing and unsubscribing throws, the exception is shown, False is returned and both
    ''' collections are kept. Otherwise the node list and the removal map are dropped. A call with
    ''' disposing False skips unsubscribing and only drops them.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim rv As Boolean = False

        If disposing Then
            Try
                ' When PWBOInt is Nothing the device handlers are skipped, but the database
                ' handlers are still removed.
                If Not PWBOInt Is Nothing Then
                    For Each dev As Intern.Interfaces.IPACTwareDeviceInt In PWBOInt.DeviceObjectCollection
                        RemoveHandler dev.CreatedNodeEvent, AddressOf DeviceObject_CreatedNodeEvent
                        RemoveHandler dev.DeletedNodeEvent, AddressOf DeviceObject_DeletedNodeEvent
                        RemoveHandler dev.MovedNodeEvent, AddressOf DeviceObject_MovedNodeEvent
                    Next
                End If
                RemoveHandler PWDB.UpdatedEvent, AddressOf Database_UpdatedEvent
                RemoveHandler PWDB.AfterSaveEvent, AddressOf Database_AfterSaveEvent
                rv = True
            Catch ex As Exception
                PWUtil5.PWDebug.ShowException(ex)
            End Try
        Else
            rv = True
        End If

        If rv Then
            m_ProjectCollection = Nothing
            m_DelRefIdCol = Nothing
        End If

        Return rv
    End Function

#End Region

#Region "Methods"


#Region "Internal methods"

    ''' <summary>
    ''' The single place that raises AddProjectNodeEvent, used both for immediate notifications and
    ''' for the replay of deferred ones.
    ''' </summary>
    Protected Sub OnAddProjectNodeEvent(ByVal e As PACTwareEventActionProjectNodeArgs)
        RaiseEvent AddProjectNodeEvent(Me, e)
    End Sub


    ''' <summary>
    ''' Opens load mode, so later add notifications are queued until EndProjectLoad. Calling it
    ''' again while already loading replaces the queue, and the notifications collected so far are
    ''' never raised.
    ''' </summary>
    Friend Sub StartProjectLoad()
        SyncLock m_LockObject
            Me.m_ProjectLoadDeferredCallbackCol = New List(Of PACTwareEventActionProjectNodeArgs)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Closes load mode and raises the queued AddProjectNodeEvents in the order they were added.
    ''' The queue is taken and cleared under the lock and then raised outside it, so a node added on
    ''' another thread during the replay is raised directly instead of being appended to the list
    ''' being iterated. Without a preceding StartProjectLoad it does nothing.
    ''' </summary>
    Friend Sub EndProjectLoad()
        Dim projectloaddeferredcallbackcol As List(Of PACTwareEventActionProjectNodeArgs) = Nothing

        SyncLock m_LockObject
            If Not Me.m_ProjectLoadDeferredCallbackCol Is Nothing Then
                projectloaddeferredcallbackcol = Me.m_ProjectLoadDeferredCallbackCol
                Me.m_ProjectLoadDeferredCallbackCol = Nothing
            End If
        End SyncLock

        If Not projectloaddeferredcallbackcol Is Nothing Then
            For Each arg As PACTwareEventActionProjectNodeArgs In projectloaddeferredcallbackcol
                OnAddProjectNodeEvent(arg)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Handles a node that has left the project; it is reached from DeviceObject_DeletedNodeEvent
    ''' and, being Friend, may be called from other classes too. It marks the project changed, takes
    ''' the invoke id registered for the node (empty if none), raises RemoveProjectNodeEvent with
    ''' success True, detaches the state handler, drops the node from the list and finally informs
    ''' the plant. A node that is not in the list is still reported. Nothing is ignored.
    ''' </summary>
    Friend Sub NodeDestroyed(ByVal node As IPACTwareProjectNode)
        If Not node Is Nothing Then
            SetChangeFlag(True)
            m_ProjectChanged = True
            Dim invokeid As String = ""
            SyncLock m_LockObject
                ' The lookup is given "" as its fallback. The entry is removed once read, so a
                ' later deletion of the same id does not pick up this invoke id.
                invokeid = CStr(Me.m_DelRefIdCol.Item(node.Id, ""))
                If invokeid <> "" Then
                    Me.m_DelRefIdCol.Remove(node.Id)
                End If
            End SyncLock
            Dim e As PACTwareEventActionProjectNodeArgs = New PACTwareEventActionProjectNodeArgs(invokeid, True, Nothing, node)
            ' Raised before the node is unlinked, so handlers can still find it through Collection
            ' and GetProjectNode.
            RaiseEvent RemoveProjectNodeEvent(Me, e)

            ' Detached once the node has been reported, so the removed node can no longer set the
            ' change flag.
            RemoveHandler node.ChangeStateEvent, AddressOf ProjectNode_ChangeState

            SyncLock m_LockObject
                m_ProjectCollection.Remove(node)
            End SyncLock

            'inform subobjects
            CType(PWBO.Plant, clsPlant).RemoveProjectNode(invokeid, node)
        End If
    End Sub

    ''' <summary>
    ''' Raises NameChangeEvent only when the value actually differs. VB string comparison treats
    ''' Nothing and "" as equal, so switching between those two raises nothing.
    ''' </summary>
    Friend WriteOnly Property ProjectName() As String
        Set(ByVal Value As String)
            If m_ProjectName <> Value Then
                m_ProjectName = Value
                Dim e As PACTwareEventBaseArgs = New PACTwareEventBaseArgs
                RaiseEvent NameChangeEvent(Me, e)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Raises ChangedEvent only on a transition, so repeated SetChangeFlag(True) calls from
    ''' successive edits produce one notification.
    ''' </summary>
    Friend Sub SetChangeFlag(ByVal flag As Boolean)
        If flag <> m_Changed Then
            m_Changed = flag
            RaiseEvent ChangedEvent(Me, New PACTwareEventBaseArgs)
        End If
    End Sub

    ''' <summary>
    ''' Calls ToString on each node of a snapshot and discards the result, so any effect comes from
    ''' the nodes' own ToString implementations. Because it iterates a copy, nodes may be added or
    ''' removed meanwhile without breaking the loop.
    ''' </summary>
    Friend Sub TriggerChange()
        Dim item As IPACTwareProjectNode
        For Each item In Collection
            item.ToString()
        Next
    End Sub

#End Region

#Region "IPACTwareProject method implementations"


#Region "Internal subs"

    ''' <summary>
    ''' Appends every descendant of clipboardnode to clipcol, adding all children of a node before
    ''' descending into them, so each node comes after its parent. Example: a root R with children A
    ''' (child A1) and B (child B1) gives [R, A, B, A1, B1]. The caller must add R itself before
    ''' calling.
    ''' </summary>
    Private Sub AddToClipCol(ByVal clipcol As List(Of IPACTwareClipboardNode), ByVal clipboardnode As IPACTwareClipboardNode)
        Dim i As Integer

        For i = 0 To clipboardnode.Children.Count - 1
            clipcol.Add(clipboardnode.Children.Item(i))
        Next i
        For i = 0 To clipboardnode.Children.Count - 1
            AddToClipCol(clipcol, clipboardnode.Children.Item(i))
        Next i
    End Sub

    ''' <summary>
    ''' Decides whether a catalogue node may sit under parentnod. At project level (Nothing) it is
    ''' allowed only when the catalogue node requires no protocols. Under a node it is allowed when
    ''' some protocol id the parent supports equals some id the child requires; for example, a
    ''' parent supporting {A, B} and a child requiring {B} gives True. A child that requires nothing
    ''' is therefore rejected under every parent, because the inner loop never runs.
    ''' </summary>
    Private Function IsValidParent(ByVal catalognod As IPACTwareCatalogueNode, ByVal parentnod As IPACTwareProjectNode) As Boolean
        Dim rv As Boolean = False

        Dim childreq As ReadOnlyCollection(Of PACTwareProtocol) = Nothing, parentsup As ReadOnlyCollection(Of PACTwareProtocol) = Nothing

        If parentnod Is Nothing Then
            'to project
            rv = catalognod.RequiredProtocols.Count = 0
        Else
            childreq = catalognod.RequiredProtocols
            parentsup = parentnod.CatalogueObject.SupportedProtocols
            rv = False
            For i As Integer = 0 To parentsup.Count - 1
                For j As Integer = 0 To childreq.Count - 1
                    If parentsup(i).Id = childreq(j).Id Then
                        rv = True
                        Exit For
                    End If
                Next
                If rv Then Exit For
            Next
        End If

        Return rv
    End Function

    ''' <summary>
    ''' Raises a cancellable event so that any handler can veto the connect by setting Cancel, and
    ''' returns True when none did. The Disconnect and Remove variants below work the same way.
    ''' </summary>
    Friend Function ConnectNodeValid(ByVal invokeid As String, ByVal node As IPACTwareProjectNode) As Boolean
        Dim e As New PACTwareEventCancelProjectNodeArgs(invokeid, node)

        RaiseEvent ConnectProjectNodeValidEvent(Me, e)

        Return Not e.Cancel
    End Function

    Friend Function DisconnectNodeValid(ByVal invokeid As String, ByVal node As IPACTwareProjectNode) As Boolean
        Dim e As New PACTwareEventCancelProjectNodeArgs(invokeid, node)

        RaiseEvent DisconnectProjectNodeValidEvent(Me, e)

        Return Not e.Cancel
    End Function

    Friend Function RemoveProjectNodeValid(ByVal invokeid As String, ByVal node As IPACTwareProjectNode) As Boolean
        Dim e As New PACTwareEventCancelProjectNodeArgs(invokeid, node)

        RaiseEvent RemoveProjectNodeValidEvent(Me, e)

        Return Not e.Cancel
    End Function

    ''' <summary>
    ''' The descriptor is cast to IPACTwareProjectNode, and CType throws InvalidCastException for
    ''' any other descriptor type. The Disconnect, Download and Upload forwarders below pass their
    ''' results on in the same way.
    ''' </summary>
    Friend Sub OnConnectNode(ByVal invokeid As String, ByVal node As IPACTwareDescriptor, ByVal success As Boolean, ByVal exception As Exception)
        RaiseEvent ConnectNodeEvent(Me, New PACTwareEventActionProjectNodeArgs(invokeid, success, exception, CType(node, IPACTwareProjectNode)))
    End Sub

    Friend Sub OnDisconnectNode(ByVal invokeid As String, ByVal node As IPACTwareDescriptor, ByVal success As Boolean, ByVal exception As Exception)
        RaiseEvent DisconnectNodeEvent(Me, New PACTwareEventActionProjectNodeArgs(invokeid, success, exception, CType(node, IPACTwareProjectNode)))
    End Sub

    Friend Sub OnDownloadNode(ByVal invokeid As String, ByVal node As IPACTwareDescriptor, ByVal success As Boolean, ByVal exception As Exception)
        RaiseEvent DownloadNodeEvent(Me, New PACTwareEventActionProjectNodeArgs(invokeid, success, exception, CType(node, IPACTwareProjectNode)))
    End Sub

    Friend Sub OnUploadNode(ByVal invokeid As String, ByVal node As IPACTwareDescriptor, ByVal success As Boolean, ByVal exception As Exception)
        RaiseEvent UploadNodeEvent(Me, New PACTwareEventActionProjectNodeArgs(invokeid, success, exception, CType(node, IPACTwareProjectNode)))
    End Sub

    ''' <summary>
    ''' Common end point for add notifications. On success the node joins the list and its
    ''' ChangeState is watched; on failure the list is untouched, but the event still fires with
    ''' success False. In load mode the args go to the deferred queue instead. The check and the
    ''' enqueue share the lock with EndProjectLoad's swap, so each notification is either replayed
    ''' there or raised here, never both and never neither.
    ''' </summary>
    Private Sub DoOnAddProjectNodeCallback(ByVal invokeid As String, ByVal node As IPACTwareProjectNode, ByVal success As Boolean, ByVal exception As Exception)
        Dim e As PACTwareEventActionProjectNodeArgs
        If success Then
            AddHandler node.ChangeStateEvent, AddressOf ProjectNode_ChangeState
            SyncLock m_LockObject
                m_ProjectCollection.Add(node)
            End SyncLock
        End If

        e = New PACTwareEventActionProjectNodeArgs(invokeid, success, exception, node)

        SyncLock m_LockObject
            If Not Me.m_ProjectLoadDeferredCallbackCol Is Nothing Then
                Me.m_ProjectLoadDeferredCallbackCol.Add(e)
                e = Nothing
            End If
        End SyncLock

        If Not e Is Nothing Then
            OnAddProjectNodeEvent(e)
        End If
    End Sub


#End Region

    'fast add node interface method
    Private Event AddProjectNodeEvent(sender As Object, e As PACTwareEventActionProjectNodeArgs) Implements IPACTwareProject.AddProjectNodeEvent
    ''' <summary>
    ''' Cancellable check raised by both add paths once all their own checks have passed. A handler
    ''' that sets Cancel stops the add without an exception, unlike the move and exchange vetoes.
    ''' </summary>
    Private Event AddProjectNodeValidEvent(sender As Object, e As PACTwareEventCancelBaseArgs) Implements IPACTwareProject.AddProjectNodeValidEvent

    ''' <summary>
    ''' Runs an add-from-catalogue request. param carries the parent id (Result1), the catalogue id
    ''' (Result2), the flag passed to BeginCreateNode (Result3) and verbose (Result4). Each check
    ''' runs only while rvres is still True. A created node is not added to the list here; only
    ''' DeviceObject_CreatedNodeEvent calls DoOnAddProjectNodeCallback with success, and this method
    ''' calls it only for failures. The request completes with the new node's id, with "" on a plain
    ''' failure, or with the exception.
    ''' </summary>
    Private Sub ActionAddProjectNodeFromCatalogue(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim rvres As Boolean = True, param As PWUtil5.ActionParameterResult4(Of String, String, Boolean, Boolean), ascres As PWUtil5.AsyncResult(Of String), e As Exception = Nothing, addnode As IPACTwareProjectNode = Nothing, verboseflag As Boolean

            param = DirectCast(state, PWUtil5.ActionParameterResult4(Of String, String, Boolean, Boolean))
            ascres = CType(param.AsyncResult, PWUtil5.AsyncResult(Of String))

            verboseflag = param.Result4
            ' Message id for the verbose failure report. It stays 0 unless a known cause is found,
            ' and 0 is replaced by MSG_ADD_NOTPOSSIBLE when the report is shown.
            Dim errorid As Short = 0

            Try
                If PWBO.Diagnosis.Active Then
                    errorid = MSG_PROJECTCHANGE_NOTPOSSIBLE_DIAGNOSISACTIVE
                    rvres = False
                End If

                Dim parentnod As IPACTwareProjectNode = Nothing, catnod As IPACTwareCatalogueNode = Nothing

                ''check parent project node: add as child, otherwise add node to project
                If rvres Then
                    rvres = False
                    ' An empty parent id means the node goes to project level. A non-empty id that
                    ' matches no project node fails the request.
                    If param.Result1 <> "" Then
                        parentnod = Me.GetProjectNode(param.Result1)
                        If Not parentnod Is Nothing Then
                            rvres = True
                        End If
                    Else
                        rvres = True
                    End If
                End If

                'checks against selected parent node
                If rvres Then


                    'catalogue node
                    'Search for catalogue node - In actual release of catalogue obviously
                    For Each catnod In PWBO.Catalogue.Collection
                        ' catnod is itself the loop variable, so a match leaves it set when Exit
                        ' For runs. Clearing it at the end of each non-matching pass leaves it
                        ' Nothing after a full scan without a match, and an empty catalogue leaves
                        ' it at its initial Nothing.
                        If catnod.Id = param.Result2 Then
                            Exit For
                        End If
                        catnod = Nothing
                    Next

                    ' The update catalogue is searched only when the installed catalogue has no
                    ' such id, and only when an UpdateManager exists.
                    If (catnod Is Nothing) AndAlso (Not PWBO.UpdateManager Is Nothing) Then
                        ' Search for catalogue node - In Update catalogue
                        For Each catnod In PWBO.UpdateManager.UpdateCatalogue.Collection
                            If catnod.Id = param.Result2 Then
                                Exit For
                            End If
                            catnod = Nothing
                        Next
                    End If

                    If catnod Is Nothing Then
                        rvres = False
                    End If


                    'Check protocol match between catalogue node (child) and parent
                    If rvres Then
                        ' Worked trace: the requested parent P is rejected, its parent Q is
                        ' invisible and Q's parent R is visible. Pass 1 tests P (count 1) and
                        ' climbs to Q, pass 2 skips Q (count stays 1) and climbs to R, and pass 3
                        ' tests R (count 2), after which the loop ends either way. parentnod is
                        ' left at the node that passed, so the new node can be created under an
                        ' ancestor instead of the requested parent. A top-level parent climbs to
                        ' Nothing, which is then tested as project level.
                        Dim checkcount As Integer = 0
                        Do
                            ' checkcount is 0 only on the first pass, so the requested parent is
                            ' always tested. A rejected invisible ancestor leaves checkcount at 1,
                            ' which keeps the climb going.
                            rvres = (checkcount = 0)
                            If Not rvres Then rvres = parentnod Is Nothing
                            If Not rvres Then rvres = parentnod.Visible
                            If rvres Then checkcount += 1
                            If rvres Then
                                rvres = IsValidParent(catnod, parentnod)
                                If rvres Then Exit Do
                            End If
                            If parentnod Is Nothing Then
                                Exit Do
                            Else
                                If parentnod.Parents.Count > 0 Then
                                    parentnod = parentnod.Parents(0)
                                Else
                                    parentnod = Nothing
                                End If
                            End If
                        Loop While (checkcount < 2)
                    End If

                    If rvres Then
                        Dim cancelargs As PACTwareEventCancelBaseArgs
                        cancelargs = New PACTwareEventCancelBaseArgs(param.InvokeId)
                        RaiseEvent AddProjectNodeValidEvent(Me, cancelargs)
                        rvres = Not cancelargs.Cancel

                    End If

                    Dim ia As IAsyncResult
                    If rvres Then

                        ' The catalogue node's own device object creates the node, and a Nothing
                        ' from BeginCreateNode counts as a plain failure. An exception from
                        ' EndCreateNode is kept in e, so it decides both the message path and how
                        ' the request completes.
                        ia = CType(catnod.DeviceObject, Intern.Interfaces.IPACTwareDeviceInt).BeginCreateNode(parentnod, catnod, param.Result3, Nothing, Nothing)
                        If ia Is Nothing Then
                            rvres = False
                        Else
                            Try
                                addnode = CType(catnod.DeviceObject, Intern.Interfaces.IPACTwareDeviceInt).EndCreateNode(ia)
                            Catch tex As Exception
                                rvres = False
                                e = tex
                            End Try
                            If addnode Is Nothing Then
                                rvres = False
                            End If
                        End If
                    End If
                End If

                ' Only a created node marks the project changed. The list entry itself comes from
                ' DeviceObject_CreatedNodeEvent.
                If rvres Then
                    SetChangeFlag(True)
                    m_ProjectChanged = True
                Else
                    ' Failures are reported only when verbose, and a user-cancel exception stays
                    ' silent. With no exception, a message names the catalogue node, or <UNKNOWN>
                    ' when it was not found. A user-message exception is shown against the
                    ' catalogue node and then cleared, so the request completes with "" instead of
                    ' with an error. Any other exception is not shown here and completes the
                    ' request as an error.
                    If verboseflag Then
                        If Not TypeOf e Is PACTwareExceptionUserCancel Then
                            If e Is Nothing Then
                                If errorid = 0 Then
                                    errorid = MSG_ADD_NOTPOSSIBLE
                                End If

                                Dim itemstring As String
                                If catnod Is Nothing Then
                                    itemstring = "<UNKNOWN>"
                                Else
                                    itemstring = catnod.Name
                                End If
                                ShowMessage(errorid, PACTwareEnumMessageTypes.Exclamation, 0, itemstring)
                            ElseIf TypeOf e Is PACTwareExceptionUserMessage Then
                                PWUtil5.PWDebug.ShowError(catnod, e.Message)
                                e = Nothing
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                e = ex
                rvres = False
            End Try

            ' Failures reach AddProjectNodeEvent listeners here with success False and addnode
            ' possibly Nothing. DoOnAddProjectNodeCallback leaves the list untouched in that case.
            If Not rvres Then
                Me.DoOnAddProjectNodeCallback(param.InvokeId, addnode, rvres, e)
            End If

            ' With no exception, success completes with the new node's id and failure with "".
            ' Otherwise the AsyncResult completes with the exception.
            If e Is Nothing Then
                If rvres Then
                    ascres.SetAsCompleted(addnode.Id, False)
                Else
                    ascres.SetAsCompleted("", False)
                End If
            Else
                ascres.SetAsCompleted(e, False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Public overload that exposes both flags; the interface overloads below default
    ''' triggersetdeviceaddress and verbose to True. The work runs in
    ''' ActionAddProjectNodeFromCatalogue through AsyncResultFactory.StartAction.
    ''' </summary>
    Public Function BeginAddProjectNodeFromCatalogue(ByVal invokeid As String, ByVal parentid As String, ByVal catalogueid As String, ByVal triggersetdeviceaddress As Boolean, ByVal verbose As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult4(Of String, String, Boolean, Boolean)(New PWUtil5.AsyncResult(Of String)(callback, state), invokeid, parentid, catalogueid, triggersetdeviceaddress, verbose), AddressOf ActionAddProjectNodeFromCatalogue)
    End Function

    Private Function BeginAddProjectNodeFromCatalogue(ByVal invokeid As String, ByVal parentid As String, ByVal catalogueid As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginAddProjectNodeFromCatalogue
        Return BeginAddProjectNodeFromCatalogue(invokeid, parentid, catalogueid, True, True, callback, state)
    End Function

    Private Function BeginAddProjectNodeFromCatalogue(ByVal invokeid As String, ByVal parentid As String, ByVal catalogueid As String, ByVal triggersetdeviceaddress As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginAddProjectNodeFromCatalogue
        Return BeginAddProjectNodeFromCatalogue(invokeid, parentid, catalogueid, triggersetdeviceaddress, True, callback, state)
    End Function

    Private Function EndAddProjectNodeFromCatalogue(ByVal asyncResult As System.IAsyncResult) As String Implements IPACTwareProject.EndAddProjectNodeFromCatalogue
        Return PWUtil5.AsyncResultFactory.EndActionString(asyncResult)
    End Function

    ''' <summary>
    ''' Copies a clipboard node and its whole subtree under the given parent. param carries the
    ''' parent id (Result1) and the clipboard node id (Result2). The checks run in order: parent,
    ''' clipboard node, protocol match (as in IsValidParent but without climbing to ancestors, and
    ''' remembering the name for the message), then the veto event. After that the nodes are created
    ''' one by one. The request completes with the first created node's id, or with "" or the
    ''' exception when none was created.
    ''' </summary>
    Private Sub ActionAddProjectNodeFromClipboard(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim rvres As Boolean = True, param As PWUtil5.ActionParameterResult2(Of String, String), ascres As PWUtil5.AsyncResult(Of String), e As Exception = Nothing, addnods As List(Of IPACTwareProjectNode) = Nothing
            param = DirectCast(state, PWUtil5.ActionParameterResult2(Of String, String))
            ascres = CType(param.AsyncResult, PWUtil5.AsyncResult(Of String))

            addnods = Nothing

            ' Name of the catalogue node to cite in the failure message. It stays "" for failures
            ' that show nothing, such as a missing clipboard node, a veto, or pasting at project
            ' level a node that requires protocols.
            Dim parentnodeprotocolerrorcat As String = ""

            Try
                Dim clipnode As IPACTwareClipboardNode = Nothing, parentnod As IPACTwareProjectNode = Nothing, catnod As IPACTwareCatalogueNode = Nothing

                ' There is no verbose flag on this path, so the diagnosis message is shown in
                ' every case.
                If PWBO.Diagnosis.Active Then
                    ShowMessage(MSG_PROJECTCHANGE_NOTPOSSIBLE_DIAGNOSISACTIVE, PACTwareEnumMessageTypes.Exclamation, 0, "")
                    rvres = False
                End If

                If rvres Then
                    ''check parent project node: add as child, otherwise add node to project
                    If rvres Then
                        rvres = False
                        If param.Result1 <> "" Then
                            parentnod = Me.GetProjectNode(param.Result1)
                            If Not parentnod Is Nothing Then
                                rvres = True
                            End If
                        Else
                            rvres = True
                        End If
                    End If

                    If rvres Then
                        clipnode = PWBO.Clipboard.GetClipboardNode(param.Result2)
                        rvres = Not clipnode Is Nothing
                    End If


                    If rvres Then
                        catnod = clipnode.CatalogueObject
                        If parentnod Is Nothing Then
                            'to project
                            rvres = catnod.RequiredProtocols.Count = 0
                        Else
                            Dim childreq As ReadOnlyCollection(Of PACTwareProtocol) = Nothing, parentsup As ReadOnlyCollection(Of PACTwareProtocol) = Nothing

                            childreq = catnod.RequiredProtocols
                            parentsup = parentnod.CatalogueObject.SupportedProtocols
                            rvres = False
                            For i As Integer = 0 To parentsup.Count - 1
                                For j As Integer = 0 To childreq.Count - 1
                                    If parentsup(i).Id = childreq(j).Id Then
                                        rvres = True
                                        Exit For
                                    End If
                                Next
                                If rvres Then Exit For
                            Next

                            If Not rvres Then
                                parentnodeprotocolerrorcat = catnod.Name
                                rvres = False
                            End If
                        End If
                    End If

                    If rvres Then
                        Dim cancelargs As PACTwareEventCancelBaseArgs
                        cancelargs = New PACTwareEventCancelBaseArgs(param.InvokeId)
                        RaiseEvent AddProjectNodeValidEvent(Me, cancelargs)
                        rvres = Not cancelargs.Cancel
                    End If

                    Dim isparent As Boolean, ia As IAsyncResult
                    If rvres Then
                        Dim clipnodes As New List(Of IPACTwareClipboardNode)
                        ' Keyed by clipboard node id and valued with the project node created from
                        ' it. It is filled after each successful creation, which is how each child
                        ' finds its new parent.
                        Dim parents As New Hashtable
                        Dim parentnode As IPACTwareProjectNode, addnod As IPACTwareProjectNode

                        ia = Nothing
                        parentnode = Nothing
                        addnod = Nothing


                        addnods = New List(Of IPACTwareProjectNode)

                        clipnodes.Add(clipnode)
                        AddToClipCol(clipnodes, clipnode)
                        ' clipnodes is in parent-before-child order. The first item is created under
                        ' parentnod, and each later item is created under the project node made
                        ' from its clipboard parent. That node is looked up by clipboard id in
                        ' parents.
                        For Each clipchild As IPACTwareClipboardNode In clipnodes
                            isparent = (clipchild Is clipnode)
                            If clipchild Is clipnode Then
                                'clicked node
                                parentnode = parentnod
                            Else
                                ' A child whose clipboard parent has no created project node ends
                                ' the copy.
                                If parents.ContainsKey(clipchild.Parents(0).Id) Then
                                    parentnode = CType(parents.Item(clipchild.Parents(0).Id), IPACTwareProjectNode)
                                Else
                                    rvres = False
                                End If
                            End If
                            If rvres Then
                                ' Every node of the subtree is created through the device object
                                ' of the root's catalogue node, with isparent True only for the
                                ' root. An empty result puts that child's catalogue name into the
                                ' message.
                                ia = CType(catnod.DeviceObject, Intern.Interfaces.IPACTwareDeviceInt).BeginCreateNodeFromClipboard(parentnode, clipchild, isparent, Nothing, Nothing)
                                If ia Is Nothing Then
                                    rvres = False
                                Else
                                    addnod = CType(catnod.DeviceObject, Intern.Interfaces.IPACTwareDeviceInt).EndCreateNodeFromClipboard(ia)
                                    If Not addnod Is Nothing Then
                                        addnods.Add(addnod)
                                        parents.Add(clipchild.Id, addnod)
                                    Else
                                        'improve user help
                                        parentnodeprotocolerrorcat = clipchild.CatalogueObject.Name
                                        rvres = False
                                    End If
                                End If

                                ' The first failure ends the loop. Nodes already created stay in
                                ' the project and in addnods.
                                If Not rvres Then
                                    Exit For
                                End If
                            End If
                            isparent = False
                        Next clipchild
                        If addnods.Count = 0 Then
                            addnods = Nothing
                        End If
                    End If
                End If

                ' Shown for protocol mismatches and for creation failures. No verbose switch
                ' applies here.
                If (Not rvres) AndAlso (parentnodeprotocolerrorcat <> "") Then
                    ShowMessage(MSG_ADD_NOTPOSSIBLE, PACTwareEnumMessageTypes.Exclamation, 0, parentnodeprotocolerrorcat)
                End If

            Catch ex As Exception
                e = ex
                ' An exception after some nodes were created is not passed on. addnods is kept, so
                ' the request completes with the first id and the exception is dropped.
                If Not addnods Is Nothing Then
                    If addnods.Count = 0 Then
                        addnods = Nothing
                    End If
                End If
            End Try

            ' Completion depends on addnods alone, not on rvres, so a copy that stopped partway
            ' still reports an id. addnods(0) is the root's copy whenever anything was created,
            ' because the root is created first and its failure ends the loop.
            If addnods Is Nothing Then
                If Not e Is Nothing Then
                    ascres.SetAsCompleted(e, False)
                Else
                    ascres.SetAsCompleted("", False)
                End If
            Else
                ascres.SetAsCompleted(addnods(0).Id, False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Interface entry point. Clipboard adds have no verbose or device-address flag.
    ''' </summary>
    Private Function BeginAddProjectNodeFromClipboard(ByVal invokeid As String, ByVal parentid As String, ByVal clipboardnodeid As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginAddProjectNodeFromClipboard
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult2(Of String, String)(New PWUtil5.AsyncResult(Of String)(callback, state), invokeid, parentid, clipboardnodeid), AddressOf ActionAddProjectNodeFromClipboard)
    End Function

    Private Function EndAddProjectNodeFromClipboard(ByVal asyncResult As System.IAsyncResult) As String Implements IPACTwareProject.EndAddProjectNodeFromClipboard
        Return PWUtil5.AsyncResultFactory.EndActionString(asyncResult)
    End Function

    Private ReadOnly Property Changed() As Boolean Implements IPACTwareProject.Changed
        Get
            Return m_Changed
        End Get
    End Property

    Private Event ChangedEvent(sender As Object, e As PACTwareEventBaseArgs) Implements IPACTwareProject.ChangedEvent

    ''' <summary>
    ''' Returns a copy taken under the lock, so callers can iterate it while nodes are added or
    ''' removed. After Dispose it returns an empty list.
    ''' </summary>
    Private ReadOnly Property Collection() As System.Collections.ObjectModel.ReadOnlyCollection(Of IPACTwareProjectNode) Implements IPACTwareProject.Collection
        Get
            Dim rv As List(Of IPACTwareProjectNode) = Nothing
            SyncLock m_LockObject
                If Not m_ProjectCollection Is Nothing Then
                    rv = New List(Of IPACTwareProjectNode)(m_ProjectCollection)
                Else
                    rv = New List(Of IPACTwareProjectNode)
                End If
            End SyncLock
            Return rv.AsReadOnly()
        End Get
    End Property

    ''' <summary>
    ''' Connect, disconnect, download and upload share this shape: the Action unpacks the ids, the
    ''' flags and the AsyncResult and hands them to a helper's FactoryStart. The helper receives
    ''' ascres, so this method completes it only when FactoryStart throws.
    ''' </summary>
    Private Sub ActionConnectNode(ByVal state As Object)
        Try
            PWDebug.TraceIn()

            Dim param As PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean), ascres As PWUtil5.AsyncResult(Of Boolean), e As Exception = Nothing
            param = DirectCast(state, PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean))
            ascres = CType(param.AsyncResult, PWUtil5.AsyncResult(Of Boolean))

            Dim ids() As String, childrenflag As Boolean, verboseflag As Boolean, fastadd As Boolean
            ids = param.Result1
            childrenflag = param.Result2
            verboseflag = param.Result3
            fastadd = param.Result4
            Try
                clsProjectConnectHelper.FactoryStart(ids, param.InvokeId, childrenflag, verboseflag, ascres, fastadd)
            Catch tex As Exception
                e = tex
            End Try

            If Not e Is Nothing Then
                ascres.SetAsCompleted(e, False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the single id in an array and passes True as the last flag. BeginConnectNodeList
    ''' passes the caller's array and False, and ActionConnectNode reads that flag as fastadd.
    ''' </summary>
    Private Function BeginConnectNode(ByVal invokeid As String, ByVal id As String, ByVal childrenflag As Boolean, ByVal verbose As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginConnectNode
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean)(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid, {id}, childrenflag, verbose, True), AddressOf ActionConnectNode)
    End Function

    Private Function EndConnectNode(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.EndConnectNode
        Return PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Returns True unless clsProjectHelperBase.FactoryCancelAction throws. The same shared call
    ''' cancels connect, disconnect, download and upload operations.
    ''' </summary>
    Private Function CancelConnect(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.CancelConnect
        Dim rv As Boolean = False
        Try
            PWDebug.TraceIn()

            clsProjectHelperBase.FactoryCancelAction(asyncResult)
            rv = True

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return rv
    End Function

    Private Event ConnectNodeEvent(sender As Object, e As PACTwareEventActionProjectNodeArgs) Implements IPACTwareProject.ConnectNodeEvent
    Private Event ConnectProjectNodeValidEvent(sender As Object, e As PACTwareEventCancelProjectNodeArgs) Implements IPACTwareProject.ConnectProjectNodeValidEvent

    Public Function BeginConnectNodeList(ByVal invokeid As String, ByVal idlist() As String, ByVal childrenflag As Boolean, ByVal verbose As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean)(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid, idlist, childrenflag, verbose, False), AddressOf ActionConnectNode)
    End Function

    ''' <summary>
    ''' Reads the completion only to finish the call and discards the Boolean, unlike the
    ''' disconnect, download and upload List End methods.
    ''' </summary>
    Public Sub EndConnectNodeList(ByVal asyncResult As System.IAsyncResult)
        PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Sub

    ''' <summary>
    ''' Same shape as ActionConnectNode but without a children flag: Result2 is verbose and Result3
    ''' is the fastadd flag, which is True from BeginDisconnectNode and False from the List form.
    ''' </summary>
    Private Sub ActionDisconnectNode(ByVal state As Object)
        Try
            PWDebug.TraceIn()

            Dim param As PWUtil5.ActionParameterResult3(Of String(), Boolean, Boolean), ascres As PWUtil5.AsyncResult(Of Boolean), e As Exception = Nothing
            param = DirectCast(state, PWUtil5.ActionParameterResult3(Of String(), Boolean, Boolean))
            ascres = CType(param.AsyncResult, PWUtil5.AsyncResult(Of Boolean))

            Dim ids() As String, verboseflag As Boolean, fastadd As Boolean
            ids = param.Result1
            verboseflag = param.Result2
            fastadd = param.Result3
            Try
                clsProjectDisconnectHelper.FactoryStart(ids, param.InvokeId, verboseflag, ascres, fastadd)
            Catch tex As Exception
                e = tex
            End Try

            If Not e Is Nothing Then
                ascres.SetAsCompleted(e, False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Function BeginDisconnectNode(ByVal invokeid As String, ByVal id As String, ByVal verbose As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginDisconnectNode
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult3(Of String(), Boolean, Boolean)(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid, {id}, verbose, True), AddressOf ActionDisconnectNode)
    End Function

    Private Function EndDisconnectNode(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.EndDisconnectNode
        Return PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Private Function CancelDisconnect(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.CancelDisconnect
        Dim rv As Boolean = False
        Try
            PWDebug.TraceIn()

            clsProjectHelperBase.FactoryCancelAction(asyncResult)
            rv = True

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return rv
    End Function

    Private Event DisconnectNodeEvent(sender As Object, e As PACTwareEventActionProjectNodeArgs) Implements IPACTwareProject.DisconnectNodeEvent
    Private Event DisconnectProjectNodeValidEvent(sender As Object, e As PACTwareEventCancelProjectNodeArgs) Implements IPACTwareProject.DisconnectProjectNodeValidEvent

    Public Function BeginDisconnectNodeList(ByVal invokeid As String, ByVal idlist() As String, ByVal verbose As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult3(Of String(), Boolean, Boolean)(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid, idlist, verbose, False), AddressOf ActionDisconnectNode)
    End Function

    Public Function EndDisconnectNodeList(ByVal asyncResult As System.IAsyncResult) As Boolean
        Return PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Same shape as ActionConnectNode, delegating to clsProjectDownloadHelper.
    ''' </summary>
    Private Sub ActionDownloadNode(ByVal state As Object)
        Try
            PWDebug.TraceIn()

            Dim param As PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean), ascres As PWUtil5.AsyncResult(Of Boolean), e As Exception = Nothing
            param = DirectCast(state, PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean))
            ascres = CType(param.AsyncResult, PWUtil5.AsyncResult(Of Boolean))

            Dim ids() As String, childrenflag As Boolean, verboseflag As Boolean, fastadd As Boolean
            ids = param.Result1
            childrenflag = param.Result2
            verboseflag = param.Result3
            fastadd = param.Result4
            Try
                clsProjectDownloadHelper.FactoryStart(ids, param.InvokeId, childrenflag, verboseflag, ascres, fastadd)
            Catch tex As Exception
                e = tex
            End Try

            If Not e Is Nothing Then
                ascres.SetAsCompleted(e, False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Function BeginDownloadNode(ByVal invokeid As String, ByVal id As String, ByVal childrenflag As Boolean, ByVal verbose As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginDownloadNode
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean)(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid, {id}, childrenflag, verbose, True), AddressOf ActionDownloadNode)
    End Function

    Private Function EndDownloadNode(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.EndDownloadNode
        Return PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Private Function CancelDownload(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.CancelDownload
        Dim rv As Boolean = False
        Try
            PWDebug.TraceIn()

            clsProjectHelperBase.FactoryCancelAction(asyncResult)
            rv = True

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return rv
    End Function

    Private Event DownloadNodeEvent(sender As Object, e As PACTwareEventActionProjectNodeArgs) Implements IPACTwareProject.DownloadNodeEvent

    Public Function BeginDownloadNodeList(ByVal invokeid As String, ByVal idlist() As String, ByVal childrenflag As Boolean, ByVal verbose As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean)(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid, idlist, childrenflag, verbose, False), AddressOf ActionDownloadNode)
    End Function

    Public Function EndDownloadNodeList(ByVal asyncResult As System.IAsyncResult) As Boolean
        Return PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Replaces a project node with a node of another catalogue entry. param carries the node id
    ''' (Result1) and the new catalogue id (Result2). The old entry must support the ExchangeDevice
    ''' use case, and the new one must exist in PWBO.Catalogue; the update catalogue is not
    ''' searched. A listener veto becomes PACTwareExceptionValidCancel. The request completes with
    ''' the new node's id, with "" or with the exception.
    ''' </summary>
    Private Sub ActionExchangeProjectNode(ByVal state As Object)
        Try
            PWDebug.TraceIn()

            Dim param As PWUtil5.ActionParameterResult2(Of String, String), ascres As PWUtil5.AsyncResult(Of String), rv As Boolean = False, e As Exception = Nothing, exnod As IPACTwareProjectNode = Nothing
            param = DirectCast(state, PWUtil5.ActionParameterResult2(Of String, String))
            ascres = CType(param.AsyncResult, PWUtil5.AsyncResult(Of String))

            Try
                Dim catalognode As IPACTwareCatalogueNode, pronode As IPACTwareProjectNode, newparentnod As IPACTwareProjectNode, ia As IAsyncResult

                catalognode = Nothing
                pronode = Nothing
                newparentnod = Nothing

                pronode = Me.GetProjectNode(param.Result1)
                rv = Not pronode Is Nothing

                If rv Then
                    rv = pronode.CatalogueObject.UseCaseSupported(PWID.Enumerations.PACTwareEnumDeviceUseCase.ExchangeDevice)
                End If

                'catalogue node
                If rv Then
                    For Each nod As IPACTwareCatalogueNode In PWBO.Catalogue.Collection
                        If nod.Id = param.Result2 Then
                            catalognode = nod
                            Exit For
                        End If
                    Next
                    rv = Not catalognode Is Nothing
                End If


                ' Protocols are checked only when the node has a parent. A project-level node is
                ' exchanged without the zero-required-protocols rule that IsValidParent applies to
                ' Nothing.
                If rv Then
                    If pronode.Parents.Count > 0 Then
                        newparentnod = pronode.Parents(0)
                        rv = IsValidParent(catalognode, newparentnod)
                    End If
                End If

                If rv Then
                    'connect permitted - inform user
                    Dim args As New PACTwareEventCancelProjectNodeArgs(param.InvokeId, pronode)
                    RaiseEvent ExchangeProjectNodeValidEvent(Me, args)
                    If args.Cancel Then
                        e = New PACTwareExceptionValidCancel
                        rv = False
                    End If
                End If

                If rv Then

                    ' Uses the device object of the new catalogue entry, not the one of the node
                    ' being replaced.
                    ia = CType(catalognode.DeviceObject, IPACTwareDeviceInt).BeginExchangeProjectNode(pronode, catalognode, Nothing, Nothing)
                    If ia Is Nothing Then
                        rv = False
                    Else
                        exnod = CType(catalognode.DeviceObject, IPACTwareDeviceInt).EndExchangeProjectNode(ia)
                        rv = Not exnod Is Nothing
                    End If
                End If
            Catch ex As Exception
                e = ex
            End Try

            ' Raised for every outcome, including a veto or a missing node, with exnod Nothing
            ' unless the exchange produced a node.
            RaiseEvent ExchangeProjectNodeEvent(Me, New PACTwareEventActionProjectNodeArgs(param.InvokeId, rv, e, exnod))

            If Not e Is Nothing Then
                ascres.SetAsCompleted(e, False)
            ElseIf rv Then
                ascres.SetAsCompleted(exnod.Id, False)
            Else
                ascres.SetAsCompleted("", False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Function BeginExchangeProjectNode(ByVal invokeid As String, ByVal id As String, ByVal catalogueid As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginExchangeProjectNode
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult2(Of String, String)(New PWUtil5.AsyncResult(Of String)(callback, state), invokeid, id, catalogueid), AddressOf ActionExchangeProjectNode)
    End Function

    Private Function EndExchangeProjectNode(ByVal asyncResult As System.IAsyncResult) As String Implements IPACTwareProject.EndExchangeProjectNode
        Return PWUtil5.AsyncResultFactory.EndActionString(asyncResult)
    End Function

    Private Event ExchangeProjectNodeEvent(sender As Object, e As PACTwareEventActionProjectNodeArgs) Implements IPACTwareProject.ExchangeProjectNodeEvent
    Private Event ExchangeProjectNodeValidEvent(sender As Object, e As PACTwareEventCancelProjectNodeArgs) Implements IPACTwareProject.ExchangeProjectNodeValidEvent

    ''' <summary>
    ''' Linear scan of the live list under the lock, returning the first node whose id equals id, or
    ''' Nothing. After Dispose the list is Nothing; the resulting exception is shown and Nothing is
    ''' returned.
    ''' </summary>
    Private Function GetProjectNode(ByVal id As String) As IPACTwareProjectNode Implements IPACTwareProject.GetProjectNode
        Dim rv As IPACTwareProjectNode = Nothing
        Try
            SyncLock m_LockObject
                For Each n As IPACTwareProjectNode In m_ProjectCollection
                    If n.Id = id Then
                        rv = n
                        Exit For
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return rv
    End Function

    ''' <summary>
    ''' Returns every node whose Tagname equals tagname, in list order, as a new read-only list; if
    ''' none match, the list is empty. The VB = comparison treats Nothing and "" as the same tag.
    ''' </summary>
    Private Function GetProjectNodeByTag(ByVal tagname As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of IPACTwareProjectNode) Implements IPACTwareProject.GetProjectNodeByTag
        Dim rv As New List(Of IPACTwareProjectNode)
        Try
            PWDebug.TraceIn()
            SyncLock m_LockObject
                For Each n As IPACTwareProjectNode In m_ProjectCollection
                    If n.Tagname = tagname Then
                        rv.Add(n)
                    End If
                Next
            End SyncLock
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return rv.AsReadOnly()
    End Function

    ''' <summary>
    ''' Moves a node under another node. param carries the node id (Result1) and the new parent id
    ''' (Result2). The new parent must be an existing node, so this path cannot move a node to
    ''' project level. The device call runs inside a PWBOPriv transaction that is ended with the
    ''' outcome, and MoveProjectNodeEvent reports every outcome with the old and new parents.
    ''' </summary>
    Private Sub ActionMoveProjectNode(ByVal state As Object)
        Try

            PWDebug.TraceIn()

            Dim rvres As Boolean = True, param As PWUtil5.ActionParameterResult2(Of String, String), ascres As PWUtil5.AsyncResult(Of Boolean), e As Exception = Nothing

            param = DirectCast(state, PWUtil5.ActionParameterResult2(Of String, String))
            ascres = CType(param.AsyncResult, PWUtil5.AsyncResult(Of Boolean))

            Dim movenod As IPACTwareProjectNode = Nothing, newparentnod As IPACTwareProjectNode = Nothing, movparentnod As IPACTwareProjectNode = Nothing

            Dim cancelargs As PACTwareEventCancelProjectNodeArgs

            Try
                Dim catalognode As IPACTwareCatalogueNode
                Dim ia As IAsyncResult

                If PWBO.Diagnosis.Active Then
                    ShowMessage(MSG_PROJECTCHANGE_NOTPOSSIBLE_DIAGNOSISACTIVE, PACTwareEnumMessageTypes.Exclamation, 0, "")
                    rvres = False
                End If

                catalognode = Nothing

                If rvres Then
                    rvres = False
                    movenod = Me.GetProjectNode(param.Result1)
                    If Not movenod Is Nothing Then
                        rvres = True
                        ' The old parent is captured before the move so that the event can report
                        ' where the node came from.
                        If movenod.Parents.Count > 0 Then
                            movparentnod = movenod.Parents(0)
                        End If
                    End If
                End If

                If rvres Then
                    If movenod.OnlineState = PACTwareEnumNodeOnlineState.Connected Or movenod.OnlineState = PACTwareEnumNodeOnlineState.ConnectedFaulty Then
                        'exception cant move connected node
                        rvres = False
                    End If
                End If


                If rvres Then
                    newparentnod = Me.GetProjectNode(param.Result2)
                    rvres = Not newparentnod Is Nothing
                End If

                'catalogue node
                If rvres Then
                    catalognode = movenod.CatalogueObject
                End If


                If rvres Then
                    rvres = IsValidParent(catalognode, newparentnod)
                End If

                If rvres Then
                    cancelargs = New PACTwareEventCancelProjectNodeArgs(param.InvokeId, movenod)
                    RaiseEvent MoveProjectNodeValidEvent(Me, cancelargs)
                    If cancelargs.Cancel Then
                        e = New PACTwareExceptionValidCancel
                        rvres = False
                    End If
                End If

                If rvres Then
                    Dim transid As String = ""

                    ' An empty transaction id means none was opened, and then none is ended.
                    transid = PWBOPriv.DoTransactionStart

                    Try
                        ia = CType(catalognode.DeviceObject, IPACTwareDeviceInt).BeginMoveNode(movenod, newparentnod, Nothing, Nothing)
                        If ia Is Nothing Then
                            rvres = False
                        Else
                            ' EndMoveNode's Boolean is the move outcome, and only True marks the
                            ' project changed.
                            rvres = CType(catalognode.DeviceObject, IPACTwareDeviceInt).EndMoveNode(ia)
                        End If
                        If rvres Then
                            SetChangeFlag(True)
                            m_ProjectChanged = True
                        End If
                    Catch ex As Exception
                        rvres = False
                        e = ex
                    Finally
                        ' Runs even when the device call throws, so an opened transaction is
                        ' closed with the final rvres as its outcome.
                        If transid <> "" Then
                            PWBOPriv.DoTransactionEnd(transid, rvres)
                        End If
                    End Try
                End If

            Catch ex As Exception
                e = ex
            End Try

            ' Raised for failures too, including refusals before the device call; movenod and the
            ' parents may then be Nothing.
            RaiseEvent MoveProjectNodeEvent(Me, New PACTwareEventActionMoveProjectNodeArgs(param.InvokeId, rvres, e, movenod, movparentnod, newparentnod))

            If Not e Is Nothing Then
                ascres.SetAsCompleted(e, False)
            Else
                ' A refused move (connected node, missing parent, protocol mismatch) completes
                ' with False rather than an error, while a veto completes with
                ' PACTwareExceptionValidCancel.
                ascres.SetAsCompleted(rvres, False)
            End If

            PWDebug.TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Function BeginMoveProjectNode(ByVal invokeid As String, ByVal id As String, ByVal newparentid As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginMoveProjectNode
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult2(Of String, String)(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid, id, newparentid), AddressOf ActionMoveProjectNode)
    End Function

    Private Function EndMoveProjectNode(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.EndMoveProjectNode
        Return PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Private Event MoveProjectNodeEvent(sender As Object, e As PACTwareEventActionMoveProjectNodeArgs) Implements IPACTwareProject.MoveProjectNodeEvent
    Private Event MoveProjectNodeValidEvent(sender As Object, e As PACTwareEventCancelProjectNodeArgs) Implements IPACTwareProject.MoveProjectNodeValidEvent

    Private ReadOnly Property Name() As String Implements IPACTwareProject.Name
        Get
            Return Me.m_ProjectName
        End Get
    End Property

    Private Event NameChangeEvent(sender As Object, e As PACTwareEventBaseArgs) Implements IPACTwareProject.NameChangeEvent

    ''' <summary>
    ''' Removes the listed nodes. param carries the ids (Result1) and verbose (Result2). With
    ''' diagnosis active the request fails with PACTwareExceptionUserCancel, and the message is
    ''' shown only when verbose. Otherwise a transaction is opened, the ids are registered in
    ''' m_DelRefIdCol and the work goes, with ascres and the transaction id, to
    ''' clsProjectRemoveNodeHelper. This method ends the transaction as failed and completes ascres
    ''' only if something threw.
    ''' </summary>
    Private Sub ActionRemoveProjectNode(ByVal state As Object)
        Try
            PWDebug.TraceIn()

            Dim e As Exception = Nothing
            Dim param As PWUtil5.ActionParameterResult2(Of String(), Boolean), ascres As PWUtil5.AsyncResult(Of Boolean)
            param = DirectCast(state, PWUtil5.ActionParameterResult2(Of String(), Boolean))
            ascres = CType(param.AsyncResult, PWUtil5.AsyncResult(Of Boolean))

            Dim ids() As String, verboseflag As Boolean

            ids = param.Result1
            verboseflag = param.Result2
            Dim transid As String = ""

            Try
                If PWBO.Diagnosis.Active Then
                    If verboseflag Then
                        ShowMessage(MSG_PROJECTCHANGE_NOTPOSSIBLE_DIAGNOSISACTIVE, PACTwareEnumMessageTypes.Exclamation, 0, "")
                    End If
                    ' The exception, not only the message, tells the caller the removal was
                    ' refused. No transaction has been opened yet in this case, so none is ended.
                    e = New PACTwareExceptionUserCancel("Diagnosis active")
                End If
                If e Is Nothing Then
                    ' The transaction is opened before the ids are registered, so an exception
                    ' during registration or in FactoryStart still ends it below.
                    transid = PWBOPriv.DoTransactionStart
                    ' Put the ids to the collection once, because otherwise the IPACTwareProject(x)_Removingnode Events will be fired for the first and all children nodes
                    If Not ids Is Nothing Then
                        SyncLock m_LockObject
                            For Each nodeid As String In ids
                                ' The key is the node id and the value is the invoke id, which is
                                ' what NodeDestroyed reads. Only the listed ids are registered;
                                ' nothing else in this class adds entries. An entry left by a
                                ' removal that did not happen is replaced.
                                m_DelRefIdCol.Remove(nodeid)
                                m_DelRefIdCol.Add(param.InvokeId, nodeid, Nothing, Nothing)
                            Next
                        End SyncLock
                    End If

                    clsProjectRemoveNodeHelper.FactoryStart(ids, param.InvokeId, transid, verboseflag, ascres)
                End If
            Catch ex As Exception
                e = ex
            End Try

            If Not e Is Nothing Then
                If transid <> "" Then
                    PWBOPriv.DoTransactionEnd(transid, False)
                End If
                ascres.SetAsCompleted(e, False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Function BeginRemoveProjectNode(ByVal invokeid As String, ByVal id As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginRemoveProjectNode
        ' Single-id form, always verbose. The List form lets the caller choose verbose.
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult2(Of String(), Boolean)(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid, {id}, True), AddressOf ActionRemoveProjectNode)
    End Function

    Private Function EndRemoveProjectNode(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.EndRemoveProjectNode
        Return PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Private Event RemoveProjectNodeEvent(sender As Object, e As PACTwareEventActionProjectNodeArgs) Implements IPACTwareProject.RemoveProjectNodeEvent
    Private Event RemoveProjectNodeValidEvent(sender As Object, e As PACTwareEventCancelProjectNodeArgs) Implements IPACTwareProject.RemoveProjectNodeValidEvent

    Public Function BeginRemoveProjectNodeList(ByVal invokeid As String, ByVal idlist() As String, ByVal verbose As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult2(Of String(), Boolean)(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid, idlist, verbose), AddressOf ActionRemoveProjectNode)
    End Function

    Public Sub EndRemoveProjectNodeList(ByVal asyncResult As System.IAsyncResult)
        PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Sub

    ''' <summary>
    ''' Returns the same unsorted copy as Collection; no ordering is applied here.
    ''' </summary>
    Private ReadOnly Property SortedCollection() As System.Collections.ObjectModel.ReadOnlyCollection(Of IPACTwareProjectNode) Implements IPACTwareProject.SortedCollection
        Get
            Dim rv As List(Of IPACTwareProjectNode) = Nothing
            SyncLock m_LockObject
                If Not m_ProjectCollection Is Nothing Then
                    rv = New List(Of IPACTwareProjectNode)(m_ProjectCollection)
                Else
                    rv = New List(Of IPACTwareProjectNode)
                End If
            End SyncLock
            Return rv.AsReadOnly()
        End Get
    End Property


    Private Function BeginSortProjectNodes(ByVal invokeid As String, ByVal id As String, ByVal sortascending As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginSortProjectNodes
        Return Nothing
    End Function

    Private Function EndSortProjectNodes(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.EndSortProjectNodes
        Return False
    End Function

    Private Event SortProjectNodesEvent(sender As Object, e As PACTwareEventActionProjectNodeArgs) Implements IPACTwareProject.SortProjectNodesEvent

    ''' <summary>
    ''' Sets the change flag, which raises ChangedEvent if the project was unchanged. It then
    ''' completes with True, or with the exception if that throws. It uses the plain ActionParameter
    ''' because the request carries only the invoke id.
    ''' </summary>
    Private Sub ActionTriggerProjectChange(ByVal state As Object)
        Try
            PWDebug.TraceIn()

            Dim rv As Boolean = False
            Dim ascres As PWUtil5.AsyncResult(Of Boolean), e As Exception = Nothing
            ascres = CType(DirectCast(state, PWUtil5.ActionParameter).AsyncResult, PWUtil5.AsyncResult(Of Boolean))

            Try
                SetChangeFlag(True)
                rv = True
            Catch ex As Exception
                e = ex
            End Try

            If Not e Is Nothing Then
                ascres.SetAsCompleted(e, False)
            Else
                ascres.SetAsCompleted(rv, False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Function BeginTriggerProjectChange(ByVal invokeid As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginTriggerProjectChange
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameter(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid), AddressOf ActionTriggerProjectChange)
    End Function

    Private Function EndTriggerProjectChange(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.EndTriggerProjectChange
        Return PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Private Event TriggerProjectChangeEvent(sender As Object, e As PACTwareEventActionBaseArgs) Implements IPACTwareProject.TriggerProjectChangeEvent

    ''' <summary>
    ''' Same shape as ActionConnectNode, delegating to clsProjectUploadHelper.
    ''' </summary>
    Private Sub ActionUploadProjectNode(ByVal state As Object)
        Try
            PWDebug.TraceIn()

            Dim param As PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean), ascres As PWUtil5.AsyncResult(Of Boolean), e As Exception = Nothing
            param = DirectCast(state, PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean))
            ascres = CType(param.AsyncResult, PWUtil5.AsyncResult(Of Boolean))

            Dim ids() As String, childrenflag As Boolean, verboseflag As Boolean, fastadd As Boolean
            ids = param.Result1
            childrenflag = param.Result2
            verboseflag = param.Result3
            fastadd = param.Result4
            Try
                clsProjectUploadHelper.FactoryStart(ids, param.InvokeId, childrenflag, verboseflag, ascres, fastadd)
            Catch tex As Exception
                e = tex
            End Try

            If Not e Is Nothing Then
                ascres.SetAsCompleted(e, False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Function BeginUploadNode(ByVal invokeid As String, ByVal id As String, ByVal childrenflag As Boolean, ByVal verbose As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IPACTwareProject.BeginUploadNode
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean)(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid, {id}, childrenflag, verbose, True), AddressOf ActionUploadProjectNode)
    End Function

    Private Function EndUploadNode(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.EndUploadNode
        Return PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Private Function CancelUpload(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IPACTwareProject.CancelUpload
        Dim rv As Boolean = False
        Try
            PWDebug.TraceIn()

            clsProjectHelperBase.FactoryCancelAction(asyncResult)
            rv = True

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return rv
    End Function

    Private Event UploadNodeEvent(sender As Object, e As PACTwareEventActionProjectNodeArgs) Implements IPACTwareProject.UploadNodeEvent

    Public Function BeginUploadNodeList(ByVal invokeid As String, ByVal idlist() As String, ByVal childrenflag As Boolean, ByVal verbose As Boolean, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult4(Of String(), Boolean, Boolean, Boolean)(New PWUtil5.AsyncResult(Of Boolean)(callback, state), invokeid, idlist, childrenflag, verbose, False), AddressOf ActionUploadProjectNode)
    End Function

    Public Function EndUploadNodeList(ByVal asyncResult As System.IAsyncResult) As Boolean
        Return PWUtil5.AsyncResultFactory.EndActionBool(asyncResult)
    End Function


#End Region

#Region "Callbacks"

    ''' <summary>
    ''' Passes a device's move result unchanged to this project's MoveProjectNodeEvent listeners.
    ''' Only successful moves mark the project changed.
    ''' </summary>
    Private Sub DeviceObject_MovedNodeEvent(ByVal sender As Object, ByVal e As PACTwareEventActionMoveProjectNodeArgs)
        Try
            PWDebug.TraceIn()
            RaiseEvent MoveProjectNodeEvent(Me, e)
            If e.Success Then
                m_ProjectChanged = True
                SetChangeFlag(True)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Device-reported creation: the node joins the list, and AddProjectNodeEvent fires (or is
    ''' queued during load) with an empty invoke id, since no request id is known here. This is the
    ''' only call that passes success True to DoOnAddProjectNodeCallback, so it is the only way a
    ''' node enters the list.
    ''' </summary>
    Private Sub DeviceObject_CreatedNodeEvent(ByVal sender As Object, ByVal e As PACTwareEventProjectNodeArgs)
        Try
            PWDebug.TraceIn()
            DoOnAddProjectNodeCallback("", e.ProjectNode, True, Nothing)
            m_ProjectChanged = True
            SetChangeFlag(True)
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Device-reported deletion. NodeDestroyed supplies the invoke id registered by a remove
    ''' request, if there is one.
    ''' </summary>
    Private Sub DeviceObject_DeletedNodeEvent(ByVal sender As Object, ByVal e As PACTwareEventProjectNodeArgs)
        Try
            PWDebug.TraceIn()
            NodeDestroyed(e.ProjectNode)
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only sets the flag. A node going back to an unchanged state does not clear it; only the
    ''' database handlers clear it.
    ''' </summary>
    Private Sub ProjectNode_ChangeState(ByVal sender As Object, ByVal e As PACTwareEventBaseArgs)
        Try
            PWDebug.TraceIn()
            Dim n As IPACTwareProjectNode = TryCast(sender, IPACTwareProjectNode)
            If Not n Is Nothing Then
                If n.ChangeState = PACTwareEnumNodeChangeState.Changed Then
                    SetChangeFlag(True)
                End If
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region

#Region "Database callbacks"

    ''' <summary>
    ''' Recomputes the change state after a database update. An empty name with nodes present counts
    ''' as a new, unsaved project and is marked changed. Otherwise the project counts as changed
    ''' exactly when some node reports Changed; for example, an empty name with no nodes, or a named
    ''' project whose nodes are all unchanged, gives False. The name is applied first, so
    ''' NameChangeEvent comes before ChangedEvent.
    ''' </summary>
    Public Sub Database_UpdatedEvent(ByVal sender As Object, ByVal e As PACTwareEventActionProjectArgs)
        Try
            Dim ch As Boolean, pcol As ReadOnlyCollection(Of IPACTwareProjectNode)
            PWDebug.TraceIn()

            ch = False
            pcol = Me.Collection

            Me.ProjectName = e.Name

            ' And evaluates both sides. pcol was taken once, so the count and the loop see the
            ' same nodes.
            If e.Name = "" And pcol.Count > 0 Then
                'new project
                ch = True
                m_ProjectChanged = True
            Else
                ch = False
                For Each n As IPACTwareProjectNode In pcol
                    ch = n.ChangeState = PACTwareEnumNodeChangeState.Changed
                    If ch Then Exit For
                Next
                m_ProjectChanged = False
            End If

            SetChangeFlag(ch)

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After a save, a file whose name starts with ~$ is ignored completely. For any other file the
    ''' name is taken even when the save failed, but the change flags are cleared only on success.
    ''' </summary>
    Public Sub Database_AfterSaveEvent(ByVal sender As Object, ByVal e As PACTwareEventActionProjectArgs)
        Try
            PWDebug.TraceIn()

            'Filter hidden files
            If Not IO.Path.GetFileName(e.Name).StartsWith("~$") Then
                Me.ProjectName = e.Name
                If e.Success Then
                    SetChangeFlag(False)
                    m_ProjectChanged = False
                End If
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region

#End Region
End Class
