Namespace Utility
    ''' <summary>
    ''' The login a catalog connects with: the instance's sa, or the catalog's SOS user.
    ''' </summary>
    Public Enum UserType
        sa
        SOS
    End Enum

    ''' <summary>
    ''' The names go into ALTER DATABASE ... SET RECOVERY; the values are
    ''' sys.databases.recovery_model's.
    ''' </summary>
    Public Enum RecoveryModel
        Full = 1
        Bulk_Logged = 2
        Simple = 3
    End Enum

    ''' <summary>
    ''' sys.databases.compatibility_level of each version that Instance.EditionYear maps.
    ''' </summary>
    Public Enum CompatibilityLevel
        Sql2000 = 80
        Sql2005 = 90
        Sql2008 = 100
        Sql2012 = 110
    End Enum

    Public Enum StringCase
        DontChange
        LowerCase
        UpperCase
    End Enum

    Public Enum PathStyle
        Fullname
        Filename
    End Enum
End Namespace
