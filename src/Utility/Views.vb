' Lists the views of one catalog. Add builds a View bound to this collection's catalog, without
' checking for an existing name. Item returns the first view whose name matches through CiEq, or
' Nothing when none does.
Namespace Utility
    Public Class Views
        Inherits UtilityCollectionBase

        Sub New(cat As Catalog)
            mcat = cat
        End Sub

        Private mcat As Catalog
        Public Property Catalog As Catalog
            Get
                Return mcat
            End Get
            Set(value As Catalog)
                mcat = value
            End Set
        End Property

        Public Function Add(name As String) As View
            Dim returnVal As New View(name, Catalog)
            List.Add(returnVal)
            Return returnVal
        End Function

        Default Public ReadOnly Property Item(name As String) As View
            Get
                For Each v As View In Me
                    If v.Name.CiEq(name) Then
                        Return v
                    End If
                Next
                Return Nothing
            End Get
        End Property
    End Class
End Namespace
