Namespace Utility
    ''' <summary>
    ''' The one shared object: the config that frmMain loads, the log, and the SQL error numbers
    ''' that mean a login was refused (Catalog.OpenConnection does not retry those).
    ''' </summary>
    Public Class Singleton
        Private Shared mInstance As Singleton = Nothing
        Private mConfig As Config = Nothing
        Private mLog As New LogEntries
        Private mloginFailedErrorCodes As New List(Of Integer) From {18456, 4060}

        Public Shared Function GetInstance() As Singleton
            If mInstance Is Nothing Then mInstance = New Singleton
            Return mInstance
        End Function

        Public Property Config() As Config
            Get
                Return mConfig
            End Get
            Set(ByVal value As Config)
                mConfig = value
            End Set
        End Property

        Public ReadOnly Property Log() As LogEntries
            Get
                Return mLog
            End Get
        End Property

        Public ReadOnly Property LoginFailedErrorCodes() As List(Of Integer)
            Get
                Return mloginFailedErrorCodes
            End Get
        End Property
    End Class
End Namespace
