' Turns the download helper into an upload helper by overriding only what differs: the node's
' BeginUpload/EndUpload pair, the per-node call to the project's OnUploadNode, the action name and
' the three message ids. The constructor is private, so FactoryStart is the only way to create
' one, and it hands the new instance to clsProjectHelperBase.FactoryStart.
Imports PWUtil5
Imports PWID
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces


''' <summary>
''' Uploads the listed nodes strictly one at a time, the course the download helper takes, with
''' the node's upload and the upload messages.
''' </summary>
Friend Class clsProjectUploadHelper
    Inherits clsProjectDownloadHelper

#Region "Constructor/finalize"

    ''' <summary>
    ''' Shadows hides the inherited shared FactoryStart. Any exception from building or starting the
    ''' helper is not thrown from this call; it completes the caller's AsyncResult, with False as
    ''' the result.
    ''' </summary>
    Friend Shared Shadows Sub FactoryStart(idlist As String(), invokeid As String, childflag As Boolean, verbose As Boolean, result As AsyncResult(Of Boolean), singlenodeflag As Boolean)
        Try
            clsProjectHelperBase.FactoryStart(New clsProjectUploadHelper(idlist, invokeid, childflag, verbose, result, singlenodeflag))
        Catch ex As Exception
            result.SetAsCompleted(ex, False)
        End Try
    End Sub
    Private Sub New(idlist As String(), invokeid As String, childflag As Boolean, verbose As Boolean, result As AsyncResult(Of Boolean), singlenodeflag As Boolean)
        MyBase.New(idlist, invokeid, childflag, verbose, result, singlenodeflag)
    End Sub
#End Region 'Constructor/finalize

#Region "Upload"
    Protected Overrides ReadOnly Property ActionName As String
        Get
            Return "Upload"
        End Get
    End Property

    Protected Overrides Function BeginTransfer(node As IPACTwareProjectNodeInt, callback As AsyncCallback) As IAsyncResult
        Return node.BeginUpload(InvokeId, Verbose, callback, Nothing)
    End Function

    ''' <summary>
    ''' Any value EndUpload returns is dropped here, so within this override only an exception from
    ''' EndUpload marks the node as failed.
    ''' </summary>
    Protected Overrides Sub EndTransfer(node As IPACTwareProjectNodeInt, result As IAsyncResult)
        node.EndUpload(result)
    End Sub

    Protected Overrides Sub OnTransferNode(node As IPACTwareProjectNode, success As Boolean, exception As Exception)
        ' Needs the global project to be a clsProject, because OnUploadNode is reached through
        ' that class and not through an interface.
        DirectCast(modGlobalVariables.PWBO.Project, clsProject).OnUploadNode(InvokeId, node, success, exception)
    End Sub
#End Region 'Upload

#Region "implements Language"
    Protected Overrides ReadOnly Property MsgStopId As Short
        Get
            Return MSG_STOP_UPLOAD
        End Get
    End Property

    Protected Overrides ReadOnly Property MsgStopNotPossibleId As Short
        Get
            Return MSG_STOP_UPLOAD_NOT_POSSIBLE
        End Get
    End Property

    Protected Overrides ReadOnly Property MsgProjectListActionErrorId As Short
        Get
            Return MSG_UPLOAD_PROJECTLIST_FAILED
        End Get
    End Property
#End Region
End Class
