Imports System.Reflection

Namespace Utility
Public Class Catalog
    Private mname As String
    Private minstance As Instance
    Private mobjConn As New SqlClient.SqlConnection
    Private mobjCmd As SqlClient.SqlCommand
    Private mstrServer As String = ""
    Private Const RETRY_CONNECT_MAX As Integer = 5
    Private mintRetries As Integer = 0
    Private mobjLDF As File
    Private mobjMDF As File
    Private mdr As SqlClient.SqlDataReader
    Private mlogSql As Boolean = True
    Private mRetryFailedConnections As Boolean = False
    Public Event BatchProgressUpdate(ByVal intPercent As Integer)
    Protected mConf As Config
    Private mblnFallbackConfig As Boolean 'Whether this catalogs config was drawn from the fallback area
    Private mcollation As String = Nothing
    Private mTables As Tables = Nothing
    Private mviews As Views
    Private muserTypeForExecute As Nullable(Of UserType)
    Private msosUserPassword As String = Nothing

    Protected Sub New(ByVal name As String)
        Me.Name = name
    End Sub

    ''' <summary>
    ''' If you want an instance returned not restricted to a particular schema but to a particular user, use this constructor (passing in the User object includes the associated schema
    ''' </summary>
    Public Sub New(ByVal str As System.Data.SqlClient.SqlConnectionStringBuilder)
        Me.New(str.InitialCatalog, New Instance(str.DataSource), New SosSqlUser(str.UserID), str.Password)
    End Sub

    ''' <summary>
    ''' If you want an instance returned not restricted to a particular schema but to a particular user, use this constructor (passing in the User object includes the associated schema
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal inst As Instance, ByVal user As SosSqlUser, ByVal password As String)
        Me.New(name, inst)
        SetSOSUser(user)
        SOSUserPassword = password
    End Sub

    ''' <summary>
    ''' Shares, not copies, the connection, command and reader objects with cat. Opening, closing or
    ''' reading through one catalog affects the other. Collation, table and view caches, SOS user
    ''' and password are not taken over.
    ''' </summary>
    Protected Sub New(ByVal cat As Catalog)
        'Objects are no longer deepcloned afrer removal of the session factory
        Me.mname = cat.mname
        Me.minstance = cat.minstance
        Me.mobjConn = cat.mobjConn
        Me.mobjCmd = cat.mobjCmd
        Me.mstrServer = cat.mstrServer
        Me.mintRetries = cat.mintRetries
        Me.mobjLDF = cat.mobjLDF
        Me.mobjMDF = cat.mobjMDF
        Me.mdr = cat.mdr
        Me.mlogSql = cat.mlogSql
        Me.mRetryFailedConnections = cat.RetryFailedConnections
        Me.mConf = cat.mConf
        Me.mblnFallbackConfig = cat.mblnFallbackConfig
        Me.UserTypeForExecute = cat.UserTypeForExecute

    End Sub

    Public Function Clone() As Catalog
        ' Builds a fresh catalog through the name/instance constructor. It gets its own connection
        ' and a config lookup, but not this catalog's SOS user, password or user type.
        Return New Catalog(Me.Name, Instance.Clone)
    End Function

    ''' <summary>
    ''' Creates a catalog on the given instance and looks up its config (for master and SOS* catalogs).
    ''' </summary>
    ''' <param name="cat"></param>
    ''' <param name="inst"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal cat As String, ByVal inst As Instance)
        minstance = inst
        mname = cat
        ' Catalogs that are neither master nor SOS* keep mConf as Nothing. LatestDBVersion, and
        ' SOSUserPassword for SOS catalogs, need mConf.
        If Not (IsMaster() OrElse IsSOS) Then
            Exit Sub 'Only master and SOS* databases have their config looked up
        End If

        Dim mainConf As Config = Singleton.GetInstance.Config
        Dim confPath As String = "/Instances/" + Instance.Name + "/SOSCatalogs/" + Me.Name
        ' For a non-standard instance, the catalog's config is searched across all configured
        ' instances. The first catalog with the same name (case-insensitive) and default=1 wins.
        ' If none matches, confPath stays empty, mConf stays Nothing and the fallback area is not
        ' tried.
        If inst.IsNonStandard Then
            confPath = "" 'Force lookup of database in config since non-standard instance name 
            For Each instConf As Config In mainConf.QuerySubConfs("/Instances/")
                For Each catConf As Config In instConf.QuerySubConfs("/SOSCatalogs/")
                    If cat.ToLower = catConf.Name.ToLower Then
                        If catConf.Query("default") = "1" Then
                            confPath = "/Instances/" + instConf.Name + "/SOSCatalogs/" + Me.Name
                            ' Only adopts the matched instance's config when the instance has
                            ' none, so an existing instance config is never replaced.
                            If inst.Config Is Nothing Then
                                inst.Config = instConf
                            End If
                            Exit For
                        End If
                    End If
                Next catConf
                If confPath <> "" Then Exit For
            Next instConf
        End If
        If confPath <> "" Then
            mConf = mainConf.QuerySubConf(confPath)
            ' The fallback area is only consulted when a path was built but nothing was found
            ' under it.
            If mConf Is Nothing Then
                'If this databases conf wasn't found, then try the fallback area
                confPath = "/FallBackCatalogs/" + Me.Name
                mConf = mainConf.QuerySubConf(confPath)
                If mConf IsNot Nothing Then
                    mblnFallbackConfig = True
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Place to hold the database's collation as cached by this class instance
    ''' </summary>
    ''' <remarks>Set this manually or customize this property if trying to clone the collation of a database into another. If no value is set, the catalog's collation defaults to the sql-server catalog collaction</remarks>
    Public Property Collation() As String
        Get
            ' Read once from SysDatabase and cached. Set this before Create to give a new database
            ' another database's collation.
            If mcollation Is Nothing Then
                mcollation = SysDatabase.CollationName
            End If
            Return mcollation
        End Get
        Set(ByVal Value As String)
            mcollation = Value
        End Set
    End Property

    ''' <summary>
    ''' Retrieves/sets the compatibility level of the catalog
    ''' </summary>
    Public Property CompatibilityLevel() As CompatibilityLevel
        Get
            Return ExecuteScaler("select compatibility_level from sys.databases wherE name = @cat", New SqlClient.SqlParameter("@cat", Name))
        End Get
        Set(ByVal value As CompatibilityLevel)
            Try
                'Setting compatibility level is only possible is single_user mode
                ExecuteNonQuery("alter database " + QuoteName + " set single_user with rollback immediate", True)
                ' SQL Server 2005 has no SET COMPATIBILITY_LEVEL option, so it goes through
                ' sp_dbcmptlevel. Later editions use ALTER DATABASE.
                If Instance.EditionYear = 2005 Then
                    CallProc("sp_dbcmptlevel", New With {.dbname = Name, .new_cmptlevel = value})
                Else
                    ExecuteNonQuery("alter database " + QuoteName + " set compatibility_level =  " & value, True)
                End If
            Finally
                'Set it back to multi_user
                ExecuteNonQuery("alter database " + QuoteName + " set multi_user", True)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Places $()$ or [] around the catalogs name making it useful for inserting into SQL statements
    ''' </summary>
    Public ReadOnly Property QuoteName() As String
        Get
            Return Name.QuoteName
        End Get
    End Property

    ''' <summary>
    ''' Interface to execute shell commands on the instances own host. Use catpures output and optionally throws error if return code 0 is not returned by shell
    ''' </summary>
    Public Sub xp_cmdshell(ByVal cmd As String, ByVal ParamArray allowableSubstringsInOutput() As String)
        Dim c As New xp_cmdshell(cmd)
        c.AllowSubstringInOutput(allowableSubstringsInOutput)
        c.Execute(Me)
    End Sub

    ''' <summary>
    ''' Access to set of table objects within the catalog
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Tables() As Tables
        Get
            If mTables Is Nothing Then
                mTables = New Tables(Me)

                ' Read once and cached. Tables created later are missing until the property is set
                ' again.
                Using r As SqlClient.SqlDataReader = Me.ExecuteReader("select name from sys.tables")
                    While r.Read
                        mTables.Add(r("name").ToString)
                    End While
                End Using

            End If
            Return mTables
        End Get
        Set(ByVal value As Tables)
            mTables = value
        End Set
    End Property

    ''' <summary>
    ''' Access to set of view objects within the catalog
    ''' </summary>
    Public Property Views() As Views
        Get
            If mviews Is Nothing Then
                mviews = New Views(Me)

                Using r As SqlClient.SqlDataReader = Me.ExecuteReader("select name from sys.views")
                    While r.Read
                        mviews.Add(r("name").ToString)
                    End While
                End Using

            End If
            Return mviews
        End Get
        Set(ByVal value As Views)
            mviews = value
        End Set
    End Property

    ''' <summary>
    ''' Helper function if called through the mainconfiguration to find if its an SOS database
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsSOS() As Boolean
        Get
            Dim UpName As String = Name.ToUpper
            Return UpName.StartsWith("SOSHOME") Or UpName.StartsWith("SOSSCHOOL") Or UpName.StartsWith("SOSTEACHERSYNC") Or UpName.StartsWith("SOSSTUDENTSYNC")
        End Get
    End Property

    ''' <summary>
    ''' Helper function to find archive databases
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsArchive() As Boolean
        Get
            Return Name.EndsWith("_ARCHIVE")
        End Get
    End Property
    ''' <summary>
    ''' Holds the database specific config stored in the main config file (initialized if databse is part of "/Instances"
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Config() As Config
        Get
            Return mConf
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether config was drawn from the fallback area
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FallBackConfig() As Boolean
        Get
            Return mblnFallbackConfig
        End Get
    End Property

    ''' <summary>
    ''' Obsolete ctor
    ''' </summary>
    ''' <param name="objInstance"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal intYear As Integer, ByVal strProg As String, ByVal objInstance As Instance)
        Me.New("SOS" & strProg & intYear, objInstance)
    End Sub

    ''' <summary>
    ''' Access to the log object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Log() As LogEntries
        Get
            Return Singleton.GetInstance.Log
        End Get
    End Property

    ''' <summary>
    ''' Disables/enables the writing of SQL commands to the log (used by the log console to avoid creating ad infinitum sql requests
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property LogSQL() As Boolean
        Get
            Return mlogSql
        End Get
        Set(ByVal Value As Boolean)
            mlogSql = Value
        End Set
    End Property

    ''' <summary>
    ''' Namespace for the instance objects (includes the catalog available on the master instance)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Instance() As Instance
        Get
            Return minstance
        End Get
        Set(ByVal Value As Instance)
            minstance = Value
        End Set
    End Property

    ''' <summary>
    ''' The ENUM value representing the recovery model of this database (after it is loaded from the sys.sysdatabases table)
    ''' </summary>
    Public Property RecoveryModel() As RecoveryModel
        Get
            Return SysDatabase.RecoveryModel
        End Get
        Set(ByVal Value As RecoveryModel)
            ' The enum member name is pasted into the statement as the recovery keyword. Member
            ' names must therefore be ones ALTER DATABASE ... SET RECOVERY accepts.
            Dim sql As String = System.Enum.GetName(Me.RecoveryModel.GetType, Value)
            ' Runs from master, which does not hold a connection inside the database being
            ' altered.
            Master.ExecuteNonQuery("alter database " & Name & " set recovery " & sql, True)
            Me.SysDatabase.RecoveryModel = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the sys.sysdatabases rows for this databases
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SysDatabase() As SysDatabase
        Get
            ' A Static local in an instance member is kept per Catalog object. The row is read
            ' once per object and never re-read, except that the RecoveryModel setter updates it.
            Static mobjSysDatabase As SysDatabase
            If mobjSysDatabase Is Nothing Then
                mobjSysDatabase = New SysDatabase(Me)
            End If
            Return mobjSysDatabase
        End Get
    End Property

    ''' <summary>
    ''' Like tostrig but takes a style parameter
    ''' </summary>
    ''' <param name="strStyle"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function ToString(ByVal strStyle As String) As String
        Dim strInstance As String = Instance.Name
        Dim s As String
        Select Case strStyle
            Case "simple"
                Return Name
            Case "full"
                If strInstance Is Nothing Then
                    Return Server & "." & Name
                Else
                    Return "[" & Server & "\" & strInstance & "]." & Name
                End If
            Case "friendly" 'use this with ToString() to create SOS* SOS <prog> <yr>, e.g. "SOS School 2008"
                s = ""
                If IsSOS() Then
                    s = "SOS "
                    If IsSyncInstance Then
                        s += IIf(IsTeacherSyncInstance, "Teacher ", "Student ")
                        s += "Sync "
                    Else
                        s += StrConv(Program, VbStrConv.ProperCase) + " "
                    End If
                    ' The year is only appended when the name ends in four digits, so "SOS School
                    ' 2008" but just "SOS School" for a name without a year.
                    If Year.ToString <> -1 Then
                        s += Year.ToString
                    End If
                Else
                    If IsMaster() Then
                        If Instance.IsDefault Then
                            s = Name
                        Else
                            s = Instance.Name & "." & Name
                        End If
                    Else
                        s = Name
                    End If
                End If
                Return s
            Case Else
                Throw New NotImplementedException("Catalog style: " & strStyle & " not implemented")
        End Select
    End Function

    Public Overrides Function ToString() As String
        Return ToString("friendly")
    End Function

    ''' <summary>
    '''  Name of the database/catalog
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property Name() As String
        Get
            ' Reads are trimmed and uppercased; the raw value stays in mname. "sosSchool2008 "
            ' reads as "SOSSCHOOL2008".
            Return mname.Trim.ToUpper
        End Get
        Set(ByVal Value As String)
            mname = Value
        End Set
    End Property

    Public ReadOnly Property IsMaster() As Boolean
        Get
            Return Name.ToLower = "master"
        End Get
    End Property

    Public ReadOnly Property IsSyncInstance() As Boolean
        Get
            ' Sync detection looks at the instance name, not the catalog name, and a default
            ' instance is never a sync instance.
            Return (Not Me.Instance.IsDefault AndAlso Me.Instance.Name.ToUpper.Contains("SYNC"))
        End Get
    End Property

    Public ReadOnly Property IsTeacherSyncInstance() As Boolean
        Get
            Return (Not Me.Instance.IsDefault AndAlso Me.Instance.Name.ToUpper.Contains("TEACHERSYNC"))
        End Get
    End Property

    Public ReadOnly Property IsStudentSyncInstance() As Boolean
        Get
            Return (Not Me.Instance.IsDefault AndAlso Me.Instance.Name.ToUpper.Contains("STUDENTSYNC"))
        End Get
    End Property

    ''' <summary>
    '''  Convenience property for accessing the servername/server the instance is on
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Server() As String
        Get
            Return Me.Instance.Server
        End Get
    End Property

    Private Shared mmainCatalog As Catalog = Nothing 'Instances are cached so sharing this 
    Public Shared Sub SetMainCatalog(ByVal connStr As String)
        mmainCatalog = New Catalog(New System.Data.SqlClient.SqlConnectionStringBuilder(connStr))
    End Sub

    ''' <summary>
    ''' Cached in a Shared field for the process. It is the first catalog marked maincat=1, opened
    ''' on the current SOS instance and not on the instance where it was found in config. The result
    ''' is Nothing when no catalog is marked, and SetMainCatalog replaces it.
    ''' </summary>
    Public Shared Function GetMainCatalog() As Catalog
        If mmainCatalog Is Nothing Then

            Dim mainConf As Config = Singleton.GetInstance.Config
            For Each instConf As Config In mainConf.QuerySubConfs("/Instances/")
                For Each catConf As Config In instConf.QuerySubConfs("/SOSCatalogs/")
                    If catConf.Query("maincat") = "1" Then
                        mmainCatalog = New Catalog(catConf.Name, Instance.GetCurrentSOSInstance)
                        Exit For
                    End If
                Next catConf
                If mmainCatalog IsNot Nothing Then Exit For
            Next instConf
        End If
        Return mmainCatalog
    End Function

    ''' <summary>
    ''' Look up the config of the current main-catalog
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function MainCatalogConfig() As Config
        Dim mainConf As Config = Singleton.GetInstance.Config
        For Each instConf As Config In mainConf.QuerySubConfs("/Instances/")
            For Each catConf As Config In instConf.QuerySubConfs("/SOSCatalogs/")
                If catConf.Query("maincat") = "1" Then
                    Return catConf
                End If
            Next catConf
        Next instConf
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns HOME, SCHOOL, STUDENT SYNC or TEACHER SYNC if a catalog name matches those formats
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Program() As String
        Get
            Dim UpName As String = mname.ToUpper
            If UpName.StartsWith("SOSHOME") Then
                Return "HOME"
            ElseIf UpName.StartsWith("SOSSCHOOL") Then
                Return "SCHOOL"
            ElseIf UpName.StartsWith("SOSSTUDENTSYNC") Then
                Return "STUDENT SYNC"
            ElseIf UpName.StartsWith("SOSTEACHERSYNC") Then
                Return "TEACHER SYNC"
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns operating year if a catalog name matches those formats (else -1)
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Year() As Integer
        Get
            Dim intResult As Integer
            ' The last four characters of the raw name, so "SOSSCHOOL2008" gives 2008 and "master"
            ' ("ster") gives -1.
            If Integer.TryParse(Right(mname, 4), intResult) Then
                Return intResult
            End If
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Gets/Sets the db_version value for the catalog
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property DBVersion() As String
        Get
            ' A NULL db_version reads as an empty string.
            Return ExecuteScaler("select db_version from application_settings").ToString.Trim
        End Get
        Set(ByVal Value As String)
            ' The length is checked before trimming, so surrounding spaces count toward the
            ' minimum of 6.
            If Value.Length >= 6 Then
                Value = Value.Trim
                ExecuteNonQuery("update application_settings set db_version = '" + Util.esc(Value) + "'", True)
            Else
                Throw New InformationalException("Version number is invalid")
            End If

        End Set
    End Property



    Public Sub TestConnection()
        Dim current As Boolean = RetryFailedConnections
        Try
            ' Retries are off here, so one failed attempt is reported at once. The caller's
            ' setting is restored afterwards.
            RetryFailedConnections = False
            OpenConnection()
            CloseConnection()
        Finally
            RetryFailedConnections = current
        End Try
    End Sub

    Public Function NewConnection() As System.Data.SqlClient.SqlConnection
        Return New SqlClient.SqlConnection(Me.GetConnectionString(UserTypeForExecute).ToString)
    End Function

    Public ReadOnly Property SAConnectionString() As String
        Get
            Return GetConnectionString(UserType.sa).ToString
        End Get
    End Property

    Public ReadOnly Property SOSUserConnectionString() As String
        Get
            Return GetConnectionString(UserType.SOS).ToString()
        End Get
    End Property

    ''' <summary>
    ''' GeneralConnectionsString builds a new builder on each call, so changing the result affects
    ''' no other caller. User types other than sa and SOS leave passwd empty and throw.
    ''' </summary>
    Public Function GetConnectionString(ut As UserType) As System.Data.SqlClient.SqlConnectionStringBuilder
        ''throws exception if there is no password
        Dim passwd As String = ""
        Dim connStr As System.Data.SqlClient.SqlConnectionStringBuilder = GeneralConnectionsString
        Select Case ut
            Case UserType.sa
                connStr.UserID = "sa"
                passwd = Instance.SAPassword
            Case UserType.SOS
                connStr.UserID = Me.SOSUser.Name
                passwd = SOSUserPassword
        End Select
        If passwd Is Nothing OrElse passwd.Length = 0 Then
            Throw New Exception("No " & ut.ToString() & " password found for: " & Me.Instance.FriendlyName & "." & Name)
        End If
        connStr.Password = passwd
        Return connStr
    End Function

    ''' <summary>
    ''' Return a connection string to the database with the correct catalog/server
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property GeneralConnectionsString As System.Data.SqlClient.SqlConnectionStringBuilder
        Get
            Dim connStr As New System.Data.SqlClient.SqlConnectionStringBuilder
            connStr.InitialCatalog = Name
            connStr.DataSource = Server
            ' A named instance is addressed as SERVER\INSTANCE; a default instance by server name
            ' alone.
            If Not Instance.IsDefault Then connStr.DataSource = Server & "\" & Instance.Name

            ' Without pooling, Close ends the server session. Other code here uses single_user,
            ' restore, detach and drop, which need no idle sessions left in the database.
            connStr.Pooling = False
            connStr.ConnectTimeout = 30
            Return connStr
        End Get
    End Property

    ''' <summary>
    ''' Open the connection to the db. The property is gotten from the instance
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OpenConnection()
        Try
            Log.AddDebug("Is connection open")
            Dim execUserType As UserType = UserTypeForExecute
            ' The connection string is only assigned while the connection is closed. An open
            ' connection is reused as it is, even if UserTypeForExecute has changed since it was
            ' opened.
            If mobjConn.State <> ConnectionState.Open Then
                Log.AddDebug("Connection not opened")
                ' A Nothing user type falls through to the SOS credentials.
                If execUserType = UserType.sa Then
                    mobjConn.ConnectionString = SAConnectionString
                Else
                    ''else for the moment we assume that there is no difference between the sos and sa UserTypes for opening connections
                    If True Then
                        mobjConn.ConnectionString = SOSUserConnectionString
                    End If
                End If
                Dim logConnStr As New SqlClient.SqlConnectionStringBuilder(mobjConn.ConnectionString)
                ' The password is removed only from the copy that is logged, not from the live
                ' connection.
                logConnStr.Remove("Password")
                Log.AddDebug("connstr: " & logConnStr.ToString)
                Log.AddDebug("Connected to " & Instance.FriendlyName & "." & Name)
                mobjConn.Open()
                If mintRetries > 0 Then
                    Log.AddDebug("Connection finally succeeded after " & mintRetries & " attempt(s)")
                    mintRetries = 0
                End If
            End If
        Catch exSQL As SqlClient.SqlException
            ' Retries only when RetryFailedConnections is on and the error number is not a known
            ' login failure. Bad credentials fail at once instead of waiting through the retry
            ' loop.
            Dim reConnect As Boolean = RetryFailedConnections And Not Singleton.GetInstance.LoginFailedErrorCodes.Contains(exSQL.Number)
            If reConnect Then
                ' The check runs with mintRetries from 0 to 5, so there are up to 6 retries after
                ' the first failure. Each retry waits 5 s plus up to the 30 s connect timeout. The
                ' counter is reset on success or when giving up, so the next call starts fresh.
                If mintRetries <= RETRY_CONNECT_MAX Then
                    mintRetries += 1
                    Log.AddDebug(exSQL.Message)
                    Log.AddDebug("Retrying connect. Attempt: " & mintRetries)
                    Threading.Thread.Sleep(5000)
                    ' The retry is recursive. A failure inside it is thrown out of this Catch and
                    ' is not caught again by this Try.
                    OpenConnection()
                Else
                    Log.AddErr("Giving up connecting connecting after " & mintRetries & " attempt(s)")
                    mintRetries = 0
                    Throw exSQL
                End If
            Else
                Throw exSQL
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub CloseConnection()
        If mobjConn.State <> ConnectionState.Closed Then
            Log.AddDebug("Disconnecting from " & Name)
            mobjConn.Close()
        End If
    End Sub

    Public Sub CloseReader()
        If mdr IsNot Nothing AndAlso Not mdr.IsClosed Then
            mdr.Close()
        End If
        CloseConnection()
    End Sub

    Public Property UserTypeForExecute() As Nullable(Of UserType)
        Get
            ' An unset value falls back to the instance's user type. It is Nothing only when there
            ' is no instance either.
            If Not muserTypeForExecute.HasValue Then
                If Instance IsNot Nothing Then
                    Return Instance.UserTypeForExecution
                End If
            End If
            Return muserTypeForExecute
        End Get
        Set(ByVal value As Nullable(Of UserType))
            muserTypeForExecute = value
        End Set
    End Property

    ''' <summary>
    ''' Execute reader
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteReader(ByVal sql As String, ByVal ParamArray params As SqlClient.SqlParameter()) As SqlClient.SqlDataReader
        ' There is one shared connection and command, so any previous reader is closed first. The
        ' returned reader leaves the connection open until CloseReader, or until the next Execute
        ' call closes it.
        CloseReader()
        OpenConnection()
        SQLCommand.CommandText = sql
        SQLCommand.Parameters.Clear() 'Empty out intrinsic parameters (quotename, server, instance)
        For Each param As SqlClient.SqlParameter In params
            SQLCommand.Parameters.Add(param)
        Next
        If LogSQL Then Log.AddDebug(sql)
        mdr = SQLCommand.ExecuteReader()
        Return mdr
    End Function

    ''' <summary>
    ''' This function is a short hand way of running a single return value query from a database. The passed sql should just return 1 value per row
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteScaler(ByVal sql As String, ByVal ParamArray params As SqlClient.SqlParameter()) As Object
        OpenConnection()
        If LogSQL Then Log.AddDebug(sql)
        Dim objResult As Object
        SQLCommand.CommandText = sql
        Try
            For Each param As SqlClient.SqlParameter In params
                SQLCommand.Parameters.Add(param)
            Next
            objResult = SQLCommand.ExecuteScalar()
        Finally
            ' Parameters are cleared after execution here, and before execution in ExecuteReader.
            ' Either way, parameters added by one call never carry over to the next call on the
            ' shared command.
            SQLCommand.Parameters.Clear() 'Empty out intrinsic parameters (quotename, server, instance)
            CloseConnection()
        End Try
        Return objResult
    End Function

    Public Function ExecuteNonQuery(ByVal sql As System.Text.StringBuilder) As Integer
        Return ExecuteNonQuery(sql.ToString)
    End Function

    ''' <summary>
    ''' Excute a sql statement that is usually; opens connection closes connection and is used to update the db instead of 
    ''' find data 0r lookup data
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <remarks></remarks>
    Public Function ExecuteNonQuery(ByVal sql As String, Optional ByVal log As Boolean = True) As Integer
        Dim intRowsAffected As Integer = 0
        Dim statement As String = ""
        Dim intCount As Integer = 0
        Dim intProgress As Integer = 0
        ' Splits the script into batches on lines that hold only GO (any case), optionally padded
        ' with spaces or tabs and ended by CRLF, or by LF as AppendLine writes it on Mono. A GO on
        ' the last line with no line break does not split and stays inside the last batch.
        Dim statements() As String = System.Text.RegularExpressions.Regex.Split(sql, "^[ |\t]*[gG][oO][ |\t]*\r?\n", System.Text.RegularExpressions.RegexOptions.Multiline)
        If statements.Length > 0 Then
            Try
                OpenConnection()
                For Each statement In statements
                    intCount += 1
                    If statement.Trim.Length > 0 Then
                        SQLCommand.CommandText = statement
                        If LogSQL And log Then Me.Log.AddDebug(statement)
                        ' SqlCommand.ExecuteNonQuery returns -1 for batches that are not INSERT,
                        ' UPDATE or DELETE, so DDL batches lower the summed total.
                        intRowsAffected += SQLCommand.ExecuteNonQuery()
                        ' Progress counts every segment, including blank ones that are skipped, so
                        ' it is not the count of executed batches. With 4 segments, the 3rd gives
                        ' Ceiling(3 / 4 * 100) = 75. If the last segment is blank, no event
                        ' reaches 100.
                        intProgress = Math.Ceiling(intCount / statements.Length * 100)
                        Me.Log.AddDebug("Batch: " & intCount.ToString & " (" & intProgress.ToString & "%)")
                        RaiseEvent BatchProgressUpdate(intProgress)
                    End If
                Next
            Finally
                CloseConnection()
            End Try
        End If
        Return intRowsAffected
    End Function

    Private Sub AddIntrinsicParameters()
        SQLCommand.Parameters.Add("@_cat_", SqlDbType.NVarChar, 128).Value = Name.QuoteName
    End Sub

    Public Function CallProc(ByVal sproc As String, ByVal paramObject As Object) As DataTable
        Dim data As New DataTable
        ' Uses its own connection with UserTypeForExecute credentials, not the shared mobjConn, so
        ' it can run while a reader is open on this catalog.
        Using conn As SqlClient.SqlConnection = NewConnection()
            Dim comm As SqlClient.SqlCommand = conn.CreateCommand
            With comm
                .CommandType = CommandType.StoredProcedure
                .CommandText = sproc
                ' Each public property of paramObject becomes a parameter named "@" plus the
                ' property name. Property names must therefore match the procedure's parameter
                ' names exactly. For example, New With {.dbname = ...} becomes @dbname.
                For Each prop As PropertyInfo In paramObject.GetType().GetProperties
                    Dim param As String = "@" + prop.Name
                    Dim val As Object = prop.GetValue(paramObject, Nothing)
                    .Parameters.AddWithValue(param, val)
                Next
            End With
            conn.Open()
            Dim dAdap As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(comm)
            dAdap.Fill(data)
        End Using
        Return data
    End Function


    ''' <summary>
    ''' Get a local copy of the SQLCommand object used for query execution and create one if not yet initiallized
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property SQLCommand() As SqlClient.SqlCommand
        Get
            ' 1800 s is a 30-minute timeout for long scripts, backups and restores. The command is
            ' bound to the shared connection.
            If mobjCmd Is Nothing Then
                mobjCmd = New SqlClient.SqlCommand
                mobjCmd.Connection = mobjConn
                mobjCmd.CommandTimeout = 1800
            End If
            Return mobjCmd
        End Get
    End Property


    ''' <summary>
    ''' Whether the dbversion of this catalog matches the latest available for that program and year (not if an higher version ie SOA exiss)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsDBVersionLatest() As Boolean
        Get
            ' Exact string comparison after trimming both sides, not a numeric version comparison.
            Return DBVersion = LatestDBVersion
        End Get
    End Property

    ''' <summary>
    ''' The database version string, that sets versions as numerical values (comparison of minor versions is done quite simply,=.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LatestDBVersion() As String
        Get
            Return mConf.Query("latestdbversion").Trim
        End Get
    End Property

    ''' <summary>
    ''' LDF file on server, if attached
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LDF() As File
        Get
            If mobjLDF Is Nothing Then
                SetDBFileInfo()
            End If
            Return mobjLDF
        End Get
    End Property

    ''' <summary>
    ''' MDf file on server, if attached
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MDF() As File
        Get
            If mobjMDF Is Nothing Then
                SetDBFileInfo()
            End If
            Return mobjMDF
        End Get
    End Property

    ''' <summary>
    ''' Read the db files into the MDF/LDF object (only if there actually attached as exceptions are triggered if applied to detached databases)
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetDBFileInfo()
        ' Files are classified by extension. Files ending in neither LDF nor MDF are ignored, and
        ' the database must be attached.
        Dim dr As SqlClient.SqlDataReader = ExecuteReader("select filename from sysfiles")
        While dr.Read
            Dim strFile As String = CStr(dr(0))
            strFile = strFile.Trim
            If strFile.EndsWith("LDF", System.StringComparison.CurrentCultureIgnoreCase) Then
                mobjLDF = New File(strFile)
            ElseIf strFile.EndsWith("MDF", StringComparison.CurrentCultureIgnoreCase) Then
                mobjMDF = New File(strFile)
            End If
        End While
        dr.Close()
        CloseConnection()
    End Sub

    ''' <summary>
    ''' Used if you know that the MDF, LDF have changed
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ForgetDBLoads()
        mobjLDF = Nothing
        mobjMDF = Nothing
    End Sub

    ''' <summary>
    ''' Attach the catalog and LDF and MDF files to the current instance
    ''' </summary>
    ''' <param name="MDF"></param>
    ''' <remarks></remarks>
    Public Sub Attach(ByVal MDF As File)
        Attach(MDF, Nothing)
    End Sub

    Public Sub Attach(ByVal MDF As File, ByVal LDF As File)
        Dim strSQL As String = "Execute sp_attach_db '" & Util.esc(mname) & "', '" & Util.esc(MDF.FullName) & "'"
        If LDF IsNot Nothing Then strSQL &= ", '" & Util.esc(LDF.FullName) & "'"
        Master.ExecuteNonQuery(strSQL, True)
        ' Cached file info is dropped so MDF/LDF are read again from the newly attached files.
        ForgetDBLoads()
    End Sub

    ''' <summary>
    ''' Detach the SOS catalog and delete the associated Mdf and Ldf files from the table
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Detach()
        ' Detaching an unattached catalog only logs a warning; it does not throw.
        If IsAttached Then
            Dim strSQL As String = "Execute sp_detach_db '" & Util.esc(Name) & "'"
            Master.ExecuteNonQuery(strSQL, True)
        Else
            Log.AddWarn("Refusing to detach unattached catalog: " & Name)
        End If
    End Sub

    ''' <summary>
    ''' Returns whether a catalog is currently attached
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsAttached() As Boolean
        Get
            Dim sql As String = "select count(*) from sysdatabases where name = @name"
            ' Looked up from master, so it also works when this catalog does not exist.
            Return Master.ExecuteScaler(sql, New SqlClient.SqlParameter("@name", Name)) = 1
        End Get
    End Property

    ''' <summary>
    ''' Alias for IsAttached
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Exists() As Boolean
        Get
            Return IsAttached
        End Get
    End Property

    ''' <summary>
    ''' Returns a catalog object proxied off of the master database at the same server/instance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Master() As Catalog
        Get
            ' A new master catalog, and so a new connection, on every access. It runs with this
            ' catalog's user type.
            Dim masterCat As New Catalog("master", Me.Instance)
            masterCat.UserTypeForExecute = Me.UserTypeForExecute
            Return masterCat
        End Get
    End Property


    Public Property SOSUserPassword() As String
        Get
            ' The password is kept encrypted in msosUserPassword and decrypted on every read. SOS
            ' catalogs take it from config "sospwd". Master and mmupdate catalogs take the main
            ' catalog's password and encrypt it again. Any other catalog throws.
            If msosUserPassword Is Nothing Then
                If IsSOS() Then
                    msosUserPassword = mConf.Query("sospwd").Trim  'using SQL user from config
                ElseIf IsMaster() Or IsMMUpdate() Then
                    msosUserPassword = GetMainCatalog.SOSUserPassword.Encrypt()
                Else
                    Throw New Exception("Invalid database type; no password available.")
                End If

                If msosUserPassword = "" Then
                    Throw New Exception("SOS user password not found for catalog: " & Name & ". Check Config file")
                End If
            End If
            Return msosUserPassword.Decrypt
        End Get
        Set(ByVal value As String)
            ' Stores the encrypted form, so the getter's Decrypt gives back the value passed in.
            msosUserPassword = value.Encrypt
        End Set
    End Property


    Private Const REVISION_CATALOG_PREFIX As String = "mmupdate"

    Public ReadOnly Property IsMMUpdate() As Boolean
        Get
            ' Name is uppercase, so the prefix is compared in uppercase too.
            Return Name.StartsWith(REVISION_CATALOG_PREFIX.ToUpper)
        End Get
    End Property

    Public ReadOnly Property IsReady() As Boolean
        Get
            Return (ErrorMessage.Length = 0)
        End Get
    End Property

    Public ReadOnly Property ErrorMessage() As String
        Get
            Dim strError As String = ""
            If mname.Length = 0 Then
                strError &= "No database/catalog specified" & vbCrLf
            End If
            If Not Me.Instance.IsDefault AndAlso Me.Instance.Name.Length = 0 Then
                strError &= "No server\instance specified"
            End If
            Try
                Dim intYear As Integer = Year
                If intYear = -1 Then Throw New FormatException(mname)
            Catch ex As Exception
                strError &= "Catalog name must end in a year (YYYY)" & vbCrLf
            End Try

            Return strError
        End Get
    End Property


    Public Sub Backup(ByVal file As File)
        ' The old file is removed first. WITH INIT also overwrites any backup sets already in the
        ' file.
        file.Delete()
        Dim sql As String = "backup database " _
                            & Name _
                            & " to disk = N'" _
                            & Util.esc(file.FullName) _
                            & "' with init"
        ExecuteNonQuery(sql, True)
        Return
    End Sub

    ''' <summary>
    ''' Restore the bkfile ( with replace/recovery options) to the db
    ''' </summary>
    ''' <param name="bkFile"></param>
    ''' <remarks></remarks>
    Public Sub Restore(ByVal bkFile As File)
        Restore(bkFile, False)
        ' File paths may change on restore, so the cached MDF/LDF are dropped and re-read on next
        ' use.
        ForgetDBLoads()
    End Sub

    Public Sub Restore(ByVal bkFile As File, ByVal blnMove As Boolean)
        ' The whole restore is sent through master, because a session inside the database would
        ' block it. single_user first disconnects other sessions, and multi_user is restored at
        ' the end of the same batch.
        Dim sql As String = "alter database " & Name & " set single_user with rollback immediate;"
        Dim strMDF, strLDF As String
        sql &= "restore database " _
                            & Name _
                            & " from disk = '" _
                            & Util.esc(Trim(bkFile.FullName)) _
                            & "' with replace, recovery"
        Dim dr As SqlClient.SqlDataReader
        If blnMove Then
            ' Takes the first file-list row as the data file and the second as the log. Move
            ' targets come from the currently attached database's files.
            dr = ExecuteReader("restore filelistonly from disk = '" & Util.esc(bkFile.FullName) & "'")
            dr.Read()
            strMDF = dr("LogicalName")
            dr.Read()
            strLDF = dr("LogicalName")
            dr.Close()
            CloseConnection()
            sql &= ", move '" & strMDF & "' to '" & Util.esc(MDF.FullName) & "'"
            sql &= ", move '" & strLDF & "' to '" & Util.esc(LDF.FullName) & "'; "
        Else
            sql &= "; "
        End If
        sql &= "alter database " & Name & " set multi_user"
        Master.ExecuteNonQuery(sql, True)
    End Sub

    Private mmdfLogicalName As String
    Private mldfLogicalName As String
    Private mmdfSize As Long
    Private mldfSize As Long

    ''' <summary>
    ''' SYS.DATABASE_FILES based tables for each database LDF and MDF
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MDFLogicalName() As String
        Get
            EnsureCached_sys_databasetable()
            Return mmdfLogicalName
        End Get
    End Property

    Public ReadOnly Property LDFLogicalName() As String
        Get
            EnsureCached_sys_databasetable()
            Return mldfLogicalName
        End Get
    End Property

    Public ReadOnly Property MDFSize() As String
        Get
            EnsureCached_sys_databasetable()
            Return CStr(mmdfSize)
        End Get
    End Property

    Public ReadOnly Property LDFSize() As String
        Get
            EnsureCached_sys_databasetable()
            Return CStr(mldfSize)
        End Get
    End Property


    Private mcached_sys_databasetable As Boolean = False
    Private Sub EnsureCached_sys_databasetable()
        ' Loaded once per object; ForgetDBLoads does not reset this cache.
        If mcached_sys_databasetable Then Return
        Dim bytes As New ByteSize
        Using dReader As System.Data.SqlClient.SqlDataReader = ExecuteReader("select * from sys.database_files")
            While dReader.Read
                ' sys.database_files sizes are in 8 KB pages, so size 1280 is 10240 KB. With
                ' several files of one type, the last one read wins. Integer arithmetic throws
                ' OverflowException above 268,435,455 pages.
                Select Case CInt(dReader("type"))
                    Case 0 'data file
                        mmdfLogicalName = dReader("name")
                        bytes.Kilobytes = CInt(dReader("size")) * 8
                        mmdfSize = bytes.Bytes
                    Case 1 'log file
                        mldfLogicalName = dReader("name")
                        bytes.Kilobytes = CInt(dReader("size")) * 8
                        mldfSize = bytes.Bytes
                End Select
            End While
        End Using
        mcached_sys_databasetable = True
    End Sub

    ''' <summary>
    ''' Update the database to the latest version (SOA is not applicable)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateDBVersionToLatest()
        Dim strSQL As String = "update application_settings set db_version = '" & Me.LatestDBVersion & "'"
        ' app_version is only written for HOME catalogs or 2007 catalogs, and it gets the
        ' catalog's year.
        If Program = "HOME" Or Year = 2007 Then
            strSQL &= ", app_version = '" & Year & "'"
        End If
        ExecuteNonQuery(strSQL, True)
    End Sub

    Public ReadOnly Property [Next]() As Catalog
        Get
            Return GetSOSSibling(1)
        End Get
    End Property

    Public ReadOnly Property Previous() As Catalog
        Get
            Return GetSOSSibling(-1)
        End Get
    End Property

    ''' <summary>
    ''' Returns the first configured SOS catalog of the same program whose year differs by
    ''' proximity, for example SCHOOL 2008 with +1 gives SCHOOL 2009. Returns Nothing when none is
    ''' configured.
    ''' </summary>
    Private Function GetSOSSibling(ByVal proximity As Integer) As Catalog
        For Each inst As Instance In Instances.GetAllSOSConfiguredInstances
            For Each cat As Catalog In inst.ConfiguredCatalogs
                If cat.Program <> Program Then Continue For
                If Not cat.IsSOS Then Continue For
                If cat.Year = Year + proximity Then Return cat
            Next cat
        Next inst
        Return Nothing
    End Function

    Private Sub AppendScript(ByVal strResource As String, ByVal scripts As ArrayList)
        Dim strBody As String = Util.GetResourceContents(strResource, "", True)
        Dim s As New Script
        s.Name = Util.RemoveExtention(strResource)
        s.Body = strBody
        scripts.Add(s)
    End Sub

    ''' <summary>
    ''' Returns the update script names that would bring a db from its current version to this one
    ''' </summary>
    ''' <param name="fromCat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MigrationScripts(ByVal fromCat As Catalog) As ArrayList
        Dim scripts As New ArrayList
        Dim encrypted As Boolean = False
        Dim ext As String = IIf(Program = "SCHOOL", "gz", "sql")
        ' Covers every year step from fromCat.Year up to Year. For SCHOOL 2007 to 2009 the order
        ' is school-update2007-2008.gz, encrypt-ecash2008.gz, populate-curriculum2008.gz,
        ' populate-subject-unit-assignment2008.gz, then the same four for 2008-2009. The list is
        ' empty when fromCat.Year >= Year.
        For intVersion As Integer = fromCat.Year To (Year - 1)
            Dim strResource As String = Program.ToLower & "-update" & intVersion & "-" & intVersion + 1 & "." & ext
            AppendScript(strResource, scripts)
            If Program = "SCHOOL" Then
                ' The ecash encryption script is only added for target years 2008 and later.
                If intVersion + 1 >= 2008 Then
                    strResource = "encrypt-ecash" & intVersion + 1 & ".gz"
                    AppendScript(strResource, scripts)
                End If
                strResource = "populate-curriculum" & intVersion + 1 & ".gz"
                AppendScript(strResource, scripts)
                strResource = "populate-subject-unit-assignment" & intVersion + 1 & ".gz"
                AppendScript(strResource, scripts)
            End If

        Next
        Return scripts
    End Function

    ''' <summary>
    ''' encrypts the password of the user in to an extended form of characters (15 incstead of 8). used by legacy
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EncryptPasswords()
        Dim strScript As String = ""
        ' All rows are read and the reader closed before any update runs, because the shared
        ' connection cannot execute while the reader is open. Empty passwords are set to NULL
        ' instead of being encrypted.
        Dim dr As System.Data.SqlClient.SqlDataReader = ExecuteReader("Select user_id, password from [user] where password is not null")
        While dr.Read
            If dr(1).ToString.Length = 0 Then
                strScript &= "Update [user] set password = NULL where user_id = '" & Util.esc(dr(0).ToString) & "'" & vbCrLf
            Else
                strScript &= "Update [user] set password = '" & Util.esc(dr(1).ToString.Encrypt) & "' where user_id = '" & Util.esc(dr(0).ToString) & "'" & vbCrLf
            End If
        End While
        dr.Close()
        CloseConnection()
        ' The UPDATEs have no GO between them and run as a single batch. With no rows the script
        ' is empty and no statement executes.
        ExecuteNonQuery(strScript, True)
    End Sub

    Public Sub EncryptPasswords(ByVal blnCheck As Boolean)
        If blnCheck Then
            ' Only proceeds when user.password is 32 long. An admin password shorter than 13
            ' characters is taken as not yet encrypted.
            Dim strSQL As String = "SELECT Count(*) FROM SYS.SYSCOLUMNS WHERE NAME = 'password' and id = object_id('user') and [length] = 32"
            If ExecuteScaler(strSQL) = 0 Then
                Throw New Exception("The database does not appear to support this feature")
            End If
            Dim dr As SqlClient.SqlDataReader = ExecuteReader("Select password from [user] where user_type = 'A'")
            dr.Read()
            Dim strAdminPassword As String = dr(0).ToString
            dr.Close()
            CloseConnection()
            If strAdminPassword.Length < 13 Then
                EncryptPasswords()
            Else
                Throw New InformationalException("The passwords appear to already have been encrypted")
            End If
        Else
            EncryptPasswords()
        End If
    End Sub

    ''' <summary>
    ''' Connect the user with the same name to the login on the same server
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FixOrphanedUsers()
        Dim strSOSUser As String = SOSUser.Name
        ' update_one relinks the database user to the server login of the same name. This is
        ' needed when the SIDs no longer match, for example after a restore or attach on another
        ' server.
        Dim strSQL As String = "Execute sp_change_users_login 'update_one', '" & Util.esc(strSOSUser) & "', '" & Util.esc(strSOSUser) & "'"
        ExecuteNonQuery(strSQL, True)
    End Sub

    'Leaving it in incase someone updated it.  Remember to change in Sos*.vb if it was
    Public Sub AssociateLoginToUser()
        FixOrphanedUsers()
    End Sub

    ''' <summary>
    ''' Drops and then recreate the SOS user for a catalog
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RecreateUser()
        Dim strUserName As String = SOSUser.Name
        Dim strPassword As String = SOSUserPassword
        RecreateUser(strUserName, strPassword)
    End Sub

    Public Sub RecreateUser(ByVal strUserName As String, ByVal strPassword As String)
        'Assure login is available on master
        With Instance
            ' Switches the instance to this catalog's user type only for EnsureLogin. The Finally
            ' restores it even when EnsureLogin throws.
            Dim previousUserType As UserType = .UserTypeForExecution
            Try
                .UserTypeForExecution = UserTypeForExecute
                .EnsureLogin(strUserName, strPassword)
            Finally
                .UserTypeForExecution = previousUserType
            End Try
        End With

        'Drop user if exists
        Dim strSQL As String = "If Exists(Select [name] From sysusers Where [name] = '" + Util.esc(strUserName) + "') " & vbCrLf
        strSQL += "EXEC sp_dropuser '" & Util.esc(strUserName) & "' " & vbCrLf

        'Add the User
        strSQL += "EXEC sp_adduser '" & Util.esc(strUserName) & "', '" & Util.esc(strUserName) & "', 'public' " & vbCrLf

        'Add the user to a few security roles
        strSQL += "EXEC sp_addrolemember 'db_backupoperator', '" & Util.esc(strUserName) & "' " & vbCrLf
        strSQL += "EXEC sp_addrolemember 'db_owner', '" & Util.esc(strUserName) & "' " & vbCrLf

        'Apply the grantsso
        strSQL += "GRANT SELECT ON [dbo].[term] TO " & strUserName & vbCrLf
        strSQL += "GRANT SELECT ON [dbo].[user] TO " & strUserName & vbCrLf
        strSQL += "GRANT SELECT ON [dbo].[student_subject] TO " & strUserName & vbCrLf
        strSQL += "GRANT SELECT ON [dbo].[student_unit] TO " & strUserName & vbCrLf
        strSQL += "GRANT SELECT ON [dbo].[student_assignment] TO " & strUserName


        ExecuteNonQuery(strSQL, True)

    End Sub

    ''' <summary>
    ''' Drops and then recreates a login and the user for the catalog
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RecreateLogin()
        ' Order matters. The login must exist before the user is mapped to it, and the schema is
        ' dropped before the user is recreated with it. The final association links the user to
        ' the login by name.
        SOSLogin.Recreate(SOSUserPassword)
        SOSSchema.Drop()
        SOSUser.Recreate(SOSLogin, SOSSchema)
        SOSUser.AddRoles()
        SOSLogin.Enable()
        AssociateLoginToUser()
    End Sub

    ''' <summary>
    ''' Add an SOS user to a catalog based on a souce catalog
    ''' </summary>
    ''' <param name="fromCat"></param>
    ''' <remarks></remarks>
    Public Sub AddSOSUser(ByVal fromCat As Catalog)
        SOSUser = New SosSqlUser(Me, fromCat.SOSUser.Name)
        SOSUser.Catalog = Me
        SOSUser.Recreate(fromCat.SOSLogin, fromCat.SOSSchema) 'this automatically sets the catalog
    End Sub

    ''' <summary>
    ''' Returns the dbo schema/user object for this catalog object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SOSSchema() As SqlSchema
        Get
            ' Built once per object from SOSUser.Name at first access. Later changes to SOSUser
            ' are not reflected here or in SOSLogin.
            Static mobjSOSSchema As SqlSchema
            If mobjSOSSchema Is Nothing Then
                mobjSOSSchema = New SqlSchema(Me, SOSUser.Name)
            End If
            Return mobjSOSSchema
        End Get
    End Property

    Private msqlUser As SosSqlUser = Nothing
    Public Property SOSUser() As SosSqlUser
        Get
            ' The user name comes from config "sosuid", or else from the main catalog's SOS user.
            ' An empty result throws. Once built, the object is cached until SetSOSUser or the
            ' setter replaces it.
            Dim strUserName As String = ""
            If msqlUser Is Nothing Then
                If Not mConf Is Nothing Then
                    strUserName = mConf.Query("sosuid").Trim  'using SQL user from config
                End If

                If strUserName = "" Then
                    strUserName = GetMainCatalog.SOSUser.Name 'trying the main catalog
                End If

                If strUserName = "" Then
                    Throw New Exception("SOS user not found for: " + ToString + ". Check config")
                End If

                If msqlUser Is Nothing Then
                    msqlUser = New SosSqlUser(Me, strUserName)
                End If
            End If
            Return msqlUser
        End Get
        Set(ByVal value As SosSqlUser)
            msqlUser = value
        End Set
    End Property

    Public Function SetSOSUser(ByVal user As SosSqlUser) As SosSqlUser
        msqlUser = user
        Return msqlUser
    End Function

    ''' <summary>
    ''' Returns the login object for the SOS* User
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SOSLogin() As SqlLogin
        Get
            Static mobjSOSLogin As SqlLogin
            If mobjSOSLogin Is Nothing Then
                mobjSOSLogin = New SqlLogin(Instance, SOSUser.Name, Me)
            End If
            Return mobjSOSLogin
        End Get
    End Property

    ''' <summary>
    ''' Enable access to a catalog through the application 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnableApp()
        ExecuteNonQuery("Update [application_settings] set show_registration_ind = 0, registration_completed_ind = 1, app_enabled_ind = 1", True)
    End Sub

    ''' <summary>
    ''' Drop/delete a database from a catalog
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Drop()
        Master.ExecuteNonQuery("drop database " & Name, True)
    End Sub

    ''' <summary>
    ''' To temporarily reconnect to an unresponsive instance (if just restarted and not able to connect), set tothe value to True
    ''' </summary>
    Public Property RetryFailedConnections() As Boolean
        Get
            Return mRetryFailedConnections
        End Get
        Set(ByVal value As Boolean)
            mRetryFailedConnections = value
        End Set
    End Property

    ''' <summary>
    ''' Create a database name for a catalog with the given datadir
    ''' </summary>
    ''' <param name="dataDir"></param>
    ''' <remarks></remarks>
    Public Sub Create(ByVal dataDir As Folder)
        Dim sql As New System.Text.StringBuilder
        ' Files are named NAME.mdf and NAME_log.ldf. Data grows by 1 MB steps, the log by 10%.
        Dim mdfFile As File = dataDir.NewFile(Name & ".mdf")
        Dim ldfFile As File = dataDir.NewFile(Name & "_log.ldf")

        sql.AppendLine("create database " & Name & "  on  primary")
        sql.AppendLine("( name = '" & Name & "' , filename = '" & mdfFile.FullName & "' , filegrowth = 1024kb )")
        sql.AppendLine("log on ")
        sql.AppendLine("( name = '" & Name & "_log', filename = '" & ldfFile.FullName & "' , filegrowth = 10%)")
        If Collation IsNot Nothing Then
            sql.AppendLine("collate " & Collation)
        End If
        Master.ExecuteNonQuery(sql)
    End Sub

    ''' <summary>
    ''' Create a database with the default data dir
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Create()
        ' Uses the folder holding the instance's master MDF as the data directory.
        Create(Instance.Master.MDF.Parent)
    End Sub

    ''' <summary>
    ''' The function looks up SOS data directories and based on the server is passed return the one that exists or nothing if neither
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindSOSDataDirectory() As Folder
        Dim machine As LocalHost = LocalHost.GetInstance
        ' The Program Files data folder for this catalog's year is tried first, then the
        ' application data folder. The result is Nothing if neither exists.
        Dim strHomeData As String = "BELVONO\Switched-On Schoolhouse " & Year & " Home\Data\"
        Dim sosDir As Folder = machine.ProgramFilesFolder.NewSubFolder(strHomeData)
        If sosDir.Exists(False) Then
            Return sosDir
        End If
        sosDir = machine.ApplicationDataFolder
        If sosDir.Exists(False) Then
            Return sosDir
        End If
        Return Nothing
    End Function

End Class
End Namespace
