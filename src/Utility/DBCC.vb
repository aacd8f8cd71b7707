' Builds and runs a database consistency check. Exec fills a DBCC with the repair flags and the
' target catalog, and the inherited Execute checks BrokenRules, sends the SQL script through the
' connectTo catalog and keeps the first column of each non-empty result row.
Namespace Utility
Public Class DBCC
	Inherits DBCommand
	Private mcatalog As Catalog
	Private mrepairBuild As Boolean
	Private mrepairAllowDataLoss As Boolean

	Public Property Catalog() As Catalog
		Get
			Return mcatalog
		End Get
		Set(ByVal Value As Catalog)
			mcatalog = Value
		End Set
	End Property

	Public Shared Sub Exec(ByVal connectTo As Catalog, ByVal runAgainst As Catalog, Optional ByVal repairAllowDataLose As Boolean = False, Optional ByVal repairBuild As Boolean = False)
		Dim dbcc As New DBCC

		dbcc.RepairAllowDataLoss = repairAllowDataLose
		dbcc.RepairBuild = repairBuild
		dbcc.Catalog = runAgainst

		dbcc.Execute(connectTo)
	End Sub

	Public Overrides ReadOnly Property SQL() As String
		Get
			Dim strBuff As String = ""

			' The database is put in single-user mode (in emergency mode first when data loss is
			' allowed) before the check, then set back to online and multi-user afterwards; for
			' example, RepairBuild on "Sales" yields dbcc checkdb('Sales', REPAIR_REBUILD) with
			' tableresults.
			If RepairAllowDataLoss Then strBuff &= "alter database " & QuoteName(Me.Catalog.Name) & " set emergency" & vbCrLf
			strBuff &= "alter database " & QuoteName(Me.Catalog.Name) & " set single_user with rollback immediate" & vbCrLf
			strBuff &= "dbcc checkdb('" & QuoteLiteral(Me.Catalog.Name) & "'"
			strBuff &= If(Arguments.Length > 0, ", ", "")
			strBuff &= Arguments
			strBuff &= ") with tableresults" & vbCrLf
			strBuff &= "alter database " & QuoteName(Me.Catalog.Name) & " set online" & vbCrLf
			strBuff &= "alter database " & QuoteName(Me.Catalog.Name) & " set multi_user"

			Return strBuff
		End Get
	End Property

	Public Property RepairBuild() As Boolean
		Get
			Return mrepairBuild
		End Get
		Set(ByVal Value As Boolean)
			mrepairBuild = Value
		End Set
	End Property

	Public Property RepairAllowDataLoss() As Boolean
		Get
			Return mrepairAllowDataLoss
		End Get
		Set(ByVal Value As Boolean)
			mrepairAllowDataLoss = Value
		End Set
	End Property

	Public ReadOnly Property Arguments() As String
		Get
			' RepairBuild wins when both flags are set, though BrokenRules rejects that
			' combination before Execute runs the script.
			If RepairBuild Then
				Return "REPAIR_REBUILD"
			ElseIf RepairAllowDataLoss Then
				Return "REPAIR_ALLOW_DATA_LOSS"
			Else
				Return ""
			End If
		End Get
	End Property

	Public Overrides ReadOnly Property BrokenRules() As System.Collections.ArrayList
		Get
			Dim aRules As New ArrayList
			' A missing catalog is caught here because SQL reads Catalog.Name.
			If Me.Catalog Is Nothing Then aRules.Add("No catalog/database was provided")
			If RepairBuild And RepairAllowDataLoss Then aRules.Add("RepairBuild and RepairAllowDataLoss can't both be true")
			Return aRules
		End Get
	End Property
End Class
End Namespace
