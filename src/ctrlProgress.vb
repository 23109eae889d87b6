' Progress window driven by a clsProgressAction taken from the control's Source. OnInitialized
' hands this control to that action, which then reports through OnProgress; each report updates
' the status text, steps the LED and pumps messages so a Cancel click can be seen. A timer keeps
' the LED moving between reports. SetLanguage reads the caption from m_Source, so it needs
' OnInitialized to have run first, and OnUnload releases the source.
Imports PWUtil5

Public Class ctrlProgress
    Inherits ctrlPWBase
    Private m_Source As clsProgressAction
    Private m_Language As clsControlLanguageHelper
    ''' <summary>
    ''' Only ever set to True, so once the user cancels it stays set for the life of the control.
    ''' </summary>
    Private m_Cancel As Boolean = False

#Region " Initialize "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_Language = New clsControlLanguageHelper(MainLanguage, Me, Nothing)
    End Sub
#End Region

    ''' <summary>
    ''' Only the state text is displayed. The return value tells the caller whether Cancel has been
    ''' pressed.
    ''' </summary>
    Public Function OnProgress(ByVal progress As Single, ByVal state As String) As Boolean
        lblState.Text = state
        lblState.Refresh()
        ctrlLedIndicator.Toggle()
        ' Lets pending clicks run during a long operation on the UI thread, so m_Cancel can become
        ' True before it is returned.
        System.Windows.Forms.Application.DoEvents()
        Return m_Cancel
    End Function

    Public ReadOnly Property UserCancel() As Boolean
        Get
            Return m_Cancel
        End Get
    End Property

#Region " OnLanguage "
    Protected Overrides Sub OnLanguage()
        Try
            PWDebug.TraceIn()
            MyBase.OnLanguage()
            ' Language changes can arrive after the control has been disposed; skipping them
            ' avoids touching released controls.
            If Not IsDisposed Then
                MainLanguage.SetLanguageLcid(Language, False)
                SetLanguage()
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub
#End Region

#Region " OnInitialized "
    Protected Overrides Function OnInitialized() As Boolean
        Dim blnInitialized As Boolean = False

        Try
            PWDebug.TraceIn()
            blnInitialized = MyBase.OnInitialized()
            If blnInitialized Then
                m_Source = CType(Me.Source, clsProgressAction)
                ' Registers this control with the action so that the action can call OnProgress.
                m_Source.OnProgressControlInitialised(Me)
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return blnInitialized
    End Function
#End Region

#Region " OnUnload "
    Protected Overrides Function OnUnload() As Boolean
        Dim blnFinished As Boolean = False
        Try
            PWDebug.TraceIn()
            blnFinished = MyBase.OnUnload()
            If blnFinished Then
                ' The source is dropped only when the base class confirms the unload.
                m_Source = Nothing
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return blnFinished
    End Function
#End Region

    Private Sub SetLanguage()
        Dim strControlTypeName As String = TypeName(Me)
        m_Language.Update()

        ' The caption comes from the action's WindowTitle, not from a language lookup.
        Wnd.BeginSetCaption(clsGuid.GetGuid(False), m_Source.WindowTitle, Nothing, Nothing)
    End Sub

    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        m_Cancel = True
    End Sub

#Region " OnLoad "
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()

            SetLanguage()
            ' Escape maps to btCancel, which only raises the cancel flag.
            Me.ParentForm.CancelButton = btCancel 'Default Button

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        MyBase.OnLoad(e)
    End Sub
#End Region

    Private Sub timIndicator_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timIndicator.Tick
        ' Keeps the LED blinking even when no progress reports arrive.
        ctrlLedIndicator.Toggle()
    End Sub

End Class
