Partial Public Class clsSQL

#Region "CMP Pres"
    ''' <summary>
    ''' Builds the query for every formula detail row that belongs to one staff member's formula
    ''' groups. Comma joins chain group to formula to detail, so a detail is returned only if both
    ''' its formula and its group exist. Apostrophes in sStaffNo are doubled before it is quoted.
    ''' Rows are sorted by formula order alone, so the details inside one formula keep whatever
    ''' order the database gives.
    ''' </summary>
    Function CMPPresFormulaDtl(sStaffNo As String) As String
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

        ' The combo flag becomes a label in the current language: 0 gives the single label and any
        ' other value the combo label. A language other than tc, sc or en falls back to the tc
        ' labels. The three single labels written here are exactly the texts SaveCMPFormulaDetail
        ' maps back to 0.
        Select Case msLang
            Case "tc"
                SQL &= " if(cfd.cmpFormulaDtl_combo = 0 , '單', '複') AS cmpFormulaDtl_combo_txt, "
            Case "sc"
                SQL &= " if(cfd.cmpFormulaDtl_combo = 0 , '单', '复') AS cmpFormulaDtl_combo_txt, "
            Case "en"
                SQL &= " if(cfd.cmpFormulaDtl_combo = 0 , 'Single', 'Combo') AS cmpFormulaDtl_combo_txt, "
            Case Else
                SQL &= " if(cfd.cmpFormulaDtl_combo = 0 , '單', '複') AS cmpFormulaDtl_combo_txt, "
        End Select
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
        SQL &= " cfd.cmpFormulaDtl_dispense, "
        SQL &= " cfd.create_by, cfd.create_dt, cfd.update_by, cfd.update_dt "
        SQL &= " FROM cmp_formula_detail cfd, cmp_formula cf, cmp_formula_group cfg"
        SQL &= " WHERE cfg.staff_id = '" & Replace(sStaffNo, "'", "''") & "' "
        SQL &= " AND cf.cmpFormulaGrp_id = cfg.cmpFormulaGrp_id "
        SQL &= " AND cfd.cmpFormula_id = cf.cmpFormula_id "
        SQL &= " ORDER BY cf.cmpFormula_order"
        Return SQL
    End Function
    ''' <summary>
    ''' Returns one row with the highest group id across all staff together. An empty table yields
    ''' that single row holding NULL.
    ''' </summary>
    Function CMPMAXPresFormulaGroup() As String
        SQL = "SELECT MAX(cfg.cmpFormulaGrp_id) as max_cmpFormulaGrp_id "
        SQL &= " FROM cmp_formula_group cfg "
        Return SQL
    End Function

    Function CMPMAXPresFormulaList() As String
        SQL = "SELECT MAX(cf.cmpFormula_id) AS max_cmpFormula_id"
        SQL &= " FROM cmp_formula cf "
        Return SQL
    End Function
#End Region

    ''' <summary>
    ''' Builds the detail query for one formula id with the same columns as CMPPresFormulaDtl. It
    ''' has no group join and no localized combo label, so the caller gets only the raw combo flag.
    ''' </summary>
    Public Function GetPresDetail(cmpFormulaID As String) As String
        SQL = "SELECT cfd.cmpFormula_id, "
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
        SQL &= " cfd.cmpFormulaDtl_dispense, "
        SQL &= " cfd.create_by, cfd.create_dt, cfd.update_by, cfd.update_dt "
        SQL &= " FROM cmp_formula_detail cfd"
        SQL &= " WHERE cfd.cmpFormula_id = '" & Replace(cmpFormulaID, "'", "''") & "' "
        SQL &= " and cfd.herb_id "
        Return SQL
    End Function
    ''' <summary>
    ''' Builds the herb picker query: herbs with the active status, their stock at the dispensing
    ''' location, their function name in the current language and how often this staff member has
    ''' used each one. iItemOrder chooses the ORDER BY, and values outside 0 to 4 add none. For the
    ''' English UI the name column gets a suffix, so sorting uses herb_name_en_lt or
    ''' herb_name_en_py.
    ''' </summary>
    Public Function RefreshItemDetail(ByVal iItemOrder As Integer, ByVal iSequence As Integer, ByVal sStaffNo As String, ByVal psItemEngName As String) As String
        Dim sSort As String = ""
        Dim sOrderType As String = ""
        ' Any value other than py, in any letter case, becomes lt, so only these two name suffixes
        ' can ever be appended.
        psItemEngName = If(String.Equals(psItemEngName, "py", StringComparison.OrdinalIgnoreCase), "py", "lt")
        ' Example: msLang en, psItemEngName PY and iItemOrder 4 give " ORDER BY herb_pinyin ,
        ' herb_name_en_py ". In cases 3 and 4 sOrderType is still empty when it is used, so those
        ' columns sort in the default direction.
        Select Case iItemOrder
            Case 3
                sSort = " ORDER BY " & _
                        " herb_stk_no " & sOrderType & ", " & _
                        "herb_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "") & " "
            Case 4
                sSort = " ORDER BY herb_pinyin " & sOrderType & ", herb_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "") & " "
            ' Sorts by usage count, then name, then stock number ascending. The count is the
            ' computed cmpHerbFreq_count column, where herbs this staff member never used read 0.
            Case 0
                sOrderType = "asc"
                sSort = " ORDER BY cmpHerbFreq_count, " & _
                        " herb_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "") & _
                        ",herb_stk_no " & sOrderType
            Case 1
                sOrderType = "asc"
                sSort = " ORDER BY herb_combo " & sOrderType & ", herb_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "") & ", herb_stk_no"
            ' Sorts descending on a computed key that is 2 for combo herbs and 1 for single ones,
            ' so combo herbs come first, then by name and stock number. The combo flag is -1 under
            ' type 0 and 1 under type 1. Any other type leaves sSort empty.
            Case 2
                sOrderType = "desc"
                Select Case type
                    Case 0
                        sSort = " ORDER BY iif(h.herb_combo = -1, 2, 1) " & sOrderType & ", herb_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "") & ", herb_stk_no "
                    Case 1
                        sSort = " ORDER BY if(h.herb_combo = 1, 2, 1) " & sOrderType & ", herb_name_" & msLang & IIf(msLang = "en", "_" & psItemEngName, "") & ", herb_stk_no "
                End Select
        End Select


        SQL = "SELECT  h.herb_id, "
        ' Only the first character of the current-language brand is kept as herb_brand, while
        ' herb_brand_long further down carries the full text. Type 0 uses mid/iif and type 1 uses
        ' substring/if. Any other type value omits these columns.
        Select Case type
            Case 0
                SQL &= " mid(h.herb_brand_" & msLang & ",1,1) as herb_brand , "
            Case 1
                SQL &= " substring(h.herb_brand_" & msLang & ",1,1) as herb_brand , "
        End Select
        SQL &= " h.herb_name_tc as herb_name_tc, "
        SQL &= " h.herb_name_sc as herb_name_sc, "
        SQL &= " h.herb_name_en_lt as herb_name_en_lt, "
        SQL &= " h.herb_name_en_py as herb_name_en_py, "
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
        SQL &= " f.func_name_" & msLang & " AS func_name, "
        SQL &= " h.herb_type, "
        Select Case type
            Case 0
                SQL &= " iif(h.herb_combo = True, '複', '單') as herb_combo , "
                SQL &= " iif(h.herb_combo = True, 2, 1) as chk_herb_combo , "
            Case 1
                SQL &= " if(h.herb_combo = True, '複', '單') as herb_combo , "
                SQL &= " if(h.herb_combo = True, 2, 1) as chk_herb_combo , "
        End Select

        SQL &= " h.herb_brand_" & msLang & " as herb_brand_long, "
        SQL &= " h.herb_brand_tc as herb_brand_tc, "
        SQL &= " h.herb_brand_sc as herb_brand_sc, "
        SQL &= " h.herb_brand_en as herb_brand_en, "
        SQL &= " h.herb_remark, "
        SQL &= " h.herb_weight, "
        SQL &= " h.herb_disp_cost, "
        SQL &= " h.herb_exp_day_cost, "
        ' A herb with no frequency row gets NULL from the left join, which fails both tests and
        ' becomes 0. A stored count, even 0, passes IS NOT NULL and is returned unchanged.
        Select Case type
            Case 0
                SQL &= " iif(chf.cmpHerbFreq_count > 0  or  chf.cmpHerbFreq_count is not null , chf.cmpHerbFreq_count, 0) as cmpHerbFreq_count "
            Case 1
                SQL &= " if(chf.cmpHerbFreq_count > 0  or  chf.cmpHerbFreq_count is not null , chf.cmpHerbFreq_count, 0) as cmpHerbFreq_count "
        End Select
        ' Each left join filters its right side in a subquery first: frequency by staff, stock by
        ' location. Herbs with no matching row are therefore still listed, with NULL columns.
        ' sDispLocationID is inserted unquoted.
        SQL &= " FROM (((herb h LEFT JOIN " & _
               " (SELECT * FROM cmp_herb_frequency WHERE staff_id =  '" & Replace(sStaffNo, "'", "''") & "') chf ON chf.herb_id = h.herb_id) "
        SQL &= " LEFT JOIN function f ON h.func_id = f.func_id) "
        SQL &= " LEFT JOIN (SELECT * FROM current_stock WHERE location_id = " & sDispLocationID & ") cs ON cs.herb_id = h.herb_id) "
        SQL &= " WHERE "
        ' The active status value is -1 when type is 0 and 1 for any other type.
        If type = 0 Then
            SQL &= " h.herb_status = -1 "
        Else
            SQL &= " h.herb_status = 1 "
        End If
        SQL &= sSort
        Return SQL
    End Function
    ''' <summary>
    ''' Lists each distinct current-language brand once, highest first, and skips herbs whose tc
    ''' brand equals the fixed literal.
    ''' </summary>
    Function GetItemBrand() As String
        SQL = "SELECT "
        SQL &= "herb_brand_" & msLang & " AS herb_brand "
        SQL &= " FROM herb "
        SQL &= " WHERE herb_brand_tc <> '農本方' "
        SQL &= " GROUP BY herb_brand "
        SQL &= " ORDER BY herb_brand desc"
        Return SQL
    End Function
    ''' <summary>
    ''' Lists each distinct current-language prescription unit, highest first, and leaves out herbs
    ''' whose tc unit matches either of the two fixed literals.
    ''' </summary>
    Function GetItemUnit() As String
        SQL = "SELECT "
        SQL &= "herb_pres_unit_" & msLang & " AS herb_pres_unit "
        SQL &= " FROM herb "
        SQL &= " WHERE herb_pres_unit_tc <> '錢' AND herb_pres_unit_tc <> '克' "
        SQL &= " GROUP BY herb_pres_unit "
        SQL &= " ORDER BY herb_pres_unit desc"
        Return SQL
    End Function
    ''' <summary>
    ''' Acupoint templates have three levels: group, acupoint and detail. This query returns one
    ''' staff member's groups in their stored order.
    ''' </summary>
    Function AcupGroup(sStaffNo As String) As String
        SQL = "SELECT  cag.cmpAcupGrp_id, cag.staff_id, cag.cmpAcupGrp_name, cag.cmpAcupGrp_order, "
        SQL &= " cag.create_by, cag.create_dt, cag.update_by, cag.update_dt "
        SQL &= " FROM cmp_acupoint_group cag "
        SQL &= " WHERE cag.staff_id = '" & Replace(sStaffNo, "'", "''") & "'"
        SQL &= " ORDER BY cag.cmpAcupGrp_order"
        Return SQL
    End Function
    ''' <summary>
    ''' Returns every acupoint in any of the staff member's groups, sorted by acupoint order across
    ''' all groups, so acupoints of different groups come back interleaved.
    ''' </summary>
    Function AcupList(sStaffNo As String) As String
        SQL = "SELECT ca.cmpAcup_id, ca.cmpAcupGrp_id, ca.cmpAcup_name, ca.cmpAcup_stk_no, ca.cmpAcup_pinyin, ca.cmpAcup_remark, ca.cmpAcup_order, "
        SQL &= " ca.create_by, ca.create_dt, ca.update_by, ca.update_dt "
        SQL &= " FROM cmp_acupoint ca, cmp_acupoint_group cag"
        SQL &= " WHERE cag.staff_id = '" & Replace(sStaffNo, "'", "''") & "' "
        SQL &= " AND ca.cmpAcupGrp_id = cag.cmpAcupGrp_id "
        SQL &= " ORDER BY ca.cmpAcup_order"
        Return SQL
    End Function
    ''' <summary>
    ''' Walks detail to acupoint to group to return the details of all the staff member's acupoints.
    ''' It returns every language column of the group and main names, unlike GetAcupDetail, which
    ''' keeps only the current language.
    ''' </summary>
    Function AcupDtl(sStaffNo As String) As String
        SQL = "SELECT "
        SQL &= "cad.cmpAcup_id, "
        SQL &= "cad.cmpAcupDtl_id, "
        SQL &= "cad.cmpAcupDtl_grp_id, "
        SQL &= "cad.cmpAcupDtl_main_id, "
        SQL &= "cad.cmpAcupDtl_grp_tc AS cmpAcupDtl_grp_tc, "
        SQL &= "cad.cmpAcupDtl_grp_sc AS cmpAcupDtl_grp_sc, "
        SQL &= "cad.cmpAcupDtl_grp_en AS cmpAcupDtl_grp_en, "
        SQL &= "cad.cmpAcupDtl_main_tc AS cmpAcupDtl_main_tc, "
        SQL &= "cad.cmpAcupDtl_main_sc AS cmpAcupDtl_main_sc, "
        SQL &= "cad.cmpAcupDtl_main_en AS cmpAcupDtl_main_en, "
        SQL &= "cad.cmpAcupDtl_order, "
        SQL &= "cad.create_by, "
        SQL &= "cad.create_dt, "
        SQL &= "cad.update_by, "
        SQL &= "cad.update_dt "
        SQL &= " FROM cmp_acupoint_detail cad, cmp_acupoint ca, cmp_acupoint_group cag"
        SQL &= " WHERE cag.staff_id = '" & Replace(sStaffNo, "'", "''") & "' "
        SQL &= " AND ca.cmpAcupGrp_id = cag.cmpAcupGrp_id "
        SQL &= " AND cad.cmpAcup_id = ca.cmpAcup_id "
        SQL &= " ORDER BY cad.cmpAcupDtl_order"
        Return SQL
    End Function
    ''' <summary>
    ''' Returns the highest acupoint group id over all staff as a single row, which is NULL when the
    ''' table is empty.
    ''' </summary>
    Function MAXAcupGroup() As String
        SQL = "SELECT MAX(cfg.cmpAcupGrp_id) as max_cmpAcupGrp_id "
        SQL &= " FROM cmp_acupoint_group cfg "
        Return SQL
    End Function
    Function MAXAcupList() As String
        SQL = "SELECT MAX(cf.cmpAcup_id) AS max_cmpAcup_id"
        SQL &= " FROM cmp_acupoint cf "
        Return SQL
    End Function
    Function GetAcupGroup() As String
        SQL = "SELECT ag.acupGrp_id,"
        SQL &= " ag.acupGrp_name_" & msLang & " AS acupGrp_name, "
        SQL &= " ag.acupGrp_order "
        SQL &= " FROM acupoint_group ag "
        SQL &= " ORDER BY ag.acupGrp_order "
        Return SQL
    End Function
    ''' <summary>
    ''' Reads every master acupoint with its group id and current-language name, with no filter and
    ''' no ORDER BY.
    ''' </summary>
    Function GetAcupMain() As String
        SQL = "SELECT am.acupMain_id, "
        SQL &= " am.acupGrp_id, "
        SQL &= " am.acupMain_name_" & msLang & " AS acupMain_name, "
        SQL &= " am.acupMain_stk_no, "
        SQL &= " am.acupMain_pinyin, "
        SQL &= " am.acupMain_order "
        SQL &= " FROM acupoint_main am"
        Return SQL
    End Function
    ''' <summary>
    ''' Returns the detail rows of one acupoint template sorted by detail order. Group and main
    ''' names are reduced to the current language under fixed aliases, and apostrophes in the id are
    ''' doubled.
    ''' </summary>
    Function GetAcupDetail(cmpAcupID As String) As String

        SQL = "SELECT "
        SQL &= "cad.cmpAcup_id, "
        SQL &= "cad.cmpAcupDtl_id, "
        SQL &= "cad.cmpAcupDtl_grp_id, "
        SQL &= "cad.cmpAcupDtl_main_id, "
        SQL &= "cad.cmpAcupDtl_grp_" & msLang & " AS cmpAcupDtl_grp, "
        SQL &= "cad.cmpAcupDtl_main_" & msLang & " AS cmpAcupDtl_main, "
        SQL &= "cad.cmpAcupDtl_order, "
        SQL &= "cad.create_by, "
        SQL &= "cad.create_dt, "
        SQL &= "cad.update_by, "
        SQL &= "cad.update_dt "
        SQL &= " FROM cmp_acupoint_detail cad "
        SQL &= " WHERE  cad.cmpAcup_id = '" & Replace(cmpAcupID, "'", "''") & "' "
        SQL &= " ORDER BY cad.cmpAcupDtl_order"
        Return SQL
    End Function

End Class
