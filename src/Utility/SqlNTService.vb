Namespace Utility
    ''' <summary>
    ''' The Windows service that runs an instance's SQL Server.
    ''' </summary>
    Public Class SqlNTService
        Private msc As System.ServiceProcess.ServiceController

        Public Sub New(ByVal sc As System.ServiceProcess.ServiceController)
            msc = sc
        End Sub
    End Class
End Namespace
