' Part of the SQL Server stand-in (stubs/SqlServer): the statement engine, standing in for SQL
' Server's database engine: its logins, databases and their files, and the running of batches.

''' <summary>
''' The state of one instance, kept in real files in a data folder: master.mdf holds the
''' server-level state and master's own, each other database its own data file. Batches are
''' parsed by SqlParser and run statement by statement; the first error ends the batch.
''' </summary>
Partial Public Class Engine
    ''' <summary>The data file of master, in the data folder, whose presence means the folder is set up.</summary>
    Private Const MasterFileName As String = "master.mdf"

    Private ReadOnly dataFolder As String
    Private mInstanceName, mProductVersion, edition, serverCollation As String
    Private mPort As Integer
    Private ReadOnly logins As New List(Of LoginInfo)
    Private ReadOnly config As New List(Of ConfigOption)
    Private ReadOnly databases As New List(Of DatabaseInfo)

    ' The batch being run.
    Private session As Session
    Private params As IDictionary(Of String, Object)
    Private results As List(Of Object)

    Private Shared ReadOnly FixedRoles As String() = {"db_owner", "db_accessadmin", "db_securityadmin", "db_ddladmin",
        "db_backupoperator", "db_datareader", "db_datawriter", "db_denydatareader", "db_denydatawriter"}
    Private Shared ReadOnly FixedRoleIds As Integer() = {16384, 16385, 16386, 16387, 16389, 16390, 16391, 16392, 16393}

    Public Sub New(dataFolder As String, seedFile As String)
        Me.dataFolder = NormalizePath(Path.GetFullPath(dataFolder))
        Dim masterFile As String = Path.Combine(Me.dataFolder, MasterFileName)
        If File.Exists(masterFile) Then
            Load(masterFile)
        Else
            Seed(seedFile)
        End If
    End Sub

    Public ReadOnly Property InstanceName As String
        Get
            Return mInstanceName
        End Get
    End Property

    Public ReadOnly Property Port As Integer
        Get
            Return mPort
        End Get
    End Property

    Public ReadOnly Property ProductVersion As String
        Get
            Return mProductVersion
        End Get
    End Property

    ''' <summary>
    ''' Checks name and password, then that the login may open the database (its default one when
    ''' database is empty): sa may open any, others master, tempdb or one with a user for them.
    ''' </summary>
    Public Function Login(user As String, password As String, database As String) As Session
        Dim l As LoginInfo = FindLogin(user)
        ' Passwords are kept and compared as plain text here; SQL Server stores only a hash of a
        ' login's password.
        If l Is Nothing OrElse l.Password <> password Then
            Throw New SqlError(18456, "Login failed for user '" & user & "'.", 14, 1)
        End If
        If String.IsNullOrEmpty(database) Then database = l.DefaultDatabase
        Dim db As DatabaseInfo = FindDatabase(database)
        If db Is Nothing OrElse Not (Same(l.Name, "sa") OrElse db.Id <= 2 OrElse db.Users.Any(Function(u) u.Sid = l.Sid)) Then
            Throw New SqlError(4060, "Cannot open database """ & database & """ requested by the login. The login failed.", 11, 1)
        End If
        Return New Session With {.Login = l.Name, .Database = db.Name}
    End Function

    ''' <summary>
    ''' Runs one batch. Returns the outcome of each statement in order; an error is the last item.
    ''' </summary>
    Public Function Execute(session As Session, sql As String, params As IDictionary(Of String, Object)) As List(Of Object)
        Me.session = session
        Me.params = params
        results = New List(Of Object)
        Try
            ' Any error ends the rest of the batch here, while SQL Server goes on to the next
            ' statement after many statement-level errors.
            For Each st As SqlStatement In New SqlParser(sql).ParseBatch()
                Run(st)
            Next
        Catch ex As SqlError
            results.Add(ex)
        End Try
        Return results
    End Function

    Private Sub Run(st As SqlStatement)
        If TypeOf st Is SelectStatement Then
            results.Add(RunSelect(st))
        ElseIf TypeOf st Is ExecStatement Then
            RunExec(st)
        ElseIf TypeOf st Is CreateDatabaseStatement Then
            CreateDatabase(st)
        ElseIf TypeOf st Is DropDatabaseStatement Then
            For Each name As String In CType(st, DropDatabaseStatement).Names
                DropDatabase(name)
            Next
        ElseIf TypeOf st Is AlterRecoveryStatement Then
            Dim a As AlterRecoveryStatement = st
            Dim db As DatabaseInfo = FindDatabase(a.Name)
            If db Is Nothing Then Throw New SqlError(5011, "User does not have permission to alter database '" & a.Name & "', the database does not exist, or the database is not in a state that allows access checks.", 14, 1)
            db.Recovery = Array.IndexOf(DataFile.RecoveryNames, a.Model)
            Save(db)
        ElseIf TypeOf st Is CreateUserStatement Then
            CreateUser(st)
        ElseIf TypeOf st Is DropUserStatement Then
            DropUser(CType(st, DropUserStatement).Name)
        ElseIf TypeOf st Is CreateTableStatement Then
            CreateTable(st)
        ElseIf TypeOf st Is ReconfigureStatement Then
            ' Every option takes its config value as its run value at once here; in SQL Server an
            ' option that is not dynamic keeps its old run value until the service restarts.
            For Each o As ConfigOption In config
                o.RunValue = o.ConfigValue
            Next
            SaveMaster()
        End If
    End Sub

    ' ---- Databases ----

    ''' <summary>
    ''' CREATE DATABASE: writes a new data and log file. Without file specs the files go to master's
    ''' folder as NAME.mdf and NAME_log.ldf.
    ''' </summary>
    Private Sub CreateDatabase(c As CreateDatabaseStatement)
        If FindDatabase(c.Name) IsNot Nothing Then
            Throw New SqlError(1801, "Database '" & c.Name & "' already exists. Choose a different database name.")
        End If
        Dim dataSpec As FileSpec = c.Files.FirstOrDefault(Function(f) Not f.IsLog)
        Dim logSpec As FileSpec = c.Files.FirstOrDefault(Function(f) f.IsLog)
        ' Without a file name the data file goes beside master's; SQL Server uses the instance's
        ' default data folder, which can be set to a different one.
        Dim dataPath As String = If(dataSpec Is Nothing OrElse dataSpec.FileName Is Nothing,
            Path.GetDirectoryName(Master.DataPath) & "/" & c.Name & ".mdf", NormalizePath(dataSpec.FileName))
        Dim logPath As String = If(logSpec Is Nothing OrElse logSpec.FileName Is Nothing,
            Path.GetDirectoryName(dataPath) & "/" & c.Name & "_log.ldf", NormalizePath(logSpec.FileName))
        For Each p As String In {dataPath, logPath}
            If File.Exists(p) Then
                results.Add(New SqlError(5170, "Cannot create file '" & p & "' because it already exists. Change the file path or the file name, and retry the operation."))
                Throw CreateFailed()
            End If
            If Not Directory.Exists(Path.GetDirectoryName(p)) Then
                results.Add(New SqlError(5123, "CREATE FILE encountered operating system error 3(The system cannot find the path specified.) while attempting to open or create the physical file '" & p & "'."))
                Throw CreateFailed()
            End If
        Next
        Dim db As New DatabaseInfo With {
            .Name = c.Name, .Id = NextDatabaseId(),
            .Collation = If(c.Collation, serverCollation), .Recovery = FindDatabase("model").Recovery,
            .DataName = If(dataSpec Is Nothing OrElse dataSpec.LogicalName Is Nothing, c.Name, dataSpec.LogicalName), .DataPath = dataPath,
            .LogName = If(logSpec Is Nothing OrElse logSpec.LogicalName Is Nothing, c.Name & "_log", logSpec.LogicalName), .LogPath = logPath}
        db.Users.Add(New UserInfo With {.Name = "dbo", .PrincipalId = 1, .Sid = FindLogin(session.Login).Sid, .DefaultSchema = "dbo"})
        db.Members.Add(New String() {"db_owner", "dbo"})
        Save(db)
        WriteLog(db)
        databases.Add(db)
        SaveMaster()
    End Sub

    Private Shared Function CreateFailed() As SqlError
        Return New SqlError(1802, "CREATE DATABASE failed. Some file names listed could not be created. Check related errors.")
    End Function

    ''' <summary>DROP DATABASE: deletes both files.</summary>
    Private Sub DropDatabase(name As String)
        Dim db As DatabaseInfo = FindDatabase(name)
        If db Is Nothing Then Throw New SqlError(3701, "Cannot drop the database '" & name & "', because it does not exist or you do not have permission.", 11, 1)
        If db.Id <= 4 Then Throw New SqlError(3708, "Cannot drop the database '" & db.Name & "' because it is a system database.")
        ' Only the calling session's database counts as in use here; SQL Server refuses when any
        ' connection is using it.
        If Same(session.Database, db.Name) Then Throw New SqlError(3702, "Cannot drop database """ & db.Name & """ because it is currently in use.")
        databases.Remove(db)
        SaveMaster()
        File.Delete(db.DataPath)
        File.Delete(db.LogPath)
    End Sub

    ''' <summary>sp_attach_db: reads the database back from its data file, under the name given.</summary>
    Private Sub AttachDatabase(name As String, files As List(Of String))
        If FindDatabase(name) IsNot Nothing Then
            Throw New SqlError(1801, "Database '" & name & "' already exists. Choose a different database name.")
        End If
        For Each p As String In files
            If Not File.Exists(p) Then
                Throw New SqlError(5120, "Unable to open the physical file """ & p & """. Operating system error 2: ""2(The system cannot find the file specified.)"".")
            End If
            If databases.Any(Function(d) SamePath(d.DataPath, p) OrElse SamePath(d.LogPath, p)) Then
                Throw New SqlError(5120, "Unable to open the physical file """ & p & """. Operating system error 32: ""32(The process cannot access the file because it is being used by another process.)"".")
            End If
        Next
        Dim payload As String = DataFile.Read(files(0), "MDF")
        If payload Is Nothing Then
            Throw New SqlError(5172, "The header for file '" & files(0) & "' is not a valid database file header. The FILE SIZE property is incorrect.")
        End If
        Dim db As DatabaseInfo = DataFile.ReadDatabases(DataFile.Records(payload))(0)
        db.Name = name
        db.Id = NextDatabaseId()
        db.DataPath = files(0)
        If files.Count > 1 Then
            db.LogPath = files(1)
        ElseIf Not File.Exists(db.LogPath) Then
            ' As SQL Server rebuilds a missing log: a new one beside the data file.
            db.LogPath = Path.GetDirectoryName(db.DataPath) & "/" & name & "_log.ldf"
            WriteLog(db)
        End If
        databases.Add(db)
        Save(db)
        SaveMaster()
    End Sub

    ''' <summary>sp_detach_db: forgets the database and leaves its files.</summary>
    Private Sub DetachDatabase(name As String)
        Dim db As DatabaseInfo = FindDatabase(name)
        If db Is Nothing Then Throw New SqlError(15010, "The database '" & name & "' does not exist. Supply a valid database name. To see available databases, use sys.databases.")
        If db.Id <= 4 Then Throw New SqlError(7940, "System databases master, model, msdb, and tempdb cannot be detached.")
        ' As with DROP DATABASE, only the calling session's database counts as in use, not other
        ' connections'.
        If Same(session.Database, db.Name) Then Throw New SqlError(3703, "Cannot detach the database '" & db.Name & "' because it is currently in use.")
        databases.Remove(db)
        SaveMaster()
    End Sub

    ' ---- Users and tables of the current database ----

    Private Sub CreateUser(c As CreateUserStatement)
        Dim db As DatabaseInfo = CurrentDatabase()
        If PrincipalRows(db).Any(Function(r) Same(r(0), c.Name)) Then
            Throw New SqlError(15023, "User, group, or role '" & c.Name & "' already exists in the current database.")
        End If
        Dim loginName As String = If(c.LoginName, c.Name)
        Dim l As LoginInfo = FindLogin(loginName)
        If l Is Nothing Then Throw New SqlError(15007, "'" & loginName & "' is not a valid login or you do not have permission.")
        If db.Users.Any(Function(u) u.Sid = l.Sid) Then Throw New SqlError(15063, "The login already has an account under a different user name.")
        db.Users.Add(New UserInfo With {.Name = c.Name, .PrincipalId = Math.Max(4, db.Users.Max(Function(u) u.PrincipalId)) + 1,
            .Sid = l.Sid, .DefaultSchema = If(c.DefaultSchema, "dbo")})
        Save(db)
    End Sub

    Private Sub DropUser(name As String)
        Dim db As DatabaseInfo = CurrentDatabase()
        If {"dbo", "guest", "sys", "INFORMATION_SCHEMA"}.Any(Function(n) Same(n, name)) Then
            Throw New SqlError(15150, "Cannot drop the user '" & name & "'.")
        End If
        Dim u As UserInfo = FindUser(db, name)
        If u Is Nothing Then Throw New SqlError(15151, "Cannot drop the user '" & name & "', because it does not exist or you do not have permission.")
        db.Users.Remove(u)
        db.Members.RemoveAll(Function(m) Same(m(1), u.Name))
        Save(db)
    End Sub

    ''' <summary>CREATE TABLE keeps the table's name and columns (a table holds no rows here).</summary>
    Private Sub CreateTable(c As CreateTableStatement)
        Dim db As DatabaseInfo = If(c.Parts.Count >= 3, FindDatabase(c.Parts(c.Parts.Count - 3)), CurrentDatabase())
        If db Is Nothing Then Throw New SqlError(2702, "Database '" & c.Parts(c.Parts.Count - 3) & "' does not exist.")
        Dim schema As String = If(c.Parts.Count >= 2 AndAlso c.Parts(c.Parts.Count - 2) <> "", c.Parts(c.Parts.Count - 2), "dbo")
        Dim name As String = c.Parts.Last
        ' Only dbo and guest exist as schemas here; a SQL Server database also has others, such as
        ' one per fixed role and any created with CREATE SCHEMA.
        If Not Same(schema, "dbo") AndAlso Not Same(schema, "guest") Then
            Throw New SqlError(2760, "The specified schema name """ & schema & """ either does not exist or you do not have permission to use it.")
        End If
        If db.Tables.Any(Function(x) Same(x.Schema, schema) AndAlso Same(x.Name, name)) Then
            Throw New SqlError(2714, "There is already an object named '" & name & "' in the database.")
        End If
        For i As Integer = 1 To c.Columns.Count - 1
            Dim col As String = c.Columns(i)(0)
            If c.Columns.Take(i).Any(Function(x) Same(x(0), col)) Then
                Throw New SqlError(2705, "Column names in each table must be unique. Column name '" & col & "' in table '" & name & "' is specified more than once.")
            End If
        Next
        For Each k As String In c.KeyColumns
            If Not c.Columns.Any(Function(x) Same(x(0), k)) Then
                results.Add(New SqlError(1911, "Column name '" & k & "' does not exist in the target table or view."))
                Throw New SqlError(1750, "Could not create constraint or index. See previous errors.")
            End If
        Next
        Dim t As New TableInfo With {.Schema = If(Same(schema, "dbo"), "dbo", "guest"), .Name = name,
            .ObjectId = If(db.Tables.Count = 0, 245575913, db.Tables.Max(Function(x) x.ObjectId) + 16)}
        t.Columns.AddRange(c.Columns)
        db.Tables.Add(t)
        Save(db)
    End Sub

    ' ---- Procedures ----

    ''' <summary>Parameter names of the procedures there are, in order.</summary>
    Private Shared Function ProcedureParameters(name As String) As String()
        ' Only these six procedures exist here; a call to any other system procedure fails with
        ' 2812, though SQL Server has it.
        Select Case name.ToLower
            Case "sp_configure" : Return {"@configname", "@configvalue"}
            Case "sp_addrolemember" : Return {"@rolename", "@membername"}
            Case "sp_change_users_login" : Return {"@Action", "@UserNamePattern", "@LoginName", "@Password"}
            Case "sp_attach_db" : Return {"@dbname"}.Concat(Enumerable.Range(1, 16).Select(Function(i) "@filename" & i)).ToArray
            Case "sp_detach_db" : Return {"@dbname", "@skipchecks", "@keepfulltextindexfile"}
            Case "xp_cmdshell" : Return {"@command_string", "@no_output"}
        End Select
        Return Nothing
    End Function

    Private Sub RunExec(x As ExecStatement)
        Dim proc As String = x.Parts.Last
        Dim names As String() = ProcedureParameters(proc)
        If names Is Nothing Then Throw New SqlError(2812, "Could not find stored procedure '" & String.Join(".", x.Parts) & "'.")
        Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To x.Args.Count - 1
            Dim a As ExecArg = x.Args(i)
            Dim value As Object = Evaluate(Bind(a.Value, Nothing, 0), Nothing)
            If a.Name Is Nothing Then
                If i > 0 AndAlso x.Args(i - 1).Name IsNot Nothing Then
                    Throw New SqlError(119, "Must pass parameter number " & (i + 1) & " and subsequent parameters as '@name = value'. After the form '@name = value' has been used, all subsequent parameters must be passed in the form '@name = value'.")
                End If
                If i >= names.Length Then Throw New SqlError(8144, "Procedure or function " & proc & " has too many arguments specified.")
                args(names(i)) = value
            Else
                If Not names.Any(Function(n) Same(n, a.Name)) Then Throw New SqlError(8145, a.Name & " is not a parameter for procedure " & proc & ".")
                args(a.Name) = value
            End If
        Next
        Dim required As Func(Of String, String) =
            Function(n)
                If Not args.ContainsKey(n) OrElse args(n) Is Nothing Then
                    Throw New SqlError(201, "Procedure or function '" & proc & "' expects parameter '" & n & "', which was not supplied.")
                End If
                Return CStr(args(n))
            End Function
        Dim given As Func(Of String, Object) = Function(n) If(args.ContainsKey(n), args(n), Nothing)

        Select Case proc.ToLower
            Case "sp_configure"
                Configure(given("@configname"), given("@configvalue"))
            Case "sp_addrolemember"
                AddRoleMember(required("@rolename"), required("@membername"))
            Case "sp_change_users_login"
                Dim action As String = required("@Action")
                If Not Same(action, "update_one") Then
                    Throw New SqlError(15600, "An invalid parameter or option was specified for procedure 'sys.sp_change_users_login'.", 15, 1)
                End If
                ChangeUsersLogin(CStr(given("@UserNamePattern")), CStr(given("@LoginName")))
            Case "sp_attach_db"
                Dim name As String = required("@dbname")
                required("@filename1")
                Dim files As New List(Of String)
                For i As Integer = 1 To 16
                    If given("@filename" & i) IsNot Nothing Then files.Add(NormalizePath(CStr(args("@filename" & i))))
                Next
                AttachDatabase(name, files)
            Case "sp_detach_db"
                DetachDatabase(required("@dbname"))
            Case "xp_cmdshell"
                Dim command As String = required("@command_string")
                If FindConfig("xp_cmdshell").RunValue = 0 Then
                    Throw New SqlError(15281, "SQL Server blocked access to procedure 'sys.xp_cmdshell' of component 'xp_cmdshell' because this component is turned off as part of the security configuration for this server. A system administrator can enable the use of 'xp_cmdshell' by using sp_configure. For more information about enabling 'xp_cmdshell', search for 'xp_cmdshell' in SQL Server Books Online.")
                End If
                results.Add(CommandShell(command))
        End Select
    End Sub

    ''' <summary>
    ''' sp_configure: with no name lists the options shown, with a name alone that option, with a
    ''' value sets its config value (RECONFIGURE makes it the run value). Advanced options are
    ''' shown only while the run value of "show advanced options" is 1.
    ''' </summary>
    Private Sub Configure(name As Object, value As Object)
        Dim shown As List(Of ConfigOption) = config.Where(Function(o) Not o.Advanced OrElse FindConfig("show advanced options").RunValue = 1).ToList
        If name IsNot Nothing Then
            Dim n As String = CStr(name)
            Dim matches As List(Of ConfigOption) = shown.Where(Function(o) Same(o.Name, n)).ToList
            If matches.Count = 0 Then matches = shown.Where(Function(o) o.Name.IndexOf(n, StringComparison.OrdinalIgnoreCase) >= 0).ToList
            If matches.Count <> 1 Then
                Throw New SqlError(15123, "The configuration option '" & n & "' does not exist, or it may be an advanced option.")
            End If
            shown = matches
        End If
        If value Is Nothing Then
            Dim rs As ResultSet = NewResultSet("name", GetType(String), "minimum", GetType(Integer), "maximum", GetType(Integer),
                "config_value", GetType(Integer), "run_value", GetType(Integer))
            For Each o As ConfigOption In shown.OrderBy(Function(x) x.Name)
                rs.Rows.Add(New Object() {o.Name, o.Minimum, o.Maximum, o.ConfigValue, o.RunValue})
            Next
            results.Add(rs)
            Return
        End If
        Dim opt As ConfigOption = shown(0)
        Dim v As Integer
        If Not Integer.TryParse(CStr(value), v) Then Throw New SqlError(8114, "Error converting data type varchar to int.")
        If v < opt.Minimum OrElse v > opt.Maximum Then
            Throw New SqlError(15129, "'" & v & "' is not a valid value for configuration option '" & opt.Name & "'.")
        End If
        Dim old As Integer = opt.ConfigValue
        opt.ConfigValue = v
        SaveMaster()
        results.Add(New InfoMessage(15457, "Configuration option '" & opt.Name & "' changed from " & old & " to " & v & ". Run the RECONFIGURE statement to install."))
    End Sub

    Private Sub AddRoleMember(role As String, member As String)
        Dim db As DatabaseInfo = CurrentDatabase()
        Dim r As String = FixedRoles.FirstOrDefault(Function(x) Same(x, role))
        If r Is Nothing Then Throw New SqlError(15014, "The role '" & role & "' does not exist in the current database.")
        If Same(member, "dbo") Then Throw New SqlError(15405, "Cannot use the special principal 'dbo'.", 11, 1)
        Dim u As UserInfo = FindUser(db, member)
        If u Is Nothing Then Throw New SqlError(15410, "User or role '" & member & "' does not exist in this database.", 11, 1)
        If db.Members.Any(Function(m) m(0) = r AndAlso Same(m(1), u.Name)) Then Return
        db.Members.Add(New String() {r, u.Name})
        Save(db)
    End Sub

    ''' <summary>sp_change_users_login 'update_one': points the user at the login (gives it the login's sid).</summary>
    Private Sub ChangeUsersLogin(user As String, login As String)
        Dim db As DatabaseInfo = CurrentDatabase()
        Dim u As UserInfo = If(user Is Nothing OrElse Same(user, "dbo"), Nothing, FindUser(db, user))
        If u Is Nothing Then Throw New SqlError(15291, "Terminating this procedure. The User name '" & user & "' is absent or invalid.")
        Dim l As LoginInfo = If(login Is Nothing, Nothing, FindLogin(login))
        If l Is Nothing Then Throw New SqlError(15291, "Terminating this procedure. The Login name '" & login & "' is absent or invalid.")
        u.Sid = l.Sid
        Save(db)
    End Sub

    ''' <summary>
    ''' xp_cmdshell: runs the command through /bin/sh -c with this process's environment; $ stays
    ''' literal, as cmd keeps it in MSSQL$NAME. One row per line of output (standard output, then
    ''' standard error; an empty line is NULL), then NULL.
    ''' </summary>
    Private Function CommandShell(command As String) As ResultSet
        ' Runs the command with /bin/sh, where SQL Server runs it with cmd.exe, so the command
        ' must be valid shell syntax.
        Dim psi As New Diagnostics.ProcessStartInfo("/bin/sh", "-c '" & command.Replace("$", "\$").Replace("'", "'\''") & "'")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.StandardOutputEncoding = Encoding.UTF8
        psi.StandardErrorEncoding = Encoding.UTF8
        Dim output, errors As String
        Using p As Diagnostics.Process = Diagnostics.Process.Start(psi)
            Dim errorTask As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
            output = p.StandardOutput.ReadToEnd()
            errors = errorTask.Result
            p.WaitForExit()
        End Using
        Dim rs As ResultSet = NewResultSet("output", GetType(String))
        For Each text As String In {output, errors}
            Dim lines As String() = text.Replace(vbCr, "").Split(ChrW(10))
            For i As Integer = 0 To lines.Length - 1
                If i = lines.Length - 1 AndAlso lines(i) = "" Then Exit For
                rs.Rows.Add(New Object() {If(lines(i) = "", Nothing, lines(i))})
            Next
        Next
        rs.Rows.Add(New Object() {Nothing})
        Return rs
    End Function

    ' ---- Lookups ----

    Private Shared Function Same(a As String, b As String) As Boolean
        ' Every name is compared ignoring case here; in SQL Server this depends on the collation,
        ' and a case-sensitive one makes names differing only in case distinct.
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function SamePath(a As String, b As String) As Boolean
        ' Compares case-sensitively, so two paths differing only in case count as different files
        ' here, while on Windows, where SQL Server runs, they name the same file.
        Return a IsNot Nothing AndAlso Path.GetFullPath(a) = Path.GetFullPath(b)
    End Function

    ''' <summary>As Windows reads a path: \ and / alike, repeated separators as one.</summary>
    Private Shared Function NormalizePath(p As String) As String
        Return RegularExpressions.Regex.Replace(p.Replace("\", "/"), "/{2,}", "/")
    End Function

    Private Function FindLogin(name As String) As LoginInfo
        Return logins.FirstOrDefault(Function(l) Same(l.Name, name))
    End Function

    Private Function FindConfig(name As String) As ConfigOption
        Return config.First(Function(o) Same(o.Name, name))
    End Function

    Private Function FindDatabase(name As String) As DatabaseInfo
        Return databases.FirstOrDefault(Function(d) Same(d.Name, name))
    End Function

    Private Function FindUser(db As DatabaseInfo, name As String) As UserInfo
        Return db.Users.FirstOrDefault(Function(u) Same(u.Name, name))
    End Function

    Private ReadOnly Property Master As DatabaseInfo
        Get
            Return FindDatabase("master")
        End Get
    End Property

    Private Function CurrentDatabase() As DatabaseInfo
        Dim db As DatabaseInfo = FindDatabase(session.Database)
        If db Is Nothing Then Throw New SqlError(911, "Database '" & session.Database & "' does not exist. Make sure that the name is entered correctly.")
        Return db
    End Function

    ''' <summary>The lowest free database_id after the four system databases.</summary>
    Private Function NextDatabaseId() As Integer
        Dim id As Integer = 5
        While databases.Any(Function(d) d.Id = id) : id += 1 : End While
        Return id
    End Function

    ' ---- Files ----

    ''' <summary>A new data folder: the state of the seed, written to the files it names there.</summary>
    Private Sub Seed(seedFile As String)
        Directory.CreateDirectory(dataFolder)
        Dim recs As List(Of String()) = DataFile.Records(File.ReadAllText(seedFile))
        ReadServer(recs)
        For Each db As DatabaseInfo In DataFile.ReadDatabases(recs)
            db.Id = databases.Count + 1
            db.DataPath = NormalizePath(Path.Combine(dataFolder, db.DataPath))
            db.LogPath = NormalizePath(Path.Combine(dataFolder, db.LogPath))
            If db.Collation = "" Then db.Collation = serverCollation
            databases.Add(db)
        Next
        For Each db As DatabaseInfo In databases
            Save(db)
            WriteLog(db)
        Next
    End Sub

    ''' <summary>The state kept in master's data file, and each listed database from its own.</summary>
    Private Sub Load(masterFile As String)
        Dim recs As List(Of String()) = DataFile.Records(DataFile.Read(masterFile, "MDF"))
        ReadServer(recs)
        Dim masterDb As DatabaseInfo = DataFile.ReadDatabases(recs)(0)
        For Each r As String() In recs.Where(Function(x) x(0) = "attached")
            Dim db As DatabaseInfo = If(Same(r(2), masterDb.Name), masterDb, Nothing)
            If db Is Nothing AndAlso File.Exists(r(3)) Then
                Dim payload As String = DataFile.Read(r(3), "MDF")
                If payload IsNot Nothing Then db = DataFile.ReadDatabases(DataFile.Records(payload))(0)
            End If
            ' A listed database whose data file cannot be read is there, but not online.
            If db Is Nothing Then db = New DatabaseInfo With {.State = "RECOVERY_PENDING", .Collation = serverCollation, .DataName = r(2), .LogName = r(2) & "_log"}
            db.Id = CInt(r(1))
            db.Name = r(2)
            db.DataPath = r(3)
            db.LogPath = r(4)
            databases.Add(db)
        Next
    End Sub

    Private Sub ReadServer(recs As List(Of String()))
        For Each r As String() In recs
            Select Case r(0)
                Case "server"
                    mInstanceName = r(1) : mPort = CInt(r(2)) : mProductVersion = r(3) : edition = r(4) : serverCollation = r(5)
                Case "login"
                    logins.Add(New LoginInfo With {.Name = r(1), .Password = r(2), .DefaultDatabase = r(3), .PrincipalId = CInt(r(4)), .Sid = r(5)})
                Case "config"
                    config.Add(New ConfigOption With {.Name = r(1), .Minimum = CInt(r(2)), .Maximum = CInt(r(3)),
                        .Advanced = r(4) = "1", .ConfigValue = CInt(r(5)), .RunValue = CInt(r(6))})
            End Select
        Next
    End Sub

    ''' <summary>Writes master's data file: the server-level records, then master's own.</summary>
    Private Sub SaveMaster()
        Dim sb As New StringBuilder
        sb.Append(DataFile.Line("server", mInstanceName, mPort, mProductVersion, edition, serverCollation))
        For Each l As LoginInfo In logins
            sb.Append(DataFile.Line("login", l.Name, l.Password, l.DefaultDatabase, l.PrincipalId, l.Sid))
        Next
        For Each o As ConfigOption In config
            sb.Append(DataFile.Line("config", o.Name, o.Minimum, o.Maximum, If(o.Advanced, 1, 0), o.ConfigValue, o.RunValue))
        Next
        For Each d As DatabaseInfo In databases.OrderBy(Function(x) x.Id)
            sb.Append(DataFile.Line("attached", d.Id, d.Name, d.DataPath, d.LogPath))
        Next
        sb.Append(DataFile.DatabaseRecords(Master))
        DataFile.Write(Master.DataPath, "MDF", sb.ToString)
    End Sub

    ''' <summary>Writes the database's state to its data file (master's goes with the server's).</summary>
    Private Sub Save(db As DatabaseInfo)
        If db Is Master Then
            SaveMaster()
        Else
            DataFile.Write(db.DataPath, "MDF", DataFile.DatabaseRecords(db))
        End If
    End Sub

    Private Sub WriteLog(db As DatabaseInfo)
        DataFile.Write(db.LogPath, "LDF", DataFile.Line("log", db.Name))
    End Sub
End Class
