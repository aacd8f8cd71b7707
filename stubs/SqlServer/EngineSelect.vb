' Part of the SQL Server stand-in (stubs/SqlServer): SELECT over the catalog views, standing in for
' SQL Server's query processor and its system views (sys.databases, sysfiles, ...).

Partial Public Class Engine

    ''' <summary>One table of a FROM clause, with its rows.</summary>
    Private Class Source
        Public Parts As List(Of String)
        Public TableAlias As String
        Public Table As ResultSet

        ''' <summary>Whether a column's qualifier names this table: its alias if it has one, else its name.</summary>
        Public Function Matches(qualifier As String) As Boolean
            If TableAlias IsNot Nothing Then Return Same(TableAlias, qualifier)
            Return Same(Parts.Last, qualifier) OrElse Same(String.Join(".", Parts), qualifier)
        End Function
    End Class

    ''' <summary>
    ''' SELECT [DISTINCT] items [FROM t [alias] [JOIN t [alias] ON a = b ...]] [WHERE a = b [AND ...]].
    ''' Joins are nested loops over the tables' rows; count(*) makes one row of the rows that pass.
    ''' </summary>
    Private Function RunSelect(s As SelectStatement) As ResultSet
        Dim sources As New List(Of Source)
        For Each ref As SourceRef In s.Sources
            sources.Add(New Source With {.Parts = ref.Parts, .TableAlias = ref.TableAlias, .Table = OpenTable(ref.Parts)})
        Next
        Dim combos As New List(Of Object()())
        If sources.Count = 0 Then
            combos.Add(New Object()() {})
        Else
            For Each r As Object() In sources(0).Table.Rows
                combos.Add(New Object()() {r})
            Next
        End If
        For j As Integer = 1 To sources.Count - 1
            Dim conditions As List(Of SqlCondition) = BindConditions(s.Sources(j).JoinOn, sources, j + 1)
            Dim joined As New List(Of Object()())
            For Each c As Object()() In combos
                For Each r As Object() In sources(j).Table.Rows
                    Dim combo As Object()() = c.Concat({r}).ToArray
                    If conditions.All(Function(x) Holds(x, combo)) Then joined.Add(combo)
                Next
            Next
            combos = joined
        Next
        Dim where As List(Of SqlCondition) = BindConditions(s.Where, sources, sources.Count)
        combos = combos.Where(Function(c) where.All(Function(x) Holds(x, c))).ToList

        Dim rs As New ResultSet
        Dim values As New List(Of SqlExpr)
        For Each item As SelectItem In s.Items
            If item.Star Then
                If sources.Count = 0 Then Throw New SqlError(263, "Must specify table to select from.")
                For i As Integer = 0 To sources.Count - 1
                    For k As Integer = 0 To sources(i).Table.Columns.Count - 1
                        Dim col As ResultColumn = sources(i).Table.Columns(k)
                        values.Add(New BoundColumn With {.Source = i, .Index = k, .Type = col.Type})
                        rs.Columns.Add(New ResultColumn(col.Name, col.Type))
                    Next
                Next
            Else
                Dim e As SqlExpr = Bind(item.Value, sources, sources.Count)
                values.Add(e)
                Dim name As String = If(item.ColumnAlias, If(TypeOf item.Value Is ColumnExpr, CType(item.Value, ColumnExpr).Name, ""))
                rs.Columns.Add(New ResultColumn(name, TypeOfValue(e)))
            End If
        Next

        If values.Any(Function(e) TypeOf e Is CountExpr) Then
            Dim loose As SelectItem = s.Items.FirstOrDefault(Function(i) i.Star OrElse HasColumn(i.Value))
            If loose IsNot Nothing Then
                Dim name As String = If(loose.Star, "*", CType(loose.Value, ColumnExpr).Qualifier & "." & CType(loose.Value, ColumnExpr).Name)
                Throw New SqlError(8120, "Column '" & name.TrimStart("."c) & "' is invalid in the select list because it is not contained in either an aggregate function or the GROUP BY clause.")
            End If
            rs.Rows.Add(values.Select(Function(e) If(TypeOf e Is CountExpr, combos.Count, Evaluate(e, Nothing))).ToArray)
            Return rs
        End If
        Dim seen As New HashSet(Of String)
        For Each c As Object()() In combos
            Dim row As Object() = values.Select(Function(e) Evaluate(e, c)).ToArray
            ' DISTINCT compares as the server's case-insensitive collation does.
            If s.Distinct AndAlso Not seen.Add(String.Join(ChrW(0), row.Select(Function(v) If(v Is Nothing, ChrW(1), v.ToString.TrimEnd.ToUpperInvariant)))) Then Continue For
            rs.Rows.Add(row)
        Next
        Return rs
    End Function

    Private Shared Function HasColumn(e As SqlExpr) As Boolean
        If TypeOf e Is ColumnExpr Then Return True
        If TypeOf e Is FunctionExpr Then Return CType(e, FunctionExpr).Args.Any(AddressOf HasColumn)
        Return False
    End Function

    Private Function BindConditions(list As List(Of SqlCondition), sources As List(Of Source), count As Integer) As List(Of SqlCondition)
        Return list.Select(Function(c) New SqlCondition With {.Left = Bind(c.Left, sources, count), .Right = Bind(c.Right, sources, count)}).ToList
    End Function

    ''' <summary>
    ''' Resolves columns against the first count tables, variables to their values; checks
    ''' function names.
    ''' </summary>
    Private Function Bind(e As SqlExpr, sources As List(Of Source), count As Integer) As SqlExpr
        If TypeOf e Is VariableExpr Then Return New LiteralExpr(VariableValue(CType(e, VariableExpr).Name))
        If TypeOf e Is ColumnExpr Then Return BindColumn(e, sources, count)
        If TypeOf e Is FunctionExpr Then
            Dim f As FunctionExpr = e
            ' Only serverproperty is accepted here, and any other function name fails with error
            ' 195; SQL Server recognizes many more built-in functions.
            If Not Same(f.Name, "serverproperty") Then Throw New SqlError(195, "'" & f.Name & "' is not a recognized built-in function name.", 15, 1)
            If f.Args.Count <> 1 Then Throw New SqlError(174, "The serverproperty function requires 1 argument(s).", 15, 1)
            Dim b As New FunctionExpr With {.Name = f.Name}
            b.Args.Add(Bind(f.Args(0), sources, count))
            Return b
        End If
        Return e
    End Function

    Private Function BindColumn(c As ColumnExpr, sources As List(Of Source), count As Integer) As BoundColumn
        Dim found As BoundColumn = Nothing
        Dim qualified As Boolean = False
        For i As Integer = 0 To count - 1
            If c.Qualifier <> "" Then
                If Not sources(i).Matches(c.Qualifier) Then Continue For
                qualified = True
            End If
            Dim k As Integer = sources(i).Table.Columns.FindIndex(Function(x) Same(x.Name, c.Name))
            If k < 0 Then Continue For
            If found IsNot Nothing Then Throw New SqlError(209, "Ambiguous column name '" & c.Name & "'.")
            found = New BoundColumn With {.Source = i, .Index = k, .Type = sources(i).Table.Columns(k).Type}
        Next
        If c.Qualifier <> "" AndAlso Not qualified Then
            Throw New SqlError(4104, "The multi-part identifier """ & c.Qualifier & "." & c.Name & """ could not be bound.")
        End If
        If found Is Nothing Then Throw New SqlError(207, "Invalid column name '" & c.Name & "'.")
        Return found
    End Function

    ''' <summary>A parameter of sp_executesql, or @@SERVICENAME / @@SERVERNAME.</summary>
    Private Function VariableValue(name As String) As Object
        If Same(name, "@@servicename") Then Return mInstanceName
        If Same(name, "@@servername") Then Return Environment.MachineName & "\" & mInstanceName
        If params IsNot Nothing AndAlso Not name.StartsWith("@@") Then
            For Each p As KeyValuePair(Of String, Object) In params
                If Not Same(p.Key, name) Then Continue For
                If TypeOf p.Value Is DBNull Then Return Nothing
                If TypeOf p.Value Is Byte OrElse TypeOf p.Value Is Short OrElse TypeOf p.Value Is Boolean Then Return CInt(p.Value) And &HFFFF
                Return p.Value
            Next
        End If
        Throw New SqlError(137, "Must declare the scalar variable """ & name & """.", 15, 1)
    End Function

    Private Function Evaluate(e As SqlExpr, combo As Object()()) As Object
        If TypeOf e Is LiteralExpr Then Return CType(e, LiteralExpr).Value
        If TypeOf e Is BoundColumn Then Return combo(CType(e, BoundColumn).Source)(CType(e, BoundColumn).Index)
        If TypeOf e Is FunctionExpr Then Return ServerProperty(Evaluate(CType(e, FunctionExpr).Args(0), combo))
        Return Nothing
    End Function

    Private Shared Function TypeOfValue(e As SqlExpr) As Type
        If TypeOf e Is BoundColumn Then Return CType(e, BoundColumn).Type
        If TypeOf e Is LiteralExpr Then
            Dim v As Object = CType(e, LiteralExpr).Value
            If v Is Nothing OrElse TypeOf v Is Integer Then Return GetType(Integer)
            If TypeOf v Is Long Then Return GetType(Long)
        End If
        If TypeOf e Is CountExpr Then Return GetType(Integer)
        Return GetType(String)
    End Function

    ''' <summary>a = b: NULL equals nothing; a number against text converts the text; text compares ignoring case and trailing blanks.</summary>
    Private Function Holds(c As SqlCondition, combo As Object()()) As Boolean
        Dim a As Object = Evaluate(c.Left, combo), b As Object = Evaluate(c.Right, combo)
        If a Is Nothing OrElse b Is Nothing Then Return False
        If TypeOf a Is String AndAlso TypeOf b Is String Then Return Same(CStr(a).TrimEnd, CStr(b).TrimEnd)
        Return ToNumber(a) = ToNumber(b)
    End Function

    Private Shared Function ToNumber(v As Object) As Long
        Dim n As Long
        If TypeOf v Is String AndAlso Not Long.TryParse(CStr(v).Trim, n) Then
            Throw New SqlError(245, "Conversion failed when converting the nvarchar value '" & v & "' to data type int.")
        End If
        Return CLng(v)
    End Function

    Private Function ServerProperty(name As Object) As Object
        Select Case CStr(name).ToLower
            Case "edition" : Return edition
            Case "productversion" : Return mProductVersion
            ' ProductLevel is always RTM here, whereas SQL Server reports the level actually
            ' installed, such as an SPn or CTPn value.
            Case "productlevel" : Return "RTM"
            Case "instancename" : Return mInstanceName
            Case "machinename" : Return Environment.MachineName
            Case "servername" : Return Environment.MachineName & "\" & mInstanceName
            Case "collation" : Return serverCollation
        End Select
        Return Nothing
    End Function

    ' ---- The tables a SELECT reads ----

    ''' <summary>
    ''' The rows of [database.][schema.]name: sys.* catalog views, the sysdatabases, sysfiles and
    ''' syslogins compatibility views, or a table created in the database (which has no rows).
    ''' </summary>
    Private Function OpenTable(parts As List(Of String)) As ResultSet
        Dim written As String = String.Join(".", parts)
        Dim name As String = parts.Last.ToLower
        Dim schema As String = If(parts.Count >= 2, parts(parts.Count - 2).ToLower, "")
        Dim db As DatabaseInfo = If(parts.Count >= 3, FindDatabase(parts(parts.Count - 3)), CurrentDatabase())
        If db Is Nothing OrElse parts.Count > 3 Then Throw New SqlError(208, "Invalid object name '" & written & "'.")
        If schema = "sys" Then
            Select Case name
                Case "databases" : Return DatabasesView()
                Case "database_files" : Return DatabaseFilesView(db)
                Case "database_principals" : Return PrincipalsView(db)
                Case "database_role_members" : Return RoleMembersView(db)
                Case "tables" : Return TablesView(db)
                Case "schemas" : Return SchemasView()
                Case "server_principals" : Return ServerPrincipalsView()
            End Select
        End If
        If schema = "sys" OrElse schema = "dbo" OrElse schema = "" Then
            Select Case name
                Case "sysdatabases" : Return SysDatabasesView()
                Case "sysfiles" : Return SysFilesView(db)
                Case "syslogins" : Return SysLoginsView()
            End Select
        End If
        If schema = "" Then schema = "dbo"
        Dim t As TableInfo = db.Tables.FirstOrDefault(Function(x) Same(x.Schema, schema) AndAlso Same(x.Name, name))
        If t Is Nothing Then Throw New SqlError(208, "Invalid object name '" & written & "'.")
        Dim rs As New ResultSet
        For Each c As String() In t.Columns
            rs.Columns.Add(New ResultColumn(c(0), If(c(1).ToLower.StartsWith("int"), GetType(Integer), If(c(1).ToLower.StartsWith("bigint"), GetType(Long), GetType(String)))))
        Next
        ' A table created in the database comes back with its columns but always with no rows,
        ' unlike SQL Server, which returns the rows stored in it.
        Return rs
    End Function

    ''' <summary>A result set with the given columns: name, type, name, type, ...</summary>
    Private Shared Function NewResultSet(ParamArray columns As Object()) As ResultSet
        Dim rs As New ResultSet
        For i As Integer = 0 To columns.Length - 1 Step 2
            rs.Columns.Add(New ResultColumn(columns(i), columns(i + 1)))
        Next
        Return rs
    End Function

    Private Function OwnerSid(db As DatabaseInfo) As String
        Dim dbo As UserInfo = FindUser(db, "dbo")
        Return If(dbo Is Nothing, Nothing, dbo.Sid)
    End Function

    Private Function DatabasesView() As ResultSet
        Dim rs As ResultSet = NewResultSet("name", GetType(String), "database_id", GetType(Integer), "source_database_id", GetType(Integer),
            "owner_sid", GetType(String), "compatibility_level", GetType(Integer), "collation_name", GetType(String),
            "user_access", GetType(Integer), "user_access_desc", GetType(String), "is_read_only", GetType(Integer),
            "state", GetType(Integer), "state_desc", GetType(String), "recovery_model", GetType(Integer), "recovery_model_desc", GetType(String))
        For Each d As DatabaseInfo In databases.OrderBy(Function(x) x.Id)
            ' user_access, user_access_desc and is_read_only are fixed at 0, MULTI_USER and 0
            ' here, whereas SQL Server reports each database's actual settings.
            rs.Rows.Add(New Object() {d.Name, d.Id, Nothing, OwnerSid(d), d.CompatibilityLevel, d.Collation, 0, "MULTI_USER", 0,
                If(d.State = "ONLINE", 0, 3), d.State, d.Recovery, DataFile.RecoveryNames(d.Recovery)})
        Next
        Return rs
    End Function

    Private Function SysDatabasesView() As ResultSet
        Dim rs As ResultSet = NewResultSet("name", GetType(String), "dbid", GetType(Integer), "sid", GetType(String),
            "cmptlevel", GetType(Integer), "filename", GetType(String))
        For Each d As DatabaseInfo In databases.OrderBy(Function(x) x.Id)
            rs.Rows.Add(New Object() {d.Name, d.Id, OwnerSid(d), d.CompatibilityLevel, d.DataPath})
        Next
        Return rs
    End Function

    ''' <summary>The size of a file on disk in 8 KB pages, rounded up.</summary>
    Private Shared Function Pages(p As String) As Integer
        If Not File.Exists(p) Then Return 0
        Return CInt((New FileInfo(p).Length + 8191) \ 8192)
    End Function

    Private Function DatabaseFilesView(db As DatabaseInfo) As ResultSet
        Dim rs As ResultSet = NewResultSet("file_id", GetType(Integer), "type", GetType(Integer), "type_desc", GetType(String),
            "data_space_id", GetType(Integer), "name", GetType(String), "physical_name", GetType(String),
            "state", GetType(Integer), "state_desc", GetType(String), "size", GetType(Integer))
        ' Both files are always reported ONLINE with state 0, whereas SQL Server shows each file's
        ' actual state.
        rs.Rows.Add(New Object() {1, 0, "ROWS", 1, db.DataName, db.DataPath, 0, "ONLINE", Pages(db.DataPath)})
        rs.Rows.Add(New Object() {2, 1, "LOG", 0, db.LogName, db.LogPath, 0, "ONLINE", Pages(db.LogPath)})
        Return rs
    End Function

    Private Function SysFilesView(db As DatabaseInfo) As ResultSet
        Dim rs As ResultSet = NewResultSet("fileid", GetType(Integer), "groupid", GetType(Integer), "size", GetType(Integer),
            "name", GetType(String), "filename", GetType(String))
        rs.Rows.Add(New Object() {1, 1, Pages(db.DataPath), db.DataName, db.DataPath})
        rs.Rows.Add(New Object() {2, 0, Pages(db.LogPath), db.LogName, db.LogPath})
        Return rs
    End Function

    ''' <summary>
    ''' Rows of sys.database_principals (name, principal_id, type, type_desc, default_schema_name,
    ''' sid): public, the stored users (dbo among them), guest, INFORMATION_SCHEMA, sys and the
    ''' fixed roles.
    ''' </summary>
    Private Function PrincipalRows(db As DatabaseInfo) As List(Of Object())
        Dim rows As New List(Of Object()) From {
            New Object() {"public", 0, "R", "DATABASE_ROLE", Nothing, Nothing},
            New Object() {"guest", 2, "S", "SQL_USER", "guest", "0x00"},
            New Object() {"INFORMATION_SCHEMA", 3, "S", "SQL_USER", Nothing, Nothing},
            New Object() {"sys", 4, "S", "SQL_USER", Nothing, Nothing}}
        For Each u As UserInfo In db.Users
            rows.Add(New Object() {u.Name, u.PrincipalId, "S", "SQL_USER", u.DefaultSchema, u.Sid})
        Next
        For i As Integer = 0 To FixedRoles.Length - 1
            rows.Add(New Object() {FixedRoles(i), FixedRoleIds(i), "R", "DATABASE_ROLE", Nothing, Nothing})
        Next
        Return rows.OrderBy(Function(r) CInt(r(1))).ToList
    End Function

    Private Function PrincipalsView(db As DatabaseInfo) As ResultSet
        Dim rs As ResultSet = NewResultSet("name", GetType(String), "principal_id", GetType(Integer), "type", GetType(String),
            "type_desc", GetType(String), "default_schema_name", GetType(String), "sid", GetType(String))
        rs.Rows.AddRange(PrincipalRows(db))
        Return rs
    End Function

    Private Function RoleMembersView(db As DatabaseInfo) As ResultSet
        Dim rs As ResultSet = NewResultSet("role_principal_id", GetType(Integer), "member_principal_id", GetType(Integer))
        Dim ids As List(Of Object()) = PrincipalRows(db)
        For Each m As String() In db.Members
            Dim role As Object() = ids.FirstOrDefault(Function(r) Same(r(0), m(0)))
            Dim member As Object() = ids.FirstOrDefault(Function(r) Same(r(0), m(1)))
            If role IsNot Nothing AndAlso member IsNot Nothing Then rs.Rows.Add(New Object() {role(1), member(1)})
        Next
        Return rs
    End Function

    Private Function TablesView(db As DatabaseInfo) As ResultSet
        Dim rs As ResultSet = NewResultSet("name", GetType(String), "object_id", GetType(Integer), "schema_id", GetType(Integer),
            "type", GetType(String), "type_desc", GetType(String))
        For Each t As TableInfo In db.Tables
            ' schema_id is 1 for dbo and 2 for any other schema here, whereas in SQL Server 2 is
            ' the guest schema and each other schema has its own id.
            rs.Rows.Add(New Object() {t.Name, t.ObjectId, If(t.Schema = "dbo", 1, 2), "U", "USER_TABLE"})
        Next
        Return rs
    End Function

    Private Shared Function SchemasView() As ResultSet
        Dim rs As ResultSet = NewResultSet("name", GetType(String), "schema_id", GetType(Integer), "principal_id", GetType(Integer))
        ' Only these four schemas are listed here, whereas SQL Server's sys.schemas also lists the
        ' fixed database role schemas such as db_owner.
        rs.Rows.Add(New Object() {"dbo", 1, 1})
        rs.Rows.Add(New Object() {"guest", 2, 2})
        rs.Rows.Add(New Object() {"INFORMATION_SCHEMA", 3, 3})
        rs.Rows.Add(New Object() {"sys", 4, 4})
        Return rs
    End Function

    Private Function ServerPrincipalsView() As ResultSet
        Dim rs As ResultSet = NewResultSet("name", GetType(String), "principal_id", GetType(Integer), "sid", GetType(String),
            "type", GetType(String), "type_desc", GetType(String), "is_disabled", GetType(Integer), "default_database_name", GetType(String))
        For Each l As LoginInfo In logins
            ' Every login is shown as an enabled SQL login here, whereas SQL Server also lists
            ' Windows logins and server roles and reports each login's real type and is_disabled
            ' value.
            rs.Rows.Add(New Object() {l.Name, l.PrincipalId, l.Sid, "S", "SQL_LOGIN", 0, l.DefaultDatabase})
        Next
        Return rs
    End Function

    Private Function SysLoginsView() As ResultSet
        Dim rs As ResultSet = NewResultSet("name", GetType(String), "sid", GetType(String), "dbname", GetType(String),
            "loginname", GetType(String), "sysadmin", GetType(Integer))
        For Each l As LoginInfo In logins
            ' sysadmin is 1 only for a login named sa, whereas SQL Server sets it from membership
            ' in the sysadmin server role.
            rs.Rows.Add(New Object() {l.Name, l.Sid, l.DefaultDatabase, l.Name, If(Same(l.Name, "sa"), 1, 0)})
        Next
        Return rs
    End Function
End Class
