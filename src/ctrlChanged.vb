' Shows a Yes/No/Cancel prompt inside a ctrlPWBase window. Each button stores a numeric answer in
' PWBOPriv.AskChangedState and then asks the hosting window to unload. On load and on every
' language change, the control texts and the window caption are refreshed from MainLanguage.
Imports PWUtil5

Public Class ctrlChanged
    Inherits ctrlPWBase
    Private m_Language As clsControlLanguageHelper

#Region " Initialize "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_Language = New clsControlLanguageHelper(MainLanguage, Me, Nothing)
    End Sub
#End Region

#Region " OnLanguage "
    ''' <summary>
    ''' The base handler runs first. The shared MainLanguage is then switched to this control's
    ''' Language before the texts are reread. Failures are reported through PWDebug instead of being
    ''' rethrown.
    ''' </summary>
    Protected Overrides Sub OnLanguage()
        Try
            PWDebug.TraceIn()
            MyBase.OnLanguage()

            MainLanguage.SetLanguageLcid(Language, False)
            SetLanguage()
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Sub SetLanguage()
        Dim strControlTypeName As String = TypeName(Me)
        m_Language.Update()
        ' The control's type name is passed as both lookup arguments, with the given German text
        ' as the fallback caption.
        Wnd.BeginSetCaption(clsGuid.GetGuid(False), MainLanguage.GetString(strControlTypeName, strControlTypeName, "QuaneVel Daten geändert"), Nothing, Nothing)
    End Sub
#End Region

    Private Sub btYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btYes.Click
        ' The answer codes are 2 for Yes, 1 for No and 0 for Cancel; the code is stored before the
        ' unload is requested.
        PWBOPriv.AskChangedState = 2
        Wnd.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub

    Private Sub btNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btNo.Click
        PWBOPriv.AskChangedState = 1
        Wnd.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub

    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        PWBOPriv.AskChangedState = 0
        Wnd.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub

    Private Sub btHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btHelp.Click
        ' Opens the manual page anchored at the topic for this prompt, using the help file of the
        ' current language.
        System.Windows.Forms.Help.ShowHelp(Me, PACTwareSystemInformation.Path & MainLanguage.Helpfile, "PWHandbuch4.htm#pgfId=48015") ' HELP
    End Sub

#Region " OnLoad "
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()
            'Set Caption
            SetLanguage()
            ' Pressing Escape on the parent form now clicks btCancel, which stores answer 0.
            Me.ParentForm.CancelButton = btCancel 'Default Button

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        ' This runs outside the Try, so base loading still happens when caption setup fails.
        MyBase.OnLoad(e)
    End Sub
#End Region

End Class
