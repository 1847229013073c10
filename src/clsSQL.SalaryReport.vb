' Builds MySQL query text for a monthly staff salary report and a voucher listing. Each public
' method rebuilds the shared SQL member from scratch and returns it, so nothing carries over
' between calls. Names that end in a language suffix are picked from msLang, so one query serves
' every language of the staff, group and item names. Year and month go through ToSqlInteger before
' they are embedded, and voucher filters are embedded as quoted literals. The last UNION branch of
' fetchSalaryReport repeats the discount aggregation that fetchDisctAmt builds on its own, with
' the same constant '%' and 100.
Partial Public Class clsSQL


    ''' <summary>
    ''' Returns one row per eligible staff with that month's summed DISCOUNT detail amounts. The
    ''' salary columns are constants ('%', 100), not values read from the salary table.
    ''' </summary>
    Public Function fetchDisctAmt(ByVal psYear As String, psMonth As String) As String
        SQL = "SELECT"
        SQL = SQL & " b.*,"
        SQL = SQL & " '%' as salary_cal_method,"
        SQL = SQL & " 100 as salary_amt,"
        ' FORMAT(0, 2) yields the text '0.00', so total_salary arrives as a formatted zero for the
        ' caller to fill in.
        SQL = SQL & " FORMAT(0, 2) AS total_salary"
        SQL = SQL & " FROM salary s"
        ' The RIGHT JOIN keeps every row of the derived table b even when no salary rule matches
        ' it. In that case the constant columns above still fill the row.
        SQL = SQL & " RIGHT JOIN ("
        SQL = SQL & " SELECT s.staff_name_" & msLang & " staff_name,"
        SQL = SQL & " s.staff_id,"
        ' A COALESCE falls back to the staff, group or item tables' own values when the aggregate
        ' a has no match, and number_of_record and payDtl_subTotal fall back to 0.
        SQL = SQL & " COALESCE(a.number_of_record,0) AS number_of_record,"
        SQL = SQL & " COALESCE(a.payGrp_id, pg.payGrp_id) AS payGrp_id,"
        SQL = SQL & " COALESCE(a.payGrp_item_name, pg.payGrp_item_name_" & msLang & ") AS payGrp_item_name,"
        ' payItem_id is forced to 0, so the outer join only pairs b with salary rows whose
        ' payItem_id is 0.
        SQL = SQL & " 0 AS payItem_id,"
        SQL = SQL & " COALESCE(a.payDtl_name, pi.payitem_name_" & msLang & ") AS payDtl_name,"
        SQL = SQL & " COALESCE(a.payDtl_type, pi.payitem_type_" & msLang & ") AS payDtl_type,"
        SQL = SQL & " COALESCE(a.payDtl_subTotal, 0) AS payDtl_subTotal"
        SQL = SQL & " FROM staff s, payment_group pg,payment_item pi"
        SQL = SQL & " right JOIN ("
        SQL = SQL & " SELECT r.reg_cmp_name_" & msLang & " as staff_name, r.staff_id, COUNT(*) AS number_of_record,"


        ' Only the label text differs between these branches. The same aggregate columns and SUM
        ' are appended in each case.
        Select Case msLang
            Case "tc"
                SQL = SQL & " pg.payGrp_id, '優惠金額' as payGrp_item_name,"
                SQL = SQL & " pd.payItem_id, '優惠金額' as payDtl_name,"
                SQL = SQL & " '優惠金額' as payDtl_type, SUM(pd.payDtl_subTotal) AS payDtl_subTotal"
            Case "sc"
                SQL = SQL & " pg.payGrp_id, '优惠金额' as payGrp_item_name,"
                SQL = SQL & " pd.payItem_id, '优惠金额' as payDtl_name,"
                SQL = SQL & " '优惠金额' as payDtl_type, SUM(pd.payDtl_subTotal) AS payDtl_subTotal"
            Case "en"
                SQL = SQL & " pg.payGrp_id, 'Discount' as payGrp_item_name,"
                SQL = SQL & " pd.payItem_id, 'Discount' as payDtl_name,"
                SQL = SQL & " 'Discount' as payDtl_type, SUM(pd.payDtl_subTotal) AS payDtl_subTotal"
            ' An unrecognised msLang gets the same label text as the "tc" branch.
            Case Else
                SQL = SQL & " pg.payGrp_id, '優惠金額' as payGrp_item_name,"
                SQL = SQL & " pd.payItem_id, '優惠金額' as payDtl_name,"
                SQL = SQL & " '優惠金額' as payDtl_type, SUM(pd.payDtl_subTotal) AS payDtl_subTotal"
        End Select

        SQL = SQL & " FROM registration r, payment p, payment_detail pd, payment_group pg"
        SQL = SQL & " WHERE r.reg_id = p.reg_id AND p.pay_id = pd.pay_id"
        ' ToSqlInteger turns " 07 " into 7. DATE_FORMAT yields '07', and MySQL compares that
        ' string to the number 7 numerically, so both padded and unpadded months match.
        SQL = SQL & " AND DATE_FORMAT(r.reg_start_time, '%Y') = " & ToSqlInteger(psYear)
        SQL = SQL & " AND DATE_FORMAT(r.reg_start_time, '%m') = " & ToSqlInteger(psMonth)
        SQL = SQL & " AND p.pay_void_status = 0 AND pd.payGrp_id = pg.payGrp_id"
        ' Only DISCOUNT detail rows are summed here. fetchSalaryReport's first branch takes
        ' everything else except PACKAGE classes.
        SQL = SQL & " AND pd.payDtl_class = 'DISCOUNT'"
        ' The label is constant within one query, so grouping by staff_id and the label gives one
        ' aggregate row per staff.
        SQL = SQL & " GROUP BY staff_id,payGrp_item_name) AS a ON a.payItem_id = pi.payItem_id"
        SQL = SQL & " AND pi.payGrp_id = a.payGrp_id"
        SQL = SQL & " WHERE "
        ' Staff must be active, on salary and flagged for salary discount, and the staff with id
        ' '1-001' is always excluded.
        SQL = SQL & " s.staff_id <> '1-001'"
        SQL = SQL & " AND s.staff_status = 1"
        SQL = SQL & " AND s.staff_salary = 1"
        SQL = SQL & " AND s.staff_salary_discount = 1"
        ' Requiring s.staff_id = a.staff_id drops staff with no discount rows in that month, even
        ' though a was right-joined.
        SQL = SQL & " AND s.staff_id = a.staff_id ) AS b ON b.staff_id = s.staff_id"
        SQL = SQL & " AND b.payItem_id = s.payItem_id"
        SQL = SQL & " AND b.payGrp_id = s.payGrp_id"
        SQL = SQL & " GROUP by staff_id "
        SQL = SQL & " ORDER BY staff_id, payGrp_id, payItem_id"

        Return SQL
    End Function
    Public Function fetchSalary() As String
        ' Returns every salary rule row unfiltered.
        SQL = "SELECT * FROM salary"
        Return SQL
    End Function

    ''' <summary>
    ''' Integer.Parse under the invariant culture throws on text that is not an integer or is out of
    ''' Int32 range. Re-emitting the parsed value means only digits and a sign reach the SQL.
    ''' </summary>
    Private Shared Function ToSqlInteger(ByVal psValue As String) As String
        Return Integer.Parse(psValue.Trim(), Global.System.Globalization.NumberStyles.Integer, Global.System.Globalization.CultureInfo.InvariantCulture).ToString(Global.System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns three UNIONed blocks: per-item earnings, a base-salary row, and the discount row.
    ''' UNION matches columns by position, so all three must keep this 12-column order, staff_id
    ''' first.
    ''' </summary>
    Public Function fetchSalaryReport(ByVal psYear As String, ByVal psMonth As String) As String
        SQL = "SELECT  "
        SQL = SQL & " b.* ,   "
        SQL = SQL & " s.salary_cal_method,  "
        SQL = SQL & " s.salary_amt,  "
        SQL = SQL & " '' AS salary_formula  "
        SQL = SQL & " FROM salary s  "
        SQL = SQL & " RIGHT JOIN ( "
        SQL = SQL & " SELECT  s.staff_id,  s.staff_name_" & msLang & " staff_name,  "
        SQL = SQL & " COALESCE(a.number_of_record,0) AS number_of_record,  "
        SQL = SQL & " COALESCE(a.payGrp_id, pg.payGrp_id) AS payGrp_id,  "
        SQL = SQL & " COALESCE(a.payGrp_item_name,pg.payGrp_item_name_" & msLang & ") AS payGrp_item_name,  "
        SQL = SQL & " COALESCE(a.payItem_id,pi.payItem_id) AS payItem_id,  "
        SQL = SQL & " COALESCE(a.payDtl_name, pi.payitem_name_" & msLang & ") AS payDtl_name,  "
        SQL = SQL & " COALESCE( a.payDtl_type,pi.payitem_type_" & msLang & ")as payDtl_type,  "
        SQL = SQL & " COALESCE(a.payDtl_subTotal,0) AS payDtl_subTotal  "
        ' The CROSS JOINs plus the WHERE pi.payGrp_id = pg.payGrp_id give every eligible staff a
        ' row for every item of its group. For example, 2 staff and 5 items give 10 rows before
        ' the salary join.
        SQL = SQL & " FROM staff s CROSS JOIN payment_group pg CROSS JOIN payment_item pi  "
        ' The LEFT JOIN keeps items that had no activity that month. COALESCE then shows them with
        ' 0 records and a 0 subtotal.
        SQL = SQL & " LEFT JOIN  ( "
        SQL = SQL & " SELECT  r.staff_id,COUNT(*) AS number_of_record,  "
        SQL = SQL & " pg.payGrp_id,"
        SQL = SQL & " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,  "
        SQL = SQL & " pd.payItem_id,pd.payDtl_name_" & msLang & " AS payDtl_name,  "
        SQL = SQL & " pd.payDtl_type,SUM(pd.payDtl_subTotal) AS payDtl_subTotal  "
        SQL = SQL & " FROM registration r, payment p, payment_detail pd, payment_group pg  "
        SQL = SQL & " WHERE r.reg_id = p.reg_id  "
        SQL = SQL & " AND p.pay_id = pd.pay_id   "
        SQL = SQL & " AND DATE_FORMAT(r.reg_start_time, '%Y')= " & ToSqlInteger(psYear) & " "
        SQL = SQL & " AND DATE_FORMAT(r.reg_start_time, '%m') = " & ToSqlInteger(psMonth) & " "
        SQL = SQL & " AND p.pay_void_status = 0  "
        SQL = SQL & " AND pd.payGrp_id = pg.payGrp_id  "
        ' Discounts and PACKAGE-prefixed classes are left out here. Discounts come back through
        ' the third UNION block.
        SQL = SQL & " AND pd.payDtl_class <> 'DISCOUNT'  "
        SQL = SQL & " AND pd.payDtl_class not like 'PACKAGE%'  "
        SQL = SQL & " GROUP BY r.staff_id, payGrp_item_name, pd.payDtl_type, payDtl_name) AS a "
        ' Matching on staff_id as well as item ties each aggregate to the right staff; without it,
        ' one staff's sum would attach to every staff.
        SQL = SQL & " ON a.payItem_id =  pi.payItem_id AND a.staff_id = s.staff_id "
        SQL = SQL & " AND  pi.payGrp_id = a.payGrp_id  "
        SQL = SQL & " WHERE pi.payGrp_id = pg.payGrp_id  "
        SQL = SQL & " AND s.staff_id <> '1-001' "
        SQL = SQL & " AND s.staff_status = 1 "
        SQL = SQL & " AND s.staff_salary = 1 "
        SQL = SQL & " ) AS b "
        ' The salary rule joins on staff, item and group together. A rule missing any one of these
        ' leaves salary_cal_method and salary_amt NULL.
        SQL = SQL & " ON b.staff_id = s.staff_id "
        SQL = SQL & " AND b.payItem_id = s.payItem_id "
        SQL = SQL & " AND  b.payGrp_id = s.payGrp_id  "
        ' UNION, not UNION ALL, so identical rows across blocks collapse into one.
        SQL = SQL & " UNION "
        SQL = SQL & " SELECT s.staff_id, "
        SQL = SQL & " s.staff_name_" & msLang & " AS staff_name, "
        SQL = SQL & " 1 AS number_of_record, "
        SQL = SQL & " COALESCE(a.payGrp_id,0) AS payGrp_id, "
        ' When a staff has no group-0 salary row, the group and item ids default to 0 and the
        ' names to this fixed text.
        SQL = SQL & " COALESCE(a.payGrp_item_name,'底薪') AS payGrp_item_name, "
        SQL = SQL & " COALESCE(a.payItem_id,0) AS payItem_id, "
        SQL = SQL & " COALESCE(a.payItem_name,'底薪') AS payDtl_name, "
        ' The base amount doubles as the subtotal, while cal method and amount default to '+' and
        ' 0.
        SQL = SQL & " '' AS payDtl_type, salary_amt AS payDtl_subTotal, "
        SQL = SQL & " COALESCE(a.salary_cal_method,'+') AS salary_cal_method, "
        SQL = SQL & " COALESCE(a.salary_amt,0) AS salary_amt,  "
        SQL = SQL & " '' AS salary_formula  FROM staff s "
        SQL = SQL & " LEFT JOIN( "
        SQL = SQL & " SELECT staff_id, "
        SQL = SQL & " payGrp_id, "
        SQL = SQL & " payGrp_item_name_" & msLang & " payGrp_item_name, "
        SQL = SQL & " payItem_id, "
        SQL = SQL & " payItem_name_" & msLang & " payItem_name, "
        SQL = SQL & " salary_cal_method, "
        SQL = SQL & " salary_amt "
        SQL = SQL & " FROM salary "
        ' Base-salary rules are the salary rows with paygrp_id 0.
        SQL = SQL & " WHERE paygrp_id = 0)as a  "
        SQL = SQL & " ON s.staff_id = a.staff_id  "
        SQL = SQL & " WHERE s.staff_id <> '1-001'  "
        SQL = SQL & " AND s.staff_status = 1 AND s.staff_salary "
        ' This equality makes the left join act as an inner one, so only staff with a group-0
        ' salary row get a base row.
        SQL = SQL & " AND s.staff_id = a.staff_id "

        ' This block matches fetchDisctAmt's discount aggregation but with the fixed label text
        ' whatever msLang is, and with item ids taken from payment_item.
        SQL = SQL & " UNION SELECT  "
        SQL = SQL & " b.* ,   "
        SQL = SQL & " '%' as salary_cal_method,  "
        SQL = SQL & " 100 as salary_amt,  "
        SQL = SQL & " '' AS salary_formula  "
        SQL = SQL & " FROM salary s  "
        SQL = SQL & " RIGHT JOIN ( SELECT  s.staff_id, "
        SQL = SQL & " s.staff_name_" & msLang & " staff_name,  "
        SQL = SQL & " COALESCE(a.number_of_record,0) AS number_of_record, "
        SQL = SQL & " COALESCE(a.payGrp_id, pg.payGrp_id) AS payGrp_id, "
        SQL = SQL & " COALESCE(a.payGrp_item_name,pg.payGrp_item_name_" & msLang & ") AS payGrp_item_name, "
        SQL = SQL & " COALESCE(a.payItem_id,pi.payItem_id) AS payItem_id, "
        SQL = SQL & " COALESCE(a.payDtl_name, pi.payitem_name_" & msLang & " ) AS payDtl_name, "
        SQL = SQL & " COALESCE( a.payDtl_type,pi.payitem_type_" & msLang & " )as payDtl_type, "
        SQL = SQL & " COALESCE(a.payDtl_subTotal,0) AS payDtl_subTotal "
        SQL = SQL & " FROM staff s, payment_group pg,payment_item pi  "
        SQL = SQL & " LEFT JOIN  ( "
        SQL = SQL & " SELECT  r.staff_id,COUNT(*) AS number_of_record, "
        SQL = SQL & " pg.payGrp_id,'優惠金額' as payGrp_item_name, "
        SQL = SQL & " pd.payItem_id,'優惠金額' as payDtl_name, "
        SQL = SQL & " '優惠金額' as payDtl_type,SUM(pd.payDtl_subTotal) AS payDtl_subTotal "
        SQL = SQL & " FROM registration r, payment p, payment_detail pd, payment_group pg  "
        SQL = SQL & " WHERE r.reg_id = p.reg_id  AND p.pay_id = pd.pay_id "
        SQL = SQL & " AND DATE_FORMAT(r.reg_start_time, '%Y')= " & ToSqlInteger(psYear) & " "
        SQL = SQL & " AND DATE_FORMAT(r.reg_start_time, '%m') = " & ToSqlInteger(psMonth) & " "
        SQL = SQL & " AND p.pay_void_status = 0  AND pd.payGrp_id = pg.payGrp_id "
        SQL = SQL & " AND pd.payDtl_class = 'DISCOUNT' "
        SQL = SQL & " GROUP BY  staff_id,payGrp_item_name) AS a  ON a.payItem_id = pi.payItem_id  "
        SQL = SQL & " AND  pi.payGrp_id  =  a.payGrp_id "
        SQL = SQL & " WHERE pi.payGrp_id  =  pg.payGrp_id "
        SQL = SQL & " AND s.staff_id <> '1-001' "
        SQL = SQL & " AND s.staff_status = 1 "
        SQL = SQL & " AND s.staff_salary = 1 "
        SQL = SQL & " AND s.staff_id = a.staff_id ) AS b ON b.staff_id = s.staff_id "
        SQL = SQL & " AND b.payItem_id = s.payItem_id "
        SQL = SQL & " AND b.payGrp_id = s.payGrp_id  "
        ' The ORDER BY applies to the whole UNION result, sorting by staff and then group.
        SQL = SQL & " ORDER BY staff_id,payGrp_id"

        Return SQL
    End Function


    'Get voucher
    Public Function fetchVoucher(ByVal psFrom As String, ByVal psTo As String, sStaffID As String, psPatID As String, psLocationId As String) As String
        ' Each filter value is embedded as a quoted literal with backslashes and single quotes
        ' doubled, so the text stays inside its quotes.
        SQL = "SELECT"
        SQL = SQL & " DATE_Format(reg.reg_start_time, '%Y/%m/%d') as reg_dt,"
        SQL = SQL & " v.pay_id,"
        SQL = SQL & " v.pat_id,"
        SQL = SQL & " v.reg_id,"
        SQL = SQL & " v.voucher_qty,"
        SQL = SQL & " v.voucher_each_amt,"
        SQL = SQL & " v.voucher_no,"
        ' Patient names are stored encrypted. COALESCE tries the current language's decrypted name
        ' first, then tc, sc and en in that order, taking the first non-NULL.
        SQL = SQL & " COALESCE(convert(AES_DECRYPT(pat.pat_name_" & msLang & ", '<AES_KEY>'), char), convert(AES_DECRYPT(pat.pat_name_tc, '<AES_KEY>'), char), convert(AES_DECRYPT(pat.pat_name_sc, '<AES_KEY>'), char), convert(AES_DECRYPT(pat.pat_name_en, '<AES_KEY>'), char)) AS pat_name,"
        ' Total is quantity times unit amount, so 3 vouchers at 50 give 150.
        SQL = SQL & " (v.voucher_qty * v.voucher_each_amt) AS voucher_total_amt"

        SQL = SQL & " FROM registration reg, payment pay, voucher v, patient pat"
        SQL = SQL & " WHERE(v.pat_id = pat.pat_id)"
        SQL = SQL & " AND v.reg_id = reg.reg_id"
        SQL = SQL & " AND v.pay_id = pay.pay_id"
        SQL = SQL & " AND pay.pay_void_status = 0"
        ' Only non-void payments with status 1, 2 or 3 are listed.
        SQL = SQL & " AND pay.pay_status in (1,2,3) "

        ' Dates are compared as 'yyyy/mm/dd' text, which sorts by date only when the bounds use
        ' the same zero-padded form. Equal bounds use a single equality test.
        If psFrom = psTo Then
            SQL = SQL & " AND DATE_Format(reg.reg_start_time, '%Y/%m/%d') = '" & Replace(Replace(psFrom, "\", "\\"), "'", "''") & "'  "
        Else
            SQL = SQL & " AND DATE_Format(reg.reg_start_time, '%Y/%m/%d') >= '" & Replace(Replace(psFrom, "\", "\\"), "'", "''") & "'  "
            SQL = SQL & " AND DATE_Format(reg.reg_start_time, '%Y/%m/%d') <= '" & Replace(Replace(psTo, "\", "\\"), "'", "''") & "'  "
        End If

        ' In VB a Nothing string compares equal to "", so both skip the staff filter.
        If sStaffID <> "" Then
            SQL = SQL & " AND reg.staff_id = '" & Replace(Replace(sStaffID, "\", "\\"), "'", "''") & "'"
        End If

        ' The patient filter applies to the payment's pat_id, not the voucher's, and is skipped
        ' when empty or Nothing.
        If Not String.IsNullOrEmpty(psPatID) Then
            SQL = SQL & " AND pay.pat_id = '" & Replace(Replace(psPatID, "\", "\\"), "'", "''") & "'"
        End If
        Return SQL
    End Function
End Class
