Namespace Utility
    ''' <summary>
    ''' Something with a size on disk; refresh recomputes a cached size.
    ''' </summary>
    Public Interface ISizable
        Function Length(Optional ByVal refresh As Boolean = False) As Long
        Function Kilobytes(Optional ByVal refresh As Boolean = False) As Double
        Function Megabytes(Optional ByVal refresh As Boolean = False) As Double
        Function Gigabytes(Optional ByVal refresh As Boolean = False) As Double
        Function Terabytes(Optional ByVal refresh As Boolean = False) As Double
    End Interface

    ''' <summary>
    ''' Something that copies itself to a file or folder and tells of each copy.
    ''' </summary>
    Public Interface ICopyable
        Inherits ISizable
        Event AfterCopy(ByVal src As FileSystemObject, ByVal dst As FileSystemObject)
        Sub CopyTo(ByVal fso As FileSystemObject)
        Sub CopyTo(ByVal fso As FileSystemObject, ByVal overwrite As Boolean)
        Function Exists(Optional ByVal refresh As Boolean = False) As Boolean
    End Interface

    ''' <summary>
    ''' Something that checks its own rules before it acts; each broken rule is a message.
    ''' </summary>
    Public Interface IBreakable
        ReadOnly Property BrokenRules() As ArrayList
        ReadOnly Property IsValid() As Boolean
    End Interface
End Namespace
