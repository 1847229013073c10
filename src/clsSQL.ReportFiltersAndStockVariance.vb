' Builds MySQL query strings for report filter lists, stock-take variance and staff pay reports,
' without running them. Each builder overwrites the shared SQL field and returns it, so the string
' must be used before another builder on the same instance is called. Column names get the
' language code in msLang as a suffix, and aliases drop the suffix so callers read one column name
' in every language. Values placed inside quotes have single quotes doubled, dates go through
' CDate and Format, and location, year and month values go through ToSqlNumber.
Partial Public Class clsSQL

#Region "Fetch Range Minimun Year old"
    Public Function report_fetch_maxYear() As String
        ' Returns the latest package expiry date as one row, which the caller reads from the
        ' min_dt column.
        SQL = "SELECT MAX(patpack_expiry_dt) AS min_dt FROM patient_package"
        Return SQL
    End Function

#End Region
#Region "Fetch Package Name"
    Public Function report_fetchPackageName(ByVal psDate As String) As String
        ' msLang picks the language-specific name column, and the alias hands it back as
        ' patpack_pack_name so grouping gives one row per name.
        SQL = "SELECT patpack_pack_name_" & msLang & " patpack_pack_name "
        SQL += " FROM patient_package"
        SQL += " WHERE "
        ' CDate parses psDate with the current culture and throws if it cannot. Both sides are
        ' zero-padded year/month strings, so the text comparison keeps every package expiring in
        ' or before that month.
        SQL += " DATE_Format(patpack_expiry_dt, '%Y/%m') <= '" & Format(CDate(psDate), "yyyy/MM") _
            & "'"
        SQL += " GROUP BY patpack_pack_name "

        Return SQL
    End Function


#End Region
#Region "Fetch Herb Brand"
    Public Function report_fetch_cmbBrand() As String
        ' Gives one row per brand with its herb count, with the brand holding the most herbs
        ' first.
        SQL = " SELECT COUNT(*) AS count_brand,"
        SQL += " herb_brand_" & msLang & " AS herb_brand"
        SQL += " FROM herb GROUP BY herb_brand ORDER BY COUNT(*) DESC"
        Return SQL
    End Function
#End Region
#Region "Fetch Herb Type"

    Public Function report_fetch_cmbType(ByVal psType As String) As String
        Dim strCombo As String = ""
        Dim strSingle As String = ""

        ' Any msLang other than tc, sc or en leaves both labels empty, so the label column comes
        ' back blank.
        Select Case msLang
            Case "tc"
                strCombo = "複"
                strSingle = "單"
            Case "sc"
                strCombo = "复"
                strSingle = "单"
            Case "en"
                strCombo = "Combo"
                strSingle = "Single"
        End Select

        ' The constant empty type_id keeps the result shaped as id/label pairs. The shared type
        ' value picks iif when it is 0 and if otherwise, and either form maps the boolean
        ' herb_combo to the localized combo or single label.
        SQL = "SELECT '' AS type_id, " _
        & IIf(type = 0, "iif", "if") _
        & "(h.herb_combo = True, '" _
        & strCombo & "', '" & strSingle & "') as herb_combo FROM herb h"


        ' The all-brands value, in Chinese or English, skips the filter. Any other value is
        ' matched against the language's brand column with its quotes doubled.
        If psType <> "全部" And psType <> "All" Then
            SQL += " WHERE herb_brand_" & msLang & " = '" & psType.Replace("'", "''") & "'"
        End If

        ' Grouping gives one row per combo or single value.
        SQL += " Group By herb_combo ORDER BY herb_combo DESC"
        Return SQL
    End Function
#End Region
#Region "fetch_minYear"
    Public Function report_fetch_minYear() As String
        SQL = "SELECT MIN(consult_dt) AS min_dt FROM consultation "
        Return SQL
    End Function
#End Region
#Region "fetch Payment Group"

    Public Function report_fetch_paygrp() As String
        SQL = " SELECT "
        SQL += " payGrp_id, "
        SQL += " payGrp_item_name_" & msLang & " payGrp_item_name "
        SQL += " FROM payment_group"
        Return SQL
    End Function
#End Region

    ''' <summary>
    ''' Lists stock takes for a location, newest first. With no filter, only takes with invStatus_id
    ''' 8 are listed, and dates come back as yyyy/mm/dd text. With a filter, the status check is
    ''' dropped and the raw datetime is returned. sFilter is then compared with the two-digit year
    ''' from '%y', so a four-digit year matches nothing.
    ''' </summary>
    Function fetchStkTakeDate(ByVal psLocationId As String, Optional ByVal sFilter As String = "") As String
        If sFilter = "" Then
            SQL = "SELECT"
            SQL += " stkTake_id, DATE_FORMAT(stkTake_dt,'%Y/%m/%d') as stkTake_dt"
            SQL += " FROM"
            SQL += " stock_take"
            ' An empty or zero psLocationId falls back to sLocationID. OrElse stops before the
            ' numeric comparison when the string is empty, and ToSqlNumber throws if the chosen
            ' value is not numeric.
            SQL += " WHERE location_id = " & ToSqlNumber(IIf(psLocationId = "" OrElse psLocationId = 0, sLocationID, psLocationId))
            SQL += " AND invStatus_id = 8"
            SQL += " ORDER BY stkTake_dt desc"
        Else
            SQL = "SELECT"
            SQL += " stkTake_id, stkTake_dt"
            SQL += " FROM"
            SQL += " stock_take"
            SQL += " WHERE DATE_FORMAT(stkTake_dt, '%y') = '" & sFilter.Replace("'", "''") & "'"
            SQL += " AND location_id = " & ToSqlNumber(IIf(psLocationId = "" OrElse psLocationId = 0, sLocationID, psLocationId))
            SQL += " ORDER BY stkTake_dt desc"
        End If
        Return SQL
    End Function

    ''' <summary>
    ''' Returns the unformatted stkTake_dt of one stock take. fetchStkVarience parses such datetimes
    ''' with CDate for its BETWEEN windows.
    ''' </summary>
    Public Function fetchLongStkTakeDT(ByVal psStkTakeID As String) As String

        SQL = "SELECT"
        SQL += " stkTake_id, stkTake_dt"
        SQL += " FROM"
        SQL += " stock_take"
        SQL += " WHERE stkTake_id = '" & psStkTakeID.Replace("'", "''") & "'"
        SQL += " ORDER BY stkTake_dt desc"
        Return SQL

    End Function

    ''' <summary>
    ''' Builds a per-herb reconciliation between two stock takes at one location. Derived tables a
    ''' to f are left-joined on herb_id and defaulted to 0 with COALESCE, so herbs with no movement
    ''' still appear. variance_qty is this take minus (last take + stock in + adjustments + shifts +
    ''' dispensing), with shifts and dispensing negated in their subqueries. Example: last 100, in
    ''' 50, adjust -5, shift 10 and dispensed 30 give 105, so a count of 100 yields -5.
    ''' </summary>
    Public Function fetchStkVarience(ByVal psThisStkTakeID As String, ByVal psLastStkTakeID As String, ByVal psThisStkTakeDT As String, ByVal psLastStkTakeDT As String,
                                     ByVal psItemEngName As String, ByVal psLocationId As String, Optional ByVal psItemId As String = "")
        SQL = "SELECT h.herb_id,"
        ' In English the name column gets a further suffix from psItemEngName, which is inserted
        ' without escaping. The alias herb_chi_name is kept for every language.
        SQL += " h.herb_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "") & " AS herb_chi_name,"
        SQL += " h.herb_pres_unit_" & msLang & " AS herb_pres_unit,"
        SQL += " COALESCE(a.stkTakeDtl_confirm_qty, 0) as stkLastTakeDtl_confirm_qty,"
        SQL += " COALESCE(b.stkInDtl_confirm_qty, 0) as stkInDtl_confirm_qty,"
        SQL += " COALESCE(c.stkAdjDtl_confirm_qty, 0) as stkAdjDtl_confirm_qty,"
        SQL += " COALESCE(d.stkShiftDtl_confirm_qty, 0) as stkShiftDtl_confirm_qty,"
        SQL += " COALESCE(e.dispenseDtl_dispense_qty, 0) as dispenseDtl_dispense_qty,"
        SQL += " COALESCE(f.stkTakeDtl_confirm_qty, 0) as stkThisTakeDtl_confirm_qty,"
        SQL += " (COALESCE(f.stkTakeDtl_confirm_qty, 0) -"
        SQL += " (COALESCE(a.stkTakeDtl_confirm_qty, 0) +"
        SQL += " COALESCE(b.stkInDtl_confirm_qty, 0) +"
        SQL += " COALESCE(c.stkAdjDtl_confirm_qty, 0) +"
        SQL += " COALESCE(d.stkShiftDtl_confirm_qty, 0) +"
        SQL += " COALESCE(e.dispenseDtl_dispense_qty, 0))) as variance_qty,"
        SQL += " f.herb_cost"
        SQL += " FROM"
        SQL += " ((((((herb h"
        SQL += " LEFT JOIN"
        ' Only the previous take with invStatus_id 8 at this location supplies opening quantities.
        ' An id with no such take leaves every opening value at 0.
        SQL += " (SELECT stkd.herb_id, stkd.stkTakeDtl_confirm_qty FROM stock_take_detail stkd, stock_take st WHERE"
        SQL += " st.stkTake_id = stkd.stkTake_id"
        SQL += " AND st.stkTake_id = '" & psLastStkTakeID.Replace("'", "''") & "'"
        SQL += " AND st.location_id = " & ToSqlNumber(psLocationId)
        SQL += " AND st.invStatus_id = 8"
        SQL += " GROUP BY stkd.herb_id ) a"
        SQL += " ON a.herb_id = h.herb_id)"
        SQL += " LEFT JOIN"
        ' Received quantities are scaled by herb_weight and counted only when the confirm date
        ' falls between the two take dates, inclusive.
        SQL += " (SELECT h.herb_id, SUM(sid.stkInDtl_confirm_qty * h.herb_weight) as stkInDtl_confirm_qty FROM herb h,"
        SQL += " stock_in_detail sid, stock_in si WHERE h.herb_id = sid.herb_id"
        SQL += " AND si.stkIn_id = sid.stkin_id"
        ' CDate and Format turn both take dates into yyyy-MM-dd HH:mm:ss literals, and an
        ' unparseable date throws before any SQL is returned.
        SQL += " AND si.stkIn_confirm_dt BETWEEN '" & Format(CDate(psLastStkTakeDT), "yyyy-MM-dd HH:mm:ss") & "' AND '" & Format(CDate(psThisStkTakeDT), "yyyy-MM-dd HH:mm:ss") & "'"
        SQL += " AND si.location_id = " & ToSqlNumber(psLocationId)
        SQL += " GROUP BY h.herb_id) b ON b.herb_id = h.herb_id)"
        SQL += " LEFT JOIN"
        SQL += " (SELECT h.herb_id, SUM(sAdjd.stkAdjDtl_confirm_qty) as stkAdjDtl_confirm_qty FROM herb h,"
        SQL += " stock_adjust_detail sAdjd, stock_adjust sAdj WHERE h.herb_id = sAdjd.herb_id AND sAdj.stkAdj_id ="
        SQL += " sAdjd.stkAdj_id"
        SQL += " AND sAdj.stkAdj_confirm_dt BETWEEN '" & Format(CDate(psLastStkTakeDT), "yyyy-MM-dd HH:mm:ss") & "' AND '" & Format(CDate(psThisStkTakeDT), "yyyy-MM-dd HH:mm:ss") & "'"
        SQL += " AND sAdj.location_id = " & ToSqlNumber(psLocationId)
        SQL += " GROUP BY h.herb_id) c ON c.herb_id = h.herb_id)"
        SQL += " LEFT JOIN"
        ' concat('-', SUM(...)) puts a minus sign before the summed text, and the cast turns it
        ' back into DECIMAL(30,2), so outgoing shifts count as negative. For example, 10 units
        ' with weight 2 become -20.00.
        SQL += " (SELECT h.herb_id, cast(concat('-', SUM(sShifd.stkShiftDtl_confirm_qty * h.herb_weight))AS DECIMAL(30, 2)) as stkShiftDtl_confirm_qty FROM herb h,"
        SQL += " stock_shift_detail sShifd, stock_shift sShift WHERE h.herb_id = sShifd.herb_id"
        SQL += " AND sShift.stkShift_id = sShifd.stkShift_id"
        SQL += " AND sShift.stkShift_confirm_dt BETWEEN '" & Format(CDate(psLastStkTakeDT), "yyyy-MM-dd HH:mm:ss") & "' AND '" & Format(CDate(psThisStkTakeDT), "yyyy-MM-dd HH:mm:ss") & "'"
        SQL += " AND sShift.location_id = " & ToSqlNumber(psLocationId)
        SQL += " GROUP BY h.herb_id) d ON d.herb_id = h.herb_id)"
        SQL += " LEFT JOIN"
        ' When dispenseDtl_dispense_qty is 0, the prescribed quantity is used instead, and the sum
        ' is negated like the shifts. The window uses the registration start time rather than a
        ' confirm date, and only non-voided dispenses with regStatus_id 9, 11 or 12 are kept.
        SQL += " (SELECT h.herb_id, cast(concat('-', SUM(if(dd.dispenseDtl_dispense_qty = 0, dd.dispenseDtl_pres_qty, dd.dispenseDtl_dispense_qty)))AS DECIMAL(30,2)) as dispenseDtl_dispense_qty FROM herb h,"
        SQL += " dispense d, dispense_detail dd, registration r WHERE h.herb_id = dd.herb_id AND dd.dispense_id ="
        SQL += " d.dispense_id AND dd.dispense_no = d.dispense_no AND r.reg_id = d.reg_id AND d.dispense_void_status IS NULL AND d.regStatus_id IN (9, 11, 12)"
        SQL += " AND r.reg_start_time BETWEEN '" & Format(CDate(psLastStkTakeDT), "yyyy-MM-dd HH:mm:ss") & "' AND '" & Format(CDate(psThisStkTakeDT), "yyyy-MM-dd HH:mm:ss") & "'"
        SQL += " AND d.dispense_location_id = " & ToSqlNumber(psLocationId)
        SQL += " GROUP BY h.herb_id) e ON e.herb_id = h.herb_id)"
        SQL += " LEFT JOIN"
        ' herb_cost is cost divided by weight times the quantity counted in this take. For
        ' example, cost 50, weight 10 and 8 counted give 40, and a null cost or weight gives 0
        ' through COALESCE.
        SQL += " (SELECT stkd.herb_id, stkd.stkTakeDtl_confirm_qty, h.herb_weight, COALESCE(((h.herb_cost/h.herb_weight) * stkTakeDtl_confirm_qty), 0) as herb_cost FROM"
        SQL += " stock_take_detail stkd, stock_take st, herb h WHERE"
        SQL += " st.stkTake_id = stkd.stkTake_id AND st.stkTake_id =  '" & psThisStkTakeID.Replace("'", "''") & "'"
        SQL += " AND h.herb_id = stkd.herb_id"
        SQL += " AND st.location_id = " & ToSqlNumber(psLocationId)
        SQL += " AND st.invStatus_id = 8"
        SQL += " GROUP BY stkd.herb_id) f ON f.herb_id = h.herb_id)"
        ' Herbs are dropped only when their tc brand equals this label and they are combos. Every
        ' other herb stays, including ones with no stock movement.
        SQL += " WHERE (herb_brand_tc <> '草藥' OR herb_combo <> TRUE)"
        ' A non-empty psItemId narrows the report to that one herb, while an empty or Nothing
        ' value adds no condition.
        SQL += IIf(Not String.IsNullOrEmpty(psItemId), " AND h.herb_id = '" & If(psItemId, "").Replace("'", "''") & "' ", "")
        SQL += " GROUP BY h.herb_id"

        Return SQL
    End Function

    Function fetchAgeSetting() As String

        SQL = "SELECT * FROM general_setting WHERE genSet_name like 'pres_age_grp%'"

        Return SQL
    End Function

    ''' <summary>
    ''' Sums pay per staff member, pay group, item type and item name for registrations starting in
    ''' the given year and month. DATE_FORMAT gives zero-padded text, which MySQL compares
    ''' numerically with the ToSqlNumber value, so month 3 matches '03'. The placeholder salary
    ''' columns give these rows the same column names as fetchBasicSalary.
    ''' </summary>
    Function fetchAmount(ByVal psYear As String, ByVal psMonth As String) As String
        SQL = "SELECT s.staff_name_" & msLang & " AS staff_name, r.staff_id, COUNT(*) AS number_of_record,"
        SQL += " pg.payGrp_id, pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,"
        SQL += " pd.payItem_id, pd.payDtl_name_" & msLang & " AS payDtl_name,"
        ' Each line's subtotal includes its prepaid amount, and payItem_package is 1 for PACKAGE
        ' lines.
        SQL += " pd.payDtl_type, SUM(pd.payDtl_subTotal + payDtl_prepaid_amt) AS payDtl_subTotal, if(pd.payDtl_class = 'PACKAGE', 1, 0) as payItem_package, "
        SQL += " '' AS salary_cal_method,"
        SQL += " 0 AS salary_amt,"
        SQL += " 0 AS total_salary"
        SQL += " FROM registration AS r"
        SQL += " LEFT JOIN staff AS s ON s.staff_id = r.staff_id"
        SQL += " LEFT JOIN payment AS p ON r.reg_id = p.reg_id"
        SQL += " LEFT JOIN payment_detail AS pd ON p.pay_id = pd.pay_id"
        SQL += " LEFT JOIN payment_group AS pg ON pd.payGrp_id = pg.payGrp_id"
        SQL += " WHERE DATE_FORMAT(r.reg_start_time, '%Y') = " & ToSqlNumber(psYear)
        SQL += " AND DATE_FORMAT(r.reg_start_time, '%m') = " & ToSqlNumber(psMonth)
        ' Discount, package-detail and voucher lines are excluded. Because the conditions on p and
        ' pd sit in WHERE, registrations without a payment row are dropped too.
        SQL += " AND p.pay_void_status = 0"
        SQL += " AND pd.payDtl_class <> 'DISCOUNT'"
        SQL += " AND pd.payDtl_class <> 'PACKAGEDETAIL'"
        SQL += " AND pd.payDtl_class <> 'Voucher'"
        SQL += " GROUP BY staff_id, pg.payGrp_item_name_" & msLang & ", pd.payDtl_type, pd.payDtl_name_" & msLang
        Return SQL
    End Function

    ''' <summary>
    ''' Returns base-salary rows for active salaried staff. Only salary rows with paygrp_id 0 are
    ''' joined, and the final condition requires such a row, so staff without one are omitted. Null
    ''' columns in a matched row fall back to group 0, the localized base-salary label and the '+'
    ''' method.
    ''' </summary>
    Function fetchBasicSalary() As String

        SQL = "SELECT s.staff_name_" & msLang & " staff_name,"
        SQL += " s.staff_id,"
        SQL += " 1 AS number_of_record,"
        SQL += " 0 AS payItem_package,"
        SQL += " COALESCE(a.payGrp_id, 0) AS payGrp_id,"
        SQL += " COALESCE(a.payGrp_item_name, '" & IIf(msLang = "en", "Base Salary", "底薪") & "') AS payGrp_item_name,"
        SQL += " COALESCE(a.payItem_id, 0) AS payItem_id,"
        SQL += " COALESCE(a.payItem_name, '" & IIf(msLang = "en", "Base Salary", "底薪") & "') AS payDtl_name,"
        SQL += " '' AS payDtl_type, salary_amt AS payDtl_subTotal,"
        SQL += " COALESCE(a.salary_cal_method, '+') AS salary_cal_method,"
        SQL += " COALESCE(a.salary_amt, 0) AS salary_amt,"
        SQL += " 0 AS total_salary FROM staff s"
        SQL += " LEFT JOIN("
        SQL += " SELECT staff_id,"
        SQL += " payGrp_id,"
        SQL += " payGrp_item_name_" & msLang & " AS payGrp_item_name,"
        SQL += " payItem_id,"
        SQL += " payItem_name_" & msLang & " AS payItem_name,"
        SQL += " salary_cal_method,"
        SQL += " salary_amt"
        SQL += " FROM salary"
        SQL += " WHERE paygrp_id = 0) AS a"
        SQL += " ON s.staff_id = a.staff_id"
        SQL += " WHERE s.staff_id <> '1-001'"
        SQL += " AND s.staff_status = 1 AND s.staff_salary"
        SQL += " AND s.staff_id = a.staff_id"
        Return SQL
    End Function

    ''' <summary>
    ''' CLng rounds fractional values to the nearest integer, with halves going to the even number,
    ''' and throws on text that is not numeric. InvariantCulture keeps the digits free of locale
    ''' formatting.
    ''' </summary>
    Private Function ToSqlNumber(ByVal pValue As Object) As String
        Return CLng(pValue).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
