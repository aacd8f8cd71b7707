' Lists the tables of one catalog. Adding by name builds a Table bound to this collection's
' catalog. Adding an existing Table can first run its CREATE_TABLE script on the catalog. Item
' finds a table by name case-insensitively and returns the first match, or Nothing when none
' matches.
Namespace Utility
    Public Class Tables
        Inherits UtilityCollectionBase
        Sub New(cat As Catalog)
            mCatalog = cat
        End Sub

        ''' <summary>
        ''' Without create, the table is only listed and nothing runs against the database.
        ''' </summary>
        Public Overloads Function Add(tbl As Table) As Table
            Return Add(tbl, False)
        End Function

        ''' <summary>
        ''' With create, the CREATE TABLE script runs before the table joins the list, so a failing
        ''' script leaves the collection unchanged.
        ''' </summary>
        Public Overloads Function Add(tbl As Table, create As Boolean) As Table
            If create Then Catalog.ExecuteNonQuery(tbl.CREATE_TABLE, True)
            List.Add(tbl)
            Return tbl
        End Function

        Public Overloads Function Add(name As String) As Table
            ' There is no check for an existing name, so duplicates are possible and Item returns
            ' the first.
            Dim returnVal As New Table(name, Me.Catalog)
            List.Add(returnVal)
            Return returnVal
        End Function

        Public Default ReadOnly Property Item(name As String) As Table
            Get
                For Each t As Table In Me

                    ' A Nothing name throws here.
                    If t.Name.ToLower = name.ToLower Then
                        Return t
                    End If
                Next
                Return Nothing
            End Get
        End Property
        Private mCatalog As Catalog
        Public Property Catalog As Catalog
            Get
                Return mCatalog
            End Get
            Set(value As Catalog)
                mCatalog = value
            End Set
        End Property
    End Class
End Namespace
