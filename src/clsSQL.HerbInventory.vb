Partial Public Class clsSQL

    ''' <summary>
    ''' Lists herbs whose status is 1, with their stock at sDispLocationID, sorted by brand and then
    ''' id. psItemEngName is not used. When general settings are passed in, an extra autocal_minstk
    ''' column is added.
    ''' </summary>
    Public Function fetchInventoryHerb(psItemEngName As String, Optional pdtGenSetting As DataTable = Nothing) As String
        SQL = "SELECT "
        SQL += "h.herb_id, "
        SQL += "herb_name_tc AS herb_name_tc, "
        SQL += "herb_name_sc AS herb_name_sc, "
        SQL += "herb_name_en_lt AS herb_name_en_lt, "
        SQL += "herb_name_en_py AS herb_name_en_py, "
        SQL += "herb_pinyin, "
        SQL += "herb_stk_no, "
        SQL += "herb_barcode, "
        SQL += "herb_brand_tc AS herb_brand_tc, "
        SQL += "herb_brand_sc AS herb_brand_sc, "
        SQL += "herb_brand_en AS herb_brand_en, "
        SQL += "herb_type, "
        SQL += "herb_combo, "
        SQL += "herb_pres_unit_tc AS herb_pres_unit_tc, "
        SQL += "herb_pres_unit_sc AS herb_pres_unit_sc, "
        SQL += "herb_pres_unit_en AS herb_pres_unit_en, "
        SQL += "herb_stk_unit_tc As herb_stk_unit_tc, "
        SQL += "herb_stk_unit_sc As herb_stk_unit_sc, "
        SQL += "herb_stk_unit_en As herb_stk_unit_en, "
        SQL += "herb_weight, "
        SQL += "herb_min_stk, "
        SQL += "herb_max_stk, "
        SQL += "herb_cost, "
        SQL += "currentStk_herb_stk, "
        SQL += "herb_status "
        If pdtGenSetting IsNot Nothing Then
            ' Each setting is found with DataTable.Select on genSet_name, and the first match is
            ' used. If a setting is missing, (0) throws IndexOutOfRangeException. The values are
            ' pasted in as SQL text. For example, granule 5 and herbal 10 give if(herb_type = 1,5,
            ' 10), so type 1 rows get 5 and all others get 10.
            SQL += ", if(herb_type = 1," & pdtGenSetting.Select("genSet_name = 'inv_autocal_granule_minstk'")(0)("genSet_val") & ", " & pdtGenSetting.Select("genSet_name = 'inv_autocal_herbal_minstk'")(0)("genSet_val") & ") as autocal_minstk "
        End If
        ' The cs.location_id test in the WHERE removes herbs that have no current_stock row at
        ' that location. So although this is a LEFT JOIN, only herbs with stock rows are returned.
        SQL += "FROM herb AS h LEFT JOIN current_stock AS cs ON h.herb_id = cs.herb_id "
        SQL += "WHERE "
        ' A row is dropped only when herb_type is 0 and herb_combo is true together.
        ' fetchUsageHistory excludes the same set of herbs.
        SQL += "( herb_type <> 0 OR herb_combo <> true ) AND "
        SQL += "cs.location_id = " + sDispLocationID + " AND herb_status = 1 "
        SQL += "ORDER BY herb_brand_en, herb_brand_tc, herb_brand_sc, h.herb_id"
        Return SQL
    End Function

    ''' <summary>
    ''' Adds up prescribed quantities per herb and unit over two month windows read from the
    ''' settings. pdtGenSetting is optional, but it is read straight away, so passing Nothing throws
    ''' NullReferenceException.
    ''' </summary>
    Public Function fetchUsageHistory(Optional pdtGenSetting As DataTable = Nothing) As String
        Dim iGranuleMonth As Integer = pdtGenSetting.Select("genSet_name = 'inv_autocal_granule_month'")(0)("genSet_val")
        Dim iHerbalMonth As Integer = pdtGenSetting.Select("genSet_name = 'inv_autocal_herbal_month'")(0)("genSet_val")
        ' Each window runs from N months back through last month, compared as yyyyMM strings,
        ' which sort in date order. For example, with N = 3 and the current month June, March
        ' through May is counted and June is not. With N = 0 the start falls after the end, so
        ' BETWEEN matches nothing.
        Dim granulestart As Date = Now.AddMonths(-iGranuleMonth)
        Dim granuleend As Date = Now.AddMonths(-1)
        Dim herbalstart As Date = Now.AddMonths(-iHerbalMonth)
        Dim herbalend As Date = Now.AddMonths(-1)

        Dim sGranuleDateCondition As String = " AND DATE_FORMAT(reg_start_time, '%Y%m') BETWEEN '" & granulestart.ToString("yyyyMM") & "' AND '" & granuleend.ToString("yyyyMM") & "' "
        Dim sHerbalDateCondition As String = " AND DATE_FORMAT(reg_start_time, '%Y%m') BETWEEN '" & herbalstart.ToString("yyyyMM") & "' AND '" & herbalend.ToString("yyyyMM") & "' "

        SQL = "SELECT "
        SQL += "h.herb_id, "
        SQL += "h.herb_pres_unit_" + msLang + " AS herb_pres_unit, "
        SQL += "h.herb_ratio, "
        ' COALESCE turns herbs with no usage into 0. The unit falls back to the herb's own
        ' prescription unit, so every herb that is not excluded gets at least one row.
        SQL += "COALESCE(sum(pd.presDtl_qty),0) AS presDtl_qty, "
        SQL += "IF(pd.presDtl_unit is null, h.herb_pres_unit_" + msLang + ", pd.presDtl_unit) AS presDtl_unit "
        SQL += " FROM herb h"
        SQL += " LEFT JOIN "
        SQL += " (select ppd.herb_id,"
        SQL += " COALESCE(format(sum(ppd.presDtl_qty),2),0) as presDtl_qty, "
        SQL += " ppd.presDtl_unit_" + msLang + " AS presDtl_unit "
        SQL += " from registration r, prescription p , prescription_detail ppd, herb h  "
        ' The type filter limits this half's usage to herb_type 1 lines, which are paired with the
        ' granule window added next.
        SQL += " WHERE ppd.herb_id = h.herb_id AND p.pres_id = ppd.pres_id AND p.reg_id = r.reg_id AND herb_type = 1 "

        SQL += sGranuleDateCondition

        ' Grouping on unit gives one row per herb and unit, so a herb prescribed in two units
        ' comes back as two rows.
        SQL += " GROUP BY ppd.herb_id, presDtl_unit) pd "
        SQL += " ON h.herb_id = pd.herb_id  "
        ' The LEFT JOIN keeps every herb that is not excluded in both halves, whatever its type. A
        ' herb with no usage in either half gives two identical zero rows, which are collapsed
        ' into one.
        SQL += " WHERE h.herb_id NOT IN (SELECT herb_id FROM herb WHERE herb_type = 0 AND herb_combo = true) "
        SQL += " GROUP BY  h.herb_id, herb_pres_unit,presDtl_unit "

        ' UNION, not UNION ALL, is what removes those identical rows.
        SQL += " UNION "

        SQL += "SELECT "
        SQL += "h.herb_id, "
        SQL += "h.herb_pres_unit_" + msLang + " AS herb_pres_unit, "
        SQL += "h.herb_ratio, "
        SQL += "COALESCE(sum(pd.presDtl_qty),0) AS presDtl_qty, "
        SQL += "IF(pd.presDtl_unit is null, h.herb_pres_unit_" + msLang + ", pd.presDtl_unit) AS presDtl_unit "
        SQL += " FROM herb h"
        SQL += " LEFT JOIN "
        SQL += " (select ppd.herb_id,"
        SQL += " COALESCE(format(sum(ppd.presDtl_qty),2),0) as presDtl_qty, "
        SQL += " ppd.presDtl_unit_" + msLang + " AS presDtl_unit "
        SQL += " from registration r, prescription p , prescription_detail ppd, herb h  "
        ' This half counts only herb_type 0 lines, over the herbal window.
        SQL += " WHERE ppd.herb_id = h.herb_id AND p.pres_id = ppd.pres_id AND p.reg_id = r.reg_id AND herb_type = 0 "

        SQL += sHerbalDateCondition

        SQL += " GROUP BY ppd.herb_id, presDtl_unit) pd "
        SQL += " ON h.herb_id = pd.herb_id  "
        SQL += " WHERE h.herb_id NOT IN (SELECT herb_id FROM herb WHERE herb_type = 0 AND herb_combo = true) "
        SQL += " GROUP BY  h.herb_id, herb_pres_unit,presDtl_unit "

        Return SQL
    End Function

    ''' <summary>
    ''' Column names are built from psTableAbbr. For example, table stock_in with abbreviation stkIn
    ''' reads stkIn_progress_status where stkIn_id matches psID.
    ''' </summary>
    Public Function fetchProgress(psTableName As String, psTableAbbr As String, psID As String) As String
        SQL = "SELECT " + psTableAbbr + "_progress_status AS progress_status FROM " + psTableName + " WHERE " + psTableAbbr + "_id = '" + psID + "'"
        Return SQL
    End Function

    Public Function updateProgressStatus(psTableName As String, psTableAbbr As String, psID As String, pbStatus As Boolean) As String
        SQL = "UPDATE " + psTableName + " SET "
        ' Boolean.ToString gives True or False, which the database reads as a boolean literal.
        SQL += psTableAbbr + "_progress_status = " + pbStatus.ToString() + " "
        SQL += "WHERE " + psTableAbbr + "_id = '" + psID + "'"
        Return SQL
    End Function

    Public Function fetchID(psTableName As String, psTableAbbr As String, psID As String) As String
        ' Always returns one COUNTID row; a value of 0 means no row has that id.
        SQL = "SELECT COUNT(*) AS COUNTID FROM " + psTableName + " WHERE " + psTableAbbr + "_id = '" + psID + "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Adds psHerbQty to the stored stock inside the database, so a negative value lowers it. For
    ''' example, '-5' becomes currentStk_herb_stk + -5. Only the row at sDispLocationID changes.
    ''' </summary>
    Public Function updateStock(psHerbID As String, psHerbQty As String) As String
        SQL = "UPDATE current_stock SET "
        SQL += "currentStk_herb_stk = currentStk_herb_stk + " + psHerbQty + " "
        SQL += "WHERE herb_id = '" + psHerbID + "' AND " + "location_id = " + sDispLocationID
        Return SQL
    End Function

    ''' <summary>
    ''' Lists every herb whatever its status, ordered by id, with a localized single-or-combo label
    ''' and its function name.
    ''' </summary>
    Public Function fetchHerb() As String
        SQL = "SELECT "
        SQL += "herb_id, "
        SQL += "herb_name_tc, herb_name_sc, herb_name_en_lt, herb_name_en_py, "
        SQL += "herb_pinyin, "
        SQL += "herb_stk_no, "
        SQL += "herb_type, "

        Select Case msLang
            Case "tc"
                ' Type 0 spells the function IIF and any other type uses IF. An msLang other than
                ' tc, sc or en falls back to the tc labels.
                SQL += IIf(type = 0, "IIF", "IF") & "(herb_combo=false, '單', '複') as type, "
            Case "sc"
                SQL += IIf(type = 0, "IIF", "IF") & "(herb_combo=false, '单', '复') as type, "
            Case "en"
                SQL += IIf(type = 0, "IIF", "IF") & "(herb_combo=false, 'Single', 'Combo') as type, "
            Case Else
                SQL += IIf(type = 0, "IIF", "IF") & "(herb_combo=false, '單', '複') as type, "
        End Select

        SQL += "herb_brand_tc, herb_brand_sc, herb_brand_en, "
        SQL += "herb_barcode, "
        SQL += "h.func_id, "
        ' The function-name column follows msLang. The LEFT JOIN keeps herbs whose func_id has no
        ' match, and those get a NULL func_name.
        SQL += "func_name_" + msLang + " AS func_name, "
        SQL += "herb_combo, "
        SQL += "herb_ratio, "
        SQL += "herb_remark, "
        SQL += "herb_pres_unit_tc, herb_pres_unit_sc, herb_pres_unit_en, "
        SQL += "herb_stk_unit_tc, herb_stk_unit_sc, herb_stk_unit_en, "
        SQL += "herb_weight, "
        SQL += "herb_def_val, "
        SQL += "herb_safe_val, "
        SQL += "herb_min_stk, "
        SQL += "herb_max_stk, "
        SQL += "herb_cost, "
        SQL += "herb_disp_cost, "
        SQL += "herb_exp, "
        SQL += "herb_exp_day_cost, "
        SQL += "herb_exp_max_unit, "
        SQL += "herb_exp_unit_cost, "
        SQL += "herb_tax_excluded, "
        SQL += "herb_status ,"
        SQL += "herb_regcode "
        SQL += "FROM herb AS h LEFT JOIN function AS f ON h.func_id = f.func_id "
        SQL += "ORDER BY herb_id"

        Return SQL
    End Function

    ''' <summary>
    ''' Returns one combo herb's component rows in combo_id order.
    ''' </summary>
    Function fetchHerbCombeDetail(psHerbID As String) As String
        SQL = "SELECT "
        SQL += "herb_id, "
        SQL += "combo_id, "
        SQL += "herbComboDtl_type, "
        SQL += "herbComboDtl_combo_amt, "
        SQL += "herbComboDtl_combo_unit_tc, "
        SQL += "herbComboDtl_combo_unit_sc, "
        SQL += "herbComboDtl_combo_unit_en, "
        SQL += "herbComboDtl_herb_id, "
        SQL += "herbComboDtl_herb_name_tc, "
        SQL += "herbComboDtl_herb_name_sc, "
        SQL += "herbComboDtl_herb_name_en_lt, "
        SQL += "herbComboDtl_herb_name_en_py, "
        SQL += "herbComboDtl_herb_pinyin, "
        SQL += "herbComboDtl_herb_brand_tc, "
        SQL += "herbComboDtl_herb_brand_sc, "
        SQL += "herbComboDtl_herb_brand_en, "
        SQL += "herbComboDtl_herb_amt, "
        SQL += "herbComboDtl_herb_unit_tc, "
        SQL += "herbComboDtl_herb_unit_sc, "
        SQL += "herbComboDtl_herb_unit_en "
        SQL += "FROM herb_combo_detail "
        SQL += "WHERE herb_id = '" + psHerbID + "' "
        SQL += "ORDER BY herb_id, combo_id"
        Return SQL
    End Function

    ''' <summary>
    ''' Returns distinct brand triples. excludedHerbId removes that herb's own row, but its brand
    ''' still appears if another herb shares it.
    ''' </summary>
    Function fetchHerbBrand(Optional excludedHerbId As String = "") As String
        SQL = "SELECT DISTINCT herb_brand_tc, herb_brand_sc, herb_brand_en FROM herb"
        If excludedHerbId <> "" Then
            SQL += " WHERE herb_id <> '" + excludedHerbId + "'"
        End If
        Return SQL
    End Function

    Function fetchBrandAllLang() As String
        ' Leaves out one brand by its tc name and sorts by the msLang column.
        SQL = "SELECT DISTINCT herb_brand_tc, herb_brand_sc, herb_brand_en FROM herb WHERE herb_brand_tc <> '農本方' ORDER BY herb_brand_" + msLang
        Return SQL
    End Function

    Function fetchHerbUnitByType(type As String) As String
        ' The type parameter hides the class-level type here and is spliced into the column names.
        ' For example, "stk" reads herb_stk_unit_tc and the related columns. Rows whose tc unit is
        ' one of the three listed values are dropped.
        SQL = "SELECT DISTINCT herb_" + type + "_unit_tc AS herb_unit_tc, herb_" + type + "_unit_sc AS herb_unit_sc, herb_" + type + "_unit_en AS herb_unit_en FROM herb WHERE herb_" + type + "_unit_tc NOT IN ('克(濃)', '克', '錢') ORDER BY herb_unit_" + msLang
        Return SQL
    End Function

    ''' <summary>
    ''' Uses the same column splice as fetchHerbUnitByType, but has no unit filter and no sort.
    ''' </summary>
    Function fetchHerbUnit(type As String, Optional excludedHerbId As String = "")
        SQL = "SELECT DISTINCT herb_" + type + "_unit_tc, herb_" + type + "_unit_sc, herb_" + type + "_unit_en FROM herb"
        If excludedHerbId <> "" Then
            SQL += " WHERE herb_id <> '" + excludedHerbId + "'"
        End If
        Return SQL
    End Function

    Function fetchHerbPresUnit() As String
        SQL = "SELECT "
        SQL += "herb_pres_unit_tc, herb_pres_unit_sc, herb_pres_unit_en "
        SQL += "FROM "
        SQL += "herb "
        ' Grouping on the tc column alone gives one row for each tc unit.
        SQL += "GROUP BY herb_pres_unit_tc"
        Return SQL
    End Function

    Function fetchHerbPresEngUnit() As String
        SQL = "SELECT "
        SQL += "herb_pres_unit_en "
        SQL += "FROM "
        SQL += "herb "
        SQL += "GROUP BY herb_pres_unit_en"
        Return SQL
    End Function

    Function fetchHerbStkUnit(Optional pbByPara As Boolean = False, Optional psLang As String = "tc") As String
        SQL = "SELECT "
        ' Uses psLang when pbByPara is True and msLang otherwise. Grouping on the alias gives one
        ' row for each unit.
        SQL += "herb_stk_unit_" & IIf(pbByPara, psLang, msLang) & " AS herb_stk_unit "
        SQL += "FROM "
        SQL += "herb "
        SQL += "GROUP BY herb_stk_unit"
        Return SQL
    End Function

End Class
