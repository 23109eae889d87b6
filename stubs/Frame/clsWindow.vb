' Stand-in for the frame program's part "window" (for the kernel's tests and example): a real
' form on the UI thread that shows one ctrlPWBase.

''' <summary>
''' A window of the frame: the control docked in a fixed dialog form. A close by the user asks
''' UnloadValidEvent first; an unload by the kernel does not ask.
''' </summary>
Public Class clsWindow
    Implements IPACTwareWindow

#Region "Fields"
    Private ReadOnly m_Id As String = clsGuid.GetGuid(False)
    Private ReadOnly m_Form As Form
    Private ReadOnly m_Control As ctrlPWBase
    Private ReadOnly m_ClosedEvent As New ManualResetEvent(False)
    Private m_Closed As Boolean = False
    ''' <summary>The kernel unloads the window: the closing asks nobody.</summary>
    Private m_Unloading As Boolean = False
    ''' <summary>A close by the user is being asked about (FormClosing runs).</summary>
    Private m_InUserClose As Boolean = False
    Private m_CaptionSet As Boolean = False
#End Region

#Region "Constructor"
    ''' <summary>Makes the form with the control docked in it; call on the UI thread.</summary>
    Friend Sub New(ByVal ctrl As ctrlPWBase)
        m_Control = ctrl
        m_Form = New Form
        m_Form.FormBorderStyle = FormBorderStyle.FixedDialog
        m_Form.StartPosition = FormStartPosition.CenterScreen
        m_Form.MaximizeBox = False
        m_Form.MinimizeBox = False
        m_Form.ClientSize = ctrl.Size
        ctrl.Dock = DockStyle.Fill
        m_Form.Controls.Add(ctrl)
        AddHandler m_Form.FormClosing, AddressOf Form_FormClosing
        AddHandler m_Form.FormClosed, AddressOf Form_FormClosed
    End Sub
#End Region

#Region "Public"
    Public ReadOnly Property Form As Form
        Get
            Return m_Form
        End Get
    End Property

    Public ReadOnly Property Control As ctrlPWBase
        Get
            Return m_Control
        End Get
    End Property

    Public ReadOnly Property IsClosed As Boolean
        Get
            Return m_Closed
        End Get
    End Property

    ''' <summary>Waits until the form is closed; False when the time ran out.</summary>
    Public Function WaitClosed(ByVal timeoutms As Integer) As Boolean
        Return m_ClosedEvent.WaitOne(timeoutms)
    End Function

    ''' <summary>
    ''' The user closes the window (as with the X button): UnloadValidEvent may veto. Returns
    ''' whether the form is closed afterwards.
    ''' </summary>
    Public Function CloseByUser() As Boolean
        clsUIThread.Invoke(Sub()
                               If Not m_Closed Then m_Form.Close()
                           End Sub)
        Return m_Closed
    End Function

    Friend ReadOnly Property CaptionSet As Boolean
        Get
            Return m_CaptionSet
        End Get
    End Property

    ''' <summary>Shows the form modeless; call on the UI thread.</summary>
    Friend Sub Show()
        m_Form.Show()
    End Sub
#End Region

#Region "Closing"
    Private Sub Form_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        If m_Unloading Then Exit Sub
        m_InUserClose = True
        Try
            Dim args As New PACTwareEventCancelBaseArgs(clsGuid.GetGuid(False))
            RaiseEvent UnloadValidEvent(Me, args)
            If m_Unloading Then
                ' A handler unloaded the window itself: the close goes on.
                e.Cancel = False
            ElseIf args.Cancel Then
                e.Cancel = True
            Else
                m_Control.Unload()
                e.Cancel = False
            End If
        Catch ex As Exception
            Console.Error.WriteLine("Frame stand-in: closing the window failed: " & ex.ToString)
            e.Cancel = True
        Finally
            m_InUserClose = False
        End Try
    End Sub

    Private Sub Form_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        m_Closed = True
        m_ClosedEvent.Set()
    End Sub

    ''' <summary>The kernel's unload: Unload of the control, then close without asking; UI thread.</summary>
    Private Function DoUnload() As Boolean
        If m_Closed OrElse m_Unloading Then Return True
        m_Unloading = True
        m_Control.Unload()
        If Not m_InUserClose Then m_Form.Close()
        Return True
    End Function
#End Region

#Region "IPACTwareWindow"
    Public ReadOnly Property Id As String Implements IPACTwareDescriptor.Id
        Get
            Return m_Id
        End Get
    End Property

    Public Event UnloadValidEvent As EventHandler(Of PACTwareEventCancelBaseArgs) Implements IPACTwareWindow.UnloadValidEvent

    ''' <summary>Hands the progress to the control's OnProgress while the form is open.</summary>
    Public Function BeginProgress(ByVal progress As Single, ByVal state As String, ByVal callback As AsyncCallback, ByVal asyncstate As Object) As IAsyncResult Implements IPACTwareWindow.BeginProgress
        Dim ar As New AsyncResultNoResult(callback, asyncstate)
        clsUIThread.Post(Sub()
                             Dim err As Exception = Nothing
                             Try
                                 If Not m_Closed Then
                                     Dim ctrl As Object = m_Control
                                     ctrl.OnProgress(progress, state)
                                 End If
                             Catch ex As Exception
                                 err = ex
                             End Try
                             ar.SetAsCompleted(err, False)
                         End Sub)
        Return ar
    End Function

    Public Function BeginSetCaption(ByVal invokeid As String, ByVal caption As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareWindow.BeginSetCaption
        Dim ar As New AsyncResultNoResult(callback, state)
        clsUIThread.Post(Sub()
                             Dim err As Exception = Nothing
                             Try
                                 If Not m_Closed Then
                                     m_Form.Text = caption
                                     m_CaptionSet = True
                                 End If
                             Catch ex As Exception
                                 err = ex
                             End Try
                             ar.SetAsCompleted(err, False)
                         End Sub)
        Return ar
    End Function

    Public Function BeginUnload(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareWindow.BeginUnload
        Dim ar As New AsyncResult(Of Boolean)(callback, state)
        If m_Closed Then
            ar.SetAsCompleted(True, True)
        Else
            clsUIThread.Post(Sub()
                                 Try
                                     ar.SetAsCompleted(DoUnload(), False)
                                 Catch ex As Exception
                                     CType(ar, AsyncResultNoResult).SetAsCompleted(ex, False)
                                 End Try
                             End Sub)
        End If
        Return ar
    End Function

    Public Function EndUnload(ByVal asyncResult As IAsyncResult) As Boolean Implements IPACTwareWindow.EndUnload
        Return DirectCast(asyncResult, AsyncResult(Of Boolean)).EndInvoke()
    End Function
#End Region

End Class
