Namespace Utility
    Public Class Instances
        ''' <summary>
        ''' An instance on this computer for each instance configured under /Instances/.
        ''' </summary>
        Public Shared Function GetAllSOSConfiguredInstances() As ArrayList
            Dim al As New ArrayList
            For Each conf As Config In Singleton.GetInstance.Config.QuerySubConfs("/Instances/")
                al.Add(New Instance("(local)\" + conf.Name))
            Next
            Return al
        End Function
    End Class
End Namespace
