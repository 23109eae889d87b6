' Stand-in for the utility library PWUtil5: the base classes of the kernel's objects.

''' <summary>
''' Disposable base: a derived class releases its parts in Dispose(disposing) and returns whether
''' it did; Dispose() calls it once.
''' </summary>
Public Class clsBase
    Implements IDisposable

    Private m_Disposed As Boolean = False

    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return m_Disposed
        End Get
    End Property

    Protected Overridable Function Dispose(ByVal disposing As Boolean) As Boolean
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_Disposed Then
            m_Disposed = Dispose(True)
        End If
    End Sub
End Class

''' <summary>
''' Base of the kernel's objects that the frame may see: each has an id of its own.
''' </summary>
Public Class clsPWBase
    Inherits clsBase
    Implements IPACTwareDescriptor

    Private ReadOnly m_Id As String = clsGuid.GetGuid(True)

    Public Overridable ReadOnly Property Id As String Implements IPACTwareDescriptor.Id
        Get
            Return m_Id
        End Get
    End Property
End Class
