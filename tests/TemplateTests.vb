' Job 7: consultation templates.
Public Class TemplateTests

    ''' <summary>
    ''' Each block checks one generator of the consultation-template job against the exact SQL text
    ''' it must emit; NewSQL builds the generator the block uses.
    ''' </summary>
    <Fact>
    Public Sub TemplateJob()
        Dim cSQL As clsSQL = NewSQL(1, "sc", "2")
        ' The expected text shows that insertDict1 doubles single quotes in row values ('風''寒',
        ' 'feng''an') and takes dictCat1_rel_txt from the second argument and both audit users
        ' from the third. location_id comes out as '2', matching the third NewSQL argument.
        Assert.Equal("INSERT INTO dictionary_catagory_1 (dictCat1_id, dictTab_id, dictCat1_order, dictCat1_content, dictCat1_rel_txt, dictCat1_pinyin, dictCat1_stk_no, location_id, create_by, create_dt, update_by, update_dt) VALUES ('D1-7', 'T-1', '3', '風''寒', '證型', 'feng''an', '12', '2', 'amy', NOW(), 'amy', NOW() )",
                     cSQL.insertDict1(Row("dictCat1_id", "D1-7", "dictTab_id", "T-1", "dictCat1_order", "3", "dictCat1_content", "風'寒", "dictCat1_pinyin", "feng'an", "dictCat1_stk_no", "12"), "證型", "amy"))
        ' fetchDict2(True) is expected to return the full column list of dictionary_catagory_2
        ' ordered by dictCat2_order.
        Assert.Equal("SELECT dictCat2_id, dictCat1_id, dictCat2_order, dictCat2_content, dictCat2_rel_txt, dictCat2_pinyin, dictCat2_stk_no , location_id, create_by, create_dt, update_by, update_dt FROM dictionary_catagory_2 ORDER BY dictCat2_order",
                     cSQL.fetchDict2(True))

        Dim drGroup As DataRow = Row("cmpFormulaGrp_id", "3", "staff_id", "2-0001", "cmpFormulaGrp_name", "常用方", "cmpFormulaGrp_order", "1", "create_by", "amy", "update_by", "bob")
        ' Mode 0 inserts. The row's id "3" is ignored, and the expected key '2-000000015' differs
        ' from the '2-000000012' argument. location_id '2' comes from the second argument, while
        ' create_by and update_by ('amy', 'bob') come from the row.
        Assert.EndsWith("VALUES  ('2-000000015',  '2-0001',  '常用方',  '1',  '2',  'amy', NOW(), 'bob', NOW())", cSQL.SaveCMPFormulaGrp(0, "2", "2-000000012", drGroup))
        ' Mode 1 keys its WHERE on the stored id, so the row must carry the key the insert
        ' produced.
        drGroup("cmpFormulaGrp_id") = "2-000000015"
        ' The update leaves create_by untouched and also filters on staff_id, so a group id under
        ' another staff_id matches nothing.
        Assert.Equal(" UPDATE `cmp_formula_group` SET  `cmpFormulaGrp_name`='常用方',  `cmpFormulaGrp_order`='1',  `location_id` = '2',  `update_by`='bob', `update_dt`=NOW()  WHERE (`cmpFormulaGrp_id`='2-000000015')  AND (`staff_id`='2-0001')",
                     cSQL.SaveCMPFormulaGrp(1, "2", "", drGroup))
        ' Mode 2 needs no row; the WHERE is built from psID alone.
        Assert.Equal(" DELETE FROM `cmp_formula_group`  WHERE (`cmpFormulaGrp_id`='2-000000015') ", cSQL.SaveCMPFormulaGrp(2, "2", psID:="2-000000015"))

        Dim drAcup As DataRow = Row("cmpAcup_id", "1", "cmpAcupGrp_id", "2", "cmpAcup_name", "合谷", "cmpAcup_stk_no", "5'", "cmpAcup_pinyin", "he gu", "cmpAcup_remark", "",
                                    "cmpAcup_order", "1", "create_by", "amy", "update_by", "amy")
        ' The row's stk_no "5'" becomes '5''' through quote doubling. The row's short group id "2"
        ' is expected to come out as '2-000000009' rather than verbatim.
        Assert.Contains("VALUES  ('2-000000021',  '2',  '2-000000009',  '合谷',  '5''',  'he gu',  '',  '1',  'amy', NOW() , 'amy', NOW())",
                        cSQL.SaveCMPAcupMain(0, "2", "2-000000007", "2-000000020", drAcup))
        drAcup("cmpAcupGrp_id") = "2-000000003"
        ' Once the group id already has the prefixed form, it is expected to pass through
        ' unchanged.
        Assert.Contains("'2-000000003',  '合谷'", cSQL.SaveCMPAcupMain(0, "2", "2-000000007", "2-000000020", drAcup))
        Assert.Equal(" DELETE FROM `cmp_acupoint`  WHERE (`cmpAcup_id`='2-000000021') ", cSQL.SaveCMPAcupMain(2, "2", psID:="2-000000021"))

        Dim sFormula As String = cSQL.CMPPresFormulaDtl("O'Neil")
        ' A combo value of 0 yields '单' and any other value yields '复'.
        Assert.Contains(" if(cfd.cmpFormulaDtl_combo = 0 , '单', '复') AS cmpFormulaDtl_combo_txt, ", sFormula)
        ' The staff id argument is quote-escaped before it enters the WHERE clause.
        Assert.Contains(" WHERE cfg.staff_id = 'O''Neil' ", sFormula)

        Dim sWord As String = cSQL.insertCMPWordContent(Row("cmpWord_id", "W1", "staff_id", "2-0001", "cmpWord_type", "diag", "cmpWord_content", "頭'痛"), "amy")
        Assert.StartsWith("INSERT INTO cmp_word_frequency (cmpWord_id, staff_id, cmpWord_type, cmpWord_content, cmpWord_create_dt, cmpWord_colA, cmpWord_colB, cmpWord_colC, cmpWord_expired_dt) VALUES ('W1', '2-0001', 'diag', '頭''痛', '", sWord)
        ' The expiry date is computed at call time as three months ahead in yyyy/MM/dd form, so
        ' the expectation recomputes it with Now. The three flag columns are expected to be '0'.
        Assert.EndsWith("', '0', '0', '0', '" & Now.AddMonths(3).ToString("yyyy/MM/dd") & "' )", sWord)

        Dim drSetting As DataRow = Row("staff_id", "2-0001", "personal_type", "font", "personal_val", " 12 ", "update_by", "amy")
        ' The value " 12 " is written as '12', so it is trimmed. With no row state given, an
        ' UPDATE keyed on staff_id and personal_type is produced.
        Assert.Equal(" UPDATE `personal_setting` SET  `personal_val`='12',  `location_id`='2',  `update_by`='amy',  `update_dt`=NOW()  WHERE (`staff_id` = '2-0001') AND (`personal_type` = 'font')",
                     cSQL.SaveCMPPersonalSetting("2", drSetting))
        ' Passing DataRowState.Added switches the same row to an INSERT.
        Assert.Equal("INSERT INTO `personal_setting` (`staff_id`, `personal_type`,  `personal_val`, `location_id`,  `create_by`, `create_dt`, `update_by`, `update_dt`)  VALUES  ('2-0001', 'font',  '12', '2',  'amy', NOW(), 'amy', NOW())",
                     cSQL.SaveCMPPersonalSetting("2", drSetting, DataRowState.Added))
    End Sub

    <Fact>
    Public Sub DictionaryCountsPerDialectAndCategory()
        ' A generator built with 0 emits IIF, while one built with 1 emits IF in the same count
        ' query.
        Assert.StartsWith("SELECT IIF(COUNT(*) IS NULL,0,COUNT(*)) AS count_no ", NewSQL(0).getDictLevel("4"))
        Dim cSQL As clsSQL = NewSQL(1)
        Assert.Equal("SELECT IF(COUNT(*) IS NULL,0,COUNT(*)) AS count_no FROM ((dictionary_tab AS d2 LEFT JOIN dictionary_catagory_1 AS d3 ON d2.dictTab_id = d3.dictTab_id) LEFT JOIN dictionary_catagory_2 AS d4 ON d3.dictCat1_id = d4.dictCat1_id) WHERE d2.dictTab_id = 4 AND d4.dictCat1_id IS NOT NULL",
                     cSQL.getDictLevel("4"))
        ' The relation text selects the depth: '證型' is expected to count dictionary_catagory_2
        ' rows joined to category 1. The tab id is emitted unquoted.
        Assert.Equal("SELECT count(*) as counter FROM dictionary_catagory_2 d2, dictionary_catagory_1 d1 where d2.dictCat1_id = d1.dictCat1_id and d2.dictCat2_rel_txt = '證型' and d1.dictTab_id = 4",
                     cSQL.GetSubCategory("證型", "4"))
        ' '治則治法' is expected to count dictionary_catagory_3 and join up through categories 2 and
        ' 1.
        Assert.Equal("SELECT count(*) as counter FROM dictionary_catagory_3 d3, dictionary_catagory_2 d2, dictionary_catagory_1 d1 where d3.dictCat2_id = d2.dictCat2_id and d2.dictCat1_id = d1.dictCat1_id and d3.dictCat3_rel_txt = '治則治法' and d1.dictTab_id = 4",
                     cSQL.GetSubCategory("治則治法", "4"))
    End Sub

    <Fact>
    Public Sub TemplateTextIsEscaped()
        Dim cSQL As clsSQL = NewSQL(1)
        Dim drDict As DataRow = Row("dictCat1_id", "7", "dictTab_id", "T-1", "dictCat1_order", "3", "dictCat1_content", "", "dictCat1_pinyin", "xi'an", "dictCat1_stk_no", "1'2")
        ' The rel_txt argument is escaped just like the row values, and the empty content does not
        ' stop the update.
        Assert.Contains("dictCat1_rel_txt = '證''型', dictCat1_pinyin = 'xi''an', dictCat1_stk_no = '1''2', ", cSQL.updateDict1(drDict, "證'型", "amy"))
        Dim drAcupoint As DataRow = Row("acupMain_id", "A1", "acupGrp_id", "G1", "acupMain_name_tc", "", "acupMain_name_sc", "", "acupMain_name_en", "",
                                        "acupMain_pinyin", "he'gu", "acupMain_stk_no", "5'", "acupMain_order", "1")
        Assert.Contains("'he''gu', '5''', '1', ", cSQL.insertAcupointMain(drAcupoint, "amy"))
        Assert.Contains("acupMain_pinyin = 'he''gu', acupMain_stk_no = '5''', ", cSQL.updateAcupointMain(drAcupoint, "amy"))

        Dim drGroup As DataRow = Row("cmpAcupGrp_id", "3", "staff_id", "2-0001\", "cmpAcupGrp_name", "O\'Brien", "cmpAcupGrp_order", "1", "create_by", "amy", "update_by", "bob")
        ' A backslash becomes a double backslash and a quote a doubled quote, so "O\'Brien"
        ' becomes 'O\\''Brien' and "2-0001\" becomes '2-0001\\'.
        Assert.Contains(" '2-0001\\',  'O\\''Brien', ", cSQL.SaveCMPAcupGrp(0, "2", "2-000000012", drGroup))
        Assert.Contains(" `cmpAcupGrp_name`='O\\''Brien', ", cSQL.SaveCMPAcupGrp(1, "2", "", drGroup))
        Dim drAcup As DataRow = Row("cmpAcup_id", "1", "cmpAcupGrp_id", "2", "cmpAcup_name", "合谷", "cmpAcup_stk_no", "5'", "cmpAcup_pinyin", "he gu", "cmpAcup_remark", "",
                                    "cmpAcup_order", "1", "create_by", "amy", "update_by", "amy")
        Assert.Contains(" `cmpAcup_stk_no`='5''', ", cSQL.SaveCMPAcupMain(1, "2", "", "", drAcup))
        ' Only the columns named in the list exist; every column except cmpAcup_id is left unset.
        Dim drDetail As DataRow = NamedRow("cmpAcup_id, cmpAcupDtl_grp_id, cmpAcupDtl_main_id, cmpAcupDtl_grp_tc, cmpAcupDtl_grp_sc, cmpAcupDtl_grp_en, cmpAcupDtl_main_tc, cmpAcupDtl_main_sc, cmpAcupDtl_main_en, cmpAcupDtl_order, create_by, update_by")
        drDetail("cmpAcup_id") = "HQ-000000009"
        ' Both the location "HQ" and the prefixed parent id pass straight into the VALUES list.
        Assert.Contains(" VALUES  ('HQ',  'HQ-000000009', ", cSQL.SaveCMPAcupDetail(0, "HQ", "", drDetail))
    End Sub

    <Fact>
    Public Sub FormulaItemsSortCombosFirstForAccess()
        ' Rows with herb_combo = -1 get 2 and the others get 1, so the descending sort lists combo
        ' items first.
        Assert.Contains(" ORDER BY iif(h.herb_combo = -1, 2, 1) desc, ", NewSQL(0).RefreshItemDetail(2, 0, "2-0001", "lt"))
    End Sub

End Class
