' Represents a view in a catalog, defined by its name and the body in Sql. DropDDL yields a script
' that drops the dbo view only when sys.views has it. CreateDDL yields "create view", the name,
' "as" and the body. Recreate joins the two scripts and runs them as one call on the catalog. Each
' script ends with a go line.
Imports System.Text
Namespace Utility
    Public Class View
        Private mname As String
        Private mcatalog As Catalog

        Sub New(name As String, cat As Catalog)
            mname = name
            Catalog = cat
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return mname
            End Get
        End Property

        Property Catalog As Catalog
            Get
                Return mcatalog
            End Get
            Set(value As Catalog)
                mcatalog = value
            End Set
        End Property

        Private msql As String = Nothing
        Public Property Sql As String
            Set(value As String)
                msql = value
            End Set
            Get
                Return msql
            End Get
        End Property

        Public Sub Recreate()
            With New StringBuilder
                .AppendLine(DropDDL)
                .AppendLine(CreateDDL)
                Catalog.ExecuteNonQuery(.ToString, True)
            End With
        End Sub

        Public ReadOnly Property DropDDL As String
            Get
                With New StringBuilder
                    Dim quotedName As String = Name.QuoteName
                    ' Looks up the object id of the dbo-qualified quoted name, so a missing view
                    ' is not dropped.
                    .AppendLine("if exists (select * from sys.views where object_id = object_id('dbo." & quotedName & "'))")
                    .AppendLine("  drop view dbo." & quotedName)
                    .AppendLine("go")
                    Return .ToString
                End With
            End Get
        End Property

        Public ReadOnly Property CreateDDL As String
            Get
                Dim qname = Name.QuoteName
                With New StringBuilder
                    .AppendLine("create view " & qname)
                    .AppendLine("as")
                    ' Appended without a line break, so Sql should end with one for go to stand on
                    ' its own line. Example: Sql "select 1" yields "select 1go". A Nothing Sql
                    ' appends nothing.
                    .Append(Sql)
                    ' No line break follows here. Recreate's AppendLine supplies it.
                    .Append("go")
                    Return .ToString
                End With
            End Get
        End Property
    End Class
End Namespace
