' Stand-in for a device-driver plug-in (for the kernel's tests and example): the one completion
' helper every Begin/End pair of the stand-in uses.

''' <summary>
''' An action that runs on a thread-pool thread (after an optional delay in ms), stores its result
''' or exception, signals completion and then calls the callback. EndAction waits and returns the
''' result or throws the stored exception.
''' </summary>
Public Class clsAsyncAction(Of T)
    Implements IAsyncResult

#Region "Fields"
    Private m_Work As Func(Of T)
    Private m_Delay As Integer
    Private m_Callback As AsyncCallback
    Private m_State As Object
    Private m_Done As New ManualResetEvent(False)
    Private m_Result As T
    Private m_Exception As Exception = Nothing
#End Region

#Region "Start and end"
    Private Sub New(ByVal work As Func(Of T), ByVal delay As Integer, ByVal callback As AsyncCallback, ByVal state As Object)
        m_Work = work
        m_Delay = delay
        m_Callback = callback
        m_State = state
    End Sub

    ''' <summary>Returns at once; the work runs on a thread-pool thread.</summary>
    Public Shared Function Start(ByVal work As Func(Of T), ByVal delay As Integer, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
        Dim ar As New clsAsyncAction(Of T)(work, delay, callback, state)
        ThreadPool.QueueUserWorkItem(AddressOf ar.Run)
        Return ar
    End Function

    ''' <summary>Waits for completion; returns the result or throws the stored exception.</summary>
    Public Shared Function EndAction(ByVal asyncResult As IAsyncResult) As T
        Dim ar As clsAsyncAction(Of T) = TryCast(asyncResult, clsAsyncAction(Of T))
        If ar Is Nothing Then
            Throw New ArgumentException("The async result does not come from this device object.", "asyncResult")
        End If
        ar.m_Done.WaitOne()
        If ar.m_Exception IsNot Nothing Then
            Throw ar.m_Exception
        End If
        Return ar.m_Result
    End Function

    Private Sub Run(ByVal unused As Object)
        Try
            If m_Delay > 0 Then
                Thread.Sleep(m_Delay)
            End If
            m_Result = m_Work()
        Catch ex As Exception
            m_Exception = ex
        End Try
        m_Done.Set()
        If m_Callback IsNot Nothing Then
            Try
                m_Callback(Me)
            Catch ex As Exception
                ' An exception in a callback must not end the process from a thread-pool thread.
                Diagnostics.Trace.WriteLine("DeviceObject stand-in: callback failed: " & ex.ToString)
            End Try
        End If
    End Sub
#End Region

#Region "IAsyncResult"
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
            Return False
        End Get
    End Property

    Public ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
        Get
            Return m_Done.WaitOne(0)
        End Get
    End Property
#End Region

End Class
