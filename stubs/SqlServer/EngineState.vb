' Part of the SQL Server stand-in (stubs/SqlServer): the server's state and its files, standing in
' for the system tables SQL Server keeps in master and in each database's data file.

''' <summary>A SQL login (sys.server_principals).</summary>
Public Class LoginInfo
    Public Name As String
    Public Password As String
    Public DefaultDatabase As String
    Public PrincipalId As Integer
    Public Sid As String
End Class

''' <summary>One option of sp_configure.</summary>
Public Class ConfigOption
    Public Name As String
    Public Minimum As Integer
    Public Maximum As Integer
    Public Advanced As Boolean
    Public ConfigValue As Integer
    Public RunValue As Integer
End Class

''' <summary>A database user; Sid links it to the login with the same sid.</summary>
Public Class UserInfo
    Public Name As String
    Public PrincipalId As Integer
    Public Sid As String
    Public DefaultSchema As String
End Class

Public Class TableInfo
    Public Schema As String
    Public Name As String
    Public ObjectId As Integer
    Public Columns As New List(Of String())   ' name, type
End Class

''' <summary>
''' One database. Name, Id and the two paths are what master lists; the rest is kept in the
''' database's own data file.
''' </summary>
Public Class DatabaseInfo
    Public Name As String
    Public Id As Integer
    Public Collation As String
    Public Recovery As Integer = 1           ' FULL 1, BULK_LOGGED 2, SIMPLE 3
    Public CompatibilityLevel As Integer = 100
    Public State As String = "ONLINE"
    Public DataName As String
    Public DataPath As String
    Public LogName As String
    Public LogPath As String
    Public Users As New List(Of UserInfo)
    Public Members As New List(Of String())   ' role, member
    Public Tables As New List(Of TableInfo)
End Class

''' <summary>
''' The files: a data or log file is a 32-byte header "SQLSTANDIN MDF nnnnnnnnnnnnnnnn" plus a
''' line feed, giving the kind and the payload's length, then the payload (UTF-8 text). Writing
''' never shortens a file, and reading takes only the payload, so a file grown past it (as a
''' full database is simulated) still reads. The payload is records, one a line, fields
''' separated by |, the same records as the seed:
'''   server|instance|port|version|edition|collation          (master only)
'''   login|name|password|default database|principal_id|sid    (master only)
'''   config|name|minimum|maximum|advanced 0/1|config value|run value   (master only)
'''   attached|database_id|name|data file|log file               (master only)
'''   database|name|collation|FULL, BULK_LOGGED or SIMPLE|compatibility level
'''   file|0 data or 1 log|logical name|path
'''   user|name|principal_id|sid|default schema
'''   member|role|member
'''   table|schema|name|object_id   then   column|name|type   for each column
''' </summary>
Public NotInheritable Class DataFile
    Public Const HeaderSize As Integer = 32
    Public Shared ReadOnly RecoveryNames As String() = {"", "FULL", "BULK_LOGGED", "SIMPLE"}

    ''' <summary>Writes header and payload at offset 0, leaving anything after them as it is.</summary>
    Public Shared Sub Write(path As String, kind As String, payload As String)
        Dim body As Byte() = Encoding.UTF8.GetBytes(payload)
        Dim header As Byte() = Encoding.ASCII.GetBytes("SQLSTANDIN " & kind & " " & body.Length.ToString("D16") & vbLf)
        Using f As New FileStream(path, FileMode.OpenOrCreate, FileAccess.Write)
            f.Write(header, 0, header.Length)
            f.Write(body, 0, body.Length)
        End Using
    End Sub

    ''' <summary>The payload of a file of this kind, or Nothing if it is not one.</summary>
    Public Shared Function Read(path As String, kind As String) As String
        Using f As New FileStream(path, FileMode.Open, FileAccess.Read)
            Dim header(HeaderSize - 1) As Byte
            If f.Read(header, 0, HeaderSize) < HeaderSize Then Return Nothing
            Dim text As String = Encoding.ASCII.GetString(header)
            Dim length As Integer
            If Not text.StartsWith("SQLSTANDIN " & kind & " ") OrElse Not Integer.TryParse(text.Substring(15, 16), length) Then Return Nothing
            Dim body(length - 1) As Byte
            Dim done As Integer = 0
            While done < length
                Dim n As Integer = f.Read(body, done, length - done)
                If n = 0 Then Return Nothing
                done += n
            End While
            Return Encoding.UTF8.GetString(body)
        End Using
    End Function

    ''' <summary>The records of a payload or of the seed: blank lines and # comments are skipped.</summary>
    Public Shared Function Records(text As String) As List(Of String())
        Dim list As New List(Of String())
        For Each line As String In text.Split(ChrW(10))
            line = line.Trim
            If line = "" OrElse line.StartsWith("#") Then Continue For
            list.Add(line.Split("|"c).Select(Function(f) f.Trim).ToArray)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Reads the database records (database, file, user, member, table, column) into databases,
    ''' each record belonging to the last database record before it. Other records are left to
    ''' the caller.
    ''' </summary>
    Public Shared Function ReadDatabases(recs As List(Of String())) As List(Of DatabaseInfo)
        Dim list As New List(Of DatabaseInfo)
        Dim db As DatabaseInfo = Nothing
        Dim table As TableInfo = Nothing
        For Each r As String() In recs
            Select Case r(0)
                Case "database"
                    db = New DatabaseInfo With {.Name = r(1), .Collation = r(2),
                        .Recovery = Array.IndexOf(RecoveryNames, r(3).ToUpper), .CompatibilityLevel = CInt(r(4))}
                    list.Add(db)
                Case "file"
                    If r(1) = "0" Then
                        db.DataName = r(2) : db.DataPath = r(3)
                    Else
                        db.LogName = r(2) : db.LogPath = r(3)
                    End If
                Case "user"
                    db.Users.Add(New UserInfo With {.Name = r(1), .PrincipalId = CInt(r(2)), .Sid = r(3), .DefaultSchema = r(4)})
                Case "member"
                    db.Members.Add(New String() {r(1), r(2)})
                Case "table"
                    table = New TableInfo With {.Schema = r(1), .Name = r(2), .ObjectId = CInt(r(3))}
                    db.Tables.Add(table)
                Case "column"
                    table.Columns.Add(New String() {r(1), r(2)})
            End Select
        Next
        Return list
    End Function

    ''' <summary>The database records of one database, as its data file holds them.</summary>
    Public Shared Function DatabaseRecords(db As DatabaseInfo) As String
        Dim sb As New StringBuilder
        sb.Append(Line("database", db.Name, db.Collation, RecoveryNames(db.Recovery), db.CompatibilityLevel))
        sb.Append(Line("file", 0, db.DataName, db.DataPath))
        sb.Append(Line("file", 1, db.LogName, db.LogPath))
        For Each u As UserInfo In db.Users
            sb.Append(Line("user", u.Name, u.PrincipalId, u.Sid, u.DefaultSchema))
        Next
        For Each m As String() In db.Members
            sb.Append(Line("member", m(0), m(1)))
        Next
        For Each t As TableInfo In db.Tables
            sb.Append(Line("table", t.Schema, t.Name, t.ObjectId))
            For Each c As String() In t.Columns
                sb.Append(Line("column", c(0), c(1)))
            Next
        Next
        Return sb.ToString
    End Function

    Public Shared Function Line(ParamArray fields As Object()) As String
        Return String.Join("|", fields) & vbLf
    End Function
End Class
