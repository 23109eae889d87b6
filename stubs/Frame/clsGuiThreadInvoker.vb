' Stand-in for the frame program's part "GUI-thread invoker" (for the kernel's tests and example).

''' <summary>Runs the kernel's delegates on the frame's UI thread.</summary>
Public Class clsGuiThreadInvoker
    Implements IPACTwareGUIThreadInvoker

    Public Function BeginInvoke(ByVal method As [Delegate], ByVal args() As Object) As IAsyncResult Implements IPACTwareGUIThreadInvoker.BeginInvoke
        Return clsUIThread.BeginInvoke(method, args)
    End Function

End Class
