' Describes one column of a table definition and renders it, through ToString, as a column clause
' of a CREATE TABLE script. The constructors chain to the four-argument one, which sets name,
' type, nullability and owning table, and then add a size, a default or both. The default
' constraint name is built from the owning table's name, so a column with a default needs a Table
' before ToString is called. Reading Default before one is set throws.
Namespace Utility
    Public Class Column
        ''' <summary>
        ''' A Size equal to this value renders as "(max)" rather than a number. Example: Size 0
        ''' gives "(max)" and Size 50 gives "(50)".
        ''' </summary>
        Public Const MAX As Integer = 0
        Sub New(name As String, type As String, NotNull As Boolean, tbl As Table)
            mname = name
            mtype = type
            mnotNull = NotNull
            ' A new column starts without a default. Only setting Default clears NoDefault.
            mnoDefault = True
            Table = tbl

        End Sub

        Sub New(name As String, type As String, NotNull As Boolean, size As Integer, tbl As Table)
            Me.New(name, type, NotNull, tbl)
            msize = size
        End Sub

        Sub New(name As String, type As String, NotNull As Boolean, defaultValue As String, tbl As Table)
            Me.New(name, type, NotNull, tbl)
            ' Assigning through the property rather than the field also clears NoDefault, so the
            ' default appears in ToString.
            Me.Default = defaultValue
        End Sub

        Sub New(name As String, type As String, NotNull As Boolean, size As Integer, defaultValue As String, tbl As Table)
            Me.New(name, type, NotNull, size, tbl)
            Me.Default = defaultValue
        End Sub

        Private misPrimaryKey As Boolean
        Public Property IsPrimaryKey As Boolean
            Get
                Return misPrimaryKey
            End Get
            Set(value As Boolean)
                misPrimaryKey = value
            End Set
        End Property

        Private mname As String
        Public Property Name As String
            Get
                Return mname
            End Get
            Set(value As String)
                mname = value
            End Set
        End Property

        Private mtype As String = Nothing
        Public Property Type As String
            Get
                Return mtype
            End Get
            Set(value As String)
                mtype = value
            End Set
        End Property

        Private mnotNull As Boolean
        Public Property NotNull As Boolean
            Get
                Return mnotNull
            End Get
            Set(value As Boolean)
                mnotNull = value
            End Set
        End Property

        Private msize As Integer? = Nothing
        Public Property Size As Integer?
            Get
                Return msize
            End Get
            Set(value As Integer?)
                msize = value
            End Set
        End Property

        Private mdefault As String
        Public Property [Default] As String
            Get
                If (NoDefault) Then
                    ' Check NoDefault before reading, as ToString does. Setting NoDefault back to
                    ' True hides a stored default without erasing it.
                    Throw New Exception("No default has been set.")
                Else
                    Return mdefault
                End If
            End Get
            Set(value As String)
                mdefault = value
                NoDefault = False
            End Set
        End Property

        Private mnoDefault As Boolean = True
        Public Property NoDefault As Boolean
            Get
                Return mnoDefault
            End Get
            Set(value As Boolean)
                mnoDefault = value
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

        Public Overrides Function ToString() As String
            Dim defaultConstraint As String
            Dim returnVal As String
            ' Assembles name, type, optional size, "not null" and a default constraint in that
            ' order. Example: column Code of table T, varchar, Size 10, NotNull, Default "'x'"
            ' gives the quoted name, the quoted type, "(10) not null constraint", the quoted
            ' DF_T_Code and "default 'x'".
            returnVal = Name.QuoteName
            returnVal &= " " & Type.QuoteName
            If (Size IsNot Nothing) Then
                ' Only reached when Size has a value, so the comparison with MAX is never against
                ' Nothing.
                returnVal &= ("(" & IIf(Size = MAX, "max", Size) & ")")
            End If
            If (NotNull) Then
                returnVal &= " not null"
            End If
            If (Not NoDefault) Then
                ' The constraint name is DF_, the table name, an underscore and the column name. A
                ' column with a default but no Table fails here.
                defaultConstraint = ("DF_" & Me.Table.Name & "_" & Name).QuoteName
                ' Default is inserted as raw SQL, so a string default must carry its own quotes.
                returnVal &= " constraint " & defaultConstraint & " default " & [Default]
            End If
            Return returnVal
        End Function

    End Class
End Namespace
