Namespace Utility
    ''' <summary>
    ''' The data and log files that an installed application left for its catalog: NAME.mdf and
    ''' NAME_log.ldf in the catalog's SOS data folder, as Catalog.Create names them.
    ''' </summary>
    Public Class InstalledSOSDatabaseApplication
        Private mcat As Catalog

        Public Sub New(ByVal cat As Catalog)
            mcat = cat
        End Sub

        Public ReadOnly Property MDF() As File
            Get
                Return mcat.FindSOSDataDirectory.NewFile(mcat.Name & ".mdf")
            End Get
        End Property

        Public ReadOnly Property LDF() As File
            Get
                Return mcat.FindSOSDataDirectory.NewFile(mcat.Name & "_log.ldf")
            End Get
        End Property
    End Class
End Namespace
