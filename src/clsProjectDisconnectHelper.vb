' SKELETON — replaced by the real class (issue 8).
Friend Class clsProjectDisconnectHelper
    Friend Shared Sub FactoryStart(idlist As String(), invokeid As String, verbose As Boolean, result As PWUtil5.AsyncResult(Of Boolean), singlenodeflag As Boolean)
        result.SetAsCompleted(New NotImplementedException, False)
    End Sub
End Class
