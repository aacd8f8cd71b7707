' Picks or creates the numbered "mmupdate" catalogs that hold revision contents, on the main
' catalog's server instance. EnsureDatabaseIsCorrect takes the highest existing catalog. It calls
' CreateRevisionCatalog when no catalog exists or the current data file nears the instance limit.
' It then makes sure the contents table exists. Creation runs as sa and raises RequestSAPassword
' when that login fails.
Imports System.Data.SqlClient
Imports BELVONO.MMUpdateFix.Utility

Public Class RevisionCatalog
    Inherits Utility.Catalog

    ''' <summary>
    ''' Shared, so the sender is the RevisionCatalog type; a handler sets Value to the password, or
    ''' Cancel to abort creation.
    ''' </summary>
    Public Shared Event RequestSAPassword(ByVal sender As System.Type, ByVal req As RequestValueEventArgs)
    Public Const CONTENTS_TABLE_NAME = "curriculum_revision"

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(ByVal cat As Utility.Catalog)
        MyBase.New(cat)
    End Sub

    Public Shared Function EnsureDatabaseIsCorrect() As RevisionCatalog
        ' Max MDF size (1 GB)
        Dim MaxSize As Long = New Utility.ByteSize("1 GB").Bytes
        Dim cats = RevisionCatalogs.All
        Dim cat As RevisionCatalog
        If cats.Count = 0 Then
            cat = CreateRevisionCatalog(0)
        Else
            cat = RevisionCatalogs.GetHighestRevisionCatalog
        End If
        ' Rolls over when under 1 GB of headroom remains: a 9.5 GB data file under a 10 GB limit
        ' exceeds 9 GB, so the next ordinal is created.
        If cat.MDFSize > cat.Instance.MDFSizeLimit - MaxSize Then
            cat = CreateRevisionCatalog(cat.Ordinal + 1)
        End If
        Dim t = cat.Tables(CONTENTS_TABLE_NAME)
        If t Is Nothing Then
            t = New Utility.Table(CONTENTS_TABLE_NAME)
            ' The four name columns together form the primary key, so each namespace, folder,
            ' filename and extension combination has one row.
            With t.Columns.Add("namespace", "varchar", True, 100)
                .IsPrimaryKey = True
            End With
            With t.Columns.Add("folder", "varchar", True, 100)
                .IsPrimaryKey = True
            End With
            With t.Columns.Add("filename", "varchar", True, 100)
                .IsPrimaryKey = True
            End With
            With t.Columns.Add("extension", "varchar", True, 10)
                .IsPrimaryKey = True
            End With
            t.Columns.Add("revision", "int", True)
            t.Columns.Add("contents", "varbinary", True)
            ' nullable for back update
            cat.Tables.Add(t, True)
        End If

        Return cat
    End Function

    Public ReadOnly Property Ordinal() As Integer
        Get
            ' Parses the digits after the prefix, for example "mmupdate3" gives 3; a name without
            ' a number there makes CInt throw.
            Return CInt(Name.Substring("mmupdate".Length))
        End Get
    End Property

    Private Shared Function CreateRevisionCatalog(ByVal ix As Integer) As RevisionCatalog
        Dim ncat As New RevisionCatalog("mmupdate" & ix)
        Dim main = Utility.Catalog.GetMainCatalog
        Dim i = main.Instance.Clone
        ncat.Collation = main.Collation

        Try
            Try
                i.UserTypeForExecution = UserType.sa
                i.AddCatalog(ncat, True)
            Catch ex As SqlException
                If ex.LoginFailedForUser Then
                    Dim req As New RequestValueEventArgs
                    RaiseEvent RequestSAPassword(GetType(RevisionCatalog), req)
                    If req.Cancel Then Throw New Utility.CancelException
                    i.SAPassword = req.Value
                    Utility.Catalog.GetMainCatalog.Instance.SAPassword = req.Value
                    i.AddCatalog(ncat, True)
                Else
                    Throw
                End If
            End Try
        Catch ex As SqlException
            Dim msg = ex.Message
            ' Leftover data files with this catalog's name block creation, so they are granted to
            ' the service account and attached instead.
            If msg.Contains("Cannot create file") AndAlso msg.Contains("because it already exists.") Then
                Dim master = i.Master
                Dim folder = master.MDF.Parent()
                Dim mdf = folder.NewFile(ncat.Name & ".mdf")
                Dim ldf = folder.NewFile(ncat.Name & "_log.ldf")

                ' The trailing wildcard covers both files, for example "mmupdate0*". Full control
                ' goes to the instance's service account alone, for example
                ' NT SERVICE\MSSQL$SOSHOME80.
                Dim path As String = mdf.Parent.NewFile(mdf.NameWithoutExtension).FullName & "*"
                path = String.Format("cacls ""{0}"" /e /g ""NT SERVICE\{1}"":f", path, i.ServiceName)
                Try
                    master.xp_cmdshell(path, "processed file")
                Catch cmdEx As SqlException
                    ' silently ignore Access Denied on cacls command
                End Try
                i.AttachCatalog(ncat.Name, mdf, ldf)
            Else
                Throw ex
            End If
        End Try

        ' Runs for both created and attached catalogs, then registers the catalog in the shared
        ' list so later lookups find it.
        ncat.AddSOSUser(Utility.Catalog.GetMainCatalog)
        ncat.SOSUser.AddRoles()
        ncat.AssociateLoginToUser()
        ncat.RecoveryModel = Utility.RecoveryModel.Simple
        RevisionCatalogs.All.Add(ncat)

        Return ncat
    End Function

End Class
