' Stand-in for the frame program's part "database" (for the kernel's tests and example): no
' file is written; it raises the project events and keeps the kernel's transactions.

''' <summary>
''' Raises UpdatedEvent, BeforeSaveEvent and AfterSaveEvent when the frame opens or saves a
''' project name, and keeps the transactions the kernel opens and ends.
''' </summary>
Public Class clsDatabase
    Implements IPACTwareDatabase
    Implements IPACTwareDatabaseInt

#Region "Fields"
    Private ReadOnly m_Lock As New Object
    Private ReadOnly m_Open As New List(Of String)
    Private ReadOnly m_Ended As New List(Of KeyValuePair(Of String, Boolean))
#End Region

#Region "IPACTwareDatabase"
    Public Event UpdatedEvent As EventHandler(Of PACTwareEventActionProjectArgs) Implements IPACTwareDatabase.UpdatedEvent
    Public Event BeforeSaveEvent As EventHandler(Of PACTwareEventBaseArgs) Implements IPACTwareDatabase.BeforeSaveEvent
    Public Event AfterSaveEvent As EventHandler(Of PACTwareEventActionProjectArgs) Implements IPACTwareDatabase.AfterSaveEvent
#End Region

#Region "Open and save"
    ''' <summary>The frame opened the project name: raises UpdatedEvent.</summary>
    Public Sub Open(ByVal name As String)
        RaiseEvent UpdatedEvent(Me, New PACTwareEventActionProjectArgs("", True, Nothing, name))
    End Sub

    ''' <summary>The frame saves the project name: raises BeforeSaveEvent, then AfterSaveEvent.</summary>
    Public Sub Save(ByVal name As String, ByVal success As Boolean)
        RaiseEvent BeforeSaveEvent(Me, New PACTwareEventBaseArgs)
        RaiseEvent AfterSaveEvent(Me, New PACTwareEventActionProjectArgs("", success, Nothing, name))
    End Sub
#End Region

#Region "IPACTwareDatabaseInt"
    ''' <summary>Opens a transaction and returns its new id.</summary>
    Public Function BeginTransaction() As String Implements IPACTwareDatabaseInt.BeginTransaction
        Dim id As String = clsGuid.GetGuid(False)
        SyncLock m_Lock
            m_Open.Add(id)
        End SyncLock
        Return id
    End Function

    ''' <summary>Ends the transaction and records its id and success.</summary>
    Public Sub EndTransaction(ByVal transid As String, ByVal success As Boolean) Implements IPACTwareDatabaseInt.EndTransaction
        SyncLock m_Lock
            m_Open.Remove(transid)
            m_Ended.Add(New KeyValuePair(Of String, Boolean)(transid, success))
        End SyncLock
    End Sub

    ''' <summary>The ids of the transactions still open (a copy).</summary>
    Public ReadOnly Property OpenTransactions As List(Of String)
        Get
            SyncLock m_Lock
                Return New List(Of String)(m_Open)
            End SyncLock
        End Get
    End Property

    ''' <summary>The ended transactions in order: id and success (a copy).</summary>
    Public ReadOnly Property EndedTransactions As List(Of KeyValuePair(Of String, Boolean))
        Get
            SyncLock m_Lock
                Return New List(Of KeyValuePair(Of String, Boolean))(m_Ended)
            End SyncLock
        End Get
    End Property
#End Region

End Class
