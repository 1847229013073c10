' Job 11: herbs and stock on hand.
Public Class HerbStockTests

    <Fact>
    Public Sub InsertHerbComboDetailStoresBothUnitScripts()
        Dim dt As New DataTable()
        For Each sCol As String In {"combo_id", "herbComboDtl_type", "herbComboDtl_herb_id", "herbComboDtl_herb_name_tc", "herbComboDtl_herb_name_sc",
                                    "herbComboDtl_herb_name_en_lt", "herbComboDtl_herb_name_en_py", "herbComboDtl_herb_pinyin", "herbComboDtl_herb_brand_tc",
                                    "herbComboDtl_herb_brand_sc", "herbComboDtl_herb_brand_en", "herbComboDtl_herb_amt", "herbComboDtl_herb_unit_tc",
                                    "herbComboDtl_herb_unit_sc", "herbComboDtl_herb_unit_en"}
            dt.Columns.Add(sCol)
        Next
        dt.Rows.Add("3", "1", "H-0009", "黃芪", "黄芪", "Astragali", "Huangqi", "huang qi", "甲", "甲", "A", "2", "克", "克", "g")
        Dim sSQL As String = NewSQL(1).insertHerbComboDetail(dt.Rows(0), "H-0001", False, "5", "錢", "mace", "amy")
        Assert.StartsWith("INSERT INTO herb_combo_detail (herb_id, combo_id, herbComboDtl_type, herbComboDtl_combo_amt, herbComboDtl_combo_unit_tc, herbComboDtl_combo_unit_sc, herbComboDtl_combo_unit_en, ", sSQL)
        Assert.Contains("'H-0001', '3', 1, '5', '錢', '钱', 'mace', 'H-0009', '黃芪', '黄芪', 'Astragali', ", sSQL)
    End Sub

    <Fact>
    Public Sub HerbRecoverySelectsOneNameColumn()
        Dim sChinese As String = NewSQL(1, "sc").fetchHerbRecovery("'H-1'", False, "lt")
        Assert.Contains("h.herb_id AS o_herb_id, herb_name_sc AS o_herb_chi_name, currentStk_herb_stk", sChinese)
        Dim sEnglish As String = NewSQL(1, "en").fetchHerbRecovery("'H-1'", False, "py")
        Assert.Contains("h.herb_id AS o_herb_id, herb_name_en_py AS o_herb_chi_name, currentStk_herb_stk", sEnglish)
    End Sub

End Class
