' Takes a snapshot of one catalog's row in sys.databases, read once in the constructor. It
' captures user access, state, recovery model and collation. The properties return those stored
' values and are not refreshed. Setting RecoveryModel changes only the value held here and sends
' nothing to the server. The catalog's reader is closed through CloseReader whether or not the
' read succeeds.
Imports System.Data.SqlClient
Namespace Utility
    Public Class SysDatabase
        Private mcollationName As String
        Private mcatalog As Catalog
        Private mrecoveryModel As Integer
        Private muserAccessDesc, mstateDesc As String
        Sub New(cat As Catalog)
            Dim dr As SqlDataReader
            Dim sql = "select * from sys.databases where name = '" & Replace(cat.Name, "'", "''") & "'"
            mcatalog = cat
            Try
                dr = cat.ExecuteReader(sql)
                ' The result of Read is not checked. When no row matches, the column reads below
                ' throw, and Finally still closes the reader.
                dr.Read()
                muserAccessDesc = CStr(dr("user_access_desc"))
                mstateDesc = CStr(dr("state_desc"))
                mrecoveryModel = CInt(dr("recovery_model"))
                ' collation_name can be NULL. SafeGetValue turns that into Nothing, and CStr keeps
                ' it Nothing.
                mcollationName = CStr(dr.SafeGetValue("collation_name"))
            Finally : cat.CloseReader() : End Try

        End Sub

        Public ReadOnly Property CollationName As String
            Get
                Return mcollationName
            End Get
        End Property

        Public Property Catalog As Catalog
            Get
                Return mcatalog
            End Get
            Set(value As Catalog)
                mcatalog = value
            End Set
        End Property

        Public Property RecoveryModel As RecoveryModel
            Get
                ' Stored as the raw integer from recovery_model and cast to the enum on read.
                Return CType(mrecoveryModel, RecoveryModel)
            End Get
            Set(value As RecoveryModel)
                mrecoveryModel = value
            End Set
        End Property

        Public ReadOnly Property UserAccessDesc As String
            Get
                Return muserAccessDesc
            End Get
        End Property

        Public ReadOnly Property StateDesc As String
            Get
                Return mstateDesc
            End Get
        End Property

    End Class
End Namespace
