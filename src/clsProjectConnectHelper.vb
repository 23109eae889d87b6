' Connects a list of project nodes one at a time, starting each connect from the completion
' callback of the previous one. StartAction has the project validate every node before the base
' action begins. ActionCallbackStart then enters ConnectNextNode, which pops nodes off NodeList,
' reports those needing no connect, and begins connecting the first eligible one.
' ProjectNode_Connect ends that connect, reports its outcome and loops back until the list is
' empty, when OnFinished ends the action. CurrentNode and CurrentResult, guarded by LockObject,
' hold the single connect in flight.
Imports PWUtil5
Imports PWID
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces


Friend Class clsProjectConnectHelper
    Inherits clsProjectHelperBase

#Region "Constructor/finalize"

    ''' <summary>
    ''' A failure while building or starting the helper still completes the caller's AsyncResult,
    ''' carrying the exception.
    ''' </summary>
    Friend Shared Sub FactoryStart(idlist As String(), invokeid As String, childflag As Boolean, verbose As Boolean, result As AsyncResult(Of Boolean), singlenodeflag As Boolean)
        Try
            clsProjectHelperBase.FactoryStart(New clsProjectConnectHelper(idlist, invokeid, childflag, verbose, result, singlenodeflag))
        Catch ex As Exception
            result.SetAsCompleted(ex, False)
        End Try
    End Sub
    Private Sub New(idlist As String(), invokeid As String, childflag As Boolean, verbose As Boolean, result As AsyncResult(Of Boolean), singlenodeflag As Boolean)
        ' childflag selects how the id list is expanded: Children when True, Parents otherwise.
        MyBase.New(idlist, invokeid, verbose, result, IIf(childflag, enumAddNodeListMode.Children, enumAddNodeListMode.Parents), singlenodeflag)
    End Sub
#End Region 'Constructor/finalize

#Region "Implements base class"
    Protected Overrides Function ActionCallbackStopValid() As Boolean
        Dim retval As Boolean = False

        ' No is the default button, so stopping is allowed only after an explicit Yes.
        If ShowMessage(MSG_STOP_CONNECT, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, 0, "") = MsgBoxResult.Yes Then
            retval = True
        End If

        Return retval
    End Function

    Protected Overrides Function ActionCallbackStart() As Boolean
        ConnectNextNode()
        Return True
    End Function

    Protected Overrides Sub OnCancelNode(node As IPACTwareProjectNode)
        ' A cancelled node is reported to the project as not connected and is recorded as an
        ' error.
        DirectCast(modGlobalVariables.PWBO.Project, clsProject).OnConnectNode(InvokeId, node, False, Nothing)
        AddError("Connect canceled", node, False)
    End Sub

    Protected Overrides Sub StartAction()
        If NodeList.Count = 0 Then
            OnFinished(Me, Nothing)
        Else
            Dim exception As Exception = Nothing

            Try
                For Each nd As IPACTwareProjectNode In NodeList
                    ' Every node must pass the project's connect check before anything starts; the
                    ' first refusal cancels the whole action with PACTwareExceptionValidCancel.
                    If Not DirectCast(modGlobalVariables.PWBO.Project, clsProject).ConnectNodeValid(InvokeId, nd) Then
                        exception = New PACTwareExceptionValidCancel
                        Exit For
                    End If
                Next nd

                If exception Is Nothing Then
                    ' A non-Nothing return from the base StartAction means the start failed and
                    ' the action is finished with that exception.
                    exception = StartAction(modGlobalVariables.MainLanguage.GetString(TypeName(Me), "Connect", "Verbindung aufbauen"))
                End If
            Catch ex As Exception
                exception = ex
            End Try

            If exception IsNot Nothing Then
                OnFinished(Me, exception)
            End If
        End If
    End Sub

#End Region 'Implements base class

#Region "Connect"

    ''' <summary>
    ''' Pops nodes from the head of NodeList until it finds one to connect: its catalogue object
    ''' must support the Project use case and its state must be Offline or OfflineMixedState. Other
    ''' nodes are reported to the project as successful. nodecount counts every popped node, so for
    ''' [A online, B offline] A is reported, progress advances by 2 and B is connected.
    ''' </summary>
    Private Sub ConnectNextNode(Optional exception As Exception = Nothing)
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

                    'check whether connect is allowed
                    If nd.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.Project) AndAlso
                       (nd.OnlineState = PACTwareEnumNodeOnlineState.OfflineMixedState Or nd.OnlineState = PACTwareEnumNodeOnlineState.Offline) Then
                        vNd = nd
                        Exit Do
                    Else
                        retlist.Add(nd)
                    End If
                Loop
            End SyncLock

            'raise event when there is already connected
            For Each nd As IPACTwareProjectNode In retlist
                DirectCast(modGlobalVariables.PWBO.Project, clsProject).OnConnectNode(InvokeId, nd, True, Nothing)
            Next nd

            If vNd IsNot Nothing Then
                IncrementProgress(nodecount, vNd.Caption)
                Dim ex As Exception = Nothing

                ' Both fields are written under LockObject, the same lock ProjectNode_Connect
                ' takes to claim them.
                SyncLock LockObject
                    CurrentNode = vNd
                    CurrentResult = DirectCast(vNd, PWID.Intern.Interfaces.IPACTwareProjectNodeInt).BeginConnect(InvokeId, Verbose, AddressOf ProjectNode_Connect, Nothing)
                    If CurrentResult Is Nothing Then
                        CurrentNode = Nothing
                        ex = New PACTwareException("Unexpected error BeginConnect does not return a result")
                    Else
                        ' On success the callback continues the chain, so finishing here would end
                        ' the action too early.
                        onfinishedrequest = False
                    End If
                End SyncLock

                If ex IsNot Nothing Then
                    AddError("Exception: " & ex.Message, Nothing, False)
                    exception = ex
                End If
            End If

            ' Reached when the list is exhausted or BeginConnect failed.
            If onfinishedrequest Then
                OnFinished(Me, exception)
            End If
        End If
    End Sub
#End Region 'Connect

#Region "implements Language"
    Protected Overrides ReadOnly Property MsgProjectListActionErrorId As Short
        Get
            Return MSG_CONNECT_PROJECTLIST_FAILED
        End Get
    End Property
#End Region

#Region "Callbacks"

    ''' <summary>
    ''' Called when connect is completed
    ''' </summary>
    ''' <param name="result"></param>
    Private Sub ProjectNode_Connect(ByVal result As IAsyncResult)
        Try
            PWDebug.TraceIn()

            ' After disposal the callback does no further work, so no more nodes are started.
            If Not IsDisposed Then
                Dim exception As Exception = Nothing
                Dim vNd As PWID.Intern.Interfaces.IPACTwareProjectNodeInt = Nothing

                SyncLock LockObject
                    ' Claiming and clearing CurrentNode under the lock means only a callback that
                    ' finds it set reports the node and advances the chain.
                    If CurrentNode IsNot Nothing Then
                        vNd = CurrentNode
                        CurrentNode = Nothing
                        CurrentResult = Nothing
                    End If
                End SyncLock

                If vNd IsNot Nothing Then
                    'complete connect
                    Try
                        ' A failing EndConnect is captured and recorded for the final message,
                        ' so the chain still moves on to the next node.
                        vNd.EndConnect(result)
                    Catch ex As Exception
                        exception = ex
                        AddError(ex.Message, vNd, False)
                    End Try

                    'start next node
                    DirectCast(modGlobalVariables.PWBO.Project, clsProject).OnConnectNode(InvokeId, vNd, exception Is Nothing, exception)
                    ' This call and the callback together form the loop that walks NodeList until
                    ' ConnectNextNode finds it empty.
                    ConnectNextNode()
                End If
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub


#End Region 'Callbacks
End Class
