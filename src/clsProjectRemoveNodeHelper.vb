Imports PWUtil5
Imports PWID
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces


''' <summary>
''' Removes the listed nodes (each with its subtree) strictly one at a time, within the
''' transaction the caller opened. Each removal's completion callback starts the next one. The
''' device object reports every removed node to clsProject.NodeDestroyed itself.
''' </summary>
Friend Class clsProjectRemoveNodeHelper
    Inherits clsProjectHelperBase

#Region "Declarations"
    ''' <summary>
    ''' The transaction to end before finishing; "" once it is ended.
    ''' </summary>
    Private m_TransId As String
#End Region

#Region "Constructor/finalize"

    ''' <summary>
    ''' A failure while constructing or starting still ends the transaction and completes the
    ''' result, so the caller is not left waiting.
    ''' </summary>
    Friend Shared Sub FactoryStart(idlist As String(), invokeid As String, transid As String, verbose As Boolean, result As AsyncResult(Of Boolean))
        Try
            clsProjectHelperBase.FactoryStart(New clsProjectRemoveNodeHelper(idlist, invokeid, transid, verbose, result))
        Catch ex As Exception
            ' No helper is there to end the transaction.
            modGlobalVariables.PWBOPriv.DoTransactionEnd(transid, False)
            result.SetAsCompleted(ex, False)
        End Try
    End Sub
    Private Sub New(idlist As String(), invokeid As String, transid As String, verbose As Boolean, result As AsyncResult(Of Boolean))
        ' Only the listed nodes; their subtrees go with them.
        MyBase.New(idlist, invokeid, verbose, result, enumAddNodeListMode.Node, False)
        m_TransId = transid
    End Sub
#End Region 'Constructor/finalize

#Region "Implements base class"
    Protected Overrides Function ActionCallbackStopValid() As Boolean
        ' No question: the removal in progress completes and the nodes left are cancelled.
        Return True
    End Function

    Protected Overrides Function ActionCallbackStart() As Boolean
        ' Starts the chain; every later node is started from ProjectNode_Remove.
        RemoveNextNode()
        Return True
    End Function

    Protected Overrides Sub OnCancelNode(node As IPACTwareProjectNode)
        ' A cancelled node stays in the project and is recorded as an error.
        AddError("Remove canceled", node, False)
    End Sub

    Protected Overrides Sub StartAction()
        ' An empty list finishes at once with no error.
        If NodeList.Count = 0 Then
            EndTransaction(Nothing)
            OnFinished(Me, Nothing)
        Else
            Dim exception As Exception = Nothing

            Try
                ' Every node is validated before any removal starts. One refusal cancels the
                ' whole action.
                For Each nd As IPACTwareProjectNode In NodeList
                    If Not DirectCast(modGlobalVariables.PWBO.Project, clsProject).RemoveProjectNodeValid(InvokeId, nd) Then
                        exception = New PACTwareExceptionValidCancel
                        Exit For
                    End If
                Next nd

                If exception Is Nothing Then
                    exception = StartAction(modGlobalVariables.MainLanguage.GetString(TypeName(Me), "Remove", "Entfernen"))
                End If
            Catch ex As Exception
                exception = ex
            End Try

            ' OnFinished is called here only on failure. Otherwise the chain finishes from
            ' RemoveNextNode.
            If exception IsNot Nothing Then
                EndTransaction(exception)
                OnFinished(Me, exception)
            End If
        End If
    End Sub

#End Region 'Implements base class

#Region "Remove"

    ''' <summary>
    ''' Takes nodes from the front of the list until one is to be removed. Nodes no longer in the
    ''' project (removed with an ancestor) are skipped. Verbose, each removal is confirmed first;
    ''' a node the user keeps is cancelled and the next is taken.
    ''' </summary>
    Private Sub RemoveNextNode(Optional exception As Exception = Nothing)
        If Not IsDisposed Then
            Dim onfinishedrequest As Boolean = True

            Do
                Dim nodecount As Integer = 0
                Dim vNd As IPACTwareProjectNode = Nothing

                SyncLock NodeList
                    Do While NodeList.Count > 0
                        Dim nd As IPACTwareProjectNode = NodeList(0)
                        NodeList.RemoveAt(0)
                        nodecount += 1

                        'check whether the node is still there
                        If modGlobalVariables.PWBO.Project.GetProjectNode(nd.Id) IsNot Nothing Then
                            vNd = nd
                            Exit Do
                        End If
                    Loop
                End SyncLock

                If vNd Is Nothing Then
                    Exit Do
                End If

                ' Progress advances by every node taken, skipped ones included.
                IncrementProgress(nodecount, vNd.Caption)

                If Verbose AndAlso ShowMessage(MSG_REMOVE_MODULE, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, 0, vNd.Caption) <> MsgBoxResult.Yes Then
                    OnCancelNode(vNd)
                Else
                    Dim ex As Exception = Nothing

                    SyncLock LockObject
                        ' CurrentNode is set before BeginRemove, so a callback that completes
                        ' immediately still finds it.
                        CurrentNode = vNd
                        CurrentResult = DirectCast(vNd, PWID.Intern.Interfaces.IPACTwareProjectNodeInt).BeginRemove(InvokeId, AddressOf ProjectNode_Remove, Nothing)
                        If CurrentResult Is Nothing Then
                            CurrentNode = Nothing
                            ex = New PACTwareException("Unexpected error BeginRemove does not return a result")
                        Else
                            ' While a removal is pending, ProjectNode_Remove takes over
                            ' finishing.
                            onfinishedrequest = False
                        End If
                    End SyncLock

                    If ex IsNot Nothing Then
                        AddError("Exception: " & ex.Message, Nothing, False)
                        exception = ex
                    End If
                    Exit Do
                End If
            Loop

            ' Reached when the list is exhausted or BeginRemove failed.
            If onfinishedrequest Then
                EndTransaction(exception)
                OnFinished(Me, exception)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends the transaction once, as successful only when no error was recorded and there is no
    ''' exception.
    ''' </summary>
    Private Sub EndTransaction(exception As Exception)
        If m_TransId <> "" Then
            modGlobalVariables.PWBOPriv.DoTransactionEnd(m_TransId, exception Is Nothing AndAlso Not Failed)
            m_TransId = ""
        End If
    End Sub
#End Region 'Remove

#Region "implements Language"
    Protected Overrides ReadOnly Property MsgProjectListActionErrorId As Short
        Get
            Return MSG_DELETE_NOT_POSSIBLE
        End Get
    End Property
#End Region

#Region "Callbacks"

    ''' <summary>
    ''' Called when remove is completed
    ''' </summary>
    ''' <param name="result"></param>
    Private Sub ProjectNode_Remove(ByVal result As IAsyncResult)
        Try
            PWDebug.TraceIn()

            If Not IsDisposed Then
                Dim vNd As PWID.Intern.Interfaces.IPACTwareProjectNodeInt = Nothing

                ' Taking and clearing the node under the lock makes a second callback for the
                ' same removal do nothing.
                SyncLock LockObject
                    If CurrentNode IsNot Nothing Then
                        vNd = CurrentNode
                        CurrentNode = Nothing
                        CurrentResult = Nothing
                    End If
                End SyncLock

                If vNd IsNot Nothing Then
                    'complete remove
                    Try
                        vNd.EndRemove(result)
                    Catch ex As Exception
                        ' The failure is listed in the final message; the next node follows.
                        AddError(ex.Message, vNd, False)
                    End Try

                    'start next node
                    RemoveNextNode()
                End If
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub


#End Region 'Callbacks
End Class
