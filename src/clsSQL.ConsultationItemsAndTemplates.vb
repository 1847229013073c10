' Builds SQL text for a consultation screen: herb catalogue rows with stock and per-staff usage
' counts, brand and unit lookups, acupoint groups and points, staff-owned herb and acupoint
' templates, and patient details. Each public method writes into the class's shared SQL field and
' returns it, so each call replaces the text from the previous one and the caller must use or copy
' it before the next call. The type field picks the dialect: 0 yields Access-style iif, mid and -1
' for true, while 1 yields MySQL-style if, substring, AES_DECRYPT and 1 for true. msLang chooses
' which language column (tc, sc or en) feeds aliases such as func_name. Staff and patient ids pass
' through QuoteSqlText before being placed inside quoted literals.
Partial Public Class clsSQL

    ''' <summary>
    ''' Returns the herb list query: iItemOrder picks the sort, sStaffNo selects whose usage counts
    ''' are joined in, and bActivateOnly (default True) limits rows to active herbs.
    ''' </summary>
    Public Function frmConcultation_RefreshItemDetail(ByVal iItemOrder As Integer, _
                                                    ByVal iSequence As Integer, _
                                                    ByVal sStaffNo As String, _
                                                    Optional ByVal bActivateOnly As Boolean = True) As String
        ' Stays empty when iItemOrder is outside 0 to 4, or when it is 2 and type is neither 0 nor
        ' 1; in that case no ORDER BY is appended.
        Dim SQL_order As String = ""
        Dim sSortBy As String = ""

        Select Case iItemOrder
            Case 3
                ' sSortBy is still empty in cases 3 and 4, so the stock number or pinyin sorts
                ' ascending by default, with the traditional name breaking ties.
                SQL_order = " ORDER BY  herb_stk_no " & sSortBy & ", herb_name_tc "
            Case 4
                SQL_order = " ORDER BY herb_pinyin " & sSortBy & ", herb_name_tc "
            Case 0
                sSortBy = "asc"
                ' The asc here attaches only to the last key, herb_stk_no; the earlier keys are
                ' ascending by default anyway.
                SQL_order = " ORDER BY cmpHerbFreq_count,  herb_name_tc,herb_stk_no " & sSortBy
            Case 1
                sSortBy = "asc"
                ' Sorts on the raw herb_combo value, so the combo/single order follows how each
                ' database stores the flag: on Access True (-1) sorts before False (0), while on
                ' MySQL 0 sorts before 1.
                SQL_order = " ORDER BY herb_combo " & sSortBy & ", herb_name_tc, herb_stk_no"
            Case 2
                sSortBy = "desc"
                Select Case type
                    Case 0
                        ' Maps combo to 2 and everything else to 1 and sorts descending, so a
                        ' combo row (2) lists before a single row (1), then rows sort by name and
                        ' stock number.
                        SQL_order = " ORDER BY iif(h.herb_combo = -1, 2, 1) " & sSortBy & ", herb_name_tc, herb_stk_no "
                    Case 1
                        SQL_order = " ORDER BY if(h.herb_combo = 1, 2, 1) " & sSortBy & ", herb_name_tc, herb_stk_no "
                End Select
        End Select
        SQL = "SELECT  h.herb_id, "
        Select Case type
            Case 0
                ' Takes the first character of the brand in the current language as a short tag;
                ' the full text comes back separately as herb_brand_long.
                SQL &= " mid(h.herb_brand_" & msLang & ",1,1) as herb_brand , "
                SQL &= " h.herb_name_tc AS herb_name_tc, "
                SQL &= " h.herb_name_sc AS herb_name_sc, "
                SQL &= " h.herb_name_en_lt AS herb_name_en_lt, "
                SQL &= " h.herb_name_en_py AS herb_name_en_py, "
            Case 1
                SQL &= " substring(h.herb_brand_" & msLang & ",1,1) as herb_brand , "
                SQL &= " herb_name_tc, "
                SQL &= " herb_name_sc, "
                SQL &= " herb_name_en_lt, "
                SQL &= " herb_name_en_py, "
        End Select
        SQL &= " h.herb_pinyin, "
        SQL &= " h.herb_stk_no,"
        SQL &= " h.herb_pres_unit_tc AS herb_pres_unit_tc, "
        SQL &= " h.herb_pres_unit_sc AS herb_pres_unit_sc, "
        SQL &= " h.herb_pres_unit_en AS herb_pres_unit_en, "
        SQL &= " h.herb_ratio, "
        SQL &= " cs.currentStk_herb_stk, "
        SQL &= " h.herb_def_val, "
        SQL &= " h.herb_safe_val, "
        SQL &= " h.herb_min_stk, "
        SQL &= " f.func_id, "
        ' func_name comes from the left-joined function table, so herbs with no matching func_id
        ' still appear, with a null name.
        SQL &= " f.func_name_" & msLang & " AS func_name, "
        SQL &= " h.herb_type, "
        '用於combo or single 原始data ' shortKey 1=combo ,2=single
        Select Case type
            Case 0
                Select Case msLang
                    Case "tc"
                        ' herb_combo = -1 (Access's True) means combo; any other value, including null, gets
                        ' the single label.
                        SQL &= " iif(h.herb_combo = -1, '複', '單') as herb_combo , "
                    Case "sc"
                        SQL &= " iif(h.herb_combo = -1, '复', '单') as herb_combo , "
                    Case "en"
                        SQL &= " iif(h.herb_combo = -1, 'Combo', 'Single') as herb_combo , "
                    Case Else
                        SQL &= " iif(h.herb_combo = -1, '複', '單') as herb_combo , "
                End Select
                ' Numeric twin of herb_combo using the same expression as the order-2 sort: 2 for
                ' combo, 1 otherwise.
                SQL &= " iif(h.herb_combo = -1, 2, 1) as chk_herb_combo , "
            Case 1
                Select Case msLang
                    Case "tc"
                        ' On MySQL the flag is compared with 1, so -1 or null both fall to the
                        ' single label.
                        SQL &= " if(h.herb_combo = 1, '複', '單') as herb_combo , "
                    Case "sc"
                        SQL &= " if(h.herb_combo = 1, '复', '单') as herb_combo , "
                    Case "en"
                        SQL &= " if(h.herb_combo = 1, 'Combo', 'Single') as herb_combo , "
                    Case Else
                        SQL &= " if(h.herb_combo = 1, '複', '單') as herb_combo , "
                End Select
                SQL &= " if(h.herb_combo = 1, 2, 1) as chk_herb_combo , "
        End Select
        SQL &= " h.herb_brand_" & msLang & " as herb_brand_long, "
        SQL &= " h.herb_brand_tc as herb_brand_tc, "
        SQL &= " h.herb_brand_sc as herb_brand_sc, "
        SQL &= " h.herb_brand_en as herb_brand_en, "
        SQL &= " h.herb_remark, "
        SQL &= " h.herb_weight, "
        SQL &= " h.herb_disp_cost, "
        SQL &= " h.herb_exp, "
        SQL &= " h.herb_exp_day_cost, "
        SQL &= " h.herb_exp_max_unit, "
        SQL &= " h.herb_exp_unit_cost, "
        SQL &= " h.herb_tax_excluded, "
        SQL &= " h.herb_cost, "
        Select Case type
            Case 0
                ' Because of the OR, any non-null count, even 0, is returned unchanged and only a
                ' missing row yields 0; e.g. a herb with no frequency row for this staff id joins
                ' to null, which becomes 0.
                SQL &= " iif(chf.cmpHerbFreq_count > 0  or  chf.cmpHerbFreq_count is not null , chf.cmpHerbFreq_count, 0) as cmpHerbFreq_count "
            Case 1
                SQL &= " if(chf.cmpHerbFreq_count > 0  or  chf.cmpHerbFreq_count is not null , chf.cmpHerbFreq_count, 0) as cmpHerbFreq_count "
        End Select

        SQL &= " FROM "
        SQL &= " herb AS h LEFT JOIN function AS f ON h.func_id = f.func_id "
        SQL &= " LEFT JOIN current_stock AS cs ON h.herb_id = cs.herb_id "
        ' Filtering by staff inside the derived table, rather than in WHERE, keeps herbs that have
        ' no frequency row for that staff member; they join to nulls instead of being dropped.
        SQL &= " LEFT JOIN (SELECT * FROM cmp_herb_frequency WHERE staff_id = '" & QuoteSqlText(sStaffNo) & "') AS chf ON h.herb_id = chf.herb_id "
        ' Always-true condition so every later filter can start with AND whether or not the status
        ' filter is added.
        SQL &= " WHERE TRUE = TRUE "

        ' Keeps active herbs only: Access stores a Yes/No True as -1, MySQL as 1.
        If bActivateOnly Then
            SQL &= " AND h.herb_status = " & IIf(type = 0, -1, 1) & " "
        End If

        ' This test on the left-joined stock table discards herbs whose stock row is missing or
        ' belongs to another location, so only herbs with a stock row at the dispensing location
        ' are returned; sDispLocationID goes in unquoted.
        SQL &= " AND cs.location_id = " & sDispLocationID

        ' Appended last because ORDER BY must follow the WHERE clause.
        SQL &= SQL_order

        Return SQL
    End Function

    ''' <summary>
    ''' One row per traditional-name brand, sorted descending, leaving out one brand by its
    ''' traditional name.
    ''' </summary>
    Public Function frmConcultation_GetItemBrand() As String
        SQL = "SELECT "
        SQL &= "herb_brand_tc AS herb_brand_tc, "
        SQL &= "herb_brand_sc AS herb_brand_sc, "
        SQL &= "herb_brand_en AS herb_brand_en "
        SQL &= "FROM herb "
        SQL &= "WHERE "
        SQL &= "herb_brand_tc <> '農本方' "
        SQL &= "GROUP BY "
        SQL &= "herb_brand_tc "
        SQL &= "ORDER BY "
        SQL &= "herb_brand_tc DESC "
        Return SQL
    End Function

    ''' <summary>
    ''' Lists prescription units other than three excluded traditional-name units, one row per unit
    ''' in the current language and sorted descending in that language.
    ''' </summary>
    Public Function frmConcultation_GetItemUnit() As String
        SQL = "SELECT "
        SQL &= "herb_pres_unit_tc AS herb_pres_unit_tc, "
        SQL &= "herb_pres_unit_sc AS herb_pres_unit_sc, "
        SQL &= "herb_pres_unit_en AS herb_pres_unit_en "
        SQL &= " FROM herb "
        SQL &= " WHERE herb_pres_unit_tc <> '錢' AND herb_pres_unit_tc <> '克' AND  herb_pres_unit_tc <> '克(濃)' "
        SQL &= " GROUP BY herb_pres_unit_" & msLang & " "
        SQL &= " ORDER BY herb_pres_unit_" & msLang & " desc"
        Return SQL
    End Function

    Public Function frmConsultation_GetAcupFlash() As String
        SQL = "SELECT * from acupoint_flash "
        Return SQL
    End Function

    ''' <summary>
    ''' Inner join through the WHERE clause, so groups with no main rows and mains with no group do
    ''' not appear; each row is one main entry repeating its group columns, in no set order.
    ''' </summary>
    Public Function frmConsultation_GetAcupFlashDtl() As String
        SQL = "SELECT "
        SQL &= "g.acupFlashGrp_id, "
        SQL &= "g.acupFlashGrp_name_tc AS acupFlashGrp_name_tc, "
        SQL &= "g.acupFlashGrp_name_sc AS acupFlashGrp_name_sc, "
        SQL &= "g.acupFlashGrp_name_en AS acupFlashGrp_name_en, "
        SQL &= "m.acupFlashMain_id, "
        SQL &= "m.acupFlashMain_name_tc AS acupFlashMain_name_tc, "
        SQL &= "m.acupFlashMain_name_sc AS acupFlashMain_name_sc, "
        SQL &= "m.acupFlashMain_name_en AS acupFlashMain_name_en "
        SQL &= "FROM "
        SQL &= "acupoint_flash_group g, "
        SQL &= "acupoint_flash_main m "
        SQL &= "WHERE "
        SQL &= "g.acupFlashGrp_id = m.acupFlashGrp_id"
        Return SQL
    End Function

    ''' <summary>
    ''' Groups come back in acupGrp_order; the point query below carries acupGrp_id so its rows can
    ''' be attached to these groups.
    ''' </summary>
    Public Function frmConsultation_GetAcupGroup() As String
        SQL = "SELECT ag.acupGrp_id,"
        SQL &= " ag.acupGrp_name_tc AS acupGrp_name_tc, "
        SQL &= " ag.acupGrp_name_sc AS acupGrp_name_sc, "
        SQL &= " ag.acupGrp_name_en AS acupGrp_name_en, "
        SQL &= " ag.acupGrp_order "
        SQL &= " FROM acupoint_group ag "
        SQL &= " ORDER BY ag.acupGrp_order "
        Return SQL
    End Function

    ''' <summary>
    ''' Returns every point unfiltered and unsorted; acupMain_order is selected so points can be
    ''' ordered within a group.
    ''' </summary>
    Public Function frmConsultation_GetAcupMain() As String
        SQL = "SELECT am.acupMain_id, "
        SQL &= " am.acupGrp_id, "
        SQL &= " am.acupMain_name_tc AS acupMain_name_tc, "
        SQL &= " am.acupMain_name_sc AS acupMain_name_sc, "
        SQL &= " am.acupMain_name_en AS acupMain_name_en, "
        SQL &= " am.acupMain_stk_no, "
        SQL &= " am.acupMain_pinyin, "
        SQL &= " am.acupMain_order "
        SQL &= " FROM acupoint_main am"
        Return SQL
    End Function

    ''' <summary>
    ''' Function names in the current language under the fixed alias func_name, ordered by
    ''' func_order.
    ''' </summary>
    Public Function frmConcultation_GetFunctionInfo() As String
        SQL = "SELECT "
        SQL &= "func_id, "
        SQL &= "func_name_" & msLang & " AS func_name, "
        SQL &= "func_order "
        SQL &= "FROM "
        SQL &= "function "
        SQL &= "ORDER BY "
        SQL &= "func_order"
        Return SQL
    End Function

    ''' <summary>
    ''' First of three template queries for one staff member: groups here, formulas next keyed by
    ''' cmpFormulaGrp_id, then their herb lines keyed by cmpFormula_id; all three filter on the same
    ''' staff id so the sets line up.
    ''' </summary>
    Public Function frmConsultation_GetCMPFomulaGrp(sStaffNo As String) As String
        SQL = "SELECT cfg.cmpFormulaGrp_id, "
        SQL &= " cfg.staff_id, "
        SQL &= " cfg.cmpFormulaGrp_name, "
        SQL &= " cfg.cmpFormulaGrp_order "
        SQL &= " FROM cmp_formula_group cfg"
        SQL &= " WHERE cfg.staff_id = '" & QuoteSqlText(sStaffNo) & "' "
        SQL &= " ORDER BY cfg.cmpFormulaGrp_order"
        Return SQL
    End Function

    ''' <summary>
    ''' The join keeps only formulas whose group belongs to the staff member; rows are ordered by
    ''' cmpFormula_order across all groups, not per group.
    ''' </summary>
    Public Function frmConsultation_GetCMPFomula(sStaffNo As String) As String
        SQL = "SELECT cfg.cmpFormulaGrp_id, "
        SQL &= " cf.cmpFormula_id, "
        SQL &= " cf.cmpFormula_name, "
        SQL &= " cf.cmpFormula_stk_no, "
        SQL &= " cf.cmpFormula_pinyin, "
        SQL &= " cf.cmpFormula_remark, "
        SQL &= " cf.cmpFormula_order "
        SQL &= " FROM cmp_formula_group cfg, cmp_formula cf"
        SQL &= " WHERE cfg.staff_id = '" & QuoteSqlText(sStaffNo) & "'"
        SQL &= " AND cfg.cmpFormulaGrp_id = cf.cmpFormulaGrp_id"
        SQL &= " ORDER BY cf.cmpFormula_order"

        Return SQL
    End Function

    ''' <summary>
    ''' Ordering is by line order only, so lines of different formulas interleave and must be
    ''' regrouped by cmpFormula_id.
    ''' </summary>
    Public Function frmConsultation_GetCMPFomulaDtl(sStaffNo As String) As String
        SQL = "SELECT  cfd.cmpFormula_id, "
        SQL &= " cfd.herb_id,"
        SQL &= " cfd.cmpFormulaDtl_name_tc AS cmpFormulaDtl_name_tc,"
        SQL &= " cfd.cmpFormulaDtl_name_sc AS cmpFormulaDtl_name_sc,"
        SQL &= " cfd.cmpFormulaDtl_name_en_lt AS cmpFormulaDtl_name_en_lt,"
        SQL &= " cfd.cmpFormulaDtl_name_en_py AS cmpFormulaDtl_name_en_py,"
        SQL &= " cfd.cmpFormulaDtl_brand_tc AS cmpFormulaDtl_brand_tc, "
        SQL &= " cfd.cmpFormulaDtl_brand_sc AS cmpFormulaDtl_brand_sc, "
        SQL &= " cfd.cmpFormulaDtl_brand_en AS cmpFormulaDtl_brand_en, "
        SQL &= " cfd.cmpFormulaDtl_combo, "
        SQL &= " cfd.cmpFormulaDtl_qty, "
        SQL &= " cfd.cmpFormulaDtl_unit_tc AS cmpFormulaDtl_unit_tc, "
        SQL &= " cfd.cmpFormulaDtl_unit_sc AS cmpFormulaDtl_unit_sc, "
        SQL &= " cfd.cmpFormulaDtl_unit_en AS cmpFormulaDtl_unit_en, "
        SQL &= " cfd.cmpFormulaDtl_ratio, "
        SQL &= " cfd.cmpFormulaDtl_weight, "
        SQL &= " cfd.cmpFormulaDtl_disp_cost, "
        SQL &= " cfd.cmpFormulaDtl_exp_day_cost, "
        SQL &= " cfd.cmpFormulaDtl_remark, "
        SQL &= " cfd.cmpFormulaDtl_order, "
        SQL &= " cfd.cmpFormulaDtl_dispense "
        SQL &= " FROM cmp_formula cf, cmp_formula_detail cfd, cmp_formula_group cfg"
        SQL &= " WHERE cf.cmpFormula_id = cfd.cmpFormula_id "
        SQL &= " AND cfg.cmpFormulaGrp_id = cf.cmpFormulaGrp_id "
        SQL &= " AND cfg.staff_id = '" & QuoteSqlText(sStaffNo) & "'"
        SQL &= " ORDER BY cfd.cmpFormulaDtl_order"

        Return SQL
    End Function


    ''' <summary>
    ''' Same three-level pattern as the herb templates, for acupoint templates: groups, then
    ''' templates by cmpAcupGrp_id, then points by cmpAcup_id.
    ''' </summary>
    Public Function frmConsultation_GetCMPAcupFomulaGrp(sStaffNo As String) As String
        SQL = "SELECT cag.cmpAcupGrp_id, "
        SQL &= " cag.staff_id, "
        SQL &= " cag.cmpAcupGrp_name, "
        SQL &= " cag.cmpAcupGrp_order "
        SQL &= " FROM cmp_acupoint_group cag"
        SQL &= " WHERE cag.staff_id = '" & QuoteSqlText(sStaffNo) & "' "
        SQL &= " ORDER BY cag.cmpAcupGrp_order"
        Return SQL
    End Function


    Public Function frmConsultation_GetCMPAcupFomula(sStaffNo As String) As String
        SQL = "SELECT cag.cmpAcupGrp_id, "
        SQL &= " ca.cmpAcup_id, "
        SQL &= " ca.cmpAcup_name, "
        SQL &= " ca.cmpAcup_stk_no, "
        SQL &= " ca.cmpAcup_pinyin, "
        SQL &= " ca.cmpAcup_remark, "
        SQL &= " ca.cmpAcup_order "
        SQL &= " FROM cmp_acupoint_group cag, cmp_acupoint ca"
        SQL &= " WHERE cag.staff_id = '" & QuoteSqlText(sStaffNo) & "'"
        SQL &= " AND cag.cmpAcupGrp_id = ca.cmpAcupGrp_id"
        SQL &= " ORDER BY ca.cmpAcup_order"

        Return SQL
    End Function

    ''' <summary>
    ''' Point names are stored per language in the detail rows, so msLang picks the columns and each
    ''' is aliased to a language-neutral name.
    ''' </summary>
    Public Function frmConsultation_GetCMPAcupFomulaDtl(sStaffNo As String) As String
        SQL = "SELECT ca.cmpAcup_id, "
        SQL &= " cad.cmpAcupDtl_grp_id, "
        SQL &= " cad.cmpAcupDtl_main_id, "
        SQL &= " cad.cmpAcupDtl_grp_" & msLang & " AS cmpAcupDtl_grp, "
        SQL &= " cad.cmpAcupDtl_main_" & msLang & " AS cmpAcupDtl_main, "
        SQL &= " cad.cmpAcupDtl_order "
        SQL &= " FROM cmp_acupoint ca, cmp_acupoint_detail cad, cmp_acupoint_group cag"
        SQL &= " WHERE ca.cmpAcup_id = cad.cmpAcup_id "
        SQL &= " AND cag.cmpAcupGrp_id = ca.cmpAcupGrp_id "
        SQL &= " AND cag.staff_id = '" & QuoteSqlText(sStaffNo) & "'"
        SQL &= " ORDER BY cad.cmpAcupDtl_order"
        Return SQL
    End Function

    ''' <summary>
    ''' Returns one patient's details by id; psencrypt_key is quoted and embedded in each
    ''' AES_DECRYPT call, which on type 1 covers the three name columns and for either type covers
    ''' pat_hkid, while on type 0 the names are selected as stored.
    ''' </summary>
    Public Function frmConsultation_RefreshPatInfo(psPatNo As String, psencrypt_key As String) As String
        SQL = "SELECT p.pat_id, "
        Select Case type
            Case 0
                SQL &= " p.pat_name_tc as pat_name_tc, p.pat_name_sc as pat_name_sc, p.pat_name_en as pat_name_en,  "
            Case 1
                SQL &= " convert(AES_DECRYPT(p.pat_name_tc,'" & QuoteSqlText(psencrypt_key) & "'),char) as pat_name_tc, "
                SQL &= " convert(AES_DECRYPT(p.pat_name_sc,'" & QuoteSqlText(psencrypt_key) & "'),char) as pat_name_sc, "
                SQL &= " convert(AES_DECRYPT(p.pat_name_en,'" & QuoteSqlText(psencrypt_key) & "'),char) as pat_name_en, "
        End Select
        SQL &= " p.pat_sex, "
        SQL &= " p.pat_tel_1, "
        SQL &= " p.pat_dob, "
        ' Patients with no qualifying registration get no rc row, so ifnull turns the missing
        ' count into 0.
        SQL &= " ifnull(rc.pat_consult_count, 0) AS pat_consult_count, "
        SQL &= " p.pat_g6pd, "
        SQL &= " p.pat_pg, "
        SQL &= " p.pat_pg_time, "
        SQL &= " p.pat_med_hist,"
        SQL &= " p.payGrp_id, "
        SQL &= " p.pat_blood, "
        SQL &= " convert(AES_DECRYPT(p.pat_hkid,'" & QuoteSqlText(psencrypt_key) & "'),char) as pat_hkid, "

        SQL &= " pg.payGrp_item_name_tc AS payGrp_item_name_tc, "
        SQL &= " pg.payGrp_item_name_sc AS payGrp_item_name_sc, "
        SQL &= " pg.payGrp_item_name_en AS payGrp_item_name_en "
        SQL &= " FROM patient p LEFT JOIN payment_group pg ON p.payGrp_id = pg.payGrp_id"
        ' Counts a patient's registrations with regStatus_id of 5 or more and reg_status 1,
        ' aggregated per patient before the join so each patient row meets at most one count row.
        SQL &= " LEFT JOIN (select pat_id, count(pat_id) as pat_consult_count from registration where regStatus_id >= 5 AND reg_status = 1 GROUP BY pat_id) AS rc ON p.pat_id = rc.pat_id"
        SQL &= " WHERE p.pat_id = '" & QuoteSqlText(psPatNo) & "'"
        ' Collapses the result to one row per patient id.
        SQL &= " GROUP BY p.pat_id"

        Return SQL
    End Function

    '#6569
    Public Function frmConsultation_GetPregnantInfo(ByVal psPatNo As String) As String
        ' Returns all pregnancy rows for the patient, with the id quoted the same way as
        ' elsewhere.
        SQL = "SELECT * FROM pregnant WHERE pat_id = '" & QuoteSqlText(psPatNo) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Escapes text for a single-quoted SQL literal: doubles each single quote, and on type 1 also
    ''' doubles each backslash, since MySQL reads backslash as an escape by default. E.g. a'b\c
    ''' becomes a''b\c on type 0 and a''b\\c on type 1. Neither replacement adds the other's
    ''' character, so their order does not matter.
    ''' </summary>
    Private Function QuoteSqlText(ByVal sValue As String) As String
        Dim sResult As String = Replace(sValue, "'", "''")
        If type = 1 Then
            sResult = Replace(sResult, "\", "\\")
        End If
        Return sResult
    End Function

End Class
