Partial Public Class clsSQL

    ''' <summary>
    ''' Converts the value with Convert.ToString, so DBNull or Nothing become an empty string, then
    ''' doubles each single quote so the text can sit inside a quoted literal: O'Brien becomes
    ''' O''Brien. Backslashes are doubled only when type is 1, whose AES_DECRYPT and backtick syntax
    ''' elsewhere in this class marks a dialect where a backslash escapes the next character, so a\b
    ''' becomes a\\b there.
    ''' </summary>
    Private Function EscapeSqlText(ByVal pValue As Object) As String
        Dim sValue As String = Convert.ToString(pValue)
        If type = 1 Then sValue = sValue.Replace("\", "\\")
        Return sValue.Replace("'", "''")
    End Function

#Region "3. Fee Receipt (fn_payment.ucPayment)"
    ''' <summary>
    ''' Builds the INSERT text in the shared SQL field and returns it, so each call overwrites what
    ''' the previous builder left. Every value, numbers included, is written as a quoted literal.
    ''' </summary>
    Public Function InsertVoucher(ByVal pdr As DataRow) As String
        With pdr
            SQL = "INSERT INTO voucher "
            SQL += " (pay_id, pat_id, reg_id, voucherItem_id, "
            SQL += " voucher_qty, voucher_each_amt, voucher_no, "
            SQL += " location_id, "
            SQL += " create_by, create_dt, "
            SQL += " update_by, update_dt) "
            SQL += " VALUES ("
            SQL += " '" & EscapeSqlText(.Item("pay_id")) & "', "
            SQL += " '" & EscapeSqlText(.Item("pat_id")) & "', "
            SQL += " '" & EscapeSqlText(.Item("reg_id")) & "', "
            SQL += " '" & EscapeSqlText(.Item("voucherItem_id")) & "', "
            SQL += " '" & EscapeSqlText(.Item("voucher_qty")) & "', "
            SQL += " '" & EscapeSqlText(.Item("voucher_each_amt")) & "', "
            ' voucher_no is trimmed before escaping, so surrounding spaces entered in the row are
            ' not stored.
            SQL += " '" & EscapeSqlText(.Item("voucher_no").ToString.Trim) & "', "
            SQL += " '" & EscapeSqlText(.Item("location_id")) & "', "
            SQL += " '" & EscapeSqlText(.Item("create_by")) & "', "
            ' Dates are formatted rather than escaped because the pattern yields only digits,
            ' slashes, colons and a space. CDate fails with an exception when create_dt is DBNull
            ' or not a date, so the row must carry real timestamps.
            SQL += " '" & Format(CDate(.Item("create_dt")), "yyyy/MM/dd HH:mm:ss") & "', "
            SQL += " '" & EscapeSqlText(.Item("update_by")) & "', "
            SQL += " '" & Format(CDate(.Item("update_dt")), "yyyy/MM/dd HH:mm:ss") & "')"
        End With

        Return SQL
    End Function

    ''' <summary>
    ''' Changes only quantity, amount, number, location and the update stamp. The ids and create_*
    ''' columns keep their stored values. The WHERE matches on pay_id alone, so every voucher row
    ''' with that pay_id receives the same values.
    ''' </summary>
    Public Function UpdateVoucher(ByVal pdr As DataRow) As String
        With pdr
            SQL = "UPDATE voucher SET"
            SQL += " voucher_qty='" & EscapeSqlText(.Item("voucher_qty")) & "', "
            SQL += " voucher_each_amt='" & EscapeSqlText(.Item("voucher_each_amt")) & "', "
            SQL += " voucher_no='" & EscapeSqlText(.Item("voucher_no").ToString.Trim) & "', "
            SQL += " location_id='" & EscapeSqlText(.Item("location_id")) & "', "
            SQL += " update_by='" & EscapeSqlText(.Item("update_by")) & "', "
            SQL += " update_dt='" & Format(CDate(.Item("update_dt")), "yyyy/MM/dd HH:mm:ss") & "' "
            SQL += " WHERE (pay_id='" & EscapeSqlText(.Item("pay_id")) & "')"
        End With
        Return SQL
    End Function

    ''' <summary>
    ''' Returns one row per patient. Type 0 reads plain name columns. Type 1 decrypts both names
    ''' with the key. The HKID is decrypted in either case.
    ''' </summary>
    Public Function RefreshPatInfo(ByVal psPatNo As String, ByVal psEncryptKey As String) As String
        SQL = "SELECT p.pat_id, "
        Select Case type
            Case 0
                SQL += " p.pat_chi_name, "
                SQL += " p.pat_eng_name,"
            Case 1
                SQL += " convert(AES_DECRYPT(p.pat_name_tc, '" & EscapeSqlText(psEncryptKey) & "'), char) as pat_chi_name, "
                SQL += " convert(AES_DECRYPT(p.pat_name_en, '" & EscapeSqlText(psEncryptKey) & "'), char) as pat_eng_name, "
        End Select
        SQL += " p.pat_sex, "
        SQL += " p.pat_dob, "
        ' The derived table counts the patient's active registrations with regStatus_id 5 or
        ' higher. Through the LEFT JOIN, a patient with none gets NULL, which ifnull turns into 0.
        SQL += " ifnull(rc.pat_consult_count, 0) AS pat_consult_count, "
        SQL += " p.pat_g6pd, "
        SQL += " p.pat_pg, "
        SQL += " p.pat_pg_time, "
        SQL += " p.pat_med_hist,"
        SQL += " p.payGrp_id, "
        SQL += " convert(AES_DECRYPT(p.pat_hkid, '" & EscapeSqlText(psEncryptKey) & "'), char) as pat_hkid, "
        ' msLang is appended to the column name unescaped, so it must be an existing suffix. For
        ' example, en selects payGrp_item_name_en.
        SQL += " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name "
        SQL += " FROM patient p LEFT JOIN payment_group pg ON p.payGrp_id = pg.payGrp_id"
        SQL += " LEFT JOIN (select pat_id, count(pat_id) as pat_consult_count from registration where regStatus_id >= 5 AND reg_status = 1 GROUP BY pat_id) AS rc ON p.pat_id = rc.pat_id"
        SQL += " WHERE p.pat_id = '" & EscapeSqlText(psPatNo) & "'"
        SQL += " GROUP BY p.pat_id"

        Return SQL
    End Function

    ''' <summary>
    ''' Has no declared return type, so callers receive the string typed as Object.
    ''' </summary>
    Public Function GetPaymentList(ByVal sRegNo As String)
        SQL = "SELECT "
        SQL += "p.pay_id, "
        SQL += "p.reg_id, "
        SQL += "p.pat_id, "
        SQL += "p.pay_grp_name_tc, "
        SQL += "p.pay_grp_name_sc, "
        SQL += "p.pay_grp_name_en, "
        SQL += "p.pay_total_amt, "
        SQL += "p.pay_prc_amt, "
        SQL += IIf(type = 0, "", "p.pay_pat_pay, ") '0:his, 1:cmp
        SQL += "p.pay_excluded_tax, "
        SQL += "p.pay_staff_name_tc, "
        SQL += "p.pay_staff_name_sc, "
        SQL += "p.pay_staff_name_en, "
        SQL += "p.pay_remark, "
        SQL += "p.pay_status, "
        SQL += "p.pay_void_status, "
        SQL += "p.pay_void_staff_tc, "
        SQL += "p.pay_void_staff_sc, "
        SQL += "p.pay_void_staff_en, "
        SQL += "p.pay_void_dt, "
        SQL += "p.pay_void_reason, "
        SQL += "p.pay_full, "
        SQL += "p.pay_method_tc, "
        SQL += "p.pay_method_sc, "
        SQL += "p.pay_method_en, "
        ' The English method name is returned a second time under the alias pay_eng_method, for
        ' consumers that read that column name.
        SQL += "p.pay_method_en AS pay_eng_method, "
        SQL += "p.create_by, "
        SQL += "p.create_dt, "
        SQL += "p.update_by, "
        SQL += "p.update_dt "
        SQL += " FROM payment p WHERE p.reg_id = '" & EscapeSqlText(sRegNo) & "'"

        Return SQL
    End Function

    Public Function CheckPK(ByVal sRegNo As String) As String
        ' The alias is misleading by design of the query: the pay_id column holds the number of
        ' payments for the registration, such as 0 when none exist, not an id.
        SQL = "SELECT COUNT(*) as pay_id FROM payment WHERE reg_id = '" & EscapeSqlText(sRegNo) & "'"
        Return SQL
    End Function

    Public Function GetReEditPK(ByVal sRegNo As String) As String
        ' Returns every pay_id recorded for the registration, which may be several rows.
        SQL = "SELECT pay_id FROM payment WHERE reg_id = '" & EscapeSqlText(sRegNo) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Lists today's registrations at sLocationID. That value is concatenated without quotes, so it
    ''' must already be a numeric literal. Today is taken from the client clock via Format(Now,
    ''' "yyyy/MM/dd").
    ''' </summary>
    Public Function ucPayment_RefreshList(ByVal pbShowAll As Boolean, ByVal psencrypt_key As String, Optional ByVal piPayDisp As Integer = 0) As String
        Select Case type
            Case 0
                SQL = "SELECT s.regStatus_name, r.reg_id, p.pat_id, c.consult_id, "
                SQL += " p.pat_chi_name as pat_chi_name, p.pat_eng_name as pat_eng_name, "
                SQL += " 0 as reg_pay_order, "
                SQL += " r.reg_cmp_name "
                ' The comma joins are inner joins, so a registration without a consultation row is
                ' not listed. reg_pay_order is a constant 0 in this branch.
                SQL += " FROM registration r, patient p,reg_status s, consultation c "
                SQL += " WHERE p.pat_id = r.pat_id and r.regStatus_id = s.regStatus_id AND "
                SQL += " c.pat_id = p.pat_id AND c.reg_id = r.reg_id "
                SQL += " AND datediff('d',r.reg_start_time,'" & Format(Now, "yyyy/MM/dd") & "') = 0 "
                SQL += " AND r.reg_location_id = " & sLocationID
                If pbShowAll Then
                    ' Show-all keeps every active registration with status 5 or above. Otherwise
                    ' only statuses 5 and 6 appear.
                    SQL += " AND r.reg_status = true and r.regStatus_id >=5 "
                Else
                    SQL += " AND r.reg_status = true and (r.regStatus_id = 5 OR r.regStatus_id = 6) "
                End If
                SQL += " ORDER BY s.regStatus_order, r.reg_start_time"
            Case 1
                SQL = "SELECT"
                SQL += " s.regStatus_name_" & msLang & " AS regStatus_name,"
                SQL += " r.reg_id,"
                SQL += " p.pat_id,"
                SQL += " c.consult_id,"
                ' Each name falls back to the other language when its decrypted value is an empty
                ' string. A patient with only an English name therefore shows it in both columns.
                SQL += " IF (CONVERT (AES_DECRYPT(p.pat_name_tc, '" & EscapeSqlText(psencrypt_key) & "'), CHAR) = '', CONVERT (AES_DECRYPT(p.pat_name_en, '" & EscapeSqlText(psencrypt_key) & "'), CHAR), CONVERT (AES_DECRYPT(p.pat_name_tc, '" & EscapeSqlText(psencrypt_key) & "'), CHAR)) AS pat_chi_name,"
                SQL += " IF (CONVERT (AES_DECRYPT(p.pat_name_en, '" & EscapeSqlText(psencrypt_key) & "'), CHAR) = '', CONVERT (AES_DECRYPT(p.pat_name_tc, '" & EscapeSqlText(psencrypt_key) & "'), CHAR), CONVERT (AES_DECRYPT(p.pat_name_en, '" & EscapeSqlText(psencrypt_key) & "'), CHAR)) AS pat_eng_name,"
                SQL += " l.location_name,"
                SQL += " c.consult_cmp_name AS reg_cmp_name,"
                SQL += " s.regStatus_order,"
                SQL += " r.reg_pay_order,"
                SQL += " r.reg_start_time,"
                SQL += " s.regStatus_id "
                SQL += " FROM"
                ' The joins start from reg_status, but the WHERE tests columns of r, so status
                ' rows without a matching registration drop out.
                SQL += " reg_status AS s"
                SQL += " LEFT JOIN registration AS r ON r.regStatus_id = s.regStatus_id"
                SQL += " LEFT JOIN consultation AS c ON c.reg_id = r.reg_id"
                SQL += " LEFT JOIN patient AS p ON p.pat_id = r.pat_id"
                SQL += " LEFT JOIN dispense AS d ON d.reg_id = r.reg_id"
                ' Location comes from the dispense record. Grouping by d.consult_id, r.reg_id and
                ' l.location_name yields one row per dispensing location, so a registration
                ' dispensed at two locations appears twice.
                SQL += " LEFT JOIN location AS l ON d.dispense_location_id = l.location_id"
                SQL += " WHERE"
                SQL += " date(r.reg_start_time) = '" & Format(Now, "yyyy/MM/dd") & "'"
                SQL += " AND r.reg_location_id = " & sLocationID
                SQL += " AND r.reg_status = 1"
                SQL += " AND r.reg_status = TRUE"
                If pbShowAll Then
                    ' With piPayDisp 0 the list covers statuses 5 through 13. Any other value
                    ' drops statuses 7 and 8, giving 5,6,9,10,11,12,13.
                    SQL += " AND r.reg_status = true and r.regStatus_id IN (" & IIf(piPayDisp = 0, "5,6,7,8,9,10,11,12,13", "5,6,9,10,11,12,13") & ") "
                Else
                    SQL += " AND r.reg_status = true and s.regStatus_id IN (5,6) "
                End If
                SQL += " GROUP BY"
                SQL += " d.consult_id,"
                SQL += " r.reg_id,"
                SQL += " l.location_name"
                SQL += " ORDER BY"
                SQL += " regStatus_order,"
                SQL += " reg_pay_order,"
                SQL += " reg_start_time"
        End Select

        Return SQL
    End Function

    Public Function ucPayment_GetTempStatus(ByVal sRegNo As String) As String
        ' Grouping by both reg_id and regStatus_id returns one row per distinct status recorded
        ' for the registration. Each row carries the highest non-zero tempStatus_id for that
        ' status, so the result can hold several rows.
        SQL = "SELECT  MAX(tempStatus_id) as max_tempStatus_id, reg_id, regStatus_id "
        SQL += " FROM temp_status WHERE reg_id = '" & EscapeSqlText(sRegNo) & "' AND tempStatus_id <> 0 group by reg_id, regStatus_id"

        Return SQL
    End Function

    Public Function ucPayment_UpdateStatus(ByVal sRegNo As String, ByVal iCurrentStatus As Integer, ByVal sStaffName As String) As String
        SQL = "UPDATE `registration` SET "
        ' The status id is an Integer and is concatenated without quotes. The update time comes
        ' from the database's now(), not the client.
        SQL += " `regStatus_id`=" & iCurrentStatus & ", update_by = '" & EscapeSqlText(sStaffName) & "', update_dt = now() "
        SQL += " WHERE (`reg_id`='" & EscapeSqlText(sRegNo) & "')"
        Return SQL
    End Function

    Public Function ucPayment_InsertStatus(ByVal sRegNo As String, ByVal iStatusID As Integer) As String
        ' Writes the rows that ucPayment_GetTempStatus reads back. tempStatus_id is not supplied
        ' by this statement.
        SQL = "INSERT INTO temp_status (reg_id, regStatus_id) VALUES ('" & EscapeSqlText(sRegNo) & "'," & iStatusID & ")"
        Return SQL
    End Function

    Public Function RollBackStatus(ByVal sRegNo As String, ByVal iStatusID As Integer, ByVal sStaffName As String) As String
        ' Produces the same statement shape as ucPayment_UpdateStatus. The target status comes
        ' from the caller, such as a value obtained from ucPayment_GetTempStatus.
        SQL = "UPDATE `registration` SET "
        SQL += " `regStatus_id`=" & iStatusID & ", update_by = '" & EscapeSqlText(sStaffName) & "', update_dt = now() "
        SQL += " WHERE (`reg_id`='" & EscapeSqlText(sRegNo) & "')"
        Return SQL
    End Function

    Public Function fetchVoucher(ByVal psRegNo As String) As String
        SQL = "SELECT * FROM voucher WHERE reg_id = '" & EscapeSqlText(psRegNo) & "'"
        Return SQL
    End Function

    Public Function fetchTaxSetting() As String
        ' In LIKE, the underscore matches any single character. The pattern therefore matches any
        ' name starting with tax followed by at least one more character, not only names with a
        ' literal tax_ prefix.
        SQL = "SELECT * FROM general_setting WHERE genSet_name like 'tax_%'"
        Return SQL
    End Function

    Public Function GetDictSet() As String
        SQL = "SELECT * FROM dictionary_set order by dictSet_order"
        Return SQL
    End Function

    Public Function PersonalSetting(ByVal sStaffNo As String) As String
        ' Rows are ordered by personal_id, so callers get the staff member's settings in
        ' insertion-id order.
        SQL = "SELECT * FROM `personal_setting` where staff_id = '" & EscapeSqlText(sStaffNo) & "' order by personal_id"
        Return SQL
    End Function

    Public Function CMPPresFormulaGroup(ByVal sStaffNo As String) As String
        SQL = "SELECT cfg.cmpFormulaGrp_id, "
        SQL += " cfg.staff_id, cfg.cmpFormulaGrp_name, "
        SQL += " cfg.cmpFormulaGrp_order, "
        SQL += " cfg.create_by, cfg.create_dt, cfg.update_by, cfg.update_dt "
        SQL += " FROM cmp_formula_group cfg "
        SQL += " WHERE cfg.staff_id = '" & EscapeSqlText(sStaffNo) & "'"
        SQL += " ORDER BY cfg.cmpFormulaGrp_order"

        Return SQL
    End Function

    ''' <summary>
    ''' The join to cmp_formula_group limits results to formulas in the staff member's own groups.
    ''' Ordering uses cmpFormula_order alone, across all groups, so callers must regroup by
    ''' cmpFormulaGrp_id when needed.
    ''' </summary>
    Public Function CMPPresFormulaList(ByVal sStaffNo As String) As String
        SQL = "SELECT cf.cmpFormula_id, cf.cmpFormulaGrp_id, cf.cmpFormula_name, "
        SQL += " cf.cmpFormula_stk_no, cf.cmpFormula_pinyin, cf.cmpFormula_remark, cf.cmpFormula_order, "
        SQL += " cf.create_by, cf.create_dt, cf.update_by, cf.update_dt "
        SQL += " FROM cmp_formula cf, cmp_formula_group cfg"
        SQL += " WHERE cfg.staff_id = '" & EscapeSqlText(sStaffNo) & "' "
        SQL += " AND cf.cmpFormulaGrp_id = cfg.cmpFormulaGrp_id "
        SQL += " ORDER BY cf.cmpFormula_order"

        Return SQL
    End Function

    Public Function GetFunctionInfo() As String
        SQL = "SELECT "
        SQL += "func_id, "
        ' The name column is chosen by the msLang suffix, as in RefreshPatInfo, and aliased to a
        ' fixed name for callers.
        SQL += "func_name_" & msLang & " AS func_name "
        SQL += "FROM "
        SQL += "function"

        Return SQL
    End Function
#End Region

End Class
