' Builds SQL text for three kinds of report: stock take, stock adjustment and monthly income. Each
' function writes its statement into the shared SQL member and returns it without running it, so
' every call overwrites whatever the previous builder left there. The type member picks Access or
' MySQL syntax. The msLang member adds a language suffix to column names, and when msLang is "en",
' psItemEngName picks "_lt" or "_py". Text arguments are embedded as quoted literals with any
' single quote doubled.
Partial Public Class clsSQL

    '0 for MS Access
    '1 for MySQL

#Region "Stock Take"
    ''' <summary>
    ''' Returns one row per detail line of stock take psSI_no, in herb id order. Because the joins
    ''' start from stock_take, a take with no detail lines still yields one row, with null detail
    ''' columns. For the name column, msLang "en" with psItemEngName "lt" gives herb_name_en_lt, and
    ''' any other psItemEngName gives herb_name_en_py.
    ''' </summary>
    Public Function report_fetchSTDetail(ByVal psSI_no As String, ByVal psItemEngName As String) As String

        SQL = "SELECT "
        SQL = SQL & "sd.herb_id as item_no, "

        ' On Access the name comes from the herb table and falls back to herb_pinyin when null.
        ' Otherwise it comes from the name stored on the detail line, with no fallback.
        If type = 0 Then
            SQL = SQL & "IIF(h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " IS NULL,h.herb_pinyin,h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & ") AS item_name, "

        Else
            SQL = SQL & "sd.stkTakeDtl_herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " AS item_name, "
        End If

        SQL = SQL & "sd.stkTakeDtl_herb_brand_" & msLang & " as item_brand, "
        SQL = SQL & "h.herb_type as item_type, "
        SQL = SQL & "sd.stkTakeDtl_current_stk as stocktk_old_amt, "
        SQL = SQL & "sd.stkTakeDtl_herb_qty as stocktk_new_amt, "
        SQL = SQL & "sd.stkTakeDtl_herb_unit_" & msLang & " as unit_name, "
        SQL = SQL & "sd.stkTakeDtl_confirm_qty as stocktk_chk_amt, "
        SQL = SQL & "sd.stkTakeDtl_confirm_unit_" & msLang & " as stocktk_chk_unit, "
        SQL = SQL & "sd.stkTakeDtl_diff_qty as stocktk_diff_amt "

        SQL = SQL & "FROM "
        SQL = SQL & "((stock_take as s LEFT JOIN stock_take_detail as sd on s.stkTake_id = sd.stkTake_id) "
        SQL = SQL & "LEFT JOIN herb as h on sd.herb_id = h.herb_id) "

        SQL = SQL & "WHERE "
        ' Doubling quotes keeps the value inside the literal, so O'Neil becomes 'O''Neil'.
        SQL = SQL & "s.stkTake_id = '" & Replace(psSI_no, "'", "''") & "' "

        SQL = SQL & "ORDER BY sd.herb_id"

        report_fetchSTDetail = SQL

    End Function

    ''' <summary>
    ''' Lists herbs with their stock at location sLocationID. Because the WHERE clause tests
    ''' l.location_id, herbs with no current_stock row at that location drop out despite the left
    ''' joins.
    ''' </summary>
    Public Function report_fetchSTListDetail(ByVal psItemEngName As String, ByVal psBrand As String, ByVal psSortColName As String, ByVal pbIsAsc As Boolean, ByVal piHideDeactivated As Integer, _
                                             ByVal pbShowNoStk As Boolean) As String
        SQL = "SELECT"

        SQL = SQL & " h.herb_id as item_no,"
        SQL = SQL & " h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " as item_chi_name,"
        SQL = SQL & " h.herb_pinyin as item_pinyin,"
        SQL = SQL & " h.herb_brand_" & msLang & " as item_brand,"

        If type = 0 Then                ' for MS Access
            ' item_type is one of two fixed characters chosen by herb_combo. The two branches
            ' differ only in IIF versus IF.
            SQL = SQL & " IIF(h.herb_combo = true, '" & ChrW(&H8907) & "', '" & ChrW(&H55AE) & "') as item_type,"
        Else                            ' for MYSQL
            SQL = SQL & " IF(h.herb_combo = true, '" & ChrW(&H8907) & "', '" & ChrW(&H55AE) & "') as item_type,"
        End If

        SQL = SQL & " l.location_name as location_location_name,"
        SQL = SQL & " cs.currentStk_herb_stk as item_current_stock,"
        SQL = SQL & " h.herb_pres_unit_" & msLang & " as item_pres_unit"

        SQL = SQL & " FROM"
        SQL = SQL & " ((herb as h Left JOIN current_stock as cs on cs.herb_id = h.herb_id) Left Join location as l on cs.location_id = l.location_id)"

        SQL = SQL & " WHERE l.location_id = " & sLocationID

        ' The fixed two-character value, "All" and the empty string all mean no brand filter.
        If psBrand <> ChrW(20840) & ChrW(37096) And psBrand <> "All" And psBrand <> "" Then
            SQL = SQL & " AND h.herb_brand_" & msLang & " = '" & Replace(psBrand, "'", "''") & "'"
        End If

        ' Only the value 1 hides inactive herbs; any other value keeps every status.
        If piHideDeactivated = 1 Then
            SQL = SQL & " AND h.herb_status = 1"
        End If

        ' When pbShowNoStk is False, rows whose stock is null are removed along with those at zero
        ' or below.
        If Not pbShowNoStk Then
            SQL = SQL & " AND cs.currentStk_herb_stk > 0"
        End If

        ' The sort name goes straight into ORDER BY, so it is first mapped onto a fixed set of
        ' output column names.
        Dim sSortCol As String = sortColumnOf(psSortColName)

        SQL = SQL & " ORDER BY " & sSortCol

        If Not pbIsAsc Then
            SQL = SQL & " DESC"
        End If

        ' item_no breaks ties in the same direction. For example, "item_brand" descending gives
        ' "ORDER BY item_brand DESC, item_no DESC".
        If sSortCol <> "item_no" Then
            SQL = SQL & ", item_no"
            If Not pbIsAsc Then
                SQL = SQL & " DESC"
            End If
        End If

        report_fetchSTListDetail = SQL
    End Function

    ''' <summary>
    ''' Matching ignores case, and the lowercased name is returned, so "Item_Brand" becomes
    ''' "item_brand". Any unlisted or empty name falls back to item_no.
    ''' </summary>
    Private Function sortColumnOf(ByVal psSortColName As String) As String
        Select Case LCase(psSortColName)
            Case "item_no", "item_chi_name", "item_pinyin", "item_brand", "item_type", _
                 "location_location_name", "item_current_stock", "item_pres_unit"
                Return LCase(psSortColName)
            Case Else
                Return "item_no"
        End Select
    End Function
#End Region

#Region "Stock Adjustment"
    ''' <summary>
    ''' Returns the header row of adjustment psSA_no. The comma joins act as inner joins, so there
    ''' is no row if the status or location is missing.
    ''' </summary>
    Public Function report_fetchSAInfo(ByVal psSA_no As String) As String
        SQL = "SELECT "
        SQL = SQL & "s.stkAdj_id, "
        SQL = SQL & "s.stkAdj_staff_name_" & msLang & " AS stkAdj_staff_name, "
        ' Both dialects give the same year/month/day text with slashes, so the report gets one
        ' format whichever database is used.
        If type = 0 Then
            SQL = SQL & "FORMAT(s.stkAdj_dt,'yyyy/MM/dd') as stkAdj_dt, "
        Else
            SQL = SQL & "DATE_FORMAT(s.stkAdj_dt,'%Y/%m/%d') as stkAdj_dt, "
        End If
        SQL = SQL & "s.stkAdj_confirm_staff_" & msLang & " AS stkAdj_confirm_staff, "
        If type = 0 Then
            SQL = SQL & "FORMAT(s.stkAdj_confirm_dt,'yyyy/MM/dd') as stkAdj_confirm_dt, "
        Else
            SQL = SQL & "DATE_FORMAT(s.stkAdj_confirm_dt,'%Y/%m/%d') as stkAdj_confirm_dt, "
        End If

        SQL = SQL & "l.location_name as location_location_name, "
        SQL = SQL & "i.invStatus_name_" & msLang & " as stkAdj_status, "
        SQL = SQL & "s.stkAdj_remark "
        SQL = SQL & "FROM stock_adjust as s, inventory_status as i, location as l "
        SQL = SQL & "WHERE s.invStatus_id = i.invStatus_id "
        SQL = SQL & "AND s.location_id = l.location_id "
        SQL = SQL & "AND s.stkAdj_id = '" & Replace(psSA_no, "'", "''") & "' "

        report_fetchSAInfo = SQL
    End Function

    ''' <summary>
    ''' Returns the detail lines of adjustment psSA_no, ordered by herb id. Unlike the stock take
    ''' detail, the name always comes from the herb table, with the pinyin fallback on both
    ''' dialects.
    ''' </summary>
    Public Function report_fetchSADetail(ByVal psSA_no As String, ByVal psItemEngName As String) As String

        SQL = "SELECT "

        SQL = SQL & "h.herb_id, "
        If type = 0 Then            ' for MS Access
            SQL = SQL & "IIF(h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " IS NULL,h.herb_pinyin,h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & ") AS herb_name, "
        Else                        ' for MYSQL
            SQL = SQL & "IF(h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " IS NULL,h.herb_pinyin,h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & ") AS herb_name, "
        End If

        SQL = SQL & "h.herb_brand_" & msLang & " AS herb_brand, "
        If type = 0 Then                ' for MS Access
            SQL = SQL & "IIF(h.herb_combo = true, '" & ChrW(&H8907) & "', '" & ChrW(&H55AE) & "') as herb_type, "      ' Single/Combo (single chi, combo chi)
        Else                            ' for MYSQL
            SQL = SQL & "IF(h.herb_combo = true, '" & ChrW(&H8907) & "', '" & ChrW(&H55AE) & "') as herb_type, "      ' Single/Combo (single chi, combo chi)
        End If
        SQL = SQL & "sd.stkAdjDtl_current_stk, "
        SQL = SQL & "sd.stkAdjDtl_herb_qty, "
        SQL = SQL & "sd.stkAdjDtl_herb_unit_" & msLang & " AS stkAdjDtl_herb_unit, "
        SQL = SQL & "sd.stkAdjDtl_confirm_qty, "
        SQL = SQL & "sd.stkAdjDtl_confirm_unit_" & msLang & " AS stkAdjDtl_confirm_unit, "
        SQL = SQL & "sd.stkAdjDtl_adj_qty, "
        SQL = SQL & "sd.stkAdjDtl_reason "

        SQL = SQL & "FROM "
        SQL = SQL & "((stock_adjust as sa LEFT JOIN stock_adjust_detail as sd on sa.stkAdj_id = sd.stkAdj_id) "
        SQL = SQL & "LEFT JOIN herb as h on sd.herb_id = h.herb_id) "

        SQL = SQL & "WHERE "
        SQL = SQL & "sa.stkAdj_id = '" & Replace(psSA_no, "'", "''") & "' "
        SQL = SQL & "ORDER BY h.herb_id"

        report_fetchSADetail = SQL
    End Function
#End Region

    ''' <summary>
    ''' Combines payment detail lines and voucher deductions for one month. The location and staff
    ''' filters are repeated on both halves of the UNION so that the two halves cover the same
    ''' payments.
    ''' </summary>
    Public Function report_fetchMonthlyIncomeOverviewlData(ByVal psCMPCode As String, ByVal psYear As String, ByVal psMonth As String, ByVal psLocationId As String) As String
        SQL = "SELECT"

        SQL = SQL & " r.reg_start_time as reg_start_time,"

        If type = 0 Then            ' for MS Access
            SQL = SQL & " FORMAT(r.reg_start_time, 'yyyy/MM/dd') AS short_dt,"
        Else                        ' for MYSQL
            SQL = SQL & " DATE_FORMAT(r.reg_start_time,'%Y/%m/%d') AS short_dt,"
        End If

        SQL = SQL & " pd.pay_id,"
        SQL = SQL & " pd.payDtl_type,"
        SQL = SQL & " pd.payDtl_subTotal,"
        SQL = SQL & " pay.pay_prc_amt,"
        SQL = SQL & " pay.pay_total_amt"

        ' No consultation column is selected. Any rows repeated by that join are identical, so the
        ' UNION's duplicate removal collapses them.
        SQL = SQL & " FROM ((( payment AS pay LEFT JOIN registration r ON pay.reg_id = r.reg_id ) LEFT JOIN payment_detail AS pd ON pay.pay_id = pd.pay_id)"
        SQL = SQL & " LEFT JOIN consultation as c on c.reg_id = r.reg_id)"

        ' Year and month are compared as quoted text. Payments with no registration have a null
        ' start time, so they never match.
        SQL = SQL & " WHERE YEAR(r.reg_start_time) = '" & Replace(psYear, "'", "''") & "' AND Month(r.reg_start_time) = '" & Replace(psMonth, "'", "''") & "' "

        ' "0" means all locations. Any other value goes through CLng, so "12" gives 12 and
        ' non-numeric text throws InvalidCastException.
        If Not psLocationId = "0" Then
            SQL = SQL & " AND pay.location_id = " & CLng(psLocationId).ToString() & "  "
        End If

        ' An empty code skips the staff filter; Nothing would throw on .Length.
        If psCMPCode.Length > 0 Then
            SQL = SQL & " AND r.staff_id = '" & Replace(psCMPCode, "'", "''") & "'"
        End If

        SQL = SQL & " UNION "

        SQL = SQL & " SELECT r.reg_start_time,"
        SQL = SQL & IIf(type = 0, " FORMAT(r.reg_start_time, 'yyyy/MM/dd')", " DATE_FORMAT( r.reg_start_time,'%Y/%m/%d')") & " AS short_dt,"
        SQL = SQL & " pay.pay_id,"
        ' The second SELECT supplies rows for vouchers whose payment has no matching
        ' payment_detail line.
        SQL = SQL & " '" & ChrW(37291) & ChrW(30274) & ChrW(21173) & "' AS payDtl_type,"        ' Voucher
        ' The subtotal is negative, so two vouchers of 50 give -100 and reduce the total.
        SQL = SQL & " - v.voucher_qty * voucher_each_amt AS payDtl_subTotal,"
        SQL = SQL & " pay_prc_amt AS pay_prc_amt,"
        SQL = SQL & " pay_total_amt AS pay_total_amt"

        SQL = SQL & " FROM ( voucher v LEFT JOIN payment pay ON v.pay_id = pay.pay_id) LEFT JOIN registration r ON v.reg_id = r.reg_id"

        SQL = SQL & " WHERE"
        ' Payments that already list a voucher line in payment_detail are skipped, which keeps the
        ' deduction from being counted twice.
        SQL = SQL & " pay.pay_id NOT IN (SELECT pay_id FROM payment_detail WHERE payDtl_type = '" & ChrW(37291) & ChrW(30274) & ChrW(21173) & "')"
        SQL = SQL & " AND YEAR (r.reg_start_time) = '" & Replace(psYear, "'", "''") & "' AND MONTH (r.reg_start_time)  = '" & Replace(psMonth, "'", "''") & "' "

        If Not psLocationId = "0" Then
            SQL = SQL & " AND pay.location_id = " & CLng(psLocationId).ToString() & "  "
        End If

        If psCMPCode.Length > 0 Then
            SQL = SQL & " AND r.staff_id = '" & Replace(psCMPCode, "'", "''") & "'"
        End If

        ' The column names come from the first SELECT, and the ordering applies to the whole
        ' union.
        SQL = SQL & " ORDER BY reg_start_time, pay_id, payDtl_type"

        report_fetchMonthlyIncomeOverviewlData = SQL
    End Function

End Class
