' Holds the catalogs of one server instance and pushes execution settings to every catalog
' currently in the list.
Namespace Utility
    Public Class Catalogs
        Inherits UtilityCollectionBase

        Private mInstance As Instance = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal inst As Instance)
            mInstance = inst
        End Sub

        ''' <summary>
        ''' Applies only to catalogs already in the list; catalogs added later keep their own
        ''' setting.
        ''' </summary>
        Public WriteOnly Property UserTypeForExecute() As Nullable(Of UserType)
            Set(ByVal value As Nullable(Of UserType))
                Dim cat As Catalog
                For Each cat In Me
                    cat.UserTypeForExecute = value
                Next
            End Set
        End Property

        Public Property Instance() As Instance
            Get
                Return mInstance
            End Get
            Set(ByVal value As Instance)
                mInstance = value
            End Set
        End Property

        Public WriteOnly Property RetryFailedConnections() As Boolean
            Set(ByVal value As Boolean)
                Dim c As Catalog
                For Each c In Me
                    c.RetryFailedConnections = value
                Next
            End Set
        End Property

        ''' <summary>
        ''' When create is True the catalog is created first, so if Create throws it is never added;
        ''' the same object is returned.
        ''' </summary>
        Public Function Add(ByVal cat As Catalog, ByVal create As Boolean) As Catalog
            If create Then cat.Create()
            MyBase.List.Add(cat)
            Return cat
        End Function

        Public Function Add(ByVal cat As Catalog) As Catalog
            Return Add(cat, False)
        End Function

    End Class

End Namespace
