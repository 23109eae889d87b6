' Stand-in for the utility library PWUtil5: asynchronous results and the actions that complete them.
Imports PWID.EventArgs

''' <summary>
''' An IAsyncResult that is completed once, with success or with an exception. The callback runs
''' on completion; EndInvoke waits and rethrows the exception.
''' </summary>
Public Class AsyncResultNoResult
    Implements IAsyncResult

    Private ReadOnly m_Callback As AsyncCallback
    Private ReadOnly m_State As Object
    Private ReadOnly m_Done As New ManualResetEvent(False)
    Private m_Completed As Boolean
    Private m_Synchronously As Boolean
    Private m_Exception As Exception

    Public Sub New(ByVal callback As AsyncCallback, ByVal state As Object)
        m_Callback = callback
        m_State = state
    End Sub

    Public Sub SetAsCompleted(ByVal exception As Exception, ByVal completedSynchronously As Boolean)
        m_Exception = exception
        m_Synchronously = completedSynchronously
        m_Completed = True
        m_Done.Set()
        If m_Callback IsNot Nothing Then m_Callback(Me)
    End Sub

    Public Sub EndInvoke()
        m_Done.WaitOne()
        If m_Exception IsNot Nothing Then Throw m_Exception
    End Sub

    Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
        Get
            Return m_State
        End Get
    End Property

    Public ReadOnly Property AsyncWaitHandle As WaitHandle Implements IAsyncResult.AsyncWaitHandle
        Get
            Return m_Done
        End Get
    End Property

    Public ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
        Get
            Return m_Synchronously
        End Get
    End Property

    Public ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
        Get
            Return m_Completed
        End Get
    End Property
End Class

Public Class AsyncResult(Of TResult)
    Inherits AsyncResultNoResult

    Private m_Result As TResult

    Public Sub New(ByVal callback As AsyncCallback, ByVal state As Object)
        MyBase.New(callback, state)
    End Sub

    Public Overloads Sub SetAsCompleted(ByVal result As TResult, ByVal completedSynchronously As Boolean)
        m_Result = result
        MyBase.SetAsCompleted(CType(Nothing, Exception), completedSynchronously)
    End Sub

    Public Overloads Function EndInvoke() As TResult
        MyBase.EndInvoke()
        Return m_Result
    End Function
End Class

''' <summary>What an action gets: the result to complete and the invoke id.</summary>
Public Class ActionParameter
    Private ReadOnly m_AsyncResult As AsyncResultNoResult
    Private ReadOnly m_InvokeId As String

    Public Sub New(ByVal asyncresult As AsyncResultNoResult, ByVal invokeid As String)
        m_AsyncResult = asyncresult
        m_InvokeId = invokeid
    End Sub

    Public ReadOnly Property AsyncResult As AsyncResultNoResult
        Get
            Return m_AsyncResult
        End Get
    End Property

    Public ReadOnly Property InvokeId As String
        Get
            Return m_InvokeId
        End Get
    End Property
End Class

Public Class ActionParameterResult1(Of T1)
    Inherits ActionParameter
    Public ReadOnly Result1 As T1
    Public Sub New(ByVal asyncresult As AsyncResultNoResult, ByVal invokeid As String, ByVal r1 As T1)
        MyBase.New(asyncresult, invokeid)
        Result1 = r1
    End Sub
End Class

Public Class ActionParameterResult2(Of T1, T2)
    Inherits ActionParameterResult1(Of T1)
    Public ReadOnly Result2 As T2
    Public Sub New(ByVal asyncresult As AsyncResultNoResult, ByVal invokeid As String, ByVal r1 As T1, ByVal r2 As T2)
        MyBase.New(asyncresult, invokeid, r1)
        Result2 = r2
    End Sub
End Class

Public Class ActionParameterResult3(Of T1, T2, T3)
    Inherits ActionParameterResult2(Of T1, T2)
    Public ReadOnly Result3 As T3
    Public Sub New(ByVal asyncresult As AsyncResultNoResult, ByVal invokeid As String, ByVal r1 As T1, ByVal r2 As T2, ByVal r3 As T3)
        MyBase.New(asyncresult, invokeid, r1, r2)
        Result3 = r3
    End Sub
End Class

Public Class ActionParameterResult4(Of T1, T2, T3, T4)
    Inherits ActionParameterResult3(Of T1, T2, T3)
    Public ReadOnly Result4 As T4
    Public Sub New(ByVal asyncresult As AsyncResultNoResult, ByVal invokeid As String, ByVal r1 As T1, ByVal r2 As T2, ByVal r3 As T3, ByVal r4 As T4)
        MyBase.New(asyncresult, invokeid, r1, r2, r3)
        Result4 = r4
    End Sub
End Class

Public Class ActionParameterResult5(Of T1, T2, T3, T4, T5)
    Inherits ActionParameterResult4(Of T1, T2, T3, T4)
    Public ReadOnly Result5 As T5
    Public Sub New(ByVal asyncresult As AsyncResultNoResult, ByVal invokeid As String, ByVal r1 As T1, ByVal r2 As T2, ByVal r3 As T3, ByVal r4 As T4, ByVal r5 As T5)
        MyBase.New(asyncresult, invokeid, r1, r2, r3, r4)
        Result5 = r5
    End Sub
End Class

''' <summary>Runs actions on the thread pool and ends them.</summary>
Public Class AsyncResultFactory
    Public Shared Function StartAction(ByVal parameter As ActionParameter, ByVal action As WaitCallback) As IAsyncResult
        ThreadPool.QueueUserWorkItem(action, parameter)
        Return parameter.AsyncResult
    End Function

    Public Shared Function EndAction(Of TResult)(ByVal asyncResult As IAsyncResult) As TResult
        Return DirectCast(asyncResult, AsyncResult(Of TResult)).EndInvoke()
    End Function

    Public Shared Function EndActionBool(ByVal asyncResult As IAsyncResult) As Boolean
        Return EndAction(Of Boolean)(asyncResult)
    End Function

    Public Shared Function EndActionString(ByVal asyncResult As IAsyncResult) As String
        Return EndAction(Of String)(asyncResult)
    End Function
End Class

''' <summary>Hands message boxes and window unloads to the frame and waits for them.</summary>
Public Class AsyncActionHelper
    Public Shared Function ShowMessageBox(ByVal uikernel As IPACTwareUIKernel, ByVal source As IPACTwareDescriptor, ByVal text As String, ByVal caption As String, ByVal buttons As PACTwareEnumMessageTypes) As PACTwareEnumMessageReturn
        Return uikernel.EndShowMessageBox(uikernel.BeginShowMessageBox(clsGuid.GetGuid(False), source, text, caption, buttons, Nothing, Nothing))
    End Function

    Public Shared Function UnloadWindow(ByVal window As IPACTwareWindow) As Boolean
        Return window.EndUnload(window.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing))
    End Function
End Class
