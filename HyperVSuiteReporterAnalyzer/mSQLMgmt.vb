Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common

''' <summary>
''' The suite's databases on the SQL Server named in ADConnectionManager: whether one exists, and
''' making a new, empty one.
''' </summary>
Module mSQLMgmt

    Private Const MODULE_NAME As String = "PelveraVirtualizationManagementSuite-Analyzer-mSQLMgmt"

    Public Function CheckSQLExistence(ByVal AStr_DBName As String) As Boolean
        Return mGlob.CheckSQLdbExistence(AStr_DBName)
    End Function

    ''' <summary>
    ''' Creates the database on the server's Master connection. False when it cannot be made, for
    ''' example because it exists already or the server cannot be reached; the error is logged.
    ''' </summary>
    Public Function CreateSQLDatabase(ByVal AStr_DBName As String) As Boolean
        Dim LObj_Cn As SqlConnection = Nothing
        Try
            If mGlob.OpenSQLConnection(LObj_Cn, "Master") Then
                Using LObj_Cmd As New SqlCommand("CREATE DATABASE [" & Replace(AStr_DBName, "]", "]]") & "]", LObj_Cn)
                    LObj_Cmd.ExecuteNonQuery()
                End Using
                CreateSQLDatabase = True
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CreateSQLDatabase")
        Finally
            mGlob.CloseSQLConnection(LObj_Cn, True)
        End Try
    End Function

End Module
