' Stand-in for the interface library PWID: the exceptions the kernel raises and catches.
Namespace Exceptions

    Public Class PACTwareException
        Inherits Exception
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>The user cancelled the action.</summary>
    Public Class PACTwareExceptionUserCancel
        Inherits PACTwareException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>The message is meant for the user as it stands.</summary>
    Public Class PACTwareExceptionUserMessage
        Inherits PACTwareException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>A listener of a valid event vetoed the action.</summary>
    Public Class PACTwareExceptionValidCancel
        Inherits PACTwareException
        Public Sub New()
            MyBase.New("Cancelled by a valid event")
        End Sub
    End Class

End Namespace
