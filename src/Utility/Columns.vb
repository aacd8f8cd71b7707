' Holds an ordered list of Column objects on top of UtilityCollectionBase. The Add overloads that
' take a name build the Column with this collection's Table, so that Table should be set, usually
' through the constructor, before columns are added by name. Otherwise they carry no table and
' cannot render a default constraint. PrimaryKeys filters the same Column objects into a new
' collection, keeping list order.
Namespace Utility
    Public Class Columns
        Inherits UtilityCollectionBase
        Sub New()
            MyBase.New()
        End Sub

        Sub New(tbl As Table)
            Me.New()
            Me.Table = tbl
        End Sub

        Public ReadOnly Property PrimaryKeys As Columns
            Get
                ' The result is a fresh collection with no Table. It holds the same Column
                ' instances, so changes to them show in both collections.
                Dim l As New Columns
                For Each c As Column In Me
                    If c.IsPrimaryKey Then
                        l.Add(c)
                    End If
                Next
                Return l
            End Get
        End Property

        Public Default Property Item(ix As Integer) As Column
            Get
                Return CType(List(ix), Column)
            End Get
            Set(value As Column)
                List(ix) = value
            End Set
        End Property

        Private mtable As Table
        Public Property Table As Table
            Get
                Return mtable
            End Get
            Set(value As Table)
                mtable = value
            End Set
        End Property

        Public Overloads Function Add(col As Column) As Column
            ' There is no duplicate check, so the same column can be added twice and will render
            ' twice.
            List.Add(col)
            Return col
        End Function

        Public Overloads Function Add(name As String, type As String, NotNull As Boolean) As Column
            Return Add(New Column(name, type, NotNull, Table))
        End Function

        Public Overloads Function Add(name As String, type As String, NotNull As Boolean, defaultValue As String) As Column
            Return Add(New Column(name, type, NotNull, defaultValue, Table))
        End Function

        Public Overloads Function Add(name As String, type As String, NotNull As Boolean, size As Integer) As Column
            Return Add(New Column(name, type, NotNull, size, Table))
        End Function

        Public Overloads Function Add(name As String, type As String, NotNull As Boolean, size As Integer, defaultValue As String) As Column
            ' Builds the column directly instead of going through Add(col), which has the same
            ' effect.
            Dim returnVal As New Column(name, type, NotNull, size, defaultValue, Table)
            List.Add(returnVal)
            Return returnVal
        End Function

    End Class
End Namespace
