Partial Public Class clsSQL

    ''' <summary>
    ''' Escapes text before it is placed between single quotes. Nothing comes back unchanged. For
    ''' MySQL (type other than 0) backslashes are doubled as well as quotes, because MySQL string
    ''' literals treat a backslash as an escape by default, while the Access branch doubles only
    ''' quotes. For example, O'Neil\x becomes O''Neil\\x for MySQL and O''Neil\x for Access.
    ''' </summary>
    Private Function EscapeSqlText(ByVal psValue As String) As String
        If psValue Is Nothing Then Return psValue
        If type <> 0 Then psValue = psValue.Replace("\", "\\")
        Return psValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' The patient id and registration id both filter the joined patient, consultation and staff
    ''' rows. psEncryptKey and piPrintLang are read only by the MySQL branch.
    ''' </summary>
    Public Function report_fetchPGInfo(ByVal psPatID As String, ByVal psRegId As String,
                                       Optional ByVal psEncryptKey As String = "",
                                       Optional ByVal piPrintLang As Integer = -1) As String
        ' Only 0 and 1 assign SQL here. Any other value of type returns whatever SQL already
        ' holds.
        Select Case type
            Case 0
                SQL = "SELECT * FROM patient p, consultation c, staff sf WHERE p.pat_id = '" & EscapeSqlText(psPatID) &
                      "' and c.reg_id = '" & EscapeSqlText(psRegId) & "' and p.pat_id = c.pat_id and sf.staff_id = c.staff_id"

            ' AES_DECRYPT returns binary, so each encrypted column is converted to char and can be
            ' read as text. The key is escaped like any other literal.
            Case 1
                SQL = "SELECT"
                SQL &= " p.pat_pg, c.consult_dt,"
                SQL &= " convert(AES_DECRYPT(c.consult_ill_name, '" & EscapeSqlText(psEncryptKey) & "'), char) as consult_ill_name,"
                SQL &= " consult_sick_leave_days, consult_sick_leave_start, consult_sick_leave_end,"
                ' The language suffix comes from the print language when one is given: 1 gives sc
                ' and any other value gives tc. With -1 it follows msLang, where only sc stays sc.
                ' For example, -1 with msLang "en" reads staff_name_tc.
                SQL &= " sf.staff_name_" & IIf(piPrintLang = -1,
                                               IIf(msLang = "sc", "sc", "tc"),
                                               IIf(piPrintLang = 1, "sc", "tc")) &
                                                        " AS staff_name,"
                SQL &= " sf.staff_name_en AS staff_eng_name,"
                SQL &= " sf.staff_cmp_code, sf.staff_cmp_qualification,"
                SQL &= " convert(AES_DECRYPT(p.pat_name_" & IIf(piPrintLang = -1,
                                                                 IIf(msLang = "sc", "sc", "tc"),
                                                                 IIf(piPrintLang = 1, "sc", "tc")) & ", '" &
                                                                    EscapeSqlText(psEncryptKey) & "'), char) as pat_chi_name,"
                SQL &= " convert(AES_DECRYPT(p.pat_name_en, '" & EscapeSqlText(psEncryptKey) & "'), char) as pat_eng_name,"
                SQL &= " convert(AES_DECRYPT(p.pat_hkid, '" & EscapeSqlText(psEncryptKey) & "'), char) as pat_hkid"
                SQL &= " FROM patient p, consultation c, staff sf WHERE p.pat_id = '" & EscapeSqlText(psPatID)
                SQL &= "' and c.reg_id = '" & EscapeSqlText(psRegId) & "' and p.pat_id = c.pat_id and sf.staff_id = c.staff_id"
        End Select

        Return SQL
    End Function

    ''' <summary>
    ''' Both branches build the same columns except for the conditional function (IIF or IF). MySQL
    ''' also adds weight and stock value. psItemEngName is appended to herb_name_en_ whatever the
    ''' language.
    ''' </summary>
    Public Function report_fetch_stockInfo(ByVal sBrand As String, ByVal sType As String, ByVal bShowMin As Boolean,
                                           ByVal psItemEngName As String, ByVal psLocationId As String, Optional ByVal bShowDisable As Boolean = False,
                                           Optional ByVal psItemId As String = "") As String
        If type = 0 Then
            SQL = "SELECT h.herb_id,"
            SQL = SQL & " h.herb_name_" & IIf(msLang = "sc", "sc", "tc") & " AS herb_chi_name,"
            SQL = SQL & " h.herb_name_en_" & psItemEngName & " AS herb_eng_name,"
            SQL = SQL & " h.herb_pres_unit_" & msLang & " AS herb_pres_unit,"
            SQL = SQL & " h.herb_brand_" & msLang & " AS herb_brand,"
            ' The herb_type label follows msLang. Any language other than sc or en gets the tc
            ' characters.
            Select Case msLang
                Case "tc"
                    SQL = SQL & " IIF(h.herb_combo = true, '複', '單') as herb_type,"
                Case "sc"
                    SQL = SQL & " IIF(h.herb_combo = true, '复', '单') as herb_type,"
                Case "en"
                    SQL = SQL & " IIF(h.herb_combo = true, 'Combo', 'Single') as herb_type,"
                Case Else
                    SQL = SQL & " IIF(h.herb_combo = true, '複', '單') as herb_type,"
            End Select
            SQL = SQL & " h.herb_min_stk,"
            SQL = SQL & " cs.currentStk_herb_stk"
        Else
            SQL = "SELECT h.herb_id,"
            SQL = SQL & " h.herb_name_" & IIf(msLang = "sc", "sc", "tc") & " AS herb_chi_name,"
            SQL = SQL & " h.herb_name_en_" & psItemEngName & " AS herb_eng_name,"
            SQL = SQL & " h.herb_pres_unit_" & msLang & " AS herb_pres_unit,"
            SQL = SQL & " h.herb_brand_" & msLang & " AS herb_brand,"
            Select Case msLang
                Case "tc"
                    SQL = SQL & " IF(h.herb_combo = true, '複', '單') as herb_type,"
                Case "sc"
                    SQL = SQL & " IF(h.herb_combo = true, '复', '单') as herb_type,"
                Case "en"
                    SQL = SQL & " IF(h.herb_combo = true, 'Combo', 'Single') as herb_type,"
                Case Else
                    SQL = SQL & " IF(h.herb_combo = true, '複', '單') as herb_type,"
            End Select
            SQL = SQL & " h.herb_min_stk,"
            ' Stock value is unit cost per weight times current stock. For example, cost 100,
            ' weight 50 and stock 30 give 60. COALESCE turns a null result into 0.
            SQL = SQL & " cs.currentStk_herb_stk, h.herb_weight, COALESCE(((h.herb_cost/h.herb_weight) * cs.currentStk_herb_stk), 0) as herb_cost"

        End If
        SQL = SQL & " FROM herb h, current_stock cs"
        SQL = SQL & " WHERE cs.herb_id = h.herb_id"
        ' Every herb that has herb_type 0 and is a combo is left out.
        SQL = SQL & " AND cs.location_id = " & psLocationId & " AND h.herb_id NOT IN (SELECT herb_id FROM herb WHERE herb_type = 0 AND herb_combo = true)"
        If (sBrand <> "全部" AndAlso sBrand <> "All") Then
            SQL = SQL & " AND herb_brand_" & msLang & " ='" & EscapeSqlText(sBrand) & "'"
        End If

        ' Only the three single labels select non-combo herbs. Any other value except the two
        ' "all" values selects combo herbs.
        If (sType <> "全部") AndAlso (sType <> "All") Then
            If sType = "單" Or sType = "单" Or sType = "Single" Then
                SQL = SQL & " AND herb_combo = false "
            Else
                SQL = SQL & " AND herb_combo = true"
            End If

        End If

        ' The comparison is strict, so stock that exactly equals the minimum is not listed.
        If bShowMin Then
            SQL = SQL & " AND cs.currentStk_herb_stk < h.herb_min_stk"
        End If

        If Not bShowDisable Then
            SQL = SQL & " AND h.herb_status = 1"
        End If

        If Not String.IsNullOrEmpty(psItemId) Then
            SQL = SQL & " AND h.herb_id = '" & EscapeSqlText(psItemId) & "' "
        End If

        SQL = SQL & " ORDER BY h.herb_id"

        Return SQL
    End Function

    ''' <summary>
    ''' Every optional filter ends with AND, so the fixed void-status and status-10 tests can close
    ''' the chain without a dangling AND. This builder emits IF and DATE_Format whatever the value
    ''' of type.
    ''' </summary>
    Public Function fetchHerbUsed(ByVal psCMPCode As String, ByVal psFrom As String, ByVal psTo As String, ByVal psBrand As String, ByVal psItemID As String,
                                  ByVal psItemEngName As String, ByVal psLocationId As String, ByVal iShowNotAtSite As Boolean) As String
        SQL = "SELECT dispDtl.herb_id,"
        SQL = SQL & " dispDtl.dispenseDtl_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "") & " AS dispenseDtl_name,"
        SQL = SQL & " dispDtl.dispenseDtl_brand_" & msLang & " AS dispenseDtl_brand,"
        ' A dispense quantity of 0 falls back to the prescribed quantity. Either value is rounded
        ' to 2 places.
        SQL = SQL & " IF(dispDtl.dispenseDtl_dispense_qty=0,"
        SQL = SQL & " round(dispDtl.dispenseDtl_pres_qty,2),"
        SQL = SQL & " round(dispDtl.dispenseDtl_dispense_qty,2))"
        SQL = SQL & " AS herb_qty,"
        SQL = SQL & " h.herb_ratio,"
        SQL = SQL & " dispDtl.dispenseDtl_unit_" & msLang & " AS dispenseDtl_unit,"
        SQL = SQL & " h.herb_pres_unit_" & msLang & " AS herb_pres_unit,"
        SQL = SQL & " coalesce(h.herb_weight, 0) AS herb_weight,"
        SQL = SQL & " coalesce(h.herb_cost/h.herb_weight, 0) AS herb_cost"
        SQL = SQL & " FROM registration r LEFT JOIN consultation AS consult on r.reg_id = consult.reg_id "
        SQL = SQL & " LEFT JOIN dispense AS disp ON consult.consult_id = disp.consult_id"
        SQL = SQL & " LEFT JOIN dispense_detail AS dispDtl ON disp.dispense_id = dispDtl.dispense_id and disp.dispense_no = dispDtl.dispense_no"
        SQL = SQL & " LEFT JOIN herb AS h ON dispDtl.herb_id = h.herb_id"
        ' The value "-" means any staff, and then no staff condition is added.
        SQL = SQL & " WHERE" & IIf(psCMPCode = "-", "", " consult.staff_id = '" & EscapeSqlText(psCMPCode) & "' AND")

        ' Requiring a detail herb drops the registrations that the LEFT JOINs kept without any
        ' dispense detail.
        SQL = SQL & " dispDtl.herb_id IS NOT NULL AND "
        ' Dates are compared as 'yyyy/MM/dd' strings, so psFrom and psTo must use that zero-padded
        ' form for the text order to match the date order.
        If psFrom = psTo Then
            SQL = SQL & "DATE_Format(consult.consult_dt, '%Y/%m/%d') = '" & EscapeSqlText(psFrom) & "' AND "
        Else
            SQL = SQL & "DATE_Format(consult.consult_dt, '%Y/%m/%d') >= '" & EscapeSqlText(psFrom) & "' AND "
            SQL = SQL & "DATE_Format(consult.consult_dt, '%Y/%m/%d') <= '" & EscapeSqlText(psTo) & "' AND "
        End If
        If Not String.IsNullOrEmpty(psItemID) Then
            SQL = SQL & " h.herb_id = '" & EscapeSqlText(psItemID) & "' AND"
        End If

        If Not String.IsNullOrEmpty(psBrand) Then
            SQL = SQL & " h.herb_brand_" & msLang & " = '" & EscapeSqlText(psBrand) & "' AND"
        End If

        If Not (psLocationId = "0") Then
            SQL = SQL & " disp.location_id = " & psLocationId & " AND"
        End If


        SQL = SQL & " consult_void_status IS NULL AND"
        SQL = SQL & " r.regStatus_id <> 10 "

        ' When true, dispensing at site with value 0 or 1 is accepted. When false, only 1 is
        ' accepted.
        If iShowNotAtSite = True Then
            SQL = SQL & " AND dispenseDtl_status_tc IN ('已調配')	AND (disp.disp_at_site = 1 OR disp.disp_at_site = 0) "
        Else
            SQL = SQL & " AND dispenseDtl_status_tc IN ('已調配') AND disp.disp_at_site = 1"
        End If
        SQL = SQL & " ORDER BY dispDtl.herb_id"

        Return SQL
    End Function

    ''' <summary>
    ''' The cost is a quantity-weighted average per herb over stock-in rows confirmed in the given
    ''' year and month. For example, 10 units at 2.0 and 30 units at 4.0 give (20+120)/40 = 3.5,
    ''' rounded to 1 place.
    ''' </summary>
    Public Function fetchHerbCost(ByVal psYear As String, ByVal psMonth As String, ByVal psLocationId As String,
                                  Optional ByVal psItemId As String = "") As String
        SQL = "SELECT pod.herb_id, "
        SQL &= " round("
        SQL &= " coalesce((SUM(pod.stkInDtl_cost*pod.stkInDtl_confirm_qty)/SUM(pod.stkInDtl_confirm_qty)), 0)"
        SQL &= " ,1) "
        SQL &= " AS herb_cost, h.herb_weight"
        SQL &= " FROM stock_in AS po LEFT JOIN stock_in_detail AS pod ON po.stkIn_id = pod.stkIn_id"
        SQL &= " LEFT JOIN herb AS h ON h.herb_id = pod.herb_id"
        ' psYear and psMonth are placed unquoted, so they must be plain numbers.
        SQL &= " WHERE YEAR(po.stkIn_confirm_dt) = " & psYear & " AND MONTH(po.stkIn_confirm_dt) = " & psMonth
        ' "0" means every location. An empty string falls back to the current sLocationID.
        If psLocationId <> "0" Then
            SQL &= " AND pod.location_id = " & IIf(psLocationId = "", sLocationID, psLocationId)
        End If
        ' Keeping only positive confirmed quantities keeps the divisor in the average above zero.
        SQL &= " AND pod.stkInDtl_confirm_qty > 0"
        SQL &= IIf(Not String.IsNullOrEmpty(psItemId), " AND pod.herb_id = '" & EscapeSqlText(psItemId) & "' ", "")
        SQL &= " GROUP BY pod.herb_id"
        SQL &= " ORDER BY pod.herb_id"

        Return SQL
    End Function

    ''' <summary>
    ''' One row is produced per consultation, registration, herb and prescription, with the
    ''' quantities summed across matching detail rows. presDtl_cost is always 0 here, while
    ''' herb_cost carries cost per weight.
    ''' </summary>
    Public Function fetchCMPUsageCost(ByVal psFrom As String, ByVal psTo As String, ByVal psItemEngName As String,
                               ByVal psStaffID As String, ByVal psHerbID As String, ByVal psLocationId As String, ByVal iShowNotAtSite As Boolean) As String
        SQL = "SELECT "
        SQL &= "p.consult_id, "
        SQL &= "ps.pres_cmp_name_" & msLang & " AS pres_cmp_name, "
        SQL &= "p.pres_id, "
        SQL &= "p.dispense_no_of_day as pres_day, "
        SQL &= "pd.herb_id, "
        SQL &= "pd.dispenseDtl_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "") & " AS herb_chi_name, "
        SQL &= "sum(IF(pd.dispenseDtl_dispense_qty = 0, round(pd.dispenseDtl_pres_qty,2), round(pd.dispenseDtl_dispense_qty,2))) "
        SQL &= "AS presDtl_qty, "
        SQL &= "dispenseDtl_unit_" & msLang & " AS presDtl_unit, "
        SQL &= "h.herb_ratio as presDtl_ratio, "
        SQL &= "h.herb_pres_unit_" & msLang & " AS herb_pres_unit, "
        SQL &= "0 AS presDtl_cost, "
        SQL &= "coalesce(h.herb_cost/h.herb_weight, 0) AS herb_cost "
        SQL &= "FROM "
        SQL &= "registration r LEFT JOIN prescription ps ON r.reg_id = ps.reg_id "
        SQL &= "LEFT JOIN dispense p ON r.reg_id = p.reg_id AND ps.pres_id = p.pres_id  "
        SQL &= "LEFT JOIN dispense_detail pd ON p.dispense_id = pd.dispense_id AND p.dispense_no = pd.dispense_no "
        SQL &= "LEFT JOIN herb h ON h.herb_id = pd.herb_id "
        SQL &= "WHERE "
        ' Same-day ranges use equality. Otherwise both bounds are inclusive string comparisons on
        ' the 'yyyy/MM/dd' form.
        If psFrom = psTo Then
            SQL &= "DATE_Format(r.reg_start_time, '%Y/%m/%d') = '" & EscapeSqlText(psFrom) & "' "
        Else
            SQL &= "DATE_Format(r.reg_start_time, '%Y/%m/%d') >= '" & EscapeSqlText(psFrom) & "' "
            SQL &= "AND DATE_Format(r.reg_start_time, '%Y/%m/%d') <= '" & EscapeSqlText(psTo) & "' "
        End If
        SQL &= "AND r.reg_status = 1 "

        If Not (psLocationId = "0") Then
            SQL &= "AND r.reg_location_id = " & psLocationId & " "
        End If

        SQL &= "AND r.regStatus_id <> 10 "

        ' The else branch has no leading space and relies on the trailing space left by the
        ' previous fragment.
        If iShowNotAtSite = True Then
            SQL &= " And dispenseDtl_status_tc IN ('已調配')  AND (p.disp_at_site = 1 or p.disp_at_site = 0 )"
        Else
            SQL &= "AND dispenseDtl_status_tc IN ('已調配') " & " AND (p.disp_at_site = 1) "
        End If

        ' An empty staff id means all staff. A Nothing value throws on .Length.
        If psStaffID.Length > 0 Then
            SQL &= "AND r.staff_id = '" & EscapeSqlText(psStaffID) & "' "
        End If

        ' Emptiness is tested on the trimmed id, but the untrimmed value is what gets compared.
        If psHerbID.Trim.Length > 0 Then
            SQL &= " AND h.herb_id = '" & EscapeSqlText(psHerbID) & "' "
        End If

        SQL &= " group by p.consult_id, r.reg_id, pd.herb_id, p.pres_id"

        Return SQL
    End Function

    ''' <summary>
    ''' Each payment method appears once because of GROUP BY. Payments from the month of psDate and
    ''' from every earlier month are included. CDate parses psDate with the current culture and
    ''' throws if it cannot.
    ''' </summary>
    Public Function report_fetchPaymentMethod(ByVal psDate As String) As String
        SQL = "SELECT pay_method_" & msLang & " as pay_Method"
        SQL &= " FROM payment p, registration r"
        SQL &= " WHERE r.reg_id = p.reg_id"
        SQL &= " AND DATE_Format(r.reg_start_time, '%Y/%m') <= '" & Format(CDate(psDate), "yyyy/MM") & "'"
        SQL &= " GROUP BY pay_method_" & msLang

        Return SQL
    End Function

    ''' <summary>
    ''' The Access branch filters only by date and by pay.staff_id, so location and method do not
    ''' apply to it. The MySQL branch also joins consultation and filters by location, by r.staff_id
    ''' and by method.
    ''' </summary>
    Public Function report_fetchDialyIncomeDetailData(ByVal psCMPCode As String, ByVal psDate As String, ByVal psLocationId As String,
                                                      Optional ByVal psMethod As String = "") As String
        If type = 0 Then
            SQL = "SELECT * FROM (((payment AS pay LEFT JOIN patient pat ON pay.pat_id = pat.pat_id) LEFT JOIN payment_detail AS pd ON pay.pay_id = pd.pay_id) LEFT JOIN registration AS r ON pay.reg_id = r.reg_id ) WHERE Format(r.reg_start_time, 'yyyy/MM/dd') = '" & EscapeSqlText(psDate) & "'"

            If (psCMPCode.Length > 0) Then
                SQL &= " AND pay.staff_id = '" & EscapeSqlText(psCMPCode) & "'"
            End If
            SQL &= " ORDER BY pd.pay_id, pd.payDtl_type"
        Else
            SQL = "SELECT * FROM (((( payment AS pay LEFT JOIN patient pat ON pay.pat_id = pat.pat_id )"
            SQL &= " LEFT JOIN payment_detail AS pd ON pay.pay_id = pd.pay_id)"
            SQL &= " LEFT JOIN registration AS r ON pay.reg_id = r.reg_id)"
            SQL &= " LEFT JOIN consultation AS c on c.reg_id = r.reg_id)"
            SQL &= " WHERE DATE_Format(r.reg_start_time, '%Y/%m/%d') = '" & EscapeSqlText(psDate) & "' "
            If psLocationId <> "0" Then
                SQL &= " AND pay.location_id = " & psLocationId
            End If

            If (psCMPCode.Length > 0) Then
                SQL &= " AND r.staff_id = '" & EscapeSqlText(psCMPCode) & "'"
            End If
            ' Three values skip the method filter: the two "all" literals and an empty string.
            If (psMethod <> "全部" And psMethod <> "All" And psMethod <> "") Then
                SQL &= " AND pay.pay_method_" & msLang & " = '" & EscapeSqlText(psMethod) & "'"
            End If
            SQL &= " ORDER BY pd.pay_id, pd.payDtl_type"
        End If
        Return SQL
    End Function

End Class
