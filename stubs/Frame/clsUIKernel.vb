' Stand-in for the frame program's part "UI kernel" (for the kernel's tests and example): shows
' the kernel's controls in windows on the UI thread; message boxes are written, not shown.

''' <summary>
''' Opens the progress window with the kernel's progress control and any other ctrlPWBase in a
''' clsWindow; answers message boxes at once with a queued answer or the style's default button.
''' </summary>
Public Class clsUIKernel
    Implements IPACTwareUIKernel

#Region "Constants and fields"
    ''' <summary>The kernel's control id of the progress window (CUI_PROGRESS).</summary>
    Public Const ProgressControlId As String = "######PROGRESSDIALOG#######"
    ''' <summary>The language the controls are initialised with.</summary>
    Private Const CLANGUAGEID As Integer = 1031

    Private ReadOnly m_Lock As New Object
    Private ReadOnly m_Windows As New List(Of clsWindow)
    Private ReadOnly m_Messages As New List(Of String)
    Private ReadOnly m_Answers As New Queue(Of PACTwareEnumMessageReturn)
    Private m_ControlInformation As IPACTwareControlInformation
#End Region

#Region "Public"
    ''' <summary>Where the progress control comes from; the host sets it once the kernel exists.</summary>
    Public Property ControlInformation As IPACTwareControlInformation
        Get
            Return m_ControlInformation
        End Get
        Set(ByVal value As IPACTwareControlInformation)
            m_ControlInformation = value
        End Set
    End Property

    ''' <summary>The windows opened so far, in order (a copy).</summary>
    Public ReadOnly Property Windows As List(Of clsWindow)
        Get
            SyncLock m_Lock
                Return New List(Of clsWindow)(m_Windows)
            End SyncLock
        End Get
    End Property

    ''' <summary>The texts of the message boxes asked so far, in order (a copy).</summary>
    Public ReadOnly Property Messages As List(Of String)
        Get
            SyncLock m_Lock
                Return New List(Of String)(m_Messages)
            End SyncLock
        End Get
    End Property

    ''' <summary>Queues the answer the next message box gives instead of its default button.</summary>
    Public Sub SetNextAnswer(ByVal answer As PACTwareEnumMessageReturn)
        SyncLock m_Lock
            m_Answers.Enqueue(answer)
        End SyncLock
    End Sub

    ''' <summary>Shows the control in a new window on the UI thread; Nothing when it does not initialise.</summary>
    Public Function ShowWindow(ByVal ctrl As ctrlPWBase, ByVal source As Object) As clsWindow
        Dim window As clsWindow = Nothing
        clsUIThread.Invoke(Sub() window = OpenWindow(ctrl, source, Nothing))
        Return window
    End Function
#End Region

#Region "Windows"
    ''' <summary>Makes the window, initialises the control and shows the form; UI thread.</summary>
    Private Function OpenWindow(ByVal ctrl As ctrlPWBase, ByVal source As Object, ByVal title As String) As clsWindow
        Dim window As New clsWindow(ctrl)
        If Not ctrl.Initialize(window, source, CLANGUAGEID) Then
            window.Form.Dispose()
            Return Nothing
        End If
        window.Show()
        If Not window.CaptionSet AndAlso title IsNot Nothing Then
            window.Form.Text = title
        End If
        SyncLock m_Lock
            m_Windows.Add(window)
        End SyncLock
        Return window
    End Function

    Public Function BeginShowProgressWindow(ByVal invokeid As String, ByVal source As IPACTwareDescriptor, ByVal title As String, ByVal loadedhandler As EventHandler(Of PACTwareEventWindowArgs), ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareUIKernel.BeginShowProgressWindow
        Dim ar As New AsyncResult(Of String)(callback, state)
        Dim synchronously As Boolean = clsUIThread.IsUIThread
        clsUIThread.Post(Sub()
                             Dim id As String = ""
                             Try
                                 Dim ctrl As ctrlPWBase = Nothing
                                 If m_ControlInformation Is Nothing Then
                                     Console.Error.WriteLine("Frame stand-in: no progress window, ControlInformation is not set")
                                 Else
                                     ctrl = TryCast(m_ControlInformation.GetControl(ProgressControlId), ctrlPWBase)
                                 End If
                                 If ctrl IsNot Nothing Then
                                     Dim window As clsWindow = OpenWindow(ctrl, source, title)
                                     If window IsNot Nothing Then
                                         If loadedhandler IsNot Nothing Then
                                             loadedhandler(Me, New PACTwareEventWindowArgs(window))
                                         End If
                                         id = window.Id
                                     End If
                                 End If
                             Catch ex As Exception
                                 Console.Error.WriteLine("Frame stand-in: the progress window failed: " & ex.ToString)
                                 id = ""
                             End Try
                             ar.SetAsCompleted(id, synchronously)
                         End Sub)
        Return ar
    End Function

    ''' <summary>Waits for the window; its id, or "" when it could not be shown.</summary>
    Public Function EndShowProgressWindow(ByVal asyncResult As IAsyncResult) As String Implements IPACTwareUIKernel.EndShowProgressWindow
        Return DirectCast(asyncResult, AsyncResult(Of String)).EndInvoke()
    End Function
#End Region

#Region "Message boxes"
    ''' <summary>
    ''' Writes "caption: text" and answers at once: a queued answer, else the style's default
    ''' button (the second where DefaultButton2 is set).
    ''' </summary>
    Public Function BeginShowMessageBox(ByVal invokeid As String, ByVal source As IPACTwareDescriptor, ByVal text As String, ByVal caption As String, ByVal buttons As PACTwareEnumMessageTypes, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IPACTwareUIKernel.BeginShowMessageBox
        Dim answer As PACTwareEnumMessageReturn
        Console.WriteLine(caption & ": " & text)
        SyncLock m_Lock
            m_Messages.Add(text)
            If m_Answers.Count > 0 Then
                answer = m_Answers.Dequeue()
            Else
                answer = DefaultAnswer(buttons)
            End If
        End SyncLock
        Dim ar As New AsyncResult(Of PACTwareEnumMessageReturn)(callback, state)
        ar.SetAsCompleted(answer, True)
        Return ar
    End Function

    Public Function EndShowMessageBox(ByVal asyncResult As IAsyncResult) As PACTwareEnumMessageReturn Implements IPACTwareUIKernel.EndShowMessageBox
        Return DirectCast(asyncResult, AsyncResult(Of PACTwareEnumMessageReturn)).EndInvoke()
    End Function

    Private Shared Function DefaultAnswer(ByVal buttons As PACTwareEnumMessageTypes) As PACTwareEnumMessageReturn
        Dim second As Boolean = (buttons And PACTwareEnumMessageTypes.DefaultButton2) <> 0
        Select Case buttons And 7
            Case PACTwareEnumMessageTypes.YesNo
                Return If(second, PACTwareEnumMessageReturn.No, PACTwareEnumMessageReturn.Yes)
            Case Else
                Return PACTwareEnumMessageReturn.OK
        End Select
    End Function
#End Region

End Class
