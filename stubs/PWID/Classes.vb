' Stand-in for the interface library PWID: the protocol a catalogue node requires or supports.
Namespace Classes

    Public Class PACTwareProtocol
        Private m_Id As String

        Public Sub New(ByVal id As String)
            m_Id = id
        End Sub

        Public ReadOnly Property Id As String
            Get
                Return m_Id
            End Get
        End Property
    End Class

End Namespace
