' Stand-in for the frame program's part "GUI thread" (for the kernel's tests and example): the
' one UI thread of the process, on which all windows are made and changed.

''' <summary>
''' One UI thread per process, started on first use: an STA background thread that runs
''' Application.Run with a hidden control whose handle marshals calls onto it.
''' </summary>
Public NotInheritable Class clsUIThread

#Region "Fields"
    Private Shared ReadOnly m_Lock As New Object
    Private Shared m_Thread As Thread
    Private Shared m_Marshal As Control
    Private Shared m_StartError As Exception
#End Region

#Region "Constructor"
    Private Sub New()
    End Sub
#End Region

#Region "Start"
    ''' <summary>Starts the UI thread if it does not run yet and waits until it takes calls.</summary>
    Public Shared Sub Start()
        SyncLock m_Lock
            If m_Thread IsNot Nothing Then Exit Sub
            Dim ready As New ManualResetEvent(False)
            Dim thread As New Thread(Sub() Run(ready))
            thread.Name = "Frame UI thread"
            thread.IsBackground = True
            thread.SetApartmentState(ApartmentState.STA)
            m_Thread = thread
            thread.Start()
            ready.WaitOne()
            If m_Marshal Is Nothing Then
                ' No display (e.g. not run under xvfb-run): fail instead of waiting forever.
                m_Thread = Nothing
                Throw New InvalidOperationException("Frame stand-in: the UI thread could not start", m_StartError)
            End If
        End SyncLock
    End Sub

    Private Shared Sub Run(ByVal ready As ManualResetEvent)
        Try
            ' An exception of a posted call must not stop the thread or show a dialog that nobody closes.
            AddHandler Application.ThreadException, AddressOf Application_ThreadException
            Dim marshal As New Control
            marshal.CreateControl()
            Dim handle As IntPtr = marshal.Handle
            m_Marshal = marshal
        Catch ex As Exception
            m_StartError = ex
        Finally
            ready.Set()
        End Try
        If m_Marshal IsNot Nothing Then Application.Run()
    End Sub

    Private Shared Sub Application_ThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        Console.Error.WriteLine("Frame stand-in: exception on the UI thread: " & e.Exception.ToString)
    End Sub
#End Region

#Region "Calls"
    ''' <summary>True when the caller runs on the UI thread.</summary>
    Public Shared ReadOnly Property IsUIThread As Boolean
        Get
            Return m_Thread IsNot Nothing AndAlso Thread.CurrentThread Is m_Thread
        End Get
    End Property

    ''' <summary>Runs the action on the UI thread and waits for it; inline when already there.</summary>
    Public Shared Sub Invoke(ByVal action As Action)
        Start()
        If IsUIThread Then
            action()
        Else
            m_Marshal.Invoke(action)
        End If
    End Sub

    ''' <summary>
    ''' Queues the call on the UI thread and returns at once. An exception of the call is written to
    ''' standard error (Mono would keep it silently in the IAsyncResult).
    ''' </summary>
    Public Shared Function BeginInvoke(ByVal method As [Delegate], ByVal args() As Object) As IAsyncResult
        Start()
        Return m_Marshal.BeginInvoke(New Action(Sub() RunLogged(method, args)))
    End Function

    Private Shared Sub RunLogged(ByVal method As [Delegate], ByVal args() As Object)
        Try
            method.DynamicInvoke(args)
        Catch ex As Exception
            Dim inner As Exception = If(TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
            Console.Error.WriteLine("Frame stand-in: a call on the UI thread failed: " & inner.ToString)
        End Try
    End Sub

    ''' <summary>Runs the action on the UI thread: inline when already there, else queued.</summary>
    Friend Shared Sub Post(ByVal action As Action)
        Start()
        If IsUIThread Then
            action()
        Else
            m_Marshal.BeginInvoke(action)
        End If
    End Sub
#End Region

End Class
