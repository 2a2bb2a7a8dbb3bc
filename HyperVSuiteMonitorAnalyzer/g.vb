Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common

''' <summary>
''' Query helpers of the monitor analyzer: quoting, and the user's saved column list (tblCustomView)
''' and Filter In/Out conditions (tblFilter) for the handler's tab, domain and host.
''' </summary>
Friend Module g

    Private Const cs_CallerTypeName As String = "g"

    Public Function Quotes(ByVal Data As Object) As String
        Return mGlob.Quotes(Data)
    End Function

    ''' <summary>
    ''' The saved column list of the tab; empty when the user chose none.
    ''' </summary>
    Public Function GetCustom(ByVal objHandler As DataHandler) As String
        Dim lstFields As List(Of String) = ReadSettings(objHandler, "CustomView", "SFields", "")
        Return If(lstFields.Count > 0, lstFields(0), "")
    End Function

    ''' <summary>
    ''' The saved conditions of the tab in Sno order, each in brackets and joined with And; empty
    ''' when there are none.
    ''' </summary>
    Public Function GetFilter(ByVal objHandler As DataHandler) As String
        Dim lstConditions As List(Of String) = ReadSettings(objHandler, "Filter", "Conditions", " Order By [Sno]")
        Return String.Join(" And ", lstConditions.ConvertAll(Function(s) "(" & s & ")").ToArray())
    End Function

    Private Function ReadSettings(ByVal objHandler As DataHandler, ByVal strResource As String, ByVal strColumn As String, ByVal strOrder As String) As List(Of String)
        Dim lstValues As New List(Of String)
        Dim objConn As IDbConnection = Nothing
        Dim strTable As String = "tbl" & strResource
        Try
            If BackEndDatabase = eBackEndDatabase.eAccess Then
                objConn = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & objHandler.DbName(strResource))
                objConn.Open()
            Else
                Dim objSqlConn As SqlConnection = Nothing
                If Not mGlob.OpenSQLConnection(objSqlConn, objHandler.SingleSQLDbName(strResource)) Then Return lstValues
                objConn = objSqlConn
                strTable = ADConnectionManager.GetSQLTablesName() & objHandler.GetTableResName(strResource) & strTable
            End If
            Using objCmd As IDbCommand = objConn.CreateCommand()
                objCmd.CommandText = "Select [" & strColumn & "] From [" & strTable & "] Where [STab] = @Tab And [Domain Name] = @Domain And [Host Name] = @Host" & strOrder
                For Each objValue As KeyValuePair(Of String, String) In {New KeyValuePair(Of String, String)("@Tab", objHandler.GStr_Tab), New KeyValuePair(Of String, String)("@Domain", objHandler.GStr_Domain), New KeyValuePair(Of String, String)("@Host", objHandler.GStr_Host)}
                    Dim objParam As IDbDataParameter = objCmd.CreateParameter()
                    objParam.ParameterName = objValue.Key
                    objParam.Value = If(objValue.Value, "")
                    objCmd.Parameters.Add(objParam)
                Next
                Using objReader As IDataReader = objCmd.ExecuteReader()
                    Do While objReader.Read()
                        If Not objReader.IsDBNull(0) AndAlso Len(Trim(objReader.GetString(0))) > 0 Then lstValues.Add(objReader.GetString(0))
                    Loop
                End Using
            End Using
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, cs_CallerTypeName, "ReadSettings")
        Finally
            If objConn IsNot Nothing Then objConn.Dispose()
        End Try
        Return lstValues
    End Function

End Module
