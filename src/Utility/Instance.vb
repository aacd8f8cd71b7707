Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.IO
Imports Microsoft.Win32

Namespace Utility
Public Class Instance

    Private mstrName As String
    Private mstrServer As String
    ''' <summary>
    ''' Nothing means SAPassword falls back to the encrypted "sapwd" value in the instance config.
    ''' </summary>
    Private mSAPassword As String = Nothing
    ''' <summary>
    ''' "" means the service name is not resolved yet. ServiceName fills it on first use and keeps
    ''' it.
    ''' </summary>
    Private mstrServiceName As String = ""
    Private mConf As Config
    ''' <summary>
    ''' SOS is the user type used until a caller sets another.
    ''' </summary>
    Private mut As UserType = UserType.SOS

    '_______________________________________________
    '
    ' name: GetCurrentSOSInstance
    '
    ' Was cleaned over in 09/2011
    ' 
    ' returns the SOS instance running under
    '_______________________________________________
    Public Shared Function GetCurrentSOSInstance() As Instance
        Dim con As String = System.Configuration.ConfigurationManager.AppSettings("ConnectionString")
        Dim strInstance As String = Nothing
        If con Is Nothing Then
            Dim conf As Config = Singleton.GetInstance.Config
            ' The app setting wins. Otherwise the first configured instance holding a catalog with
            ' maincat = 1 is used.
            For Each instConf As Config In conf.QuerySubConfs("/Instances/")
                For Each catConf As Config In instConf.QuerySubConfs("/SOSCatalogs/")
                    If catConf.Query("maincat") = "1" Then
                        strInstance = "(local)\" + instConf.Name
                        Exit For
                    End If
                Next
                ' The inner Exit For leaves only the catalog loop, so this check stops the
                ' instance loop as well.
                If strInstance IsNot Nothing Then
                    Exit For
                End If
            Next
        Else
            strInstance = (New SqlConnectionStringBuilder(con)).DataSource
        End If

        ' If no configured instance has a main catalog, strInstance is still Nothing here and the
        ' constructor cannot split it.
        Return New BELVONO.MMUpdateFix.Utility.Instance(strInstance)
    End Function


    '_______________________________________________
    '
    ' name: AvailableInstances
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Returns the available instances
    '_______________________________________________
    Public Shared ReadOnly Property AvailableInstances() As ArrayList
        Get
            Dim RegKey As RegistryKey = Registry.LocalMachine
            Dim log As LogEntries = BELVONO.MMUpdateFix.Utility.Singleton.GetInstance.Log
            Dim ari As New ArrayList
            Dim Instances As Object = Nothing

            Dim strKeyPath As String
            ' On 64-bit hosts the WOW6432Node path is read, which is where 32-bit installations
            ' register.
            If LocalHost.GetInstance.Is64Bit Then
                strKeyPath = "SOFTWARE\WOW6432NODE\Microsoft\Microsoft SQL Server"
            Else
                strKeyPath = "SOFTWARE\Microsoft\Microsoft SQL Server"
            End If

            log.AddDebug("Reg key " & strKeyPath)
            RegKey = RegKey.OpenSubKey(strKeyPath)
            If Not RegKey Is Nothing Then
                Instances = RegKey.GetValue("Installedinstances")
                RegKey.Close()
            End If
            If Not Instances Is Nothing Then
                Dim strInstance As String
                ' InstalledInstances is a multi-string value, so it arrives as a String array.
                For Each strInstance In CType(Instances, String())
                    strInstance = strInstance.ToUpper
                    ' Only SOS-prefixed names are considered, compared in upper case.
                    If strInstance.StartsWith("SOSHOME") Or _
                        strInstance.StartsWith("SOSSCHOOL") Or _
                        strInstance.StartsWith("SOSSTUDENTSYNC") Or _
                        strInstance.StartsWith("SOSTEACHERSYNC") Then

                        Dim inst As New Instance("(local)\" + strInstance)

                        Dim sc As System.ServiceProcess.ServiceController = inst.ServiceController
                        ' An instance is listed only if its service exists and is not Stopped.
                        ' Paused and pending states still count.
                        If Not sc Is Nothing AndAlso _
                           inst.ServiceController.Status <> System.ServiceProcess.ServiceControllerStatus.Stopped Then
                            ari.Add(inst)
                        End If
                    End If
                Next
            Else
                log.AddDebug("No instances found")
            End If

            Return ari
        End Get
    End Property

    '_______________________________________________
    '
    ' name: Instance
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Creates aninstance object from it's name. Can be:
    ' (local)\SOSSCHOOL
    ' MYSERVER\INST_NAME
    ' etc.
    '_______________________________________________
    Public Sub New(ByVal strName As String)
        ' "MYSERVER\INST" gives server and name. "MYSERVER" alone is the default instance. Text
        ' with two or more backslashes is rejected.
        Dim a() As String = strName.Split("\"c)
        If a.Length = 1 Then
            mstrName = Nothing
            mstrServer = strName
        ElseIf a.Length = 2 Then
            mstrServer = a(0)
            mstrName = a(1)
        Else
            Throw New Exception("Couldn't parse server\instance")
        End If

        ' A default instance, or one not listed under /Instances/, leaves mConf as Nothing.
        ' SAPassword then returns Nothing, and IsMain and ConfiguredCatalogs cannot be used.
        If IsStandard Then
            mConf = Singleton.GetInstance.Config.QuerySubConf("/instances/" + mstrName)
        End If
    End Sub

    '_______________________________________________
    '
    ' name: Clone
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Duplicate the object
    '_______________________________________________
    Public Function Clone() As Instance
        ' Cached edition, version, service name and configured catalogs are not copied. The clone
        ' queries them again.
        Dim ins As New Instance(Me.FullName)
        ins.Config = Me.Config
        ' The getter may decrypt the config value, so the clone holds the plain password in its
        ' own field.
        ins.SAPassword = Me.SAPassword
        Return ins
    End Function

    '_______________________________________________
    '
    ' name: Config
    '
    ' Was cleaned over in 09/2011
    ' 
    ' the instance config.
    '_______________________________________________
    Friend Property Config() As Config
        Get
            Return mConf
        End Get
        Set(ByVal Value As Config)
            mConf = Value
        End Set
    End Property

    '_______________________________________________
    '
    ' name: Name
    '
    ' Was cleaned over in 09/2011
    ' 
    ' the name of the instance. e.g. SOSSCHOOL (if 
    ' this isthe default insance, Name is Nothing...
    '_______________________________________________
    Public Property Name() As String
        Get
            Return mstrName
        End Get
        Set(ByVal Value As String)
            mstrName = Value
        End Set
    End Property

    '_______________________________________________
    '
    ' name: FriendlyName
    '
    ' Was cleaned over in 09/2011
    ' 
    ' the friendly instance name: e.g. Server: (local) 
    ' instance name: SOSSCHOOL. for the default instance
    ' the server could be Server name and there's no
    ' instance name
    '_______________________________________________
    Public ReadOnly Property FriendlyName() As String
        Get
            If IsDefault Then
                Return Server
            Else
                Return Server + "\" + Name
            End If
        End Get
    End Property

    '_______________________________________________
    '
    ' name: IsNonStandard
    '
    ' Was cleaned over in 09/2011
    ' 
    ' True if this instance is not found in the config
    '_______________________________________________
    Public ReadOnly Property IsNonStandard() As Boolean
        Get
            ' A default instance has no name to look up, so it always counts as non-standard.
            If IsDefault Then
                Return True
            End If
            Dim mainConf As Config = Singleton.GetInstance.Config
            For Each instConf As Config In mainConf.QuerySubConfs("/Instances/")
                ' Instance names are matched against config entries case-insensitively.
                If instConf.Name.ToLower = Me.Name.ToLower Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    '_______________________________________________
    '
    ' name: IsStandard
    '
    ' Was cleaned over in 09/2011
    ' 
    ' True if this instance is found in the config
    '_______________________________________________
    Public ReadOnly Property IsStandard() As Boolean
        Get
            Return Not IsNonStandard
        End Get
    End Property

    '_______________________________________________
    '
    ' name: IsDefault
    '
    ' Was cleaned over in 09/2011
    ' 
    ' is this the default instance? if true Server is the server
    ' 
    '_______________________________________________
    Public ReadOnly Property IsDefault() As Boolean
        Get
            Return mstrName Is Nothing
        End Get
    End Property

    '_______________________________________________
    '
    ' name: Master
    '
    ' Was cleaned over in 09/2011
    ' 
    ' The Master catalog of this instance
    '_______________________________________________
    Public ReadOnly Property Master() As Catalog
        Get
            Return New Catalog("master", Me)
        End Get
    End Property

    '_______________________________________________
    '
    ' name: SAPassword
    '
    ' Was cleaned over in 09/2011
    ' 
    ' the SA Password. used to build the connection string
    ' if the password is null, the connection string is build 
    ' using integrated security
    '_______________________________________________
    Public Property SAPassword() As String
        Get
            Dim enc As String = ""
            If Not mSAPassword Is Nothing Then
                Return mSAPassword
            End If
            If Not mConf Is Nothing Then
                enc = mConf.Query("sapwd")
            End If
            ' An empty or absent config value gives Nothing, which leads to integrated security.
            If enc = "" Then
                Return Nothing
            End If
            ' The decrypted value is not stored, so each read decrypts the config value again.
            Return enc.Decrypt()
        End Get
        Set(ByVal Value As String)
            mSAPassword = Value
        End Set
    End Property

    '_______________________________________________
    '
    ' name: IsMain
    '
    ' Was cleaned over in 09/2011
    ' 
    ' True if this instance contains a maincat
    '_______________________________________________
    Public ReadOnly Property IsMain() As Boolean
        Get
            ' Requires mConf. For a default or unlisted instance it is Nothing, and this throws.
            For Each catConf As Config In mConf.QuerySubConfs("/SOSCatalogs/")
                If catConf.Query("maincat") = "1" Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    '_______________________________________________
    '
    ' name: SOSCatalogs
    '
    ' Was cleaned over in 09/2011
    ' 
    ' The SOS catalogs in this instance. excludes the archive 
    ' catalogs!
    '_______________________________________________
    Public ReadOnly Property SOSCatalogs() As Catalogs
        Get
            Dim cats As New Catalogs(Me)
            For Each cat As Catalog In Me.Catalogs
                If cat.IsSOS And Not cat.IsArchive Then
                    cats.Add(cat)
                End If
            Next
            Return cats
        End Get
    End Property

    '_______________________________________________
    '
    ' name: Catalogs
    '
    ' Was cleaned over in 09/2011
    ' 
    ' The released/configured catalogs in this instances
    ' It means, catalogs that their files are attached or 
    ' online but are not dettached!
    '_______________________________________________
    Public ReadOnly Property Catalogs() As Catalogs
        Get
            Dim cs As New Catalogs(Me)
            ' This is not cached. Every access runs a query against master and builds a new
            ' collection.
            ' Master builds a new catalog on each access, so the reader is closed on the one it came
            ' from.
            Dim master As Catalog = Me.Master
            Dim dr As SqlDataReader = master.ExecuteReader("select distinct [name] from sysdatabases")
            While dr.Read
                cs.Add(New Catalog(CType(dr("name"), String), Me))
            End While
            master.CloseReader()
            Return cs
        End Get
    End Property

    '_______________________________________________
    '
    ' name: ConfiguredCatalogs
    '
    ' Was cleaned over in 09/2011
    ' 
    ' The catalogs found in the config of this instance. 
    ' We save this in memory so we won't hit the DB over and over
    '_______________________________________________
    Public ReadOnly Property ConfiguredCatalogs() As Catalogs
        Get
            ' Cached per object from the config, so catalogs added to the config later are not
            ' seen by this object.
            Static _cs As Catalogs = Nothing
            If _cs Is Nothing Then
                _cs = New Catalogs
                ' Requires mConf, as IsMain does.
                For Each conf As Config In mConf.QuerySubConfs("/SOSCatalogs/")
                    _cs.Add(New Catalog(conf.Name, Me))
                Next
            End If
            Return _cs
        End Get
    End Property

    '_______________________________________________
    '
    ' name: AddCatalog
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Adda catalog to the list of the instance catalogs
    '_______________________________________________
    Public Sub AddCatalog(ByVal cat As Catalog, ByVal create As Boolean)
        cat.Instance = Me
        ' Me.Catalogs builds a fresh collection from the server on each access. The collection
        ' this adds to is not kept on this object.
        Me.Catalogs.Add(cat, create)
    End Sub

    '_______________________________________________
    '
    ' name: AddCatalog
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Adds a catalog to the list of the instance catalogs
    '_______________________________________________
    Public Sub AddCatalog(ByVal cat As Catalog)
        cat.Instance = Me
        Me.Catalogs.Add(cat, False)
    End Sub

    '_______________________________________________
    '
    ' name: AttachCatalog
    '
    ' Adds a catalog to this instance and attaches its files
    '_______________________________________________
    Public Sub AttachCatalog(ByVal name As String, ByVal mdf As File, ByVal ldf As File)
        Dim cat As Catalog = Me.Catalogs.Add(New Catalog(name, Me), False)
        cat.Attach(mdf, ldf)
    End Sub

    '_______________________________________________
    '
    ' name: StartService
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Starts the instance SQL Server service
    '_______________________________________________
    Public Sub StartService()
        ' Each ServiceController access enumerates all services anew. If the service is not found,
        ' it is Nothing and this line throws.
        If Me.ServiceController.Status = System.ServiceProcess.ServiceControllerStatus.Running Then
            Return
        End If
        Me.ServiceController.Start()
        ' There is no timeout, so this blocks until the service reports Running.
        Me.ServiceController.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Running)
    End Sub

    '_______________________________________________
    '
    ' name: StopService
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Stops instance sql server service
    '_______________________________________________
    Public Sub StopService()
        If Me.ServiceController.Status = System.ServiceProcess.ServiceControllerStatus.Stopped Then
            Return
        End If

        Me.ServiceController.Stop()
        ' There is no timeout, so this blocks until the service reports Stopped.
        Me.ServiceController.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Stopped)
    End Sub

    '_______________________________________________
    '
    ' name: ServiceController
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Returns a service controller for this instance SQL Server
    '_______________________________________________
    Public ReadOnly Property ServiceController() As System.ServiceProcess.ServiceController
        Get
            Dim si As System.ServiceProcess.ServiceController()
            Dim strServiceName As String = Me.ServiceName.ToLower
            si = System.ServiceProcess.ServiceController.GetServices
            For i As Integer = 0 To si.Length - 1
                ' Service names are matched case-insensitively.
                If si(i).ServiceName.ToLower = strServiceName Then
                    Return si(i)
                End If
            Next
            ' Callers must handle Nothing. NTService and AvailableInstances check for it.
            Singleton.GetInstance.Log.AddWarn("Couldn't find ServiceControler for instance: " + Me.FriendlyName)
            Return Nothing
        End Get
    End Property

    '_______________________________________________
    '
    ' name: NTService
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Returns a controllable service
    '_______________________________________________
    Public ReadOnly Property NTService() As SqlNTService
        Get
            Dim sc As System.ServiceProcess.ServiceController = Me.ServiceController
            If sc Is Nothing Then
                Return Nothing
            Else
                Return New SqlNTService(sc)
            End If
        End Get
    End Property

    '_______________________________________________
    '
    ' name: FullName
    '
    ' Was cleaned over in 09/2011
    ' 
    ' returns the name of the instance in the following manner: 
    ' server\instance or (local)\instance or server
    '_______________________________________________
    Public ReadOnly Property FullName() As String
        Get
            Dim strFullName As String
            If Me.IsDefault Then
                strFullName = Me.Server
            Else
                strFullName = Me.Server + "\" + Me.Name
            End If
            Return strFullName
        End Get
    End Property

    '_______________________________________________
    '
    ' name: ServiceName
    '
    ' Was cleaned over in 09/2011
    ' 
    ' The service this instance is running
    '_______________________________________________
    Public ReadOnly Property ServiceName() As String
        Get
            'If this is the default instance
            If mstrServiceName = "" Then
                ' The default instance has no name to build from, so it needs a live connection to
                ' master. The service must already be running to resolve this.
                If Me.IsDefault Then
                    mstrServiceName = CType(Me.Master.ExecuteScaler("select @@SERVICENAME"), String)
                Else
                    ' For example, instance SOSSCHOOL gives service MSSQL$SOSSCHOOL.
                    mstrServiceName = "MSSQL$" + Me.Name
                End If
            End If
            Return mstrServiceName
        End Get
    End Property

    '_______________________________________________
    '
    ' name: Server
    '
    ' Was cleaned over in 09/2011
    ' 
    ' The server name
    '_______________________________________________
    Public ReadOnly Property Server() As String
        Get
            ' An empty server part, as in "\SOSSCHOOL", is shown as (local).
            Return CType(IIf(mstrServer.Length > 0, mstrServer, "(local)"), String)
        End Get
    End Property

    '_______________________________________________
    '
    ' name: CreateDatabase
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Creates a catalog with minimal definition
    '_______________________________________________
    Public Function CreateDatabase(ByVal cat As String) As Catalog
        Dim _sqlCreateCat As String = _
            "CREATE DATABASE " & QuoteName(cat) & " ON ( " & _
            "NAME = " & QuoteName(cat & "_dat") & ", " & _
            "FILENAME = 'c:\Program Files\microsoft sql server\" & QuoteString(cat) & ".mdf', " & _
            "SIZE = 10, " & _
            "MAXSIZE = 50, " & _
            "FILEGROWTH = 5 ) " & _
            "LOG ON ( " & _
            "NAME = '" & QuoteString(cat) & "_log', " & _
            "FILENAME = 'c:\Program Files\microsoft sql server\" & QuoteString(cat) & ".ldf', " & _
            "SIZE = 5MB, " & _
            "MAXSIZE = 25MB, " & _
            "FILEGROWTH = 5MB )"
        Me.Master.ExecuteNonQuery(_sqlCreateCat, True)
        ' This re-reads sysdatabases and matches the name case-insensitively. It returns Nothing
        ' if the new database is not listed.
        Return GetCatalog(cat)
    End Function

    '_______________________________________________
    '
    ' name: CreateDatabaseForAttach
    '
    ' Was cleaned over in 09/2011
    ' 
    '_______________________________________________
    Public Function CreateDatabaseForAttach(ByVal cat As String, ByVal MDF As System.IO.FileInfo) As Catalog
        Throw New NotImplementedException("CreateDatabaseForAttach is imcomplete")
    End Function

    '_______________________________________________
    '
    ' name: GetCatalog
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Returns a catalog object
    '_______________________________________________
    Public Function GetCatalog(ByVal strCatalog As String) As Catalog
        For Each cat As Catalog In Me.Catalogs
            ' Catalog names are matched case-insensitively. The server is queried on every call,
            ' and Nothing is returned when there is no match.
            If cat.Name.ToUpper = strCatalog.ToUpper Then
                Return cat
            End If
        Next
        Return Nothing
    End Function

    '_______________________________________________
    '
    ' name: EnsureLogin
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Makes sure a certain sys login exists in this instance
    '_______________________________________________
    Public Sub EnsureLogin(ByVal strLogin As String, ByVal strPassword As String)
        Dim sql As String = ""

        ' A Nothing password is refused rather than creating a login without one.
        If Not strPassword Is Nothing Then
            sql &= "if exists (select * from master.dbo.syslogins where name = '" & QuoteString(strLogin) & "')" & vbCrLf
            sql &= "begin" & vbCrLf
            ' Dropping and recreating replaces the password and gives the login a new SID. Server
            ' role memberships other than dbcreator are not restored.
            sql &= "drop login " & QuoteName(strLogin) & vbCrLf
            sql &= "end" & vbCrLf
            sql &= "create login " & QuoteName(strLogin) & " with password='" & QuoteString(strPassword) & "'" & vbCrLf
            sql &= "exec sp_addsrvrolemember '" & QuoteString(strLogin) & "', 'dbcreator'"
            Me.Master.ExecuteNonQuery(sql, True)
        Else
            Throw New Exception("Could not obtain information for: " + strLogin)
        End If
    End Sub

    '_______________________________________________
    '
    ' name: QuoteName
    '
    ' Returns a bracket-delimited SQL identifier
    '_______________________________________________
    Private Shared Function QuoteName(ByVal str As String) As String
        If str Is Nothing Then
            str = ""
        End If
        ' Doubles closing brackets so the name stays one identifier. For example, ab]c becomes
        ' [ab]]c].
        Return "[" & str.Replace("]", "]]") & "]"
    End Function

    '_______________________________________________
    '
    ' name: QuoteString
    '
    ' Escapes a value for use inside a SQL string literal
    '_______________________________________________
    Private Shared Function QuoteString(ByVal str As String) As String
        If str Is Nothing Then
            str = ""
        End If
        ' Doubles single quotes for use inside '...' literals. For example, O'Neil becomes
        ' O''Neil.
        Return str.Replace("'", "''")
    End Function

    '_______________________________________________
    '
    ' name: MDFSizeLimit
    '
    ' Was cleaned over in 09/2011
    ' 
    ' The maximum size of the mdf file
    '_______________________________________________
    Public ReadOnly Property MDFSizeLimit() As Int64
        Get
            ' Returns a size in bytes. Express 2005 gives 4 GB. Express 2008 gives 10 GB when the
            ' version is 10.50 or higher (e.g. 10.50.1600.1) and 4 GB for 10.0.x. Any other
            ' Express year gives 0. Every non-Express edition gives 16 TB. GB4 holds the 4 GB
            ' value.
            Dim GB4 As Int64 = New ByteSize("4 GB").Bytes
            Dim GB10 As Int64 = New ByteSize("10 GB").Bytes
            Dim TB16 As Int64 = New ByteSize("16 TB").Bytes
            If Me.IsExpress Then
                If Me.EditionYear = 2005 Then
                    Return GB4
                ElseIf Me.EditionYear = 2008 Then
                    If Me.Version >= New System.Version("10.50") Then
                        Return GB10
                    End If
                    Return GB4
                End If
                ' This is reached only for Express 2000 or 2012. For an unmapped major version,
                ' EditionYear throws before this point.
                Return 0
            End If
            Return TB16
        End Get
    End Property

    '_______________________________________________
    '
    ' name: ToString
    '
    ' Was cleaned over in 09/2011
    ' 
    ' Returns a string representation of the object
    '_______________________________________________
    Public Overloads Function ToString(ByVal strStyle As String) As String
        Dim str As String
        Select Case strStyle
            Case "simple"
                str = Me.FriendlyName
            Case "full"
                str = Me.Server
                If Not Me.IsDefault Then
                    str &= "\" & Me.Name
                End If
            Case Else
                Throw New NotImplementedException("Style not implemented: " + strStyle)
        End Select
        ' Both styles give the same text as FriendlyName, in lower case. For example,
        ' (local)\SOSSCHOOL becomes (local)\sosschool.
        Return str.ToLower
    End Function

    Public Overloads Overrides Function ToString() As String
        Return ToString("simple")
    End Function

    Public ReadOnly Property Edition() As String
        Get
            ' A Static local in an instance property is kept per Instance object. The server is
            ' asked once, and the answer is reused for the object's lifetime.
            Static strEdition As String = Nothing
            If strEdition Is Nothing Then
                strEdition = CType(Me.Master.ExecuteScaler("select serverproperty('edition')"), String)
            End If
            Return strEdition
        End Get
    End Property


    Public ReadOnly Property IsExpress() As Boolean
        Get
            ' This matches any edition text containing "express", in any case.
            Return Me.Edition.ToLower.Contains("express")
        End Get
    End Property

    Public ReadOnly Property Version() As System.Version
        Get
            ' Cached per object like Edition. The productversion text (e.g. "10.50.1600.1") must
            ' parse as a System.Version.
            Static v As System.Version = Nothing
            If v Is Nothing Then
                Dim strversion As String = CType(Me.Master.ExecuteScaler("select serverproperty('productversion')"), String)
                v = New System.Version(strversion)
            End If
            Return v
        End Get
    End Property

    Public ReadOnly Property EditionYear() As Integer
        Get
            ' Major 10 covers both 10.0 and 10.50, so MDFSizeLimit checks Version separately to
            ' tell them apart.
            Select Case Me.Version.Major
                Case 8
                    Return 2000
                Case 9
                    Return 2005
                Case 10
                    Return 2008
                Case 11
                    Return 2012
                Case Else
                    Throw New Exception("Version doesn't correspond to a year: " + Me.Version.ToString(4))
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The user type to execute SQLs with
    ''' </summary>
    Public Property UserTypeForExecution() As UserType
        Get
            Return mut
        End Get
        Set(ByVal Value As UserType)
            mut = Value
        End Set
    End Property

End Class
End Namespace
