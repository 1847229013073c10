' Builds, without running it, the MySQL text of a month's income report. The query is a UNION of
' seven SELECTs, and each returns per-day rows with the same nine columns: reg_start_time,
' payDtl_type, payDtl_name, payDtl_class, payGrp_id, payGrp_item_name, payDtl_amt, payDtl_subTotal
' and location_id. The SELECTs give charge lines, voucher-table amounts, prepaid amounts, a
' subtotal, discount and tax lines, vouchers by patient payment group, and a total. Every branch
' repeats the same month, location, staff, pay_status and void filters, and msLang picks the label
' language and the per-language column suffix.
Partial Public Class clsSQL

    ''' <summary>
    ''' psLocationID "0" means every location, an empty psCMPCode means every staff member, and
    ''' pbShowVoid decides whether voided payments stay in the sums; the result is only the SQL
    ''' string.
    ''' </summary>
    Public Function report_fetchMonthlyIncomeOverviewlDataCrossTab(ByVal psCMPCode As String, ByVal psLocationID As String, _
                                                                   ByVal pbShowVoid As Boolean, _
                                                                   ByVal psYear As String, ByVal psMonth As String) As String

        ' The date filters compare DATE_Format(..., '%Y/%m') with year & "/" & month, so month "3"
        ' must become "03". Two-digit months pass unchanged, and an empty month stays empty.
        If psMonth.Length = 1 Then
            psMonth = "0" & psMonth
        End If

        ' Backslashes and single quotes are doubled so each value can sit between single quotes in
        ' the MySQL text. psCMPCode and psMonth must not be Nothing, because their members are
        ' called directly.
        psCMPCode = psCMPCode.Replace("\", "\\").Replace("'", "''")
        psLocationID = Replace(Replace(psLocationID, "\", "\\"), "'", "''")
        psYear = Replace(Replace(psYear, "\", "\\"), "'", "''")
        psMonth = Replace(Replace(psMonth, "\", "\\"), "'", "''")

        ' Assigning here discards whatever SQL held before. This same value is appended to
        ' throughout and returned at the end.
        SQL = "SELECT"
        SQL += " DATE_Format(reg.reg_start_time, '%Y/%m/%d') as reg_start_time,"
        ' For "tc" the stored payDtl_type is passed through. For "sc" and "en", nested IFs map
        ' each known stored value, for example '藥費' to 'Pres. Fee' under "en", and any value not
        ' listed falls through to pd.payDtl_type unchanged.
        Select Case msLang
            Case "tc"
                SQL += " pd.payDtl_type,"
            Case "sc"
                SQL += " if(pd.payDtl_type = '診金', '诊金', "
                SQL += " if(pd.payDtl_type = '藥費', '药费', "
                SQL += " if(pd.payDtl_type = '套票', '套票', "
                SQL += " if(pd.payDtl_type = '針灸', '针灸', "
                SQL += " if(pd.payDtl_type = '推拿', '推拿', "
                SQL += " if(pd.payDtl_type = '診金連藥費', '诊金连药费', "
                SQL += " if(pd.payDtl_type = '跌打', '跌打', "
                SQL += " if(pd.payDtl_type = '額外藥費', '额外药费', "
                SQL += " if(pd.payDtl_type = '名貴藥材', '名贵药材', "
                SQL += " if(pd.payDtl_type = '套票', '套票', "
                SQL += " if(pd.payDtl_type = '優惠', '优惠', "
                SQL += " if(pd.payDtl_type = '醫療券', '医疗券', "
                SQL += " if(pd.payDtl_type = '稅項', '税项', "
                SQL += " pd.payDtl_type ))))))))))))) as payDtl_type,"
            Case "en"
                SQL += " if(pd.payDtl_type = '診金', 'Consult. Fee', "
                SQL += " if(pd.payDtl_type = '藥費', 'Pres. Fee', "
                SQL += " if(pd.payDtl_type = '套票', 'Package', "
                SQL += " if(pd.payDtl_type = '針灸', 'Acupunture', "
                SQL += " if(pd.payDtl_type = '推拿', 'Massage', "
                SQL += " if(pd.payDtl_type = '診金連藥費', 'Consult. & Pres.', "
                SQL += " if(pd.payDtl_type = '跌打', 'Orthopedics', "
                SQL += " if(pd.payDtl_type = '額外藥費', 'Extra Prescription', "
                SQL += " if(pd.payDtl_type = '名貴藥材', 'Expensive Items', "
                SQL += " if(pd.payDtl_type = '套票', 'Package', "
                SQL += " if(pd.payDtl_type = '優惠', 'Discount', "
                SQL += " if(pd.payDtl_type = '醫療券', 'Vouncher', "
                SQL += " if(pd.payDtl_type = '稅項', 'Tax', "
                SQL += " pd.payDtl_type ))))))))))))) as payDtl_type,"
        End Select
        ' msLang is also a column suffix, so payDtl_name_ and payGrp_item_name_ must exist for
        ' every language value used.
        SQL += " pd.payDtl_name_" & msLang & " AS payDtl_name,"
        SQL += " pd.payDtl_class,"
        SQL += " pd.payGrp_id,"
        SQL += " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,"
        SQL += " SUM(pd.payDtl_amt) as payDtl_amt,"
        ' With pbShowVoid true, voided payments count in payDtl_subTotal. With it false, they add
        ' 0, and the WHERE clause below also drops them.
        If pbShowVoid Then
            SQL += " SUM(pd.payDtl_subTotal) AS payDtl_subTotal,"
        Else
            SQL += " SUM(IF(pay.pay_void_status = 1, 0, pd.payDtl_subTotal)) AS payDtl_subTotal,"
        End If
        SQL += " pd.location_id"

        ' These comma joins are inner joins, so a detail line without a matching group, payment or
        ' registration is left out of this branch.
        SQL += " FROM payment_detail pd, payment_group pg, payment pay, registration reg"
        SQL += " WHERE pd.payGrp_id = pg.payGrp_id"
        SQL += " AND pay.pay_id = pd.pay_id"
        SQL += " AND pay.reg_id = reg.reg_id"
        If psLocationID <> "0" Then
            SQL += " AND pd.location_id = '" & psLocationID & "'"
        End If
        If pbShowVoid = False Then
            SQL += " AND pay.pay_void_status = 0"
        End If
        ' Only payments whose pay_status is 1, 2 or 3 are counted; the same test appears in every
        ' branch.
        SQL += " AND pay.pay_status in (1,2,3) "
        ' Discounts and tax come from the fifth SELECT and vouchers from the voucher table.
        ' PACKAGEDETAIL is left out in most branches.
        SQL += " AND pd.payDtl_class <> 'PACKAGEDETAIL'"
        SQL += " AND pd.payDtl_class <> 'DISCOUNT'"
        SQL += " AND pd.payDtl_class <> 'VOUCHER'"
        SQL += " AND pd.payDtl_class <> 'TAX'"
        ' The month test formats the registration start time. A visit registered in March matches
        ' only when psMonth is "03", whatever month the payment itself falls in.
        SQL += " AND DATE_Format(reg.reg_start_time, '%Y/%m') = '" & psYear & "/" & psMonth & "'"
        If psCMPCode.Length > 0 Then
            SQL += " AND reg.staff_id = '" & psCMPCode & "'"
        End If
        ' Rows are grouped by day and by the translated name. payDtl_type, payGrp_id,
        ' payGrp_item_name and location_id are not grouped, so same-named lines from different
        ' groups or locations on one day merge into one row, with those columns taken from one of
        ' its rows.
        SQL += " GROUP BY DATE_Format(reg.reg_start_time, '%Y/%m/%d'), pd.payDtl_name_" & msLang
        ' UNION rather than UNION ALL, so a row identical in all nine columns to another is
        ' returned only once. Column names come from the first SELECT; later branches line up by
        ' position.
        SQL += " UNION "

        ' The second branch adds one voucher row per day from the voucher table, labelled in the
        ' chosen language with class 'Voucher' and payGrp_id 0.
        SQL += " SELECT"
        SQL += " DATE_Format(reg.reg_start_time,'%Y/%m/%d'	) AS reg_start_time,"
        Select Case msLang
            Case "tc"
                SQL += " '醫療劵'"
            Case "sc"
                SQL += " '医疗券'"
            Case "en"
                SQL += " 'Vouncher'"
        End Select
        SQL += " as payDtl_type,"


        Select Case msLang
            Case "tc"
                SQL += " '醫療劵'"
            Case "sc"
                SQL += " '医疗券'"
            Case "en"
                SQL += " 'Vouncher'"
        End Select
        SQL += " AS payDtl_name,"


        SQL += " 'Voucher' AS payDtl_class,"
        SQL += " 0 AS payGrp_id,"
        SQL += " '' AS payGrp_item_name,"
        ' Vouchers reduce income, so quantity times unit amount is negated. Two vouchers of 50
        ' give -100 for that day.
        SQL += " SUM(-v.voucher_qty * voucher_each_amt) AS payDtl_amt,"
        If pbShowVoid Then
            SQL += " SUM(-v.voucher_qty * voucher_each_amt ) as payDtl_subTotal,"
        Else
            SQL += " SUM(if(pay.pay_void_status = 1, 0, -v.voucher_qty * voucher_each_amt)) as payDtl_subTotal,"
        End If
        SQL += " pay.location_id "
        ' These are LEFT JOINs, but a voucher without a payment still drops out, because
        ' pay.pay_id NOT IN and the pay_status test are not true for NULL. Here the registration
        ' comes from v.reg_id, not from the payment.
        SQL += " FROM voucher v LEFT JOIN payment pay ON v.pay_id = pay.pay_id"
        SQL += " LEFT JOIN registration reg ON v.reg_id = reg.reg_id"
        SQL += " WHERE"
        ' Vouchers whose payment has a payment_detail line typed '醫療劵' in the same month,
        ' location, staff and void scope are skipped.
        SQL += " pay.pay_id NOT IN"
        SQL += " ("
        SQL += "SELECT DISTINCT pd.pay_id"
        SQL += " FROM payment_detail AS pd LEFT JOIN payment AS pay ON pd.pay_id = pay.pay_id"
        SQL += " LEFT JOIN registration AS reg ON pay.reg_id = reg.reg_id"
        SQL += " WHERE pd.payDtl_type = '醫療劵'"
        SQL += " AND pay.pay_status in (1,2,3)"
        SQL += " AND DATE_Format(reg.reg_start_time, '%Y/%m')= '" & psYear & "/" & psMonth & "'"
        If psLocationID <> "0" Then
            SQL += " AND pay.location_id = '" & psLocationID & "'"
        End If
        If psCMPCode.Length > 0 Then
            SQL += " AND reg.staff_id = '" & psCMPCode & "'"
        End If
        If pbShowVoid = False Then
            SQL += " AND pay.pay_void_status = 0"
        End If
        SQL += ")"
        ' The outer WHERE repeats the filters on the vouchers themselves; the subquery filters
        ' only the payments it excludes.
        If psCMPCode.Length > 0 Then
            SQL += " AND reg.staff_id = '" & psCMPCode & "'"
        End If
        If psLocationID <> "0" Then
            SQL += " AND pay.location_id = '" & psLocationID & "'"
        End If
        If pbShowVoid = False Then
            SQL += " AND pay.pay_void_status = 0"
        End If
        SQL += " AND pay.pay_status in (1,2,3)"
        SQL += " AND DATE_Format(reg.reg_start_time, '%Y/%m')= '" & psYear & "/" & psMonth & "'"
        SQL += " GROUP BY DATE_Format( reg.reg_start_time, '%Y/%m/%d')"
        ' The third branch turns payDtl_prepaid_amt into a 'PREPAID' row per day and name.
        SQL += " UNION SELECT"
        SQL += " DATE_Format(reg.reg_start_time, '%Y/%m/%d') as reg_start_time,"

        ' Unlike the other label switches, this one and the next fall back to the "tc" label when
        ' msLang matches none of the listed cases.
        Select Case msLang
            Case "tc"
                SQL += " '預繳' AS payDtl_type,"
            Case "sc"
                SQL += " '预缴' AS payDtl_type,"
            Case "en"
                SQL += " 'Prepaid' AS payDtl_type,"
            Case Else
                SQL += " '預繳' AS payDtl_type,"
        End Select

        Select Case msLang
            Case "tc"
                SQL += " '預繳' AS payDtl_name,"
            Case "sc"
                SQL += " '预缴' AS payDtl_name,"
            Case "en"
                SQL += " 'Prepaid' AS payDtl_name,"
            Case Else
                SQL += " '預繳' AS payDtl_name,"
        End Select

        SQL += " 'PREPAID' AS payDtl_class,"
        SQL += " pd.payGrp_id,"
        SQL += " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,"
        ' Only PACKAGEDETAIL is excluded here, so prepaid amounts on DISCOUNT, VOUCHER and TAX
        ' lines are also counted.
        SQL += " sum(pd.payDtl_prepaid_amt) as payDtl_amt,"

        If pbShowVoid Then
            SQL += " sum( pd.payDtl_prepaid_amt) as payDtl_subTotal,"
        Else
            SQL += " sum(if(pay.pay_void_status = 1, 0, pd.payDtl_prepaid_amt)) as payDtl_subTotal,"
        End If
        SQL += " pd.location_id"

        SQL += " FROM payment_detail pd, payment_group pg, payment pay, registration reg"
        SQL += " WHERE pd.payGrp_id = pg.payGrp_id"
        SQL += " AND pay.pay_id = pd.pay_id"
        SQL += " AND pay.reg_id = reg.reg_id"
        If psLocationID <> "0" Then
            SQL += " AND pd.location_id = '" & psLocationID & "'"
        End If
        If pbShowVoid = False Then
            SQL += " AND pay.pay_void_status = 0"
        End If
        SQL += " AND pay.pay_status in (1,2,3) "
        SQL += " AND pd.payDtl_class <> 'PACKAGEDETAIL'"
        SQL += " AND DATE_Format(reg.reg_start_time, '%Y/%m') = '" & psYear & "/" & psMonth & "'"
        If psCMPCode.Length > 0 Then
            SQL += " AND reg.staff_id = '" & psCMPCode & "'"
        End If
        SQL += " GROUP BY DATE_Format(reg.reg_start_time, '%Y/%m/%d'), pd.payDtl_name_" & msLang
        SQL += " UNION"
        ' One subtotal row per day: prepaid plus amount, over the same classes as the first SELECT.
        SQL += " SELECT DATE_Format(reg.reg_start_time, '%Y/%m/%d') as reg_start_time,"
        Select Case msLang
            Case "tc"
                SQL += " '小計' as payDtl_type,"
                SQL += " '小計' as payDtl_name,"
            Case "sc"
                SQL += " '小计' as payDtl_type,"
                SQL += " '小计' as payDtl_name,"
            Case "en"
                SQL += " 'Subtotal' as payDtl_type,"
                SQL += " 'Sub-total' as payDtl_name,"
        End Select

        SQL += " 'SUBTOTAL' as payDtl_class,"
        SQL += " pd.payGrp_id,"
        SQL += " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,"
        ' Each line adds its prepaid and charged amounts. A day with 300 charged and 100 prepaid
        ' on counted lines gives a subtotal of 400.
        SQL += " sum(pd.payDtl_prepaid_amt + pd.payDtl_amt) as payDtl_amt,"

        ' The subtotal follows the same pbShowVoid rule as the first branch, using payDtl_subTotal
        ' plus the prepaid amount.
        If pbShowVoid Then
            SQL += " sum(pd.payDtl_prepaid_amt + pd.payDtl_subTotal) as payDtl_subTotal,"
        Else
            SQL += " sum(if(pay.pay_void_status = 1, 0, pd.payDtl_prepaid_amt + pd.payDtl_subTotal)) as payDtl_subTotal,"
        End If
        SQL += " pd.location_id"

        SQL += " FROM payment_detail pd, payment_group pg, payment pay, registration reg"
        SQL += " WHERE pd.payGrp_id = pg.payGrp_id"
        SQL += " AND pay.pay_id = pd.pay_id"
        SQL += " AND pay.reg_id = reg.reg_id"
        If psLocationID <> "0" Then
            SQL += " AND pd.location_id = '" & psLocationID & "'"
        End If
        If pbShowVoid = False Then
            SQL += " AND pay.pay_void_status = 0"
        End If
        SQL += " AND pay.pay_status in (1,2,3) "
        SQL += " AND pd.payDtl_class <> 'PACKAGEDETAIL'"
        SQL += " AND pd.payDtl_class <> 'DISCOUNT'"
        SQL += " AND pd.payDtl_class <> 'VOUCHER'"
        SQL += " AND pd.payDtl_class <> 'TAX'"
        If psCMPCode.Length > 0 Then
            SQL += " AND reg.staff_id = '" & psCMPCode & "'"
        End If
        SQL += " AND DATE_Format(reg.reg_start_time, '%Y/%m') = '" & psYear & "/" & psMonth & "' "
        ' Grouping by a constant label changes nothing, so rows are in effect grouped by day
        ' alone.
        Select Case msLang
            Case "tc"
                SQL += " GROUP BY DATE_Format(reg.reg_start_time, '%Y/%m/%d'), '小計'"
            Case "sc"
                SQL += " GROUP BY DATE_Format(reg.reg_start_time, '%Y/%m/%d'), '小计'"
            Case "en"
                SQL += " GROUP BY DATE_Format(reg.reg_start_time, '%Y/%m/%d'), 'Sub-total'"
        End Select

        ' The fifth branch lists the remaining detail lines, such as DISCOUNT and TAX, per day and
        ' name. Its payDtl_type is not translated.
        SQL += " UNION"
        SQL += " SELECT DATE_Format(reg.reg_start_time, '%Y/%m/%d') AS reg_start_time, "
        SQL += " pd.payDtl_type, "
        SQL += " pd.payDtl_name_" & msLang & " AS payDtl_name,"
        SQL += " pd.payDtl_class, "
        SQL += " pd.payGrp_id, "
        SQL += " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,"
        SQL += " SUM(pd.payDtl_amt) AS payDtl_amt, "
        If pbShowVoid Then
            SQL += " SUM(pd.payDtl_subTotal) AS payDtl_subTotal,"
        Else
            SQL += " SUM(IF(pay.pay_void_status = 1, 0, pd.payDtl_subTotal)) AS payDtl_subTotal,"
        End If
        SQL += " pd.location_id "
        SQL += " FROM payment_detail pd, "
        SQL += " payment_group pg, "
        SQL += " payment pay, "
        SQL += " registration reg "
        SQL += " WHERE pd.payGrp_id = pg.payGrp_id "
        SQL += " AND pay.pay_id = pd.pay_id "
        SQL += " AND pay.reg_id = reg.reg_id "
        If psLocationID <> "0" Then
            SQL += " AND pd.location_id = '" & psLocationID & "'"
        End If
        If pbShowVoid = False Then
            SQL += " AND pay.pay_void_status = 0"
        End If
        SQL += " AND pay.pay_status in (1,2,3) "
        ' This class filter is the reverse of the first branch's: PAYMENT and PACKAGE lines are
        ' dropped, and DISCOUNT and TAX lines are kept.
        SQL += " AND pd.payDtl_class <> 'PAYMENT' "
        SQL += " AND pd.payDtl_class <> 'PACKAGE' "
        SQL += " AND pd.payDtl_class <> 'PACKAGEDETAIL' "
        SQL += " AND pd.payDtl_class <> 'VOUCHER' "
        SQL += " AND DATE_Format(reg.reg_start_time, '%Y/%m') = '" & psYear & "/" & psMonth & "'"
        If psCMPCode.Length > 0 Then
            SQL += " AND reg.staff_id = '" & psCMPCode & "'"
        End If
        SQL += " GROUP BY DATE_Format(reg.reg_start_time, '%Y/%m/%d'), pd.payDtl_name_" & msLang
        SQL += " UNION "
        ' The sixth branch reads the voucher table again and attaches each voucher to the payment
        ' group of the patient on its payment, labelled with class 'VOUCHER'.
        SQL += " SELECT  "
        SQL += " DATE_Format(reg.reg_start_time,'%Y/%m/%d') AS reg_start_time, "
        Select Case msLang
            Case "tc"
                SQL += " '醫療券' AS payDtl_type, "
                SQL += " '醫療券' AS payDtl_name, "
                SQL += " 'VOUCHER' AS payDtl_class, "
            Case "sc"
                SQL += " '医疗券' AS payDtl_type, "
                SQL += " '医疗券' AS payDtl_name, "
                SQL += " 'VOUCHER' AS payDtl_class, "
            Case "en"
                SQL += " 'Voucher' AS payDtl_type, "
                SQL += " 'Voucher' AS payDtl_name, "
                SQL += " 'VOUCHER' AS payDtl_class, "
        End Select

        ' payGrp_item_name_tc is unaliased and fixed to "tc". The union still puts it in the
        ' payGrp_item_name column by position.
        SQL += " pg.payGrp_id, "
        SQL += " pg.payGrp_item_name_tc, "
        ' Both sums zero voided payments whatever pbShowVoid is, so with pbShowVoid true voided
        ' vouchers still add nothing here.
        SQL += " SUM(if(pay.pay_void_status = 1, 0, -pd.voucher_qty * pd.voucher_each_amt)) AS payDtl_amt, "
        SQL += " SUM(if(pay.pay_void_status = 1, 0, -pd.voucher_qty * pd.voucher_each_amt)) AS payDtl_subTotal, "
        SQL += " pd.location_id   "
        ' Each join also matches location_id, so ids are paired only within the same location.
        SQL += " FROM ((((voucher pd "
        SQL += " LEFT JOIN payment pay ON pd.pay_id = pay.pay_id AND pd.location_id = pay.location_id) "
        SQL += " LEFT JOIN patient pat ON pat.pat_id = pay.pat_id AND pat.location_id = pay.location_id) "
        SQL += " LEFT JOIN registration reg ON reg.reg_id = pay.reg_id AND reg.location_id = pay.location_id) "
        SQL += " LEFT JOIN payment_group pg ON pat.payGrp_id = pg.payGrp_id ) "
        SQL += " WHERE DATE_Format(reg.reg_start_time, '%Y/%m') = '" & psYear & "/" & psMonth & "' "
        If psLocationID <> "0" Then
            SQL += " AND pd.location_id = '" & psLocationID & "'"
        End If
        SQL += " AND pay.pay_status in (1,2,3) "
        If pbShowVoid = False Then
            SQL += " AND pay.pay_void_status = 0"
        End If
        If psCMPCode.Length > 0 Then
            SQL += " AND reg.staff_id = '" & psCMPCode & "'"
        End If
        ' payDtl_name refers to the constant select alias, so this branch gives one row per day.
        SQL += " GROUP BY DATE_Format(reg.reg_start_time, '%Y/%m/%d'), payDtl_name"
        SQL += " UNION "
        ' The seventh branch wraps a per-day total (tempA) left-joined to that day's voucher-table
        ' sum (tempB). The outer select picks the nine columns back out of SELECT *.
        SQL += " SELECT"
        SQL += " reg_start_time, payDtl_type, payDtl_name, payDtl_class, payGrp_id, payGrp_item_name, payDtl_amt,"
        ' A day without vouchers has no tempB match, so NULL counts as 0. A tempA subtotal of 1200
        ' with vouchers of -100 becomes 1100, or stays 1200 without vouchers. payDtl_amt is not
        ' adjusted.
        SQL += " payDtl_subTotal + IF(payDtl_subTotal_b IS NULL, 0, payDtl_subTotal_b) AS payDtl_subTotal,"
        SQL += " location_id"
        SQL += " FROM"
        SQL += " ("
        SQL += " SELECT * FROM ("
        SQL += " SELECT"
        SQL += " DATE_Format(reg.reg_start_time, '%Y/%m/%d') as reg_start_time,"
        Select Case msLang
            Case "tc"
                SQL += " '總計' as payDtl_type,"
                SQL += " '總計' as payDtl_name,"
            Case "sc"
                SQL += " '总计' as payDtl_type,"
                SQL += " '总计' as payDtl_name,"
            Case "en"
                SQL += " 'Total' as payDtl_type,"
                SQL += " 'Total' as payDtl_name,"
        End Select

        ' The total keeps DISCOUNT, VOUCHER and TAX lines, unlike the subtotal, and excludes only
        ' PACKAGEDETAIL.
        SQL += " 'TOTAL' as payDtl_class,"
        SQL += " pd.payGrp_id,"
        SQL += " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,"
        SQL += " sum(pd.payDtl_prepaid_amt + pd.payDtl_amt) as payDtl_amt,"
        ' Voided payments are zeroed here regardless of pbShowVoid; the WHERE below removes them
        ' only when pbShowVoid is false.
        SQL += " sum(if(pay.pay_void_status = 1, 0, pd.payDtl_prepaid_amt + pd.payDtl_subTotal)) as payDtl_subTotal,"
        SQL += " pd.location_id"

        SQL += " FROM payment_detail pd, payment_group pg, payment pay, registration reg"
        SQL += " WHERE pd.payGrp_id = pg.payGrp_id"
        SQL += " AND pay.pay_id = pd.pay_id"
        SQL += " AND pay.reg_id = reg.reg_id"
        If psLocationID <> "0" Then
            SQL += " AND pd.location_id = '" & psLocationID & "'"
        End If
        If pbShowVoid = False Then
            SQL += " AND pay.pay_void_status = 0"
        End If
        SQL += " AND pay.pay_status in (1,2,3) "
        SQL += " AND pd.payDtl_class <> 'PACKAGEDETAIL'"
        SQL += " AND DATE_Format(reg.reg_start_time, '%Y/%m') = '" & psYear & "/" & psMonth & "'"
        If psCMPCode.Length > 0 Then
            SQL += " AND reg.staff_id = '" & psCMPCode & "'"
        End If
        Select Case msLang
            Case "tc"
                SQL += " GROUP BY DATE_Format(reg.reg_start_time, '%Y/%m/%d'), '總計'"
            Case "sc"
                SQL += " GROUP BY DATE_Format(reg.reg_start_time, '%Y/%m/%d'), '总计'"
            Case "en"
                SQL += " GROUP BY DATE_Format(reg.reg_start_time, '%Y/%m/%d'), 'Total'"
        End Select

        ' The LEFT JOIN keeps every total row even on days with no voucher sum. The join key is
        ' the same '%Y/%m/%d' text on both sides.
        SQL += ") AS tempA LEFT JOIN ("
        SQL += " SELECT"
        SQL += " DATE_Format(reg.reg_start_time,'%Y/%m/%d'	) AS reg_start_time_b,"
        ' This voucher sum follows pbShowVoid in the same way as the second branch, and the outer
        ' query adds it to the total.
        If pbShowVoid Then
            SQL += " SUM(-v.voucher_qty * voucher_each_amt ) AS payDtl_subTotal_b"
        Else
            SQL += " SUM(if(pay.pay_void_status = 1, 0, -v.voucher_qty * voucher_each_amt)) AS payDtl_subTotal_b"
        End If

        SQL += " FROM voucher v LEFT JOIN payment pay ON v.pay_id = pay.pay_id"
        SQL += " LEFT JOIN registration reg ON v.reg_id = reg.reg_id"
        SQL += " WHERE"
        ' This exclusion and the filters below repeat the second branch, so the voucher amount
        ' added to the total matches that branch's voucher rows day by day.
        SQL += " pay.pay_id NOT IN"
        SQL += " ("
        SQL += "SELECT DISTINCT pd.pay_id"
        SQL += " FROM payment_detail AS pd LEFT JOIN payment AS pay ON pd.pay_id = pay.pay_id"
        SQL += " LEFT JOIN registration AS reg ON pay.reg_id = reg.reg_id"
        SQL += " WHERE pd.payDtl_type = '醫療劵'"
        SQL += " AND pay.pay_status in (1,2,3) "
        SQL += " AND DATE_Format(reg.reg_start_time, '%Y/%m')= '" & psYear & "/" & psMonth & "'"
        If psLocationID <> "0" Then
            SQL += " AND pay.location_id = '" & psLocationID & "'"
        End If
        If pbShowVoid = False Then
            SQL += " AND pay.pay_void_status = 0"
        End If
        If psCMPCode.Length > 0 Then
            SQL += " AND reg.staff_id = '" & psCMPCode & "'"
        End If
        SQL += ")"
        If psLocationID <> "0" Then
            SQL += " AND pay.location_id = '" & psLocationID & "'"
        End If
        If psCMPCode.Length > 0 Then
            SQL += " AND reg.staff_id = '" & psCMPCode & "'"
        End If
        If pbShowVoid = False Then
            SQL += " AND pay.pay_void_status = 0"
        End If

        SQL += " AND pay.pay_status in (1,2,3) "
        SQL += " AND DATE_Format(reg.reg_start_time, '%Y/%m') = '" & psYear & "/" & psMonth & "'"
        ' reg_start_time_b is the formatted day, so tempB has at most one row per day, and the
        ' join cannot multiply total rows.
        SQL += " GROUP BY reg_start_time_b"
        SQL += ") AS tempB ON tempA.reg_start_time = tempB.reg_start_time_b"
        SQL += ") AS total"

        ' The caller receives the text only; this method neither runs it nor checks it.
        Return SQL
    End Function

End Class
