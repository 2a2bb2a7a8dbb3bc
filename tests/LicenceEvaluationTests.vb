Imports System.IO
Imports Activation
Imports ZalvaVik
Imports Xunit

''' <summary>
''' Fennodex_LicEvaluation.Evaluation and its status queries, set up the way 007's
''' mGlob.ShowAboutDialog sets it up, over evaluation files in a temporary application folder.
''' </summary>
<Collection("Licence")>
Public Class LicenceEvaluationTests
    ''' <summary>
    ''' Same name as PRODUCTNAME in the configuration and as the product passed to Evaluation.
    ''' </summary>
    Private Const PRODUCT As String = "PelveraVirtualizationManagementSuite"
    Private ReadOnly m_Folder As String = NewTempFolder()

    ''' <summary>An installed evaluation: the configuration, and a trial file with one recorded day.</summary>
    Private Sub WriteEvaluationFiles(ByVal dtRecorded As Date, Optional ByVal strValidUntil As String = "")
        ' VALIDUNTIL is appended only when a date is given.
        Dim strCfg As String = "PRODUCTNAME=" & PRODUCT & "|PRODUCTMAJORVERSION=2|PRODUCTMINORVERSION=0|LICENSETYPE=Evaluation Copy|FIRSTTIME=NOFALSE|EVALUATIONPERIOD=30"
        If strValidUntil <> "" Then strCfg &= "|VALIDUNTIL=" & strValidUntil
        File.WriteAllText(Path.Combine(m_Folder, "Fennodex.cfg"), LicenseManager.Deentinf(0, strCfg))
        ' The recorded date uses the invariant "G" format, so it does not depend on the machine's
        ' culture.
        File.WriteAllText(Path.Combine(m_Folder, "Fennodex.lic"), LicenseManager.Deentinf(0, "[EVALUATIONPERIOD]=[30]|[DATE]=[" & dtRecorded.ToString("G", Globalization.DateTimeFormatInfo.InvariantInfo) & "]"))
    End Sub

    ''' <summary>
    ''' Builds the evaluation as the About dialog does and runs Evaluation. It collects the message
    ''' boxes shown, and the result goes to LastResult.
    ''' </summary>
    Private Function Evaluate(ByRef lstMessages As List(Of String)) As Fennodex_LicEvaluation
        ' Clears the shared clock flag, so an earlier test cannot fail this evaluation.
        LicenseManager.gbExceed = False
        Dim objEval As New Fennodex_LicEvaluation()
        objEval.SetAppPath(m_Folder)
        objEval.ProductLongName = "Pelvera Virtualization Management Suite"
        objEval.ProductShortName = PRODUCT
        objEval.ProductVersion = "2.0.0"
        objEval.ProductLogFilePath = Path.Combine(m_Folder, "Suite.Log")
        Dim eResult As Fennodex_LicEvaluation.CReturn
        lstMessages = AnswerMessageBoxes(Sub() eResult = objEval.Evaluation(PRODUCT, "2.0.0", 1))
        LastResult = eResult
        Return objEval
    End Function

    ''' <summary>
    ''' Holds Evaluation's result, because Evaluate returns the evaluation object itself.
    ''' </summary>
    Private LastResult As Fennodex_LicEvaluation.CReturn

    <Fact>
    Public Sub NoLicenceFilesIsNotLicensed()
        Dim lstMessages As List(Of String) = Nothing
        Evaluate(lstMessages)
        Assert.Equal(Fennodex_LicEvaluation.CReturn.AppCancel, LastResult)
        Assert.Contains(lstMessages, Function(m) m.Contains("Unable to retrieve license type"))
    End Sub

    <Fact>
    Public Sub TrialWithinPeriodIsEvaluationWithDayCounts()
        ' Recorded 5 days ago, so this is day 6 of 30. VALIDUNTIL 9 days ahead leaves 10 days,
        ' counting today.
        WriteEvaluationFiles(Date.Now.AddDays(-5), Date.Now.AddDays(9).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture))
        Dim lstMessages As List(Of String) = Nothing
        Dim objEval As Fennodex_LicEvaluation = Evaluate(lstMessages)
        Assert.Equal(Fennodex_LicEvaluation.CReturn.Appeval, LastResult)
        Assert.Empty(lstMessages)
        Assert.Equal(30S, objEval.GetTotalPeriod())
        Assert.Equal(6S, objEval.GetNthDay())
        Assert.Equal(10S, objEval.GetRemainingLicenseDays())
        Assert.False(objEval.IsEvalPeriodExpired)
        ' Each check of the trial records today's date in the trial file.
        Assert.Contains(Date.Now.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture), LicenseManager.Deentinf(1, File.ReadAllText(Path.Combine(m_Folder, "Fennodex.lic"))))
    End Sub

    <Fact>
    Public Sub TrialPastItsPeriodIsExpired()
        ' 40 days back is past the 30-day period.
        WriteEvaluationFiles(Date.Now.AddDays(-40))
        Dim lstMessages As List(Of String) = Nothing
        Dim objEval As Fennodex_LicEvaluation = Evaluate(lstMessages)
        Assert.Equal(Fennodex_LicEvaluation.CReturn.AppCancel, LastResult)
        Assert.True(objEval.IsEvalPeriodExpired)
    End Sub

    <Fact>
    Public Sub ClockTurnedBackIsExpired()
        ' The recorded date is three days after now, so the clock reads earlier than the last
        ' check. That sets gbExceed and cancels the evaluation.
        WriteEvaluationFiles(Date.Now.AddDays(3))
        Dim lstMessages As List(Of String) = Nothing
        Evaluate(lstMessages)
        Assert.Equal(Fennodex_LicEvaluation.CReturn.AppCancel, LastResult)
        Assert.True(LicenseManager.gbExceed)
    End Sub
End Class
