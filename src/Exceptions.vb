Namespace Utility
''' <summary>
''' Exception is used to give information to user that needs no attention of developer.
''' </summary>
Public Class InformationalException
    Inherits Exception
    ''' <summary>
    ''' These constructors mirror Exception's own three. None adds state, so only the type tells
    ''' these exceptions apart.
    ''' </summary>
    Public Sub New()
        MyBase.new()
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

''' <summary>
''' Exceptions of this type indicate a state from which the application cannot
''' recover. the exception is built purposefully to throw to the top of
''' application stack.
''' </summary>
Public Class TerminalException
    Inherits Exception
    Public Sub New()
        MyBase.new()
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

''' <summary>
''' Same shape as the classes above. Catch it by type, since it carries nothing beyond message
''' and inner exception.
''' </summary>
Public Class CancelException
    Inherits Exception
    Public Sub New()
        MyBase.new()
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
End Namespace
