' Describes a table by name, owning catalog and columns, and produces its CREATE TABLE script.
' Columns is created on first access and bound to this table, so columns added by name can name
' their default constraints after it. CREATE_TABLE writes every column clause from
' Column.ToString. When any column is flagged as a primary key, it adds a clustered primary key
' constraint named PK_ plus the table name, listing those columns in order. Both the table and the
' key are placed on the primary filegroup.
Imports BELVONO.MMUpdateFix.Utility
Namespace Utility
    Public Class Table
        Sub New(name As String)
            mName = name
        End Sub

        Sub New(name As String, cat As Catalog)
            Me.New(name)
            mCatalog = cat
        End Sub

        Private mName As String
        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                mName = value
            End Set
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

        Private mcolumns As Columns = Nothing
        Public Property Columns As Columns
            Get
                If mcolumns Is Nothing Then
                    ' Built lazily with this table as owner. Assigning a Columns from elsewhere
                    ' keeps whatever Table it carries.
                    mcolumns = New Columns(Me)
                End If
                Return mcolumns
            End Get
            Set(value As Columns)
                mcolumns = value
            End Set
        End Property

        Public ReadOnly Property CREATE_TABLE As String
            Get
                Dim returnVal As String = "create table " & Name.QuoteName & "(" & vbCrLf
                Dim pkName As String
                Dim PrimaryKeys As Columns = Me.Columns.PrimaryKeys
                ' Each column clause is followed by a comma and a line break.
                For Each col As Column In Me.Columns
                    returnVal &= vbTab & col.ToString & "," & vbCrLf
                Next
                If PrimaryKeys.Count > 0 Then
                    pkName = ("PK_" & Name).QuoteName
                    returnVal &= (vbTab & "constraint " & pkName & " primary key clustered(" & vbCrLf)
                    ' Key columns keep collection order, with a comma after all but the last.
                    ' Example: keys Id and Code give quoted Id "asc," and then quoted Code "asc".
                    For i As Integer = 0 To PrimaryKeys.Count - 1
                        Dim c As Column = PrimaryKeys(i)
                        returnVal &= vbTab & vbTab & c.Name.QuoteName & " asc"
                        If i + 1 < PrimaryKeys.Count Then
                            returnVal &= ","
                        End If
                        returnVal &= vbCrLf
                    Next
                    returnVal &= vbTab & ") with (pad_index  = off," & vbCrLf
                    returnVal &= vbTab & vbTab & "statistics_norecompute  = off," & vbCrLf
                    returnVal &= vbTab & vbTab & "ignore_dup_key = off," & vbCrLf
                    returnVal &= vbTab & vbTab & "allow_row_locks  = on," & vbCrLf
                    returnVal &= vbTab & vbTab & "allow_page_locks  = on) on [primary]" & vbCrLf
                End If
                returnVal &= ") on [primary]"
                Return returnVal
            End Get
        End Property
    End Class

End Namespace
