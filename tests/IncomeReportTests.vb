' Job 14: income reports.
Public Class IncomeReportTests

    <Fact>
    Public Sub PackageNameComparesFourDigitYears()
        Assert.Contains(" DATE_Format(patpack_expiry_dt, '%Y/%m') <= '2026/03'", NewSQL(1).report_fetchPackageName("2026-03-15"))
    End Sub

    <Fact>
    Public Sub DailyPaymentMethodSummaryTakesAllAndGroupsByLanguage()
        Dim sSQL As String = NewSQL(1, "en").report_fetchDailyPaymentMethodSummary("", "0", True, "2026-12-01", "k3y", "All")
        Assert.DoesNotContain("p.pay_method_en =", sSQL)
        Assert.EndsWith(" GROUP BY pay_method_en ", sSQL)
    End Sub

    <Fact>
    Public Sub MonthlyCrossTabEveryStaffKeepsVoidsInSubtotal()
        Dim sSQL As String = NewSQL(1).report_fetchMonthlyIncomeOverviewlDataCrossTab("", "0", True, "2026", "3")
        Assert.DoesNotContain("reg.staff_id", sSQL)
        Assert.DoesNotContain("pay_void_status = 0", sSQL)
        Assert.Contains("'2026/03'", sSQL)
    End Sub

End Class
