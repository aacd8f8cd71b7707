Imports BELVONO.MMUpdateFix.Utility

''' <summary>
''' The revision catalogs of the main catalog's instance. All keeps one shared collection, which
''' refresh reloads from the server.
''' </summary>
Public Class RevisionCatalogs
    Inherits UtilityCollectionBase

    Private Shared mAll As RevisionCatalogs = Nothing

    Public Shared Function All(Optional ByVal refresh As Boolean = False) As RevisionCatalogs
        If mAll Is Nothing OrElse refresh Then
            mAll = New RevisionCatalogs
            For Each cat As Catalog In Catalog.GetMainCatalog.Instance.Catalogs
                If cat.IsMMUpdate Then mAll.Add(New RevisionCatalog(cat))
            Next
        End If
        Return mAll
    End Function

    ''' <summary>
    ''' The catalog with the highest ordinal, Nothing when there is none. With ensure, the one
    ''' EnsureDatabaseIsCorrect returns, which creates mmupdate0 when there is none.
    ''' </summary>
    Public Shared Function GetHighestRevisionCatalog(Optional ByVal ensure As Boolean = False) As RevisionCatalog
        If ensure Then Return RevisionCatalog.EnsureDatabaseIsCorrect()
        Dim highest As RevisionCatalog = Nothing
        For Each cat As RevisionCatalog In All()
            If highest Is Nothing OrElse cat.Ordinal > highest.Ordinal Then highest = cat
        Next
        Return highest
    End Function

    Public Function Add(ByVal cat As RevisionCatalog) As RevisionCatalog
        List.Add(cat)
        Return cat
    End Function
End Class
