Imports PWUtil5
Imports PWID
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces


''' <summary>
''' Disconnects the listed nodes and their children strictly one at a time, children before their
''' parents. Each disconnect's completion callback starts the next one.
''' </summary>
Friend Class clsProjectDisconnectHelper
    Inherits clsProjectHelperBase

#Region "Constructor/finalize"

    ''' <summary>
    ''' A failure while constructing or starting still completes the result, so the caller is
    ''' not left waiting.
    ''' </summary>
    Friend Shared Sub FactoryStart(idlist As String(), invokeid As String, verbose As Boolean, result As AsyncResult(Of Boolean), singlenodeflag As Boolean)
        Try
            clsProjectHelperBase.FactoryStart(New clsProjectDisconnectHelper(idlist, invokeid, verbose, result, singlenodeflag))
        Catch ex As Exception
            result.SetAsCompleted(ex, False)
        End Try
    End Sub
    Private Sub New(idlist As String(), invokeid As String, verbose As Boolean, result As AsyncResult(Of Boolean), singlenodeflag As Boolean)
        MyBase.New(idlist, invokeid, verbose, result, enumAddNodeListMode.Children, singlenodeflag)
        ' Rebuilt with every node after all its descendants, so every child is disconnected
        ' before its parent, also when the id list names a child before its parent.
        Dim ordered As New List(Of IPACTwareProjectNode)
        For Each nd As IPACTwareProjectNode In NodeList
            AddChildrenFirst(nd, ordered)
        Next nd
        NodeList.Clear()
        NodeList.AddRange(ordered)
    End Sub

    Private Shared Sub AddChildrenFirst(node As IPACTwareProjectNode, ordered As List(Of IPACTwareProjectNode))
        If ordered.Contains(node) Then Exit Sub
        For Each child As IPACTwareProjectNode In node.Children
            AddChildrenFirst(child, ordered)
        Next child
        ordered.Add(node)
    End Sub
#End Region 'Constructor/finalize

#Region "Implements base class"
    Protected Overrides Function ActionCallbackStopValid() As Boolean
        Dim retval As Boolean = False

        ' DefaultButton2 makes "No" the default, so pressing Enter does not stop the disconnect.
        ' Only an explicit Yes allows stopping.
        If ShowMessage(MSG_STOP_DISCONNECT, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, 0, "") = MsgBoxResult.Yes Then
            retval = True
        End If

        Return retval
    End Function

    Protected Overrides Function ActionCallbackStart() As Boolean
        ' Starts the chain; every later node is started from ProjectNode_Disconnect.
        DisconnectNextNode()
        Return True
    End Function

    Protected Overrides Sub OnCancelNode(node As IPACTwareProjectNode)
        ' A cancelled node is reported as not disconnected and recorded as an error.
        DirectCast(modGlobalVariables.PWBO.Project, clsProject).OnDisconnectNode(InvokeId, node, False, Nothing)
        AddError("Disconnect canceled", node, False)
    End Sub

    Protected Overrides Sub StartAction()
        ' An empty list finishes at once with no error.
        If NodeList.Count = 0 Then
            OnFinished(Me, Nothing)
        Else
            Dim exception As Exception = Nothing

            Try
                ' Every node is validated before any disconnect starts. One refusal cancels the
                ' whole action.
                For Each nd As IPACTwareProjectNode In NodeList
                    If Not DirectCast(modGlobalVariables.PWBO.Project, clsProject).DisconnectNodeValid(InvokeId, nd) Then
                        exception = New PACTwareExceptionValidCancel
                        Exit For
                    End If
                Next nd

                If exception Is Nothing Then
                    exception = StartAction(modGlobalVariables.MainLanguage.GetString(TypeName(Me), "Disconnect", "Verbindung abbauen"))
                End If
            Catch ex As Exception
                exception = ex
            End Try

            ' OnFinished is called here only on failure. Otherwise the chain finishes from
            ' DisconnectNextNode.
            If exception IsNot Nothing Then
                OnFinished(Me, exception)
            End If
        End If
    End Sub

#End Region 'Implements base class

#Region "Disconnect"

    ''' <summary>
    ''' Takes nodes from the front of the list until one can be disconnected. Only connected
    ''' (also faulty connected) nodes are disconnected. All others are skipped.
    ''' </summary>
    Private Sub DisconnectNextNode(Optional exception As Exception = Nothing)
        If Not IsDisposed Then
            Dim onfinishedrequest As Boolean = True
            Dim nodecount As Integer = 0

            Dim vNd As IPACTwareProjectNode = Nothing
            Dim retlist As List(Of IPACTwareProjectNode) = New List(Of IPACTwareProjectNode)

            SyncLock NodeList
                Do While NodeList.Count > 0
                    Dim nd As IPACTwareProjectNode = NodeList(0)
                    NodeList.RemoveAt(0)
                    nodecount += 1

                    'check whether disconnect is needed
                    If nd.OnlineState = PACTwareEnumNodeOnlineState.Connected Or nd.OnlineState = PACTwareEnumNodeOnlineState.ConnectedFaulty Then
                        vNd = nd
                        Exit Do
                    Else
                        retlist.Add(nd)
                    End If
                Loop
            End SyncLock

            'raise event when there is already disconnected
            For Each nd As IPACTwareProjectNode In retlist
                ' Skipped nodes are reported as successful without disconnecting. Events are
                ' raised after the list lock is released.
                DirectCast(modGlobalVariables.PWBO.Project, clsProject).OnDisconnectNode(InvokeId, nd, True, Nothing)
            Next nd

            If vNd IsNot Nothing Then
                ' Progress advances by every node taken, skipped ones included.
                IncrementProgress(nodecount, vNd.Caption)
                Dim ex As Exception = Nothing

                SyncLock LockObject
                    ' CurrentNode is set before BeginDisconnect, so a callback that completes
                    ' immediately still finds it.
                    CurrentNode = vNd
                    CurrentResult = DirectCast(vNd, PWID.Intern.Interfaces.IPACTwareProjectNodeInt).BeginDisconnect(InvokeId, Verbose, AddressOf ProjectNode_Disconnect, Nothing)
                    If CurrentResult Is Nothing Then
                        CurrentNode = Nothing
                        ex = New PACTwareException("Unexpected error BeginDisconnect does not return a result")
                    Else
                        ' While a disconnect is pending, ProjectNode_Disconnect takes over
                        ' finishing.
                        onfinishedrequest = False
                    End If
                End SyncLock

                If ex IsNot Nothing Then
                    AddError("Exception: " & ex.Message, Nothing, False)
                    exception = ex
                End If
            End If

            ' Reached when the list is exhausted or BeginDisconnect failed.
            If onfinishedrequest Then
                OnFinished(Me, exception)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancels the nodes left, as the base does on a stop: they are taken out of the list under
    ''' its lock and then reported one by one.
    ''' </summary>
    Private Sub CancelNodesLeft()
        Dim nodes As List(Of IPACTwareProjectNode)
        SyncLock NodeList
            nodes = New List(Of IPACTwareProjectNode)(NodeList)
            NodeList.Clear()
        End SyncLock
        For Each nd As IPACTwareProjectNode In nodes
            OnCancelNode(nd)
        Next nd
    End Sub
#End Region 'Disconnect

#Region "implements Language"
    Protected Overrides ReadOnly Property MsgProjectListActionErrorId As Short
        Get
            Return MSG_DISCONNECT_PROJECTLIST_FAILED
        End Get
    End Property
#End Region

#Region "Callbacks"

    ''' <summary>
    ''' Called when disconnect is completed
    ''' </summary>
    ''' <param name="result"></param>
    Private Sub ProjectNode_Disconnect(ByVal result As IAsyncResult)
        Try
            PWDebug.TraceIn()

            If Not IsDisposed Then
                Dim exception As Exception = Nothing
                Dim vNd As PWID.Intern.Interfaces.IPACTwareProjectNodeInt = Nothing

                ' Taking and clearing the node under the lock makes a second callback for the
                ' same disconnect do nothing.
                SyncLock LockObject
                    If CurrentNode IsNot Nothing Then
                        vNd = CurrentNode
                        CurrentNode = Nothing
                        CurrentResult = Nothing
                    End If
                End SyncLock

                If vNd IsNot Nothing Then
                    'complete disconnect
                    Try
                        vNd.EndDisconnect(result)
                    Catch ex As Exception
                        exception = ex
                    End Try

                    DirectCast(modGlobalVariables.PWBO.Project, clsProject).OnDisconnectNode(InvokeId, vNd, exception Is Nothing, exception)

                    If exception Is Nothing Then
                        'start next node
                        DisconnectNextNode()
                    Else
                        ' A failure is recorded for the final message. Verbose, the user decides:
                        ' Yes forces the disconnect on with the next node, No cancels the nodes
                        ' left and finishes.
                        AddError(exception.Message, vNd, False)
                        If Verbose AndAlso ShowMessage(MSG_DISCONNECT_NOT_POSSIBLE, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, 0, exception.Message) <> MsgBoxResult.Yes Then
                            CancelNodesLeft()
                        End If
                        ' With the list emptied this finishes.
                        DisconnectNextNode()
                    End If
                End If
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub


#End Region 'Callbacks
End Class
