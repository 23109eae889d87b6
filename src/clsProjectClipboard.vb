' Keeps a flat list of clipboard nodes copied from a project node tree and offers it through
' begin/end asynchronous pairs, events and lookup members. Adding a project node replaces the
' whole contents. The worker clears the list, raises ClearEvent, copies the node and every
' descendant depth-first while raising AddClipboardNodeEvent for each, and then asks the global
' PWBO to select the new root. Clearing empties the list and asks PWBO to select nothing. Every
' reader and writer locks on the list itself.
Imports System.Collections.ObjectModel

Imports PWID
Imports PWID.Interfaces
Imports PWID.Enumerations
Imports PWID.EventArgs
Imports PWUtil5


''' <summary>
''' Clipboard holding a copy of project nodes
''' </summary>
Public Class clsProjectClipboard
    Inherits clsPWBase
    Implements PWID.Interfaces.IPACTwareClipboard

#Region "Member variables"
    ''' <summary>
    ''' Flat list of every copied node, with parents ahead of their children, and also the lock
    ''' object for all access. Dispose sets it to Nothing, after which Collection returns an empty
    ''' list.
    ''' </summary>
    Private m_ProjectCollection As List(Of IPACTwareClipboardNode) = Nothing

#End Region 'Member variables

#Region "Constructor / dispose"
    Public Sub New()
        MyBase.New()

        m_ProjectCollection = New List(Of IPACTwareClipboardNode)
    End Sub

    ''' <summary>
    ''' Drops the list and always reports True; Collection treats the Nothing field as empty
    ''' afterwards.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dispose = True

        m_ProjectCollection = Nothing
    End Function
#End Region 'Constructor / dispose

#Region "Clipboard nodes"
    ''' <summary>
    ''' Copies node and its whole subtree into the flat list, wrapping each node in a
    ''' clsProjectNodeClipboard linked to its clipboard parent, and returns the wrapper for node.
    ''' Each wrapper is added before its event fires and before its children are visited, so the
    ''' list is in pre-order: a root R with children A (which has child A1) and B gives R, A, A1, B.
    ''' </summary>
    Private Function AddClipboardNode(invokeid As String, node As IPACTwareProjectNode, parent As clsProjectNodeClipboard) As IPACTwareClipboardNode
        Dim retval As New clsProjectNodeClipboard(node, parent)
        SyncLock m_ProjectCollection
            m_ProjectCollection.Add(retval)
        End SyncLock

        ' Only the top-level call carries the caller's invoke id; the recursive calls below pass
        ' an empty id, so listeners can tell the requested root from its descendants.
        Dim eb As New PACTwareEventActionClipboardNodeArgs(invokeid, True, Nothing, retval)
        RaiseEvent AddClipboardNodeEvent(Me, eb)

        For Each child As IPACTwareProjectNode In node.Children
            AddClipboardNode("", child, retval)
        Next child

        Return retval
    End Function

    ''' <summary>
    ''' Event is raised when node is added
    ''' </summary>
    Public Event AddClipboardNodeEvent(sender As Object, bm As PWID.EventArgs.PACTwareEventActionClipboardNodeArgs) Implements PWID.Interfaces.IPACTwareClipboard.AddClipboardNodeEvent

    ''' <summary>
    ''' Performs the add-action asynchronously.
    ''' </summary>
    Private Sub ActionAddProjectNode(ByVal state As Object)

        ' Worker for BeginAddProjectNode. Errors in the inner block are stored in the AsyncResult
        ' for EndAddProjectNode to pick up, while the outer Try only reports to PWDebug.
        Try
            PWDebug.TraceIn()

            Dim retval As String = ""
            Dim arg As ActionParameterResult1(Of IPACTwareProjectNode) = DirectCast(state, ActionParameterResult1(Of IPACTwareProjectNode))
            Dim result As AsyncResult(Of String) = arg.AsyncResult
            Dim exception As Exception = Nothing

            Try
                Dim ClipboardNode As IPACTwareClipboardNode = Nothing
                ' Adding replaces rather than appends: old content is dropped and ClearEvent is
                ' raised first, so listeners reset before the AddClipboardNodeEvent sequence for
                ' the new tree arrives.
                SyncLock m_ProjectCollection
                    m_ProjectCollection.Clear()
                End SyncLock

                Dim e As New PACTwareEventActionBaseArgs(arg.InvokeId, True, Nothing)
                RaiseEvent ClearEvent(Me, e)

                ClipboardNode = AddClipboardNode(arg.InvokeId, arg.Result1, Nothing)

                ' The selection request uses a fresh GUID as its invoke id and passes no callback
                ' or state, and its result is not ended here, so the action may report done before
                ' the selection has finished.
                modGlobalVariables.PWBO.BeginSetSelectedClipboardNode(clsGuid.GetGuid(False), ClipboardNode, Nothing, Nothing)

                ' The completion value is the root wrapper's Id, which GetClipboardNode can later
                ' resolve.
                retval = ClipboardNode.Id
            Catch ex As Exception
                exception = ex
            End Try

            If exception IsNot Nothing Then
                result.SetAsCompleted(exception, False)
            Else
                result.SetAsCompleted(retval, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' starts add-action asynchronously.
    ''' </summary>
    ''' <param name="callback">This callBackDelegate will be called when add-action is Completed.</param>
    ''' <param name="state">State is carrying custom data to callbackDelegate. Access via AsyncState-Property of IAsyncResult-Object.</param>
    Public Function BeginAddProjectNode(invokeid As String, projectnode As IPACTwareProjectNode, callback As AsyncCallback, state As Object) As IAsyncResult _
                               Implements IPACTwareClipboard.BeginAddProjectNode

        ' Packs the invoke id, the project node and an AsyncResult(Of String) holding the caller's
        ' callback and state for ActionAddProjectNode.
        Dim arg As ActionParameterResult1(Of IPACTwareProjectNode) = New ActionParameterResult1(Of IPACTwareProjectNode)(New AsyncResult(Of String)(callback, state), invokeid, projectnode)

        Return AsyncResultFactory.StartAction(arg, AddressOf ActionAddProjectNode)
    End Function

    ''' <summary>
    ''' Finish add-action. This method may block caller until action is completed.
    ''' </summary>
    ''' <param name="asyncResult">IAsyncResult which is returned in begin-method.</param>
    Public Function EndAddProjectNode(asyncResult As IAsyncResult) As String Implements IPACTwareClipboard.EndAddProjectNode
        Return AsyncResultFactory.EndActionString(asyncResult)
    End Function
#End Region 'Clipboard nodes

#Region "Clear events"
    ''' <summary>
    ''' Worker for BeginClear. Unlike the add worker, ClearEvent is raised after the work and
    ''' carries the success flag and any caught exception, so listeners also learn of a failed
    ''' clear.
    ''' </summary>
    Private Sub ActionClear(ByVal state As Object)

        Try
            PWDebug.TraceIn()

            Dim retval As Boolean = False
            Dim arg As ActionParameter = DirectCast(state, ActionParameter)
            Dim result As AsyncResult(Of Boolean) = arg.AsyncResult
            Dim exception As Exception = Nothing

            Try
                SyncLock m_ProjectCollection
                    m_ProjectCollection.Clear()
                End SyncLock

                ' Passing Nothing as the node clears the selection, again without waiting for the
                ' result.
                modGlobalVariables.PWBO.BeginSetSelectedClipboardNode(clsGuid.GetGuid(False), Nothing, Nothing, Nothing)
                retval = True
            Catch ex As Exception
                exception = ex
            End Try

            Dim e As New PACTwareEventActionBaseArgs(arg.InvokeId, retval, exception)
            RaiseEvent ClearEvent(Me, e)

            If exception IsNot Nothing Then
                result.SetAsCompleted(exception, False)
            Else
                result.SetAsCompleted(retval, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' starts clear-action asynchronously.
    ''' </summary>
    ''' <param name="callback">This callBackDelegate will be called when clear-action is Completed.</param>
    ''' <param name="state">State is carrying custom data to callbackDelegate. Access via AsyncState-Property of IAsyncResult-Object.</param>
    Public Function BeginClear(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult _
                            Implements IPACTwareClipboard.BeginClear

        Dim arg As ActionParameter = New ActionParameter(New AsyncResult(Of Boolean)(callback, state), invokeid)

        Return AsyncResultFactory.StartAction(arg, AddressOf ActionClear)
    End Function

    ''' <summary>
    ''' Finish clear-action. This method may block caller until action is completed.
    ''' </summary>
    ''' <param name="asyncResult">IAsyncResult which is returned in begin-method.</param>
    Public Function EndClear(ByVal asyncResult As IAsyncResult) As Boolean Implements IPACTwareClipboard.EndClear
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Event is raised when the clipboard is cleared
    ''' </summary>
    Public Event ClearEvent(sender As Object, bm As PWID.EventArgs.PACTwareEventActionBaseArgs) Implements PWID.Interfaces.IPACTwareClipboard.ClearEvent
#End Region 'Clear events            

#Region "Interface IPACTwareClipboard"

    ''' <summary>
    ''' Returns a snapshot copied under the lock, so callers can enumerate it while workers change
    ''' the inner list.
    ''' </summary>
    Public ReadOnly Property Collection As ReadOnlyCollection(Of IPACTwareClipboardNode) Implements IPACTwareClipboard.Collection
        Get
            Dim col As List(Of IPACTwareClipboardNode) = Nothing

            If Not m_ProjectCollection Is Nothing Then
                SyncLock m_ProjectCollection
                    col = New List(Of IPACTwareClipboardNode)(m_ProjectCollection)
                End SyncLock
            Else
                col = New List(Of IPACTwareClipboardNode)
            End If

            Return col.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Linear search of the flat list, so nodes at any depth are found. Returns the first node
    ''' whose Id equals id, or Nothing when none matches or the search throws, because the exception
    ''' only reaches PWDebug.
    ''' </summary>
    Public Function GetClipboardNode(id As String) As IPACTwareClipboardNode Implements IPACTwareClipboard.GetClipboardNode

        Dim node As IPACTwareClipboardNode = Nothing

        Try
            PWDebug.TraceIn()

            SyncLock m_ProjectCollection
                For Each nd As IPACTwareClipboardNode In m_ProjectCollection
                    If nd.Id = id Then
                        node = nd
                        Exit For
                    End If
                Next nd
            End SyncLock

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        Return node
    End Function

    ''' <summary>
    ''' Gets the Clipboardnode as read-only array by tagname
    ''' </summary>
    ''' <param name="tagname"></param>
    ''' <returns>System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Interfaces.IPACTwareClipboardNode)</returns>
    ''' <remarks>The ReadOnlyCollection is actually based on an inner List(of IPACTwareClipboardNode).</remarks>
    Public Function GetClipboardtNodeByTag(tagname As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Interfaces.IPACTwareClipboardNode) Implements PWID.Interfaces.IPACTwareClipboard.GetClipboardtNodeByTag
        ' Collects every node with an equal Tagname in list order. Gives an empty collection when
        ' none match, and on an exception returns whatever was collected before it.
        Dim lst As List(Of IPACTwareClipboardNode) = New List(Of IPACTwareClipboardNode)

        Try
            PWDebug.TraceIn()

            SyncLock m_ProjectCollection
                For Each nd As IPACTwareClipboardNode In m_ProjectCollection
                    If nd.Tagname = tagname Then
                        lst.Add(nd)
                    End If
                Next nd
            End SyncLock

            PWDebug.TraceOut(Nothing)

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        Return lst.AsReadOnly
    End Function

#End Region '!Region "Interface IPACTwareClipboard"
End Class
