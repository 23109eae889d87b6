Option Explicit On
Option Strict On

Imports System.Drawing

Imports PWID
Imports PWID.EventArgs
Imports PWID.Interfaces
Imports PWID.Enumerations
Imports PWID.Interfaces.ProjectNodeType
Imports PWUtil5

'''-----------------------------------------------------------------------------
''' Project	 : PACTware BO
''' Class	 : clsPlant
''' 
'''-----------------------------------------------------------------------------
''' <summary>
''' implementation of the interface IPACTwarePlant.
''' </summary>
''' <remarks>
''' </remarks>
'''-----------------------------------------------------------------------------
Public Class clsPlant : Inherits clsPWBase
  Implements IPACTwarePlant

  'Collection to store the plant nodes
  Private m_PlantCollection As List(Of IPACTwarePlantNode) = Nothing

#Region " Constructor "

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' 
  ''' </summary>
  ''' <remarks>
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Public Sub New()
    MyBase.New()

    ' m_PlantCollection is a flat list of every node, roots and children alike. The tree shape
    ' lives in Parent and Children. Changes to the list lock on the list object itself.
    Me.m_PlantCollection = New List(Of IPACTwarePlantNode)
    Me.m_Changed = False

    ' PWDB holds a delegate to this instance until Dispose removes these handlers. Until then
    ' the plant stays reachable and keeps reacting to saves.
    AddHandler PWDB.AfterSaveEvent, AddressOf Database_AfterSaveEvent
    AddHandler PWDB.BeforeSaveEvent, AddressOf Database_BeforeSaveEvent
  End Sub

#End Region ' Constructor

#Region " Dispose Member "

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Releases the resources.
  ''' </summary>
  ''' <param name="disposing">true when Dispose is called by the user.</param>
  ''' <returns>true when disposing successfull</returns>
  ''' <remarks>
  ''' Override IDispose. disposes the underlying plant node list.        
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
    Dim result As Boolean = False

    If (disposing) Then
      Try
        RemoveHandler PWDB.AfterSaveEvent, AddressOf Database_AfterSaveEvent
        RemoveHandler PWDB.BeforeSaveEvent, AddressOf Database_BeforeSaveEvent

        result = True
      Catch ex As Exception
        PWDebug.ShowException(ex)
      End Try
    Else
      result = True
    End If

    ' The list is dropped only when the handlers were removed or when disposing is False. If
    ' RemoveHandler throws, False is returned and the list is kept. Afterwards only Collection
    ' copes with a Nothing list.
    If (result) Then
      Me.m_PlantCollection = Nothing
    End If

    Return result
  End Function

#End Region ' Dispose Member


  Friend Sub RemoveProjectNode(ByVal refid As String, ByVal projnode As IPACTwareProjectNode)
    ' The loop walks backwards because RemoveSinglePlantNode takes entries out of
    ' m_PlantCollection, and that would shift the indices still to visit. The scan stops at the
    ' first Nothing entry.
    For i As Integer = Me.m_PlantCollection.Count - 1 To 0 Step -1
      Dim planode As IPACTwarePlantNode = Me.m_PlantCollection(i)

      If (planode Is Nothing) Then
        Exit For
      End If

      If (planode.ProjectNode Is projnode) Then
        ' A node that still has children is not removed. Neither is one whose removal a listener
        ' vetoes. In both cases clsPlantNode.RemoveProjectNode is called on it instead. The
        ' literal False is passed ByRef through a temporary, so the cancel flag is discarded
        ' here.
        Dim result As Boolean = True

        If (planode.Children IsNot Nothing) Then
          If (planode.Children.Count > 0) Then
            result = False
          End If
        End If

        If (result) Then
          result = Me.RemoveSinglePlantNode(refid, CType(planode, clsPlantNode), False)
        End If

        If (Not result) Then
          CType(planode, clsPlantNode).RemoveProjectNode()
        End If
      End If
    Next i
  End Sub

  Friend Function RemoveAllNodes() As Boolean
    Dim result As Boolean = False
    Dim usercancel As Boolean = False

    'Delete the list (for the moment as a workaround, to speed up)
    For i As Integer = Me.m_PlantCollection.Count - 1 To 0 Step -1
      ' Each node gets a fresh GUID as its invoke id. Removal stops at the first vetoed node and
      ' leaves the rest in place. An empty list returns False, because result is only set inside
      ' the loop.
      result = Me.RemoveSinglePlantNode(clsGuid.GetGuid(False), CType(Me.m_PlantCollection(i), clsPlantNode), usercancel)
      If (Not result) Then
        Exit For
      End If
    Next i

    Return result
  End Function

  ''' <summary>
  ''' Adds an already built node without a validation event and without touching the change flag.
  ''' The event is raised after the lock is released.
  ''' </summary>
  Friend Sub AddNode(ByVal invokeid As String, ByVal node As IPACTwarePlantNode)
    SyncLock (Me.m_PlantCollection)
      Me.m_PlantCollection.Add(node)
    End SyncLock

    RaiseEvent AddPlantNodeEvent(Me, New PWID.EventArgs.PACTwareEventActionPlantNodeArgs(invokeid, True, Nothing, node))
  End Sub

  Private Function RemovePlantNodeWithChildren(ByVal invokeid As String, ByVal node As clsPlantNode, ByRef usercancel As Boolean) As Boolean
    Dim result As Boolean = False

    Try
      PWDebug.TraceIn()

      result = True
      ' Descendants are removed before the node itself, last child first, so listeners see
      ' leaves before their parents. Iterating from the last index keeps the remaining indices
      ' valid if RemoveChild shrinks node.Children. The first veto stops the whole walk, and
      ' descendants already removed stay removed.
      For i As Integer = node.Children.Count - 1 To 0 Step -1
        result = Me.RemovePlantNodeWithChildren(invokeid, CType(node.Children(i), clsPlantNode), usercancel)
        If (Not result) Then
          Exit For
        End If
      Next i

      If (result) Then
        result = Me.RemoveSinglePlantNode(invokeid, node, usercancel)
      End If

      PWDebug.TraceOut()

    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try

    Return result
  End Function

  Private Function RemoveSinglePlantNode(ByVal invokeid As String, ByVal node As clsPlantNode, ByRef usercancel As Boolean) As Boolean
    Dim result As Boolean = False

    Try
      PWDebug.TraceIn()

      result = True
      Dim evntargs As PWID.EventArgs.PACTwareEventRemovePlantNodeValidArgs = _
        New PWID.EventArgs.PACTwareEventRemovePlantNodeValidArgs(invokeid, node)

      RaiseEvent RemovePlantNodeValidEvent(Me, evntargs)

      ' A veto sets usercancel to True, and nothing here resets it. One veto anywhere in a
      ' recursive removal therefore reaches the caller.
      If evntargs.Cancel Then
        result = False
        usercancel = True
      End If

      If (result) Then
        Dim parent As clsPlantNode = CType(node.Parent, clsPlantNode)
        If parent IsNot Nothing Then
          parent.RemoveChild(node)
        End If

        SyncLock (Me.m_PlantCollection)
          Me.m_PlantCollection.Remove(node)
        End SyncLock

        Me.SetChangeFlag(True)
      Else
        'Show the message to the user
        ShowMessage(MSG_DELETE_PLANTNODE_NOT_POSSIBLE, PWID.Enumerations.PACTwareEnumMessageTypes.EX_CODE_WARNING, 0L, node.Caption)
      End If

      ' RemovePlantNodeEvent is raised for vetoed and performed removals alike, and result tells
      ' listeners which one happened.
      RaiseEvent RemovePlantNodeEvent(Me, New PWID.EventArgs.PACTwareEventActionPlantNodeArgs(invokeid, result, Nothing, node))

      ' Only a removed node is disposed; a vetoed one stays in the plant.
      If (result) Then
        node.Dispose()
      End If

      PWDebug.TraceOut()

    Catch ex As Exception
      PWDebug.ShowException(ex)
      result = False
    End Try

    Return result
  End Function

  Friend Sub SetChangeFlag(ByVal flag As Boolean)
    ' ChangedEvent fires only on a real transition, so repeated SetChangeFlag(True) calls raise
    ' it once.
    If (flag <> Me.m_Changed) Then
      Me.m_Changed = flag
      RaiseEvent ChangedEvent(Me, New PWID.EventArgs.PACTwareEventBaseArgs())
    End If
  End Sub

#Region " IPACTwarePlant Implementation "

#Region " Events "


  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Is raised after a new PlantNode was added (The node may or may not
  ''' be persistent). The status of the node is specific in the
  ''' IPACTwarePlantNode.Status property.
  ''' </summary>
  ''' <remarks>
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Public Event AddPlantNodeEvent( _
       ByVal sender As Object, _
       ByVal e As PACTwareEventActionPlantNodeArgs) _
       Implements IPACTwarePlant.AddPlantNodeEvent

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Is raised for proofing before performing the add action. The creation
  ''' of the node can be (in the validation event) disallowed, by setting
  ''' PACTwareEventAddPlantNodeValid.Cancel to true.
  ''' </summary>
  ''' <remarks>
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Public Event AddPlantNodeValidEvent( _
       ByVal sender As Object, _
       ByVal e As PACTwareEventAddPlantNodeValidArgs) _
       Implements IPACTwarePlant.AddPlantNodeValidEvent

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Is raised when a new PlantNode becomes the parent node of the MovedNode.
  ''' </summary>
  ''' <remarks>
  ''' If a root node becomes the parent node of an node, the RootNode becomes
  ''' empty. This event does not implicitly imply that the MovedNode was
  ''' belongs formerly to another parent, it can also be moved from the
  ''' RootNode below another node.
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Public Event MovePlantNodeEvent( _
       ByVal sender As Object, _
       ByVal e As PACTwareEventActionPlantNodeArgs) _
       Implements IPACTwarePlant.MovePlantNodeEvent

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Is raised after a PlantNode was removed (The node may or may not
  ''' be persistent). The status of the node is specific in the
  ''' IPACTwarePlantNode.Status property.
  ''' </summary>
  ''' <remarks>
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Public Event RemovePlantNodeEvent( _
       ByVal sender As Object, _
       ByVal e As PACTwareEventActionPlantNodeArgs) _
       Implements IPACTwarePlant.RemovePlantNodeEvent

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Is raised for proofing before performing the remove action. The removal
  ''' of the node can be (in the validation event) disallowed, by setting
  ''' <see cref="PACTwareEventRemovePlantNodeValid.Cancel">
  ''' PACTwareEventRemovePlantNodeValid.Cancel</see> to true.
  ''' </summary>
  ''' <remarks>
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Public Event RemovePlantNodeValidEvent( _
       ByVal sender As Object, _
       ByVal e As PACTwareEventRemovePlantNodeValidArgs) _
       Implements IPACTwarePlant.RemovePlantNodeValidEvent

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Is raised when the state of the changed property has been changed.
  ''' </summary>
  ''' <remarks>
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Public Event ChangedEvent( _
       ByVal sender As Object, _
       ByVal e As PACTwareEventBaseArgs) _
       Implements IPACTwarePlant.ChangedEvent

#End Region

#Region " Changed "

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Changed flag for the modified state
  ''' </summary>
  ''' <value></value>
  ''' <remarks>
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Private m_Changed As Boolean = False
  Public ReadOnly Property Changed() As Boolean Implements IPACTwarePlant.Changed
    Get
      Return Me.m_Changed
    End Get
  End Property

#End Region ' Changed

#Region "Collection"

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Gets the collection of all PlantNodes of the plant in the PC_WORK 
  ''' database (including the RootNode, but excluding all DeletedNodes).
  ''' </summary>
  ''' <value></value>
  ''' <returns>Nodes as ReadOnlyCollection(Of IPACTwarePlantNode)</returns>
  ''' <remarks>
  ''' The Status of all nodes is <see cref="PACTwarePlantNodeStatus.Unchanged">
  ''' PACTwarePlantNodeStatus.Unchanged</see>.
  ''' The DataSource is the property <see cref="PACTwarePlantNode.DataSource">
  ''' PACTwarePlantNode.DataSource</see> is not set.
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Public ReadOnly Property Collection() As System.Collections.ObjectModel.ReadOnlyCollection(Of IPACTwarePlantNode) _
    Implements PWID.Interfaces.IPACTwarePlant.Collection
    Get
      Dim coll As List(Of IPACTwarePlantNode) = Nothing

      If (Me.m_PlantCollection IsNot Nothing) Then
        SyncLock (Me.m_PlantCollection)
          ' Callers get a copy taken under the lock, so they can iterate it while the plant
          ' changes. After Dispose the list is Nothing and an empty collection is returned.
          coll = New List(Of IPACTwarePlantNode)(Me.m_PlantCollection)
        End SyncLock
      Else
        coll = New List(Of IPACTwarePlantNode)
      End If

      Return coll.AsReadOnly
    End Get
  End Property

#End Region 'Collection

#Region " Functions "


  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Function to get the node with a specific internal Id from the
  ''' collection.
  ''' </summary>
  ''' <param name="id">Id of the node to be found</param>
  ''' <returns>node as IPACTwarePlantNode</returns>
  ''' <remarks>
  ''' </remarks>
  '''-----------------------------------------------------------------------------
  Public Function GetPlantNode(ByVal id As String) As IPACTwarePlantNode Implements Interfaces.IPACTwarePlant.GetPlantNode
    Dim result As IPACTwarePlantNode = Nothing

    Try
      PWDebug.TraceIn()

      ' Returns the first node whose Id equals id, or Nothing when none does. Exceptions are
      ' logged, and Nothing is returned.
      For Each node As IPACTwarePlantNode In Me.m_PlantCollection
        If (node.Id = id) Then
          result = node
          Exit For
        End If
      Next

      PWDebug.TraceOut()

    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try

    Return result
  End Function

#End Region ' Functions

#Region " Members "

  '''-----------------------------------------------------------------------------
  ''' <summary>
  ''' Action to add a PlantNode.
  ''' </summary>
  ''' <param name="state">The action parameters (parent, previous, caption, icon, projnode).</param>
  ''' <remarks>Returns always the newly created node. The
  ''' additional child nodes will be added implicitely.</remarks>
  '''-----------------------------------------------------------------------------
  Private Sub ActionAddPlantNode(ByVal state As Object)

    Try
      PWDebug.TraceIn()

      Dim result As Boolean = False
      Dim err As Exception = Nothing
      Dim node As IPACTwarePlantNode = Nothing
      Dim ar As ActionParameterResult5(Of IPACTwarePlantNode, IPACTwarePlantNode, String, System.Drawing.Icon, IPACTwareProjectNode) = DirectCast(state, ActionParameterResult5(Of IPACTwarePlantNode, IPACTwarePlantNode, String, System.Drawing.Icon, IPACTwareProjectNode))
      Dim asyncresult As AsyncResult(Of IPACTwarePlantNode) = DirectCast(ar.AsyncResult, AsyncResult(Of IPACTwarePlantNode))

      Try
        Dim parent As IPACTwarePlantNode = ar.Result1
        Dim previous As IPACTwarePlantNode = ar.Result2

        If (parent IsNot Nothing) Then
          result = Me.m_PlantCollection.Contains(ar.Result1)
        Else
          result = True
        End If

        If (result And previous IsNot Nothing) Then
          result = Me.m_PlantCollection.Contains(ar.Result2)
          If (result And parent IsNot Nothing) Then
            ' When parent and previous are the same node, previous is dropped, so AddChild
            ' receives Nothing.
            If (parent Is previous) Then
              previous = Nothing
            Else
              result = parent.Children.Contains(ar.Result2)
            End If
          End If
        End If

        ' A project node, when given, must already be in PWBO.Project.Collection.
        If (result And ar.Result5 IsNot Nothing) Then
          result = PWBO.Project.Collection.Contains(ar.Result5)
        End If

        If (result) Then
          ' The transaction starts only after the checks above pass. The Finally ends it with
          ' result, so a veto or an exception ends it with False.
          Dim transid As String = PWBOPriv.DoTransactionStart()

          Try
            Dim evntargs As PWID.EventArgs.PACTwareEventAddPlantNodeValidArgs = _
              New PWID.EventArgs.PACTwareEventAddPlantNodeValidArgs(ar.InvokeId, ar.Result1, ar.Result2, ar.Result3, ar.Result4, ar.Result5)

            RaiseEvent AddPlantNodeValidEvent(Me, evntargs)

            If (evntargs.Cancel) Then
              result = False
              ' A veto completes the asynchronous call with PACTwareExceptionValidCancel rather
              ' than with a Nothing result.
              err = New PWID.Exceptions.PACTwareExceptionValidCancel
            End If

            If (result) Then
              node = New clsPlantNode(parent, ar.Result3, ar.Result4, ar.Result5)

              'Verify/set Parent
              SyncLock (Me.m_PlantCollection)

                'As first node at root-level
                If (parent Is Nothing) Then

                  'If, for example, inserted over the root node
                  Dim count As Integer = -1

                  'Find 'previous'-node, if previous = Nothing, assume custom default: root-node
                  For i As Integer = 0 To Me.m_PlantCollection.Count - 1
                    If (Me.m_PlantCollection(i) Is previous) Then
                      count = i
                      Exit For
                    End If
                  Next

                  'Not yet filled ?
                  If (Me.m_PlantCollection.Count > 0) Then
                    ' A root-level node goes right after previous. Example: in [R, A, B] with
                    ' previous A at index 1, count is 1 and the node lands at index 2, before B.
                    ' When previous is Nothing, count stays -1 and the node becomes the first
                    ' entry.
                    Me.m_PlantCollection.Insert(count + 1, node)
                  Else
                    Me.m_PlantCollection.Add(node)
                  End If

                Else
                  ' A child is appended to the end of the flat list, and AddChild keeps its
                  ' place among its siblings. Database_BeforeSaveEvent later brings the flat
                  ' order back to tree order.
                  Me.m_PlantCollection.Add(node)
                  CType(parent, clsPlantNode).AddChild(node, previous)
                End If
              End SyncLock

              Me.SetChangeFlag(True)
            End If
          Catch ex As Exception
            err = ex
            result = False
          Finally
            PWBOPriv.DoTransactionEnd(transid, result)
          End Try
        End If
      Catch ex As Exception
        err = ex
      End Try

      ' AddPlantNodeEvent is raised on every outcome, including failed checks, where node is
      ' Nothing.
      RaiseEvent AddPlantNodeEvent(Me, New PWID.EventArgs.PACTwareEventActionPlantNodeArgs(ar.InvokeId, result, err, node))

      ' Completion order: an error wins, then the new node on success, and otherwise Nothing.
      If (err IsNot Nothing) Then
        asyncresult.SetAsCompleted(err, False)
      Else
        If (result) Then
          asyncresult.SetAsCompleted(node, False)
        Else
          asyncresult.SetAsCompleted(CType(Nothing, IPACTwarePlantNode), False)
        End If
      End If

      PWDebug.TraceOut()

    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  Public Function BeginAddPlantNode( _
      ByVal invokeid As String, _
      ByVal parent As IPACTwarePlantNode, _
      ByVal previous As IPACTwarePlantNode, _
      ByVal caption As String, _
      ByVal icon As System.Drawing.Icon, _
      ByVal projnode As IPACTwareProjectNode, _
      ByVal callback As AsyncCallback, _
      ByVal state As Object _
  ) As IAsyncResult Implements Interfaces.IPACTwarePlant.BeginAddPlantNode

    ' The AsyncResult type created here must match the DirectCast in ActionAddPlantNode and
    ' EndAction(Of IPACTwarePlantNode). Move and remove use AsyncResult(Of Boolean) together
    ' with EndActionBool.
    Dim ar As ActionParameterResult5(Of IPACTwarePlantNode, IPACTwarePlantNode, String, System.Drawing.Icon, IPACTwareProjectNode) = _
        New ActionParameterResult5(Of IPACTwarePlantNode, IPACTwarePlantNode, String, System.Drawing.Icon, IPACTwareProjectNode) _
            (New AsyncResult(Of IPACTwarePlantNode)(callback, state), invokeid, parent, previous, caption, icon, projnode)

    Return AsyncResultFactory.StartAction(ar, AddressOf Me.ActionAddPlantNode)
  End Function

  Public Function EndAddPlantNode(ByVal asyncResult As IAsyncResult) As IPACTwarePlantNode Implements Interfaces.IPACTwarePlant.EndAddPlantNode
    Return AsyncResultFactory.EndAction(Of IPACTwarePlantNode)(asyncResult)
  End Function

#Region " Move "

  Private Sub ActionMovePlantNode(ByVal state As Object)
    Try
      PWDebug.TraceIn()

      Dim result As Boolean = False
      Dim ar As ActionParameterResult3(Of IPACTwarePlantNode, IPACTwarePlantNode, IPACTwarePlantNode) = DirectCast(state, ActionParameterResult3(Of IPACTwarePlantNode, IPACTwarePlantNode, IPACTwarePlantNode))
      Dim asyncresult As AsyncResult(Of Boolean) = DirectCast(ar.AsyncResult, AsyncResult(Of Boolean))
      Dim err As Exception = Nothing

      Try
        Dim newparent As IPACTwarePlantNode = ar.Result1
        Dim newprevious As IPACTwarePlantNode = ar.Result2
        Dim node As IPACTwarePlantNode = ar.Result3

        ' A move requires that node and newparent are in the plant. newprevious must also be in
        ' the plant and, under a new parent, already one of its children. Unlike add and remove,
        ' a move raises no validation event and starts no transaction.
        result = Me.m_PlantCollection.Contains(node)

        If (result AndAlso newparent IsNot Nothing) Then
          result = Me.m_PlantCollection.Contains(newparent)
        End If

        If (result) AndAlso (newprevious IsNot Nothing) Then
          result = Me.m_PlantCollection.Contains(newprevious)

          If (result) AndAlso (newparent IsNot Nothing) Then
            result = newparent.Children.Contains(newprevious)
          End If
        End If

        If (result) Then

          'Set new parent'-node
          If (newparent IsNot node.Parent) Then
            ' The node is detached from its current parent only when the new parent differs from
            ' it.
            CType(node, clsPlantNode).RemoveParent()
          End If

          'Set root
          If (newparent Is Nothing) Then
            SyncLock (Me.m_PlantCollection)
              Dim count As Integer = -1

              'Remove root node
              Me.m_PlantCollection.Remove(node)

              'Find 'newprevious'-node, -1 when Nothing: the node goes right after it
              For i As Integer = 0 To Me.m_PlantCollection.Count - 1
                If (Me.m_PlantCollection(i) Is newprevious) Then
                  count = i
                  Exit For
                End If
              Next

              Me.m_PlantCollection.Insert(count + 1, node)
            End SyncLock
          Else
            'Set Parent
            CType(node, clsPlantNode).SetParent(newparent, newprevious)
          End If

          Me.SetChangeFlag(True)
        End If

      Catch ex As Exception
        err = ex
      End Try

      ' MovePlantNodeEvent is raised for every outcome, with the moved node and the error, if
      ' any.
      RaiseEvent MovePlantNodeEvent(Me, New PWID.EventArgs.PACTwareEventActionPlantNodeArgs(ar.InvokeId, result, err, ar.Result3))

      'Signal to the caller, action has been completed
      If (err IsNot Nothing) Then
        asyncresult.SetAsCompleted(err, False)
      Else
        asyncresult.SetAsCompleted(result, False)
      End If

      PWDebug.TraceOut()

    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  Public Function BeginMovePlantNode( _
      ByVal invokeid As String, _
      ByVal newparent As IPACTwarePlantNode, _
      ByVal newprevious As IPACTwarePlantNode, _
      ByVal node As IPACTwarePlantNode, _
      ByVal callback As AsyncCallback, _
      ByVal state As Object _
  ) As IAsyncResult Implements Interfaces.IPACTwarePlant.BeginMovePlantNode

    ' AsyncResult(Of Boolean) must match the DirectCast in ActionMovePlantNode and
    ' EndActionBool.
    Dim ar As ActionParameterResult3(Of IPACTwarePlantNode, IPACTwarePlantNode, IPACTwarePlantNode) = _
        New ActionParameterResult3(Of IPACTwarePlantNode, IPACTwarePlantNode, IPACTwarePlantNode) _
            (New AsyncResult(Of Boolean)(callback, state), invokeid, newparent, newprevious, node)

    Return AsyncResultFactory.StartAction(ar, AddressOf Me.ActionMovePlantNode)
  End Function

  Public Function EndMovePlantNode(ByVal asyncResult As IAsyncResult) As Boolean Implements Interfaces.IPACTwarePlant.EndMovePlantNode
    Return AsyncResultFactory.EndActionBool(asyncResult)
  End Function

#End Region ' Move

#Region " Remove "

  Private Sub ActionRemovePlantNode(ByVal state As Object)
    Try
      PWDebug.TraceIn()

      Dim result As Boolean = False
      Dim ar As ActionParameterResult1(Of IPACTwarePlantNode) = DirectCast(state, ActionParameterResult1(Of IPACTwarePlantNode))
      Dim asyncresult As AsyncResult(Of Boolean) = DirectCast(ar.AsyncResult, AsyncResult(Of Boolean))
      Dim err As Exception = Nothing
      Dim transid As String = ""

      ' The transaction starts before the containment check. Even a node that is not in the
      ' plant therefore ends one, with False.
      transid = PWBOPriv.DoTransactionStart()

      Try
        Dim usercancel As Boolean = False
        result = Me.m_PlantCollection.Contains(ar.Result1)

        If (result) Then
          ' Only clsPlantNode instances can be removed. The cast throws for other
          ' implementations, and that error completes the call.
          result = Me.RemovePlantNodeWithChildren(ar.InvokeId, CType(ar.Result1, clsPlantNode), usercancel)

          'Cancelled by the user ?
          If (Not result And usercancel) Then
            err = New PWID.Exceptions.PACTwareExceptionValidCancel
          End If
        End If

      Catch ex As Exception
        err = ex
        result = False
      Finally
        If (transid <> "") Then
          PWBOPriv.DoTransactionEnd(transid, result)
        End If
      End Try

      'Signal to the caller, action has been completed
      If (err IsNot Nothing) Then
        asyncresult.SetAsCompleted(err, False)
      Else
        asyncresult.SetAsCompleted(result, False)
      End If

      PWDebug.TraceOut()

    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try

  End Sub

  Public Function BeginRemovePlantNode( _
      ByVal invokeid As String, _
      ByVal node As IPACTwarePlantNode, _
      ByVal callback As AsyncCallback, _
      ByVal state As Object _
  ) As IAsyncResult Implements Interfaces.IPACTwarePlant.BeginRemovePlantNode

    ' AsyncResult(Of Boolean) must match the DirectCast in ActionRemovePlantNode and
    ' EndActionBool.
    Dim ar As ActionParameterResult1(Of IPACTwarePlantNode) = _
        New ActionParameterResult1(Of IPACTwarePlantNode) _
            (New AsyncResult(Of Boolean)(callback, state), invokeid, node)

    Return AsyncResultFactory.StartAction(ar, AddressOf Me.ActionRemovePlantNode)
  End Function

  Public Function EndRemovePlantNode(ByVal asyncResult As IAsyncResult) As Boolean Implements Interfaces.IPACTwarePlant.EndRemovePlantNode
    Return AsyncResultFactory.EndActionBool(asyncResult)
  End Function

#End Region ' Remove

#End Region ' Members

#End Region ' IPACTwarePlant Implementation

  Public Sub Database_AfterSaveEvent(ByVal sender As Object, ByVal e As PACTwareEventActionProjectArgs)
    ' Don't reset if temp file
    Try
      PWDebug.TraceIn()

      ' Saves to a file whose name starts with "~$" are treated as temporary and leave the
      ' changed flag set.
      If (Not System.IO.Path.GetFileName(e.Name).StartsWith("~$")) Then
        Me.SetChangeFlag(False)
      End If

      PWDebug.TraceOut()

    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  Public Sub Database_BeforeSaveEvent(ByVal sender As Object, ByVal e As PWID.EventArgs.PACTwareEventBaseArgs)
    ' Before each save the flat list is rebuilt in tree order. Each parentless entry keeps its
    ' relative position and is followed depth-first by its descendants. Example: [R1, R2, X, Y],
    ' with X and Y children of R1, becomes [R1, X, Y, R2]. Only parentless entries and the nodes
    ' reachable from them through Children end up in the new list.
    Dim newlist As New List(Of IPACTwarePlantNode)

    SyncLock (Me.m_PlantCollection)
      For Each tmpnode As IPACTwarePlantNode In Me.m_PlantCollection
        If (tmpnode.Parent Is Nothing) Then
          Me.PlantNodeAddChildren(tmpnode, newlist)
        End If
      Next

      ' The list object is kept, since it is also the lock object.
      Me.m_PlantCollection.Clear()
      Me.m_PlantCollection.AddRange(newlist)
    End SyncLock
  End Sub

  Private Sub PlantNodeAddChildren(ByVal node As IPACTwarePlantNode, ByVal list As List(Of IPACTwarePlantNode))
    ' Pre-order: a node is added before its children, and the children follow in Children order.
    ' Recursion depth equals tree depth.
    list.Add(node)

    For Each tmpnode As IPACTwarePlantNode In node.Children
      Me.PlantNodeAddChildren(tmpnode, list)
    Next tmpnode
  End Sub

End Class
