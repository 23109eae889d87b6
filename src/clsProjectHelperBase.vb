Imports PWUtil5
Imports PWID
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWID.Interfaces


''' <summary>
''' Base of the list actions on project nodes (connect, disconnect, upload, download, remove). It
''' builds the node list from the ids, runs the action behind a progress window and completes the
''' result when the derived class calls OnFinished.
''' </summary>
Friend MustInherit Class clsProjectHelperBase
    Inherits clsPWBase

#Region "Declarations"
    ''' <summary>
    ''' The running helpers, so that a cancel finds the one started for its async result.
    ''' </summary>
    Private Shared s_HelperCol As New List(Of clsProjectHelperBase)

    Private m_NodeList As New List(Of IPACTwareProjectNode)
    Private m_InvokeId As String
    Private m_Verbose As Boolean
    Private m_Result As AsyncResult(Of Boolean)
    Private m_ProgressAction As clsProgressAction
    Private m_Progress As Long = 0
    Private m_ErrorCol As New List(Of String)
    Private m_Failed As Boolean = False
    Private m_Finished As Boolean = False
    Private m_LockObject As New Object
#End Region

#Region "Factory"
    Friend Shared Sub FactoryStart(helper As clsProjectHelperBase)
        SyncLock s_HelperCol
            s_HelperCol.Add(helper)
        End SyncLock
        helper.StartAction()
    End Sub

    ''' <summary>
    ''' Cancels the nodes left of the helper started for this result. The node in progress
    ''' completes, and the helper then finishes.
    ''' </summary>
    Friend Shared Sub FactoryCancelAction(asyncResult As IAsyncResult)
        Dim helper As clsProjectHelperBase = Nothing
        SyncLock s_HelperCol
            helper = s_HelperCol.Find(Function(h) h.m_Result Is asyncResult)
        End SyncLock
        If helper IsNot Nothing Then
            helper.CancelNodes()
        End If
    End Sub
#End Region

#Region "Constructor/finalize"
    ''' <summary>
    ''' Ids of nodes that are not in the project are left out. Each node is listed once: with
    ''' Parents its ancestors come before it, root first; with Children its descendants follow it.
    ''' </summary>
    Protected Sub New(idlist As String(), invokeid As String, verbose As Boolean, result As AsyncResult(Of Boolean), mode As enumAddNodeListMode, singlenodeflag As Boolean)
        m_InvokeId = invokeid
        m_Verbose = verbose
        m_Result = result
        For Each id As String In idlist
            Dim node As IPACTwareProjectNode = modGlobalVariables.PWBO.Project.GetProjectNode(id)
            If node IsNot Nothing Then
                AddNodeList(node, mode)
            End If
        Next id
    End Sub

    Private Sub AddNodeList(node As IPACTwareProjectNode, mode As enumAddNodeListMode)
        If (mode And enumAddNodeListMode.Parents) <> 0 AndAlso node.Parents.Count > 0 Then
            AddNodeList(node.Parents(0), enumAddNodeListMode.Parents)
        End If
        If Not m_NodeList.Contains(node) Then
            m_NodeList.Add(node)
        End If
        If (mode And enumAddNodeListMode.Children) <> 0 Then
            For Each child As IPACTwareProjectNode In node.Children
                AddNodeList(child, enumAddNodeListMode.Children)
            Next child
        End If
    End Sub

    Protected Overrides Function Dispose(disposing As Boolean) As Boolean
        SyncLock s_HelperCol
            s_HelperCol.Remove(Me)
        End SyncLock
        If m_ProgressAction IsNot Nothing Then
            m_ProgressAction.Dispose()
            m_ProgressAction = Nothing
        End If
        Return True
    End Function
#End Region

#Region "Properties"
    Protected ReadOnly Property NodeList As List(Of IPACTwareProjectNode)
        Get
            Return m_NodeList
        End Get
    End Property

    Protected ReadOnly Property InvokeId As String
        Get
            Return m_InvokeId
        End Get
    End Property

    Protected ReadOnly Property Verbose As Boolean
        Get
            Return m_Verbose
        End Get
    End Property

    ''' <summary>
    ''' Guards CurrentNode and CurrentResult.
    ''' </summary>
    Protected ReadOnly Property LockObject As Object
        Get
            Return m_LockObject
        End Get
    End Property

    ''' <summary>
    ''' The node whose action is running, and its async result.
    ''' </summary>
    Protected Property CurrentNode As IPACTwareProjectNode
    Protected Property CurrentResult As IAsyncResult
    ''' <summary>
    ''' True once an error, not only a warning, was recorded.
    ''' </summary>
    Protected ReadOnly Property Failed As Boolean
        Get
            Return m_Failed
        End Get
    End Property
#End Region

#Region "To implement"
    ''' <summary>
    ''' Asked when the progress window is closed; True stops the action.
    ''' </summary>
    Protected MustOverride Function ActionCallbackStopValid() As Boolean
    ''' <summary>
    ''' Starts the first node once the progress window is there.
    ''' </summary>
    Protected MustOverride Function ActionCallbackStart() As Boolean
    Protected MustOverride Sub OnCancelNode(node As IPACTwareProjectNode)
    Protected MustOverride Sub StartAction()
    ''' <summary>
    ''' The message that lists the errors of the action.
    ''' </summary>
    Protected MustOverride ReadOnly Property MsgProjectListActionErrorId As Short
#End Region

#Region "Progress"
    ''' <summary>
    ''' Opens the progress window with this title; START then comes through ActionCallbackStart.
    ''' Gives the exception when it could not start.
    ''' </summary>
    Protected Function StartAction(title As String) As Exception
        Dim exception As Exception = Nothing
        m_ProgressAction = New clsProgressAction(AddressOf ProgressAction_Callback, Nothing, title, True, m_Verbose)
        m_ProgressAction.Max = m_NodeList.Count
        If Not m_ProgressAction.Start() Then
            exception = New PACTwareException("The progress of <" & title & "> could not be started")
        End If
        Return exception
    End Function

    Private Function ProgressAction_Callback(state As clsProgressAction.CALLBACK_TYPE, data As Object) As Boolean
        Dim retval As Boolean = False
        Try
            PWDebug.TraceIn()
            If state = clsProgressAction.CALLBACK_TYPE.START Then
                retval = ActionCallbackStart()
            ElseIf ActionCallbackStopValid() Then
                CancelNodes()
                retval = True
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Moves the progress on by count nodes; a cancel in the progress window cancels the nodes left.
    ''' </summary>
    Protected Sub IncrementProgress(count As Integer, text As String)
        m_Progress += count
        If Not m_ProgressAction.SetState(m_Progress, text) Then
            CancelNodes()
        End If
    End Sub

    Private Sub CancelNodes()
        ' The cancels are reported under the lock, so the chain cannot finish before them.
        SyncLock m_NodeList
            For Each nd As IPACTwareProjectNode In m_NodeList
                OnCancelNode(nd)
            Next nd
            m_NodeList.Clear()
        End SyncLock
    End Sub
#End Region

#Region "Errors and end"
    ''' <summary>
    ''' Records an error for the final message. A warning is listed but does not fail the action.
    ''' </summary>
    Protected Sub AddError(text As String, node As IPACTwareProjectNode, warning As Boolean)
        SyncLock m_ErrorCol
            If node Is Nothing Then
                m_ErrorCol.Add(text)
            Else
                m_ErrorCol.Add(node.Caption & ": " & text)
            End If
            m_Failed = m_Failed Or Not warning
        End SyncLock
    End Sub

    ''' <summary>
    ''' Closes the progress window, lists the errors when verbose and completes the result: with
    ''' the exception if there is one, else True when no error was recorded.
    ''' </summary>
    Protected Sub OnFinished(sender As Object, exception As Exception)
        Try
            PWDebug.TraceIn()
            SyncLock m_LockObject
                If m_Finished Then Exit Sub
                m_Finished = True
            End SyncLock
            If m_ProgressAction IsNot Nothing Then
                m_ProgressAction.UnloadWindow()
            End If
            Dim errors As String = ""
            SyncLock m_ErrorCol
                errors = String.Join(vbCrLf, m_ErrorCol)
            End SyncLock
            If exception IsNot Nothing Then
                errors = errors & If(errors = "", "", vbCrLf) & exception.Message
            End If
            If m_Verbose And errors <> "" Then
                ShowMessage(MsgProjectListActionErrorId, PACTwareEnumMessageTypes.Exclamation, 0, errors)
            End If
            Dispose()
            If exception IsNot Nothing Then
                m_Result.SetAsCompleted(exception, False)
            Else
                m_Result.SetAsCompleted(Not m_Failed, False)
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub
#End Region

End Class
