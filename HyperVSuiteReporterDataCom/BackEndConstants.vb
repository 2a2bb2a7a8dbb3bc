' The names under which the collector's files test ADConnectionManager.BackEndDatabase for the
' Access (Jet) back end. Each is 0, the value that selects the Jet branch in its callers, whatever
' the name says; any other value takes the SQL Server branch.

Friend Enum eBackend
    MicrosoftJet = 0
End Enum

Friend Enum DBType
    SQL = 0
End Enum

Friend Enum BackEndDatabase
    MicrosoftAccessFile = 0
End Enum

Friend Enum e_BackEndDatabase
    Access = 0
End Enum

Friend Enum BackEndDatabaseType
    OLEDBMODE = 0
End Enum

Friend Enum BackEndDBTypeEnum
    Jet = 0
End Enum

Friend Enum BackEnd
    Database = 0
End Enum

Friend Enum BackEndDatabaseTypes
    SQLServer = 0
End Enum

Friend Enum BackEndType
    CSV = 0
End Enum

Friend NotInheritable Class DataUtil
    Friend Enum SupportedDatabase
        MsSQLServer = 0
    End Enum
End Class

Friend NotInheritable Class HVSCommon
    Friend Enum DatabaseType
        MSSqlServer = 0
    End Enum
End Class
