' Job 6: consultation.
Public Class ConsultationTests

    ''' <summary>
    ''' Sort order 1 with a staff id: the frequency subquery is limited to that staff member, and
    ''' the query keeps active herbs at location 2 only.
    ''' </summary>
    <Fact>
    Public Sub ConsultationJob()
        Dim cSQL As clsSQL = NewSQL(1, "tc", "2")
        Dim sItems As String = cSQL.frmConcultation_RefreshItemDetail(1, 0, "2-0001")
        ' The brand is cut to its first character with substring in dialect 1.
        Assert.Contains(" substring(h.herb_brand_tc,1,1) as herb_brand , ", sItems)
        Assert.Contains("LEFT JOIN (SELECT * FROM cmp_herb_frequency WHERE staff_id = '2-0001') AS chf ", sItems)
        Assert.EndsWith(" WHERE TRUE = TRUE  AND h.herb_status = 1  AND cs.location_id = 2 ORDER BY herb_combo asc, herb_name_tc, herb_stk_no", sItems)

        ' One consultation row. The sick-leave day count is a Double (2.0) and must come out as
        ' the integer 2.
        Dim dvConsult As DataView = View("consult_diagnosis, consult_diagnosis_state, consult_pulse, consult_tongue, consult_ill_name, consult_ill_type, consult_treatment, consult_remark, consult_sick_leave_start, consult_sick_leave_end, consult_sick_leave_days",
                                         {"風寒", "S1", "浮", "薄白", "感冒", "外感", "解表", "", #2026-12-01#, #2026-12-02#, 2.0})
        Dim sDiagnosis As String = cSQL.frmConsultation_InsertDiagnosis("C-01", "P-01", "R-01", "2-0001", "李醫師", "M001", dvConsult, #2026-12-01 09:30#, "amy", #2026-12-01 09:40#, "k3y")
        ' Diagnosis and pulse are encrypted in the statement with the key argument.
        ' diagnosis_state is stored as plain text.
        Assert.Contains("VALUES  ('C-01', 'R-01', 'P-01', '2-0001', '2026/12/01 09:30:00' ,  '李醫師', 'M001', AES_ENCRYPT('風寒','k3y'),  'S1',  AES_ENCRYPT('浮','k3y'), ", sDiagnosis)
        ' Date-only sick-leave values gain a 00:00:00 time. The day count 2 is followed by the
        ' location 2.
        Assert.EndsWith(" '2026/12/01 00:00:00',  '2026/12/02 00:00:00',  2,  2,  'amy', '2026/12/01 09:40:00','李醫師', NOW())", sDiagnosis)

        ' Row C-00-1 already has a saved id. Row TEMP-2 is new and holds DBNull-free redispense
        ' values.
        Dim dvPres As DataView = View("pres_id, pres_show, pres_use, pres_day, pres_time, pres_pack, pres_pack_unit_tc, pres_pack_unit_sc, pres_pack_unit_en, pres_usage, pres_caution, pres_remark, pres_redispense, pres_redispense_expiry_date, pres_redispense_times, pres_redispense_total_times, disp_at_site",
                                      {"C-00-1", "", 1, 3, 2, 1, "包", "包", "pack", "煎服", "", "", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value},
                                      {"TEMP-2", 0, 0, 5, 1, 2, "劑", "剂", "dose", "", "忌辛辣", "", 1, #2027-01-31#, 0, 3, 0})
        Dim sPres As String = cSQL.frmConsultation_InsertPrescription("C-01", "P-01", "R-01", "李醫師", "李医师", "Dr Lee", "M001", dvPres, 1, "amy", #2026-12-01 09:40#, "陳")
        ' Dialect 1 writes the redispense and disp_at_site columns.
        Assert.Contains("pres_redispense, pres_redispense_expiry_date,  pres_redispense_times, pres_redispense_total_times,  disp_at_site,  location_id,", sPres)
        ' The TEMP- prefix is replaced by the consultation id and the suffix is kept, so TEMP-2
        ' becomes C-01-2. The redispense expiry is written as yyyy/MM/dd. The last quoted name
        ' before NOW() is the final argument.
        Assert.Contains("VALUES ('C-01-2' , 'R-01', 'C-01',  '李醫師','李医师','Dr Lee', 'M001',  0,  0,  5, 1,  2,'劑','剂','dose',  '', '忌辛辣', '', 1,  '2027/01/31',  0,  3,  0,  2,  'amy','2026/12/01 09:40:00','陳', NOW())", sPres)

        ' Numeric detail fields are given as strings and stay quoted in the output. The combo word
        ' selects the stored flag.
        Dim dvDetail As DataView = View("pres_id, herb_id, presDtl_name_tc, presDtl_name_sc, presDtl_name_en_lt, presDtl_name_en_py, presDtl_brand_tc, presDtl_brand_sc, presDtl_brand_en, presDtl_combo, presDtl_qty, presDtl_unit_tc, presDtl_unit_sc, presDtl_unit_en, presDtl_ratio, presDtl_weight, presDtl_disp_cost, presDtl_exp_day_cost, presDtl_exp_max_unit, presDtl_exp_unit_cost, presDtl_remark, presDtl_order, presDtl_dispense, allergy_id",
                                        {"C-01-1", "H-1", "黃芪", "黄芪", "Astragali", "Huangqi", "甲", "甲", "A", "單", "9", "克", "克", "g", "1", "9", "0.5", "0", "", "", "", 1, 1, DBNull.Value},
                                        {"TEMP-2", "H-2", "甘草", "甘草", "Glycyrrhizae", "Gancao", "乙", "乙", "B", "複", "3", "克", "克", "g", "1", "3", "0.2", "0", "2", "1.5", "後下", 2, 0, "AL-1"})
        ' The combo word '複' becomes 1, and the TEMP-2 row is renumbered C-01-2. The order (2),
        ' the dispense flag (0) and the allergy id precede the location 2.
        Assert.Contains("VALUES ('C-01-2', 'H-2',  '甘草',  '甘草',  'Glycyrrhizae',  'Gancao', '乙', '乙', 'B',  1,  '3',  '克', '克','g', '1', '3',  '0.2', '0',  '2', '1.5',  '後下',2,  0,  'AL-1', 2,  'amy', '2026/12/01 09:40:00', '李醫師',NOW())",
                        cSQL.frmConsultation_InsertPrescriptionDetail("C-01", "P-01", "R-01", "李醫師", "M001", dvDetail, 1, "amy", #2026-12-01 09:40#))

        ' C-01-A1 already has a saved id and TEMP-A2 is new.
        Dim dvAcupoint As DataView = View("acup_id, acup_remark", {"C-01-A1", "左"}, {"TEMP-A2", "右"})
        ' The exact match contains a single VALUES tuple. So only the TEMP- row is inserted,
        ' renumbered C-01-A2, and the saved row is skipped.
        Assert.Equal("INSERT INTO `acupoint` (acup_id, reg_id, consult_id,  acup_cmp_name, acup_cmp_code, acup_remark,  location_id,  create_by, create_dt, update_by, update_dt) VALUES ('C-01-A2' , 'R-01', 'C-01',  '李醫師', 'M001', '右', 2,  'amy', '2026/12/01 09:40:00', '李醫師', NOW())",
                     cSQL.frmConsultation_InsertAcupoint("C-01", "P-01", "R-01", "李醫師", "M001", dvAcupoint, 1, "amy", #2026-12-01 09:40#))

        ' The sc column alias is chosen even though NewSQL used tc. The caller's extra condition
        ' is appended unchanged.
        Dim sList As String = cSQL.ucConsultation_RefreshList("2-0001", "M001", " AND r.regStatus_id = 3", 0, "k3y", "1")
        Assert.Contains("s.regStatus_name_tc AS regStatus_name , ", sList)
        ' The list is limited to the staff id, the NewSQL location and registrations whose date
        ' equals a literal built at call time. That is why only the opening quote is asserted.
        Assert.Contains(" r.staff_id = '2-0001' AND r.reg_location_id = 2 AND date(r.reg_start_time)='", sList)
        ' The extra condition is appended just before ORDER BY.
        Assert.EndsWith(" AND r.regStatus_id = 3 ORDER BY s.regStatus_order, r.reg_consult_order, r.reg_id", sList)
        ' The frequency count is decremented by 1 for one staff and herb pair.
        Assert.Equal("UPDATE `cmp_herb_frequency` SET  `cmpHerbFreq_count`=`cmpHerbFreq_count` - 1  WHERE (`staff_id`='2-0001' AND `herb_id`='H-1')",
                     cSQL.frmConsultation_UpdateCMPItemFreq("2-0001", "H-1"))
    End Sub

    <Fact>
    Public Sub ConsultationForAccessAndRedispense()
        ' Dialect 0 output uses mid, iif and -1 as its true value.
        Dim cAccess As clsSQL = NewSQL(0)
        Dim sItems As String = cAccess.frmConcultation_RefreshItemDetail(2, 0, "2-0001", False)
        Assert.Contains(" mid(h.herb_brand_tc,1,1) as herb_brand , ", sItems)
        Assert.Contains(" iif(h.herb_combo = -1, '複', '單') as herb_combo , ", sItems)
        ' Sort order 2 ranks combos first by mapping herb_combo = -1 to 2.
        Assert.EndsWith(" ORDER BY iif(h.herb_combo = -1, 2, 1) desc, herb_name_tc, herb_stk_no ", sItems)

        ' This table has no presDtl_exp_max_unit or presDtl_exp_unit_cost columns, and the
        ' dispense flag is a Boolean True.
        Dim dvDetail As DataView = View("pres_id, herb_id, presDtl_name_tc, presDtl_name_sc, presDtl_name_en_lt, presDtl_name_en_py, presDtl_brand_tc, presDtl_brand_sc, presDtl_brand_en, presDtl_combo, presDtl_qty, presDtl_unit_tc, presDtl_unit_sc, presDtl_unit_en, presDtl_ratio, presDtl_weight, presDtl_disp_cost, presDtl_exp_day_cost, presDtl_remark, presDtl_order, presDtl_dispense, allergy_id",
                                        {"C-01-1", "H-1", "黃芪", "黄芪", "Astragali", "Huangqi", "甲", "甲", "A", "複", "9", "克", "克", "g", "1", "9", "0.5", "0", "", 1, True, DBNull.Value})
        Dim sDetail As String = cAccess.frmConsultation_InsertPrescriptionDetail("C-01", "P-01", "R-01", "李醫師", "M001", dvDetail, 0, "amy", #2026-12-01 09:40#)
        ' Dialect 0 leaves the expense-unit columns out of the statement altogether.
        Assert.DoesNotContain("presDtl_exp_max_unit", sDetail)
        ' The combo word '複' becomes -1 under dialect 0, not 1.
        Assert.Contains("'A',  -1,  '9', ", sDetail)
        ' Boolean True for dispensing is also written as -1.
        Assert.Contains("'',1,  -1,  '0',", sDetail)

        ' The view is empty, so the diagnosis text and the staff id come from the two trailing
        ' arguments.
        Dim sRedispense As String = NewSQL(1).frmConsultation_InsertDiagnosis("C-02", "P-01", "R-02", "2-0001", "李醫師", "M001", New DataView(New DataTable()),
                                                                              #2026-12-01 09:30#, "amy", #2026-12-01 09:40#, "k3y", "照前方", "2-0005")
        Assert.StartsWith("INSERT INTO consultation  (consult_id, reg_id, pat_id, staff_id, consult_dt,  consult_cmp_name, consult_cmp_code,  consult_diagnosis,", sRedispense)
        ' The diagnosis argument is encrypted in place of a row value, and staff id 2-0005
        ' replaces the 2-0001 argument.
        Assert.Contains("('C-02', 'R-02', 'P-01','2-0005', '2026/12/01 09:30:00' ,  '李醫師', 'M001',AES_ENCRYPT('照前方','k3y'), ", sRedispense)
    End Sub

    ''' <summary>
    ''' Orders 0 to 4 each pick one ORDER BY clause. Order 5 adds none, so the query ends with the
    ''' location filter, which defaults to 1.
    ''' </summary>
    <Theory>
    <InlineData(0, " ORDER BY cmpHerbFreq_count,  herb_name_tc,herb_stk_no asc")>
    <InlineData(1, " ORDER BY herb_combo asc, herb_name_tc, herb_stk_no")>
    <InlineData(2, " ORDER BY if(h.herb_combo = 1, 2, 1) desc, herb_name_tc, herb_stk_no ")>
    <InlineData(3, " ORDER BY  herb_stk_no , herb_name_tc ")>
    <InlineData(4, " ORDER BY herb_pinyin , herb_name_tc ")>
    <InlineData(5, " AND cs.location_id = 1")>
    Public Sub RefreshItemDetailOrderPicksTheSort(ByVal piOrder As Integer, ByVal psEnd As String)
        Dim sSQL As String = NewSQL(1).frmConcultation_RefreshItemDetail(piOrder, 0, "2-0001")
        Assert.EndsWith(psEnd, sSQL)
        ' Counting matches shows that exactly one ORDER BY is emitted for orders up to 4 and none
        ' otherwise.
        Assert.Equal(If(piOrder <= 4, 1, 0), System.Text.RegularExpressions.Regex.Matches(sSQL, "ORDER BY").Count)
    End Sub

    <Fact>
    Public Sub QuoteHelpersDoubleQuotesAndBackslashOnlyForMySQL()
        ' Dialect 1 compares the decrypted login name against the escaped value and doubles the
        ' backslash.
        Assert.EndsWith("staff_login_name,'k'),char) = 'o''\\x'", NewSQL(1).verifyLoginStatus("o'\x", "k"))
        ' Dialect 0 compares the plain column and doubles only the quote.
        Assert.EndsWith("staff_login_name = 'o''\x'", NewSQL(0).verifyLoginStatus("o'\x"))
        Assert.Equal("SELECT * FROM pregnant WHERE pat_id = 'o''\\x'", NewSQL(1).frmConsultation_GetPregnantInfo("o'\x"))
        Assert.Equal("SELECT * FROM pregnant WHERE pat_id = 'o''\x'", NewSQL(0).frmConsultation_GetPregnantInfo("o'\x"))
        ' The dialect 0 table lacks pres_show and the redispense columns.
        Dim dvPres As DataView = View("pres_id, pres_use, pres_day, pres_time, pres_pack, pres_pack_unit_tc, pres_pack_unit_sc, pres_pack_unit_en, pres_usage, pres_caution, pres_remark",
                                      {"C-1", False, 1, 1, 1, "", "", "", "o'\x", "", ""})
        Assert.Contains(",  'o''\x', ", NewSQL(0).frmConsultation_InsertPrescription("C", "P", "R", "", "", "", "", dvPres, 0, "", Now))
        ' Dialect 1 reads pres_show and the redispense columns, so they are added here. The
        ' existing row holds DBNull in each of them.
        dvPres.Table.Columns.Add("pres_show")
        For Each sCol As String In {"pres_redispense", "pres_redispense_expiry_date", "pres_redispense_times", "pres_redispense_total_times", "disp_at_site"}
            dvPres.Table.Columns.Add(sCol, GetType(Object))
        Next
        Assert.Contains(",  'o''\\x', ", NewSQL(1).frmConsultation_InsertPrescription("C", "P", "R", "", "", "", "", dvPres, 0, "", Now))
    End Sub

    <Fact>
    Public Sub InsertPrescriptionSavesPresUseForAccess()
        Dim dvPres As DataView = View("pres_id, pres_use, pres_day, pres_time, pres_pack, pres_pack_unit_tc, pres_pack_unit_sc, pres_pack_unit_en, pres_usage, pres_caution, pres_remark",
                                      {"C-01-1", True, "3", "2", "1", "包", "包", "pack", "煎服", "", ""})
        Dim sSQL As String = NewSQL(0).frmConsultation_InsertPrescription("C-01", "P-01", "R-01", "李醫師", "李医师", "Dr Lee", "M001", dvPres, 0, "amy", #2026-12-01 09:30:00#)
        ' Under dialect 0, a Boolean True for pres_use is saved as 1. The day, time and pack
        ' strings come out unquoted.
        Assert.Contains("'M001',  1,  1,  3, 2,  1,'包','包','pack',", sSQL)
    End Sub

    <Fact>
    Public Sub RefreshItemDetailKeepsActiveHerbsInBothDialects()
        ' Active herbs are matched with -1 in dialect 0 and 1 in dialect 1. False omits the status
        ' filter entirely.
        Assert.Contains(" AND h.herb_status = -1 ", NewSQL(0).frmConcultation_RefreshItemDetail(0, 0, "1-0001", True))
        Assert.Contains(" AND h.herb_status = 1 ", NewSQL(1).frmConcultation_RefreshItemDetail(0, 0, "1-0001", True))
        Assert.DoesNotContain("herb_status", NewSQL(1).frmConcultation_RefreshItemDetail(0, 0, "1-0001", False))
    End Sub

    <Fact>
    Public Sub RefreshListFallsBackToChineseNameWithoutEnglishName()
        Dim sSQL As String = NewSQL(1).ucConsultation_RefreshList("1-0001", "M001", "", 0, "k3y", "1")
        ' When the decrypted English name is empty, the decrypted traditional-Chinese name is
        ' shown instead.
        Assert.Contains("if(convert(AES_DECRYPT(p.pat_name_en, 'k3y'), char) = '', convert(AES_DECRYPT(p.pat_name_tc, 'k3y'), char), convert(AES_DECRYPT(p.pat_name_en, 'k3y'), char) ) as pat_eng_name", sSQL)
    End Sub

    <Fact>
    Public Sub PrescriptionReasonsAreAllSavedUnderTheirPrescription()
        Dim cSQL As clsSQL = NewSQL(1)
        ' Both reasons belong to TEMP-2, so each must be saved under its renumbered prescription.
        Dim dvReason As DataView = View("pres_id, allergy_id, pres_reason_item_a, pres_reason_item_b, pres_reason",
                                        {"TEMP-2", "AL-1", "a1", "b1", "r1"}, {"TEMP-2", "AL-2", "a2", "b2", "r2"})
        Dim sReason As String = cSQL.SavePresResson("C-01", "陳", "M001", dvReason, "amy", #2026-12-01 09:40#)
        ' Dialect 1 writes all reasons in one multi-row VALUES list, with each TEMP-2 row becoming
        ' C-01-2.
        Assert.Contains(" VALUES  ('C-01-2', 'AL-1',  'a1', 'b1',  'r1',  'amy','2026/12/01 09:40:00','陳',NOW()), ('C-01-2', 'AL-2',  'a2', 'b2',  'r2', ", sReason)
        ' An id without the TEMP- prefix is kept as it is.
        dvReason(0)("pres_id") = "C-00-1"
        Dim sAccess As String = NewSQL(0).SavePresResson("C-01", "陳", "M001", dvReason, "amy", #2026-12-01 09:40#)
        ' Dialect 0 builds the rows as SELECTs joined by UNION ALL, each reading FROM a one-row
        ' COUNT(*) subquery, and wraps them in an outer SELECT.
        Assert.Contains(" SELECT * FROM ( SELECT 'C-00-1', 'AL-1', ", sAccess)
        Assert.Contains("NOW() FROM (SELECT COUNT(*) AS n FROM `prescription_reason`) AS t UNION ALL SELECT 'C-00-1', 'AL-2', ", sAccess)
        Assert.EndsWith(" AS t) AS r", sAccess)
        ' An empty view yields an empty string rather than a statement.
        Assert.Equal("", cSQL.SavePresResson("C-01", "陳", "M001", New DataView(dvReason.Table.Clone()), "amy", #2026-12-01 09:40#))
    End Sub

    <Fact>
    Public Sub ConsultationStatusWordsAndTextRules()
        ' Language sc writes the simplified-name column for the physician.
        Assert.Contains(" `reg_cmp_name_sc` =  '陈', `reg_cmp_code` = 'M001', ", NewSQL(1, "sc").frmConsultation_RollBackStatus("R-1", 4, "陈", "M001"))
        Dim cSQL As clsSQL = NewSQL(1)
        ' PERIOD_DIFF on year-month strings gives the number of whole months from now until
        ' expiry.
        Assert.Contains(" PERIOD_DIFF(DATE_FORMAT(cmpWord_expired_dt,'%Y%m'),DATE_FORMAT(now(),'%Y%m')) as cmpWord_diff ", cSQL.RefreshCommonWord("2-0001"))
        ' "INSERT" and "UPDATE" choose between the two statement forms. The content has its quote
        ' doubled in both.
        Assert.Contains(" ('2-0001', NOW(),  'diag', 'it''s', ", cSQL.UpdateCommonWords("INSERT", "2-0001", "", "diag", "it's", 0))
        ' The update is keyed on type, content and staff.
        Assert.EndsWith("`cmpWord_type`= 'diag' AND `cmpWord_content`= 'it''s' AND`staff_id`='2-0001'", cSQL.UpdateCommonWords("UPDATE", "2-0001", "", "diag", "it's", 3))
        Assert.Contains("WHERE acupMethod_chi_name = 'O''s' ", cSQL.RefreshAcupMethod("O's"))
        Assert.Contains("WHERE acupPos_chi_name = 'O''s' ", cSQL.RefreshAcupPosition("O's"))
        ' Both the patient id and the updater are escaped.
        Dim sPatient As String = cSQL.frmConsultation_UpdatePatient(True, False, False, 0, "", "P'1", "D'Arcy")
        Assert.Contains(" update_by='D''Arcy', ", sPatient)
        Assert.EndsWith(" WHERE (pat_id='P''1')", sPatient)
        ' The massage id is the escaped consultation id plus -M01. The 1 is the default location.
        Assert.Contains(" ('C''1-M01', 'R''1', 'C''1',  'O''Neil','O''Neil','O''Neil','', 1,  'amy', '2026/12/01 00:00:00', 'O''Neil', NOW())",
                        cSQL.InsertMassage("C'1", "R'1", "O'Neil", "O'Neil", "O'Neil", View("massage_remark", {""}), "amy", #2026-12-01#))
        Assert.EndsWith(" consult_id = 'C''1'", cSQL.DeleteMassage("C'1"))
        ' Date-only values gain 00:00:00. The ids are escaped.
        Assert.EndsWith(" VALUES ('P''1', 'R''1', 'C''1', '2026/12/01 00:00:00')", cSQL.frmConsultation_InsertCentralize("C'1", "P'1", "R'1", "", "", "", Nothing, #2026-12-01#, "amy", #2026-12-01#))
    End Sub

End Class
