Option Strict Off
Option Explicit On
Imports Hyper_V_Suite_Common

''' <summary>
''' Support tools of the Access back end.
''' </summary>
Module g_objSupportTools

    ''' <summary>
    ''' Makes a new, empty Jet database file through ADOX. False when the file cannot be made (the
    ''' Jet provider is missing, or the file exists already).
    ''' </summary>
    Public Function CreateMDB(ByVal AStr_Path As String) As Boolean
        Dim LObj_Catalog As Object
        Try
            LObj_Catalog = CreateObject("ADOX.Catalog")
            LObj_Catalog.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_Path)
            LObj_Catalog = Nothing
            CreateMDB = True
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "PelveraVirtualizationManagementSuite-Analyzer-SupportTools", "CreateMDB")
        End Try
    End Function

End Module
