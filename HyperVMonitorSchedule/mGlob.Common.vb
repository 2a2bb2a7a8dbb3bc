Imports Hyper_V_Suite_Common

''' <summary>
''' This part's mGlob hides the suite's common one (Hyper_V_Suite_Common.mGlob, 007) for every
''' mGlob.X in this part. The shared members below hand the calls of frmMonitorExport on to the
''' common mGlob, and add the back-end look-up that only this part uses.
''' </summary>
Partial Public Class mGlob
    ''' <summary>The BackEndDatabase value of the Access (Jet) back end.</summary>
    Public Enum DatabaseDetails
        ACCESSDATABASE = 0
    End Enum

    ''' <summary>The names this part gives to the common mGlob's SQLDatabaseCreation modes.</summary>
    Public Enum SQLDatabaseCreation
        ePropertyBased = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.ePropertyBased
        eConstant = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.eConstant
    End Enum

    Public Shared Property gstrModuleName As String
        Get
            Return Hyper_V_Suite_Common.mGlob.gstrModuleName
        End Get
        Set(ByVal value As String)
            Hyper_V_Suite_Common.mGlob.gstrModuleName = value
        End Set
    End Property

    Public Shared Property VIRTUALIZATIONSQLDBNAME As String
        Get
            Return Hyper_V_Suite_Common.mGlob.VIRTUALIZATIONSQLDBNAME
        End Get
        Set(ByVal value As String)
            Hyper_V_Suite_Common.mGlob.VIRTUALIZATIONSQLDBNAME = value
        End Set
    End Property

    Public Shared Property IsSchedule As Boolean
        Get
            Return Hyper_V_Suite_Common.mGlob.IsSchedule
        End Get
        Set(ByVal value As Boolean)
            Hyper_V_Suite_Common.mGlob.IsSchedule = value
        End Set
    End Property

    Public Shared Function CurrentPath(Optional ByVal AStr_FileName As String = "", Optional ByVal IncludeBackSlash As Boolean = True) As String
        Return Hyper_V_Suite_Common.mGlob.CurrentPath(AStr_FileName, IncludeBackSlash)
    End Function

    Public Shared Sub WriteToLog(ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String)
        Hyper_V_Suite_Common.mGlob.WriteToLog(lngErrorNumber, strErrorMessage, strModuleName, strFunctionName)
    End Sub

    Public Shared Function Quotes(ByVal Data As Object) As String
        Return Hyper_V_Suite_Common.mGlob.Quotes(Data)
    End Function

    Public Shared Function GetDBNameForSQL(ByVal DBCreationMode As Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation) As String
        Return Hyper_V_Suite_Common.mGlob.GetDBNameForSQL(DBCreationMode)
    End Function

    ''' <summary>
    ''' True when the query returns a row. strDatabase is the Access file (ScheduleMonitor.lst) or
    ''' the SQL Server database, as ADConnectionManager.BackEndDatabase selects; a failure is logged
    ''' and gives False.
    ''' </summary>
    Public Shared Function HasData(ByVal strSQL As String, ByVal strDatabase As String) As Boolean
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        Try
            If ADConnectionManager.BackEndDatabase = DatabaseDetails.ACCESSDATABASE Then
                If Hyper_V_Suite_Common.mGlob.OpenConnection(db, strDatabase) AndAlso Hyper_V_Suite_Common.mGlob.OpenRecordSet(rs, strSQL, db) Then HasData = Not rs.EOF
            ElseIf Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(db, strDatabase) AndAlso Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(db, rs, strSQL) Then
                HasData = Not rs.EOF
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "HasData")
        Finally
            Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
            Hyper_V_Suite_Common.mGlob.CloseConnection(db)
        End Try
    End Function
End Class

''' <summary>The type of frmMonitorExport's ValidatorInfo property, which nothing reads or sets.</summary>
Public Class ValidatorStreamInfo
End Class
