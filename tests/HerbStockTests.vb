' Job 11: herbs and stock on hand.
Public Class HerbStockTests

    Private Const HerbColumns As String = "herb_id, herb_name_tc, herb_name_sc, herb_name_en_lt, herb_name_en_py, herb_pinyin, herb_stk_no, herb_type, herb_brand_tc, herb_brand_sc, herb_brand_en, herb_barcode, func_id, herb_combo, herb_ratio, herb_remark, herb_pres_unit_tc, herb_pres_unit_sc, herb_pres_unit_en, herb_stk_unit_tc, herb_stk_unit_sc, herb_stk_unit_en, herb_weight, herb_def_val, herb_safe_val, herb_min_stk, herb_max_stk, herb_cost, herb_disp_cost, herb_exp, herb_exp_day_cost, herb_exp_max_unit, herb_exp_unit_cost, herb_tax_excluded, herb_status, herb_regcode"

    <Fact>
    Public Sub HerbStockJob()
        ' The builder's first argument selects the SQL dialect: 1 gives MySQL-style text (NOW(),
        ' DATE_FORMAT, AES_ENCRYPT), while 0 gives Access-style text. The fourth argument, 5, is
        ' the location_id that the stock statements below fall back to.
        Dim cSQL As clsSQL = NewSQL(1, "tc", "2", "5")
        ' Each column of the row holds its own name as its value, so the assertions can show where
        ' each column lands and whether it is quoted.
        Dim drHerb As DataRow = NamedRow(HerbColumns)
        ' The apostrophes in these three values check that text is escaped by doubling the quote,
        ' so O'黃芪 becomes 'O''黃芪'.
        drHerb("herb_name_tc") = "O'黃芪"
        drHerb("herb_stk_no") = "S'1"
        drHerb("herb_regcode") = "R'1"
        ' The insert writes the herb columns in the HerbColumns order and then appends the creator
        ' and updater with NOW() for both timestamps.
        Dim sInsert As String = cSQL.insertHerb(drHerb, "amy")
        Assert.StartsWith("INSERT INTO herb (" & HerbColumns & ", create_by, create_dt, update_by, update_dt) VALUES (", sInsert)
        ' herb_type, herb_combo, herb_exp and herb_status are written bare, without quotes, while
        ' every other herb column is quoted.
        Assert.Contains("VALUES ('herb_id', 'O''黃芪', 'herb_name_sc', 'herb_name_en_lt', 'herb_name_en_py', 'herb_pinyin', 'S''1', herb_type, 'herb_brand_tc', ", sInsert)
        Assert.Contains("'func_id', herb_combo, 'herb_ratio', ", sInsert)
        Assert.EndsWith("'herb_disp_cost', herb_exp, 'herb_exp_day_cost', 'herb_exp_max_unit', 'herb_exp_unit_cost', 'herb_tax_excluded', herb_status, 'R''1', 'amy', NOW(), 'amy', NOW() )", sInsert)

        ' The update sets every herb column except herb_id, stamps only the updater, and keys the
        ' WHERE clause on herb_id.
        Dim sUpdate As String = cSQL.updateHerb(drHerb, "bob")
        Assert.StartsWith("UPDATE herb SET herb_name_tc = 'O''黃芪', herb_name_sc = 'herb_name_sc', ", sUpdate)
        ' Unlike the insert, the update writes herb_tax_excluded bare.
        Assert.Contains("herb_exp_max_unit = 'herb_exp_max_unit', herb_exp_unit_cost = 'herb_exp_unit_cost', herb_tax_excluded = herb_tax_excluded, ", sUpdate)
        Assert.EndsWith("update_by = 'bob', update_dt = NOW() WHERE herb_id = 'herb_id'", sUpdate)

        ' With this settings table the query gains a computed minimum stock: 30 for herb_type 1
        ' and 60 for any other type. Called without the table, the column is left out.
        Dim dtSetting As DataTable = View("genSet_name, genSet_val", {"inv_autocal_granule_minstk", "30"}, {"inv_autocal_herbal_minstk", "60"}).Table
        Dim sInventory As String = cSQL.fetchInventoryHerb("lt", dtSetting)
        Assert.Contains("herb_status , if(herb_type = 1,30, 60) as autocal_minstk FROM herb AS h ", sInventory)
        Assert.Contains("cs.location_id = 5 AND herb_status = 1 ", sInventory)
        Assert.DoesNotContain("autocal_minstk", cSQL.fetchInventoryHerb("lt"))
        ' The id list is split on commas, surrounding quotes are stripped and each id is
        ' re-escaped, so 'H-1',H'2 becomes ('H-1','H''2').
        Assert.EndsWith("WHERE h.herb_id IN ('H-1','H''2')", cSQL.fetchHerbRecovery("'H-1',H'2", False, "lt"))
        ' An empty id list with True lists inactive herbs instead of filtering by id.
        Assert.EndsWith("WHERE herb_status = false", cSQL.fetchHerbRecovery("", True, "lt"))
        ' With only an id, the stock starts at '0' at the builder's location 5. A second argument
        ' replaces the location.
        Assert.Equal("INSERT INTO current_stock (herb_id, currentStk_herb_stk, location_id) VALUES ('H-1', '0', '5')", cSQL.insertCurrentStock("H-1"))
        Assert.Equal("INSERT INTO current_stock (herb_id, currentStk_herb_stk, location_id) VALUES ('H-1', '0', '7')", cSQL.insertCurrentStock("H-1", "7"))
        ' The DataRow overload trims herb_id, so " H-2 " is written as 'H-2'. Its result is not
        ' typed as a string, so it goes through CStr.
        Assert.Equal("INSERT INTO current_stock (herb_id, currentStk_herb_stk, location_id) VALUES ('H-2', '12.5', '3')",
                     CStr(cSQL.insertCurrentStock(Row("herb_id", " H-2 ", "currentStk_herb_stk", "12.5", "location_id", "3"))))
        ' The quantity is added to the current stock, so a negative value such as -2.5 lowers it.
        ' The location is written bare.
        Assert.Equal("UPDATE current_stock SET currentStk_herb_stk = currentStk_herb_stk + -2.5 WHERE herb_id = 'H-1' AND location_id = 5", cSQL.updateStock("H-1", "-2.5"))
    End Sub

    <Fact>
    Public Sub UpdateHerbLeavesExpensiveUnitsOutForAccess()
        ' With herb_exp_max_unit and herb_exp_unit_cost removed from the row, the update leaves
        ' both out, and herb_exp_day_cost is followed directly by herb_tax_excluded.
        Dim sUpdate As String = NewSQL(0).updateHerb(NamedRow(HerbColumns.Replace(" herb_exp_max_unit, herb_exp_unit_cost,", "")), "bob")
        Assert.Contains("herb_exp_day_cost = 'herb_exp_day_cost', herb_tax_excluded = herb_tax_excluded, ", sUpdate)
    End Sub

    <Fact>
    Public Sub InsertHerbComboDetailStoresBothUnitScripts()
        Dim drCombo As DataRow = Row("combo_id", "3", "herbComboDtl_type", "1", "herbComboDtl_herb_id", "H-0009", "herbComboDtl_herb_name_tc", "黃芪", "herbComboDtl_herb_name_sc", "黄芪",
                                     "herbComboDtl_herb_name_en_lt", "Astragali", "herbComboDtl_herb_name_en_py", "Huangqi", "herbComboDtl_herb_pinyin", "huang qi",
                                     "herbComboDtl_herb_brand_tc", "甲", "herbComboDtl_herb_brand_sc", "甲", "herbComboDtl_herb_brand_en", "A", "herbComboDtl_herb_amt", "2",
                                     "herbComboDtl_herb_unit_tc", "克", "herbComboDtl_herb_unit_sc", "克", "herbComboDtl_herb_unit_en", "g")
        ' Only the traditional and English combo units are passed in. The assertion shows the
        ' simplified column receiving '钱', converted from '錢'.
        Dim sSQL As String = NewSQL(1).insertHerbComboDetail(drCombo, "H-0001", False, "5", "錢", "mace", "amy")
        Assert.StartsWith("INSERT INTO herb_combo_detail (herb_id, combo_id, herbComboDtl_type, herbComboDtl_combo_amt, herbComboDtl_combo_unit_tc, herbComboDtl_combo_unit_sc, herbComboDtl_combo_unit_en, ", sSQL)
        Assert.Contains("'H-0001', '3', 1, '5', '錢', '钱', 'mace', 'H-0009', '黃芪', '黄芪', 'Astragali', ", sSQL)
        ' The row's detail unit columns are copied as given, and the creator and updater are both
        ' stamped with NOW().
        Assert.EndsWith("'2', '克', '克', 'g', '1', 'amy', NOW(), 'amy', NOW() )", sSQL)
    End Sub

    <Fact>
    Public Sub HerbRecoverySelectsOneNameColumn()
        ' The name column follows the builder's language, with the English variant picked by the
        ' third argument, but it is always aliased o_herb_chi_name.
        Dim sChinese As String = NewSQL(1, "sc").fetchHerbRecovery("'H-1'", False, "lt")
        Assert.Contains("h.herb_id AS o_herb_id, herb_name_sc AS o_herb_chi_name, currentStk_herb_stk", sChinese)
        Dim sEnglish As String = NewSQL(1, "en").fetchHerbRecovery("'H-1'", False, "py")
        Assert.Contains("h.herb_id AS o_herb_id, herb_name_en_py AS o_herb_chi_name, currentStk_herb_stk", sEnglish)
    End Sub

    <Fact>
    Public Sub UsageHistorySumsEachTypeOverItsOwnMonths()
        ' Each herb type gets its own look-back: 14 months for type 1 and 3 months for type 0.
        Dim dtSetting As DataTable = View("genSet_name, genSet_val", {"inv_autocal_granule_month", "14"}, {"inv_autocal_herbal_month", "3"}).Table
        Dim sUsage As String = NewSQL(1).fetchUsageHistory(dtSetting)
        ' Both ranges end at last month, so the current partial month is never summed. Run in any
        ' month, type 1 covers the 14th through the 1st month back.
        Dim sLast As String = Now.AddMonths(-1).ToString("yyyyMM")
        Assert.Contains(" AND herb_type = 1  AND DATE_FORMAT(reg_start_time, '%Y%m') BETWEEN '" & Now.AddMonths(-14).ToString("yyyyMM") & "' AND '" & sLast & "'  GROUP BY ", sUsage)
        Assert.Contains(" UNION SELECT h.herb_id, ", sUsage)
        Assert.Contains(" AND herb_type = 0  AND DATE_FORMAT(reg_start_time, '%Y%m') BETWEEN '" & Now.AddMonths(-3).ToString("yyyyMM") & "' AND '" & sLast & "'  GROUP BY ", sUsage)
        ' The usage query contains no conversion over the prescription's unit.
        Assert.DoesNotContain("IF(pd.presDtl_unit_tc", sUsage)
    End Sub

End Class
