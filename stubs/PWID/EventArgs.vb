' Stand-in for the interface library PWID: the event arguments of the kernel's events.
Imports PWID.Interfaces

Namespace EventArgs

    Public Class PACTwareEventBaseArgs
        Inherits System.EventArgs
    End Class

    ''' <summary>A valid event: a listener vetoes by setting Cancel.</summary>
    Public Class PACTwareEventCancelBaseArgs
        Inherits System.ComponentModel.CancelEventArgs
        Private m_InvokeId As String

        Public Sub New(ByVal invokeid As String)
            m_InvokeId = invokeid
        End Sub

        Public ReadOnly Property InvokeId As String
            Get
                Return m_InvokeId
            End Get
        End Property
    End Class

    Public Class PACTwareEventCancelProjectNodeArgs
        Inherits PACTwareEventCancelBaseArgs
        Private m_Node As IPACTwareProjectNode

        Public Sub New(ByVal invokeid As String, ByVal node As IPACTwareProjectNode)
            MyBase.New(invokeid)
            m_Node = node
        End Sub

        Public ReadOnly Property ProjectNode As IPACTwareProjectNode
            Get
                Return m_Node
            End Get
        End Property
    End Class

    Public Class PACTwareEventAddPlantNodeValidArgs
        Inherits PACTwareEventCancelBaseArgs

        Public Sub New(ByVal invokeid As String, ByVal parent As IPACTwarePlantNode, ByVal previous As IPACTwarePlantNode, ByVal caption As String, ByVal icon As System.Drawing.Icon, ByVal projnode As IPACTwareProjectNode)
            MyBase.New(invokeid)
        End Sub
    End Class

    Public Class PACTwareEventRemovePlantNodeValidArgs
        Inherits PACTwareEventCancelBaseArgs
        Private m_Node As IPACTwarePlantNode

        Public Sub New(ByVal invokeid As String, ByVal node As IPACTwarePlantNode)
            MyBase.New(invokeid)
            m_Node = node
        End Sub

        Public ReadOnly Property PlantNode As IPACTwarePlantNode
            Get
                Return m_Node
            End Get
        End Property
    End Class

    ''' <summary>The outcome of an action: its invoke id, success and the exception, if any.</summary>
    Public Class PACTwareEventActionBaseArgs
        Inherits PACTwareEventBaseArgs
        Private m_InvokeId As String
        Private m_Success As Boolean

        Public Sub New(ByVal invokeid As String, ByVal success As Boolean, ByVal exception As Exception)
            m_InvokeId = invokeid
            m_Success = success
        End Sub

        Public ReadOnly Property InvokeId As String
            Get
                Return m_InvokeId
            End Get
        End Property

        Public ReadOnly Property Success As Boolean
            Get
                Return m_Success
            End Get
        End Property
    End Class

    Public Class PACTwareEventActionPersistentDataArgs
        Inherits PACTwareEventActionBaseArgs
        Private m_Data As String

        Public Sub New(ByVal invokeid As String, ByVal success As Boolean, ByVal exception As Exception, ByVal data As String)
            MyBase.New(invokeid, success, exception)
            m_Data = data
        End Sub

        Public ReadOnly Property Data As String
            Get
                Return m_Data
            End Get
        End Property
    End Class

    Public Class PACTwareEventActionProjectNodeArgs
        Inherits PACTwareEventActionBaseArgs
        Private m_Node As IPACTwareProjectNode

        Public Sub New(ByVal invokeid As String, ByVal success As Boolean, ByVal exception As Exception, ByVal node As IPACTwareProjectNode)
            MyBase.New(invokeid, success, exception)
            m_Node = node
        End Sub

        Public ReadOnly Property ProjectNode As IPACTwareProjectNode
            Get
                Return m_Node
            End Get
        End Property
    End Class

    Public Class PACTwareEventActionMoveProjectNodeArgs
        Inherits PACTwareEventActionProjectNodeArgs
        Private m_OldParent As IPACTwareProjectNode
        Private m_NewParent As IPACTwareProjectNode

        Public Sub New(ByVal invokeid As String, ByVal success As Boolean, ByVal exception As Exception, ByVal node As IPACTwareProjectNode, ByVal oldparent As IPACTwareProjectNode, ByVal newparent As IPACTwareProjectNode)
            MyBase.New(invokeid, success, exception, node)
            m_OldParent = oldparent
            m_NewParent = newparent
        End Sub

        Public ReadOnly Property OldParent As IPACTwareProjectNode
            Get
                Return m_OldParent
            End Get
        End Property

        Public ReadOnly Property NewParent As IPACTwareProjectNode
            Get
                Return m_NewParent
            End Get
        End Property
    End Class

    Public Class PACTwareEventActionClipboardNodeArgs
        Inherits PACTwareEventActionBaseArgs
        Private m_Node As IPACTwareClipboardNode

        Public Sub New(ByVal invokeid As String, ByVal success As Boolean, ByVal exception As Exception, ByVal node As IPACTwareClipboardNode)
            MyBase.New(invokeid, success, exception)
            m_Node = node
        End Sub

        Public ReadOnly Property ClipboardNode As IPACTwareClipboardNode
            Get
                Return m_Node
            End Get
        End Property
    End Class

    Public Class PACTwareEventActionPlantNodeArgs
        Inherits PACTwareEventActionBaseArgs
        Private m_Node As IPACTwarePlantNode

        Public Sub New(ByVal invokeid As String, ByVal success As Boolean, ByVal exception As Exception, ByVal node As IPACTwarePlantNode)
            MyBase.New(invokeid, success, exception)
            m_Node = node
        End Sub

        Public ReadOnly Property PlantNode As IPACTwarePlantNode
            Get
                Return m_Node
            End Get
        End Property
    End Class

    ''' <summary>A project name the database opened or saved.</summary>
    Public Class PACTwareEventActionProjectArgs
        Inherits PACTwareEventActionBaseArgs
        Private m_Name As String

        Public Sub New(ByVal invokeid As String, ByVal success As Boolean, ByVal exception As Exception, ByVal name As String)
            MyBase.New(invokeid, success, exception)
            m_Name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property
    End Class

    ''' <summary>A device object created or deleted a project node.</summary>
    Public Class PACTwareEventProjectNodeArgs
        Inherits PACTwareEventBaseArgs
        Private m_Node As IPACTwareProjectNode

        Public Sub New(ByVal node As IPACTwareProjectNode)
            m_Node = node
        End Sub

        Public ReadOnly Property ProjectNode As IPACTwareProjectNode
            Get
                Return m_Node
            End Get
        End Property
    End Class

    Public Class PACTwareEventWindowArgs
        Inherits PACTwareEventBaseArgs
        Private m_Window As IPACTwareWindow

        Public Sub New(ByVal window As IPACTwareWindow)
            m_Window = window
        End Sub

        Public ReadOnly Property Window As IPACTwareWindow
            Get
                Return m_Window
            End Get
        End Property
    End Class

End Namespace
