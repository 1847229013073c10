' Job 14: income reports.
Imports System.Text.RegularExpressions

Public Class IncomeReportTests

    <Fact>
    Public Sub IncomeReportJob()
        Dim cSQL As clsSQL = NewSQL(1, "en", "2")
        ' Arguments are staff, location, a flag, date, decryption key, pay method, payment id and
        ' patient id. An English builder decrypts pat_name_en with the key.
        Dim sDetail As String = cSQL.report_fetchDialyIncomeDetailDataCrossTab("2-0001", "3", False, "2026/12/01", "k3y", "Cash", "PAY-1", "P-01")
        Assert.StartsWith("SELECT pay.pat_id, c.consult_cmp_code, c.consult_cmp_name, c.consult_id, reg.reg_id, COALESCE(convert(AES_DECRYPT(pat.pat_name_en, 'k3y'), char), ", sDetail)
        ' Each non-empty argument adds one condition. Voided payments and the VOUCHER class are
        ' excluded, and only pay_status 1 to 3 is counted.
        Assert.Contains(" where DATE_Format(reg.reg_start_time, '%Y/%m/%d') = '2026/12/01' AND pay.pay_id = 'PAY-1'  AND pat.pat_id = 'P-01'  AND pay.location_id ='3' AND pay.pay_status in (1,2,3) AND reg.staff_id = '2-0001' AND pay.pay_void_status = 0 AND pay.pay_method_en = 'Cash' AND pd.payDtl_class <> 'VOUCHER'", sDetail)
        ' Four UNION ALL joins mean five SELECT branches, and the filters are repeated in each
        ' one.
        Assert.Equal(4, Regex.Matches(sDetail, " UNION ALL").Count)

        ' The date is split into YEAR, MONTH and DAY comparisons, and the day loses its leading
        ' zero ("01" becomes '1'). Voids are both filtered out and zeroed inside the SUM.
        Assert.Equal("SELECT pay_method_en AS pay_method_name, SUM(if(p.pay_void_status = 1, 0, pay_prc_amt)) AS pay_method_amt FROM payment p LEFT JOIN registration r ON p.reg_id = r.reg_id WHERE  YEAR(r.reg_start_time) = '2026' AND MONTH(r.reg_start_time) = '12' AND DAY(r.reg_start_time) = '1' AND p.location_id = '3' AND r.staff_id = '2-0001' AND p.pay_void_status = 0 AND p.pay_method_en = 'Cash'  GROUP BY pay_method_en ",
                     cSQL.report_fetchDailyPaymentMethodSummary("2-0001", "3", False, "2026/12/01", "k3y", "Cash"))

        ' The third argument, 1, makes the AM cut-off come from each schedule's AM end time, and
        ' only days with an AM duty are counted.
        Dim sOverview As String = cSQL.fetch_dailyIncomeOverview("2026/12/01", True, 1, "3")
        Assert.StartsWith("SELECT 'No. of Patient' as item_name, COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i') and s.schedule_am_duty = 1, 1, 0)), 0) as amt_am,", sOverview)
        Assert.Contains(" SELECT 'Consult. Fee' as item_name,", sOverview)
        Assert.Contains(" date_format(r.reg_start_time, '%Y/%m/%d') = '2026/12/01' UNION", sOverview)
        Assert.Contains(" (SELECT 'Total' AS item_name,", sOverview)
        ' An English builder emits English item labels only, with no Chinese total label.
        Assert.DoesNotContain("總計", sOverview)

        ' The month "3" is zero-padded to '2026/03' for the '%Y/%m' comparison, and Chinese fee
        ' types are relabelled in English.
        Dim sMonthly As String = cSQL.report_fetchMonthlyIncomeOverviewlDataCrossTab("2-0001", "3", False, "2026", "3")
        Assert.StartsWith("SELECT DATE_Format(reg.reg_start_time, '%Y/%m/%d') as reg_start_time, if(pd.payDtl_type = '診金', 'Consult. Fee', ", sMonthly)
        Assert.Contains(" SUM(IF(pay.pay_void_status = 1, 0, pd.payDtl_subTotal)) AS payDtl_subTotal,", sMonthly)
        Assert.Contains(" AND pd.location_id = '3' AND pay.pay_void_status = 0 AND pay.pay_status in (1,2,3) ", sMonthly)
        Assert.Contains(" AND DATE_Format(reg.reg_start_time, '%Y/%m') = '2026/03' AND reg.staff_id = '2-0001' GROUP BY ", sMonthly)

        ' The package name column follows the language, and packages expiring up to the given
        ' month are listed.
        Assert.Equal("SELECT patpack_pack_name_en patpack_pack_name  FROM patient_package WHERE  DATE_Format(patpack_expiry_dt, '%Y/%m') <= '2026/12' GROUP BY patpack_pack_name ",
                     cSQL.report_fetchPackageName("2026/12/01"))
        ' Differing from and to dates give a >= and <= pair. The patient id is escaped.
        Dim sVoucher As String = cSQL.fetchVoucher("2026/12/01", "2026/12/31", "2-0001", "P'01", "2")
        Assert.Contains(" AND DATE_Format(reg.reg_start_time, '%Y/%m/%d') >= '2026/12/01'   AND DATE_Format(reg.reg_start_time, '%Y/%m/%d') <= '2026/12/31'   AND reg.staff_id = '2-0001' AND pay.pat_id = 'P''01'", sVoucher)
        ' Equal from and to dates collapse into one = test, and an empty staff or patient adds no
        ' condition.
        Assert.Contains(" AND DATE_Format(reg.reg_start_time, '%Y/%m/%d') = '2026/12/01'  ", cSQL.fetchVoucher("2026/12/01", "2026/12/01", "", "", "2"))
    End Sub

    <Fact>
    Public Sub DailyOverviewLocationScheduleAndVoidRules()
        Dim cSQL As clsSQL = NewSQL(1)
        ' Mode 0 uses a fixed 14:30 AM cut-off with no schedule join. Location "0" means every
        ' location, and True leaves voided payments in.
        Dim sAllFixed As String = cSQL.fetch_dailyIncomeOverview("2026/12/01", True, 0, "0")
        Assert.DoesNotContain("schedule", sAllFixed)
        Assert.Contains("date_format(r.reg_start_time, '%H:%i') < '14:30'", sAllFixed)
        Assert.DoesNotContain("p.location_id = 0", sAllFixed)
        Assert.DoesNotContain("pay_void_status = false", sAllFixed)

        ' The location is trimmed and written bare, so " 12 " becomes 12, and the schedule used is
        ' the highest schedule_id at that location.
        Dim sOneSchedule As String = cSQL.fetch_dailyIncomeOverview("2026/12/01", False, 1, " 12 ")
        Assert.Contains(" p.location_id = 12 and s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = 12 and ", sOneSchedule)
        Assert.DoesNotContain("'14:30'", sOneSchedule)
        ' False adds the void filter.
        Assert.Contains(" and p.pay_void_status = false", sOneSchedule)
        ' A location that is not a whole number throws FormatException instead of reaching the
        ' SQL.
        Assert.Throws(Of FormatException)(Function() cSQL.fetch_dailyIncomeOverview("2026/12/01", True, 0, "3 or 1=1"))
        Dim sAllSchedules As String = cSQL.fetch_dailyIncomeOverview("2026/12/01", False, 1, "0")
        ' With every location and schedule mode, the schedule is correlated to each row's own
        ' location, once in each of 13 subqueries.
        Assert.Equal(13, Regex.Matches(sAllSchedules, "LEFT JOIN schedule s").Count)
        Assert.Equal(13, Regex.Matches(sAllSchedules, "\.location_id = s\.location_id and s\.schedule_id = \(SELECT max\(schedule_id\) FROM schedule WHERE location_id = s\.location_id and ").Count)
    End Sub

    <Fact>
    Public Sub DetailCrossTabEscapesWithBackslashesDoubled()
        ' Backslashes are doubled before quotes are, so M\1' becomes 'M\\1''', and it appears in 7
        ' places.
        Dim sSQL As String = NewSQL(1).report_fetchDialyIncomeDetailDataCrossTab("M\1'", "0", True, "2026/12/01", "k3y", "全部")
        Assert.Equal(7, Regex.Matches(sSQL, "reg.staff_id = 'M\\\\1'''").Count)
    End Sub

    <Fact>
    Public Sub PayMethodAllWordsAddNoFilter()
        Dim cSQL As clsSQL = NewSQL(1)
        ' Both the Chinese word and the English word "All" mean no pay-method filter, and so does
        ' leaving the argument out.
        For Each sAll As String In {"全部", "All"}
            Assert.DoesNotContain("pay_method_tc =", cSQL.report_fetchDialyIncomeDetailDataCrossTab("", "0", True, "2026/12/01", "k3y", sAll))
        Next
        ' A specific method is compared on the traditional-Chinese column under the default
        ' builder.
        Assert.Equal(7, Regex.Matches(cSQL.report_fetchDialyIncomeDetailDataCrossTab("", "0", True, "2026/12/01", "k3y", "現金"), "pay.pay_method_tc = '現金'").Count)
        Assert.DoesNotContain("pay_method_tc =", cSQL.report_fetchDialyIncomeDetailDataCrossTab("", "0", True, "2026/12/01", "k3y"))
        Assert.DoesNotContain("pay_method_tc =", cSQL.report_fetchDialyIncomeDetailData("", "2026/12/01", "0"))
        Assert.DoesNotContain("pay_method_tc =", cSQL.report_fetchDailyPaymentMethodSummary("", "0", True, "2026/12/01", "k3y"))
    End Sub

    <Fact>
    Public Sub PackageTypeAndMonthAllWordsAddNoFilter()
        Dim cSQL As clsSQL = NewSQL(1)
        For Each sAll As String In {"全部", "All"}
            ' With both words meaning All, the package name filter is dropped and expiry is
            ' compared by year only.
            Dim sSQL As String = cSQL.fetchPackage("2026", sAll, sAll, True, "0")
            Assert.DoesNotContain("pp.patpack_pack_name_tc =", sSQL)
            Assert.Contains(" AND DATE_Format(pp.patpack_expiry_dt, '%Y') <= '2026'", sSQL)
        Next
        Dim sOne As String = cSQL.fetchPackage("2026", "3", "十次針灸", True, "0")
        ' A real month narrows expiry to '%Y/%m' with zero padding, and the package name is
        ' matched on the tc column.
        Assert.Contains(" AND pp.patpack_pack_name_tc = '十次針灸' AND DATE_Format(pp.patpack_expiry_dt, '%Y/%m') <= '2026/03'", sOne)
    End Sub

    <Fact>
    Public Sub PackageNameComparesFourDigitYears()
        ' A dash-separated date is accepted, and its year keeps four digits.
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
        ' An empty staff adds no staff filter, and True drops the void filter. Voids still count
        ' as 0 inside the subtotal, which adds the prepaid amount to the subtotal.
        Dim sSQL As String = NewSQL(1).report_fetchMonthlyIncomeOverviewlDataCrossTab("", "0", True, "2026", "3")
        Assert.DoesNotContain("reg.staff_id", sSQL)
        Assert.DoesNotContain("pay_void_status = 0", sSQL)
        Assert.Contains(" sum(if(pay.pay_void_status = 1, 0, pd.payDtl_prepaid_amt + pd.payDtl_subTotal)) as payDtl_subTotal, pd.location_id FROM", sSQL)
        Assert.Contains("'2026/03'", sSQL)
    End Sub

    <Fact>
    Public Sub MonthlyReportsCountTaxOnceAndSuitAccess()
        Dim sCrossTab As String = NewSQL(1, "en").report_fetchMonthlyIncomeOverviewlDataCrossTab("", "0", False, "2026", "12")
        ' Under False, TAX lines are excluded along with vouchers, so tax is not counted again.
        Assert.Contains(" AND pd.payDtl_class <> 'VOUCHER' AND pd.payDtl_class <> 'TAX' AND DATE_Format(reg.reg_start_time, '%Y/%m') = '2026/12' GROUP BY DATE_Format(reg.reg_start_time, '%Y/%m/%d'), pd.payDtl_name_en UNION ", sCrossTab)
        ' The Access overload formats dates with FORMAT and never uses DATE_FORMAT.
        Dim sAccess As String = NewSQL(0).report_fetchMonthlyIncomeOverviewlData("", "2026", "12", "0")
        Assert.Contains(" SELECT r.reg_start_time, FORMAT(r.reg_start_time, 'yyyy/MM/dd') AS short_dt,", sAccess)
        Assert.DoesNotContain("DATE_FORMAT", sAccess)
    End Sub

End Class
