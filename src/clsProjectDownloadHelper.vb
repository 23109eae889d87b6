Imports PWUtil5
Imports PWID
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces


''' <summary>
''' Downloads the listed nodes strictly one at a time. Each download's completion callback starts
''' the next one. A node that is not connected can be connected first. The upload helper takes
''' the same course and overrides the node action and its messages.
''' </summary>
Friend Class clsProjectDownloadHelper
    Inherits clsProjectHelperBase

#Region "Constructor/finalize"

    ''' <summary>
    ''' A failure while constructing or starting still completes the result, so the caller is
    ''' not left waiting.
    ''' </summary>
    Friend Shared Sub FactoryStart(idlist As String(), invokeid As String, childflag As Boolean, verbose As Boolean, result As AsyncResult(Of Boolean), singlenodeflag As Boolean)
        Try
            clsProjectHelperBase.FactoryStart(New clsProjectDownloadHelper(idlist, invokeid, childflag, verbose, result, singlenodeflag))
        Catch ex As Exception
            result.SetAsCompleted(ex, False)
        End Try
    End Sub
    Protected Sub New(idlist As String(), invokeid As String, childflag As Boolean, verbose As Boolean, result As AsyncResult(Of Boolean), singlenodeflag As Boolean)
        ' childflag only selects how the node list is expanded: with children or with parents.
        MyBase.New(idlist, invokeid, verbose, result, IIf(childflag, enumAddNodeListMode.Children, enumAddNodeListMode.Parents), singlenodeflag)
    End Sub
#End Region 'Constructor/finalize

#Region "Implements base class"
    Protected Overrides Function ActionCallbackStopValid() As Boolean
        Dim retval As Boolean = False

        ' DefaultButton2 makes "No" the default, so pressing Enter does not stop the download.
        ' Only an explicit Yes allows stopping.
        If ShowMessage(MsgStopId, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, 0, "") = MsgBoxResult.Yes Then
            retval = True
            ' A node still running may be left without waiting for it.
            If CurrentNode IsNot Nothing AndAlso ShowMessage(MsgStopNotPossibleId, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, 0, "") = MsgBoxResult.Yes Then
                StopWithoutWaiting()
            End If
        End If

        Return retval
    End Function

    Protected Overrides Function ActionCallbackStart() As Boolean
        ' Starts the chain; every later node is started from the callbacks.
        DownloadNextNode()
        Return True
    End Function

    Protected Overrides Sub OnCancelNode(node As IPACTwareProjectNode)
        ' A cancelled node is reported as failed and recorded as an error.
        OnTransferNode(node, False, Nothing)
        AddError(ActionName & " canceled", node, False)
    End Sub

    Protected Overrides Sub StartAction()
        ' An empty list finishes at once with no error.
        If NodeList.Count = 0 Then
            OnFinished(Me, Nothing)
        Else
            Dim exception As Exception = Nothing

            Try
                exception = StartAction(modGlobalVariables.MainLanguage.GetString(TypeName(Me), ActionName, ActionName))
            Catch ex As Exception
                exception = ex
            End Try

            ' OnFinished is called here only on failure. Otherwise the chain finishes from
            ' DownloadNextNode.
            If exception IsNot Nothing Then
                OnFinished(Me, exception)
            End If
        End If
    End Sub

#End Region 'Implements base class

#Region "Download"

    ''' <summary>
    ''' Takes nodes from the front of the list until one can be downloaded. Nodes whose catalogue
    ''' object does not support the project use case are skipped. A node that is not connected is
    ''' connected first when the user agrees (verbose only), else it fails and the next is taken.
    ''' </summary>
    Private Sub DownloadNextNode(Optional exception As Exception = Nothing)
        If Not IsDisposed Then
            Dim onfinishedrequest As Boolean = True

            Do
                Dim nodecount As Integer = 0
                Dim vNd As IPACTwareProjectNode = Nothing
                Dim retlist As List(Of IPACTwareProjectNode) = New List(Of IPACTwareProjectNode)

                SyncLock NodeList
                    Do While NodeList.Count > 0
                        Dim nd As IPACTwareProjectNode = NodeList(0)
                        NodeList.RemoveAt(0)
                        nodecount += 1

                        'check whether download is supported
                        If nd.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.Project) Then
                            vNd = nd
                            Exit Do
                        Else
                            retlist.Add(nd)
                        End If
                    Loop
                End SyncLock

                ' Skipped nodes are reported as successful. Events are raised after the list lock
                ' is released.
                For Each nd As IPACTwareProjectNode In retlist
                    OnTransferNode(nd, True, Nothing)
                Next nd

                If vNd Is Nothing Then
                    Exit Do
                End If

                ' Progress advances by every node taken, skipped ones included.
                IncrementProgress(nodecount, vNd.Caption)

                If vNd.OnlineState = PACTwareEnumNodeOnlineState.Connected Then
                    exception = BeginNode(vNd, False)
                    onfinishedrequest = exception IsNot Nothing
                    Exit Do
                ElseIf Verbose AndAlso ShowMessage(MSG_NO_CONNECTION, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, 0, vNd.Caption) = MsgBoxResult.Yes Then
                    exception = BeginNode(vNd, True)
                    onfinishedrequest = exception IsNot Nothing
                    Exit Do
                Else
                    ' Not connected and not to be connected: the node fails, the next is taken.
                    OnTransferNode(vNd, False, Nothing)
                    AddError("Not connected", vNd, False)
                End If
            Loop

            ' Reached when the list is exhausted or a Begin failed. An error from the previous
            ' node reaches OnFinished only if no further node is started.
            If onfinishedrequest Then
                OnFinished(Me, exception)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts the download of the node, or its connect when connectflag is set. Gives the
    ''' exception, already recorded, when it could not start.
    ''' </summary>
    Private Function BeginNode(vNd As IPACTwareProjectNode, connectflag As Boolean) As Exception
        Dim ex As Exception = Nothing

        SyncLock LockObject
            ' CurrentNode is set before Begin, so a callback that completes immediately still
            ' finds it.
            CurrentNode = vNd
            If connectflag Then
                CurrentResult = DirectCast(vNd, PWID.Intern.Interfaces.IPACTwareProjectNodeInt).BeginConnect(InvokeId, Verbose, AddressOf ProjectNode_Connect, Nothing)
            Else
                CurrentResult = BeginTransfer(vNd, AddressOf ProjectNode_Transfer)
            End If
            If CurrentResult Is Nothing Then
                CurrentNode = Nothing
                ex = New PACTwareException("Unexpected error " & IIf(connectflag, "BeginConnect", "Begin" & ActionName) & " does not return a result")
            End If
        End SyncLock

        If ex IsNot Nothing Then
            AddError("Exception: " & ex.Message, Nothing, False)
        End If

        Return ex
    End Function

    ''' <summary>
    ''' Ends the helper now, without waiting for the running node: it and the nodes left are
    ''' cancelled and OnFinished is queued, not called inline, as the progress window is just
    ''' closing. The running node's late callback finds no current node or a disposed helper.
    ''' </summary>
    Private Sub StopWithoutWaiting()
        Dim vNd As IPACTwareProjectNode = Nothing

        SyncLock LockObject
            vNd = CurrentNode
            CurrentNode = Nothing
            CurrentResult = Nothing
        End SyncLock

        ' Nothing when the node completed meanwhile; the chain then finishes by itself.
        If vNd IsNot Nothing Then
            Dim nodes As List(Of IPACTwareProjectNode)
            SyncLock NodeList
                nodes = New List(Of IPACTwareProjectNode)(NodeList)
                NodeList.Clear()
            End SyncLock
            nodes.Insert(0, vNd)
            For Each nd As IPACTwareProjectNode In nodes
                OnCancelNode(nd)
            Next nd

            System.Threading.ThreadPool.QueueUserWorkItem(Sub(state) OnFinished(Me, Nothing))
        End If
    End Sub
#End Region 'Download

#Region "Download, overridden by upload"
    Protected Overridable ReadOnly Property ActionName As String
        Get
            Return "Download"
        End Get
    End Property

    Protected Overridable Function BeginTransfer(node As IPACTwareProjectNodeInt, callback As AsyncCallback) As IAsyncResult
        Return node.BeginDownload(InvokeId, Verbose, callback, Nothing)
    End Function

    Protected Overridable Sub EndTransfer(node As IPACTwareProjectNodeInt, result As IAsyncResult)
        node.EndDownload(result)
    End Sub

    Protected Overridable Sub OnTransferNode(node As IPACTwareProjectNode, success As Boolean, exception As Exception)
        DirectCast(modGlobalVariables.PWBO.Project, clsProject).OnDownloadNode(InvokeId, node, success, exception)
    End Sub
#End Region

#Region "implements Language"
    Protected Overridable ReadOnly Property MsgStopId As Short
        Get
            Return MSG_STOP_DOWNLOAD
        End Get
    End Property

    Protected Overridable ReadOnly Property MsgStopNotPossibleId As Short
        Get
            Return MSG_STOP_DOWNLOAD_NOT_POSSIBLE
        End Get
    End Property

    Protected Overrides ReadOnly Property MsgProjectListActionErrorId As Short
        Get
            Return MSG_DOWNLOAD_PROJECTLIST_FAILED
        End Get
    End Property
#End Region

#Region "Callbacks"

    ''' <summary>
    ''' Called when the connect before a download is completed
    ''' </summary>
    ''' <param name="result"></param>
    Private Sub ProjectNode_Connect(ByVal result As IAsyncResult)
        Try
            PWDebug.TraceIn()

            If Not IsDisposed Then
                Dim exception As Exception = Nothing
                Dim vNd As PWID.Intern.Interfaces.IPACTwareProjectNodeInt = Nothing

                ' Taking and clearing the node under the lock makes a second callback, or one
                ' after a stop without waiting, do nothing.
                SyncLock LockObject
                    If CurrentNode IsNot Nothing Then
                        vNd = CurrentNode
                        CurrentNode = Nothing
                        CurrentResult = Nothing
                    End If
                End SyncLock

                If vNd IsNot Nothing Then
                    'complete connect
                    Try
                        vNd.EndConnect(result)
                    Catch ex As Exception
                        exception = ex
                    End Try

                    If exception Is Nothing Then
                        'connected: start download
                        exception = BeginNode(vNd, False)
                        If exception IsNot Nothing Then
                            OnFinished(Me, exception)
                        End If
                    Else
                        ' A failed connect counts as the node's failure.
                        OnTransferNode(vNd, False, exception)
                        DownloadNextNode(exception)
                    End If
                End If
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called when download is completed
    ''' </summary>
    ''' <param name="result"></param>
    Private Sub ProjectNode_Transfer(ByVal result As IAsyncResult)
        Try
            PWDebug.TraceIn()

            If Not IsDisposed Then
                Dim exception As Exception = Nothing
                Dim vNd As PWID.Intern.Interfaces.IPACTwareProjectNodeInt = Nothing

                ' Taking and clearing the node under the lock makes a second callback, or one
                ' after a stop without waiting, do nothing.
                SyncLock LockObject
                    If CurrentNode IsNot Nothing Then
                        vNd = CurrentNode
                        CurrentNode = Nothing
                        CurrentResult = Nothing
                    End If
                End SyncLock

                If vNd IsNot Nothing Then
                    'complete download
                    Try
                        EndTransfer(vNd, result)
                    Catch ex As Exception
                        exception = ex
                    End Try

                    'start next node
                    OnTransferNode(vNd, exception Is Nothing, exception)
                    DownloadNextNode(exception)
                End If
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub


#End Region 'Callbacks
End Class
