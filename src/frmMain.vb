' Runs a one-shot check when the form is shown. It looks for the catalog named CAT_NAME on the
' instance named INSTANCE_NAME and, when found, lists the existing revision catalogs or adds one.
' Loading first reads an embedded config file into the shared singleton. Progress and errors go to
' the output text box through AppendLine, which keeps the form repainting while the work runs on
' the UI thread.
Imports BELVONO.MMUpdateFix.Utility
Imports BELVONO.MMUpdateFix.RevisionCatalog

Public Class frmMain

    Const MANUALLY_CHOOSE_STRING As String = "Manually choose a database"
    Const CAT_NAME As String = "SOSHOME2013"
    Const INSTANCE_NAME As String = "SOSHOME80"

    Private mcat As Catalog

    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' An invalid config becomes a TerminalException, so the same handler shows and logs it
            ' like any other load failure.
            Dim cfg = New Utility.Config(Reflection.Assembly.GetExecutingAssembly, "BELVONO.MMUpdateFix.conf.txt")
            If cfg.IsValid Then
                Singleton.GetInstance.Config = cfg
            Else
                Throw New Utility.TerminalException("Invalid config file:" & vbCrLf & cfg.Errors)
            End If
        Catch ex As Exception
            ExceptionUI.GetInstance.Show(Me, ex)
            AppendLine(ex.Message)
        End Try
    End Sub

    Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            Run()
        Catch ex As Exception
            ExceptionUI.GetInstance.Show(Me, ex)
            AppendLine(ex.Message)
        Finally
            ' Always appended, even after an error, so the user knows nothing more will run.
            AppendLine("The program has completed.")
        End Try
    End Sub

    Public Sub Run()
        Try
            ' The Finally below resets the cursor even when a lookup throws.
            Wait = True
            Dim out = ""
            ' The revision catalogs are only searched or added once this catalog has been found on
            ' the machine.
            Dim cat = SOSHOME2013
            Dim rcat As RevisionCatalog
            If Not cat Is Nothing Then
                AppendLine("Seaching for MMUpdate catalog...")
                Dim cats = RevisionCatalogs.All(True)
                If cats.Count > 0 Then
                    out &= "No need to add MMUpdate catalog. The following catalog(s) were found:"
                    For Each rcat In cats
                        out &= vbCrLf & vbTab & rcat.ToString("full")
                    Next
                    AppendLine(out)
                Else
                    AppendLine("Did not find MMUpdate catalog. Adding...")
                    rcat = RevisionCatalogs.GetHighestRevisionCatalog(True)
                    AppendLine("Added MMUpdate catalog to database: " & rcat.Name)
                    AppendLine("The database has bee corrected.")
                End If
            Else
                out &= "Catalog '" & CAT_NAME & "' was not found on this computer. "
                out &= "Please run this program on the computer which has the SOS SQL Server database installed on it."
                AppendLine(out)
            End If
        Finally
            Wait = False
        End Try
    End Sub

    Public Sub AppendLine(ByVal msg As String)
        ' The blank line separates messages; DoEvents lets the text box repaint between the steps
        ' of Run.
        txtOut.AppendText(msg & vbCrLf & vbCrLf)
        Application.DoEvents()
    End Sub

    Public ReadOnly Property SOSHOME2013() As Catalog
        Get
            ' A found catalog is cached across calls; while none has been found, every call
            ' searches the instances again.
            Static mSOSHOME2013 As Catalog = Nothing
            Dim cats As Catalogs

            cats = Nothing
            If mSOSHOME2013 Is Nothing Then
                Dim inst As Instance

                For Each inst In Utility.Instance.AvailableInstances
                    If Not inst.Name.CiEq(INSTANCE_NAME) Then Continue For
                    ' Catalogs are listed as sa. If listing fails, that failure goes to debug
                    ' output and is thrown on to the caller.
                    inst.UserTypeForExecution = UserType.sa
                    Try
                        cats = inst.SOSCatalogs()
                    Catch ex As Exception
                        Debug.Print("Could not get catalogs for instance: " & inst.FriendlyName & ": " & ex.Message)
                        Throw
                    End Try
                    If Not cats Is Nothing Then
                        For Each cat As Catalog In cats
                            ' If several matching catalogs are listed, the last one wins.
                            If cat.Name.CiEq(CAT_NAME) Then mSOSHOME2013 = cat
                        Next
                    End If
                Next
            End If
            Return mSOSHOME2013
        End Get
    End Property

    Public WriteOnly Property Wait() As Boolean
        Set(ByVal value As Boolean)
            Cursor.Current = If(value, Cursors.WaitCursor, Cursors.Default)
        End Set
    End Property

End Class
