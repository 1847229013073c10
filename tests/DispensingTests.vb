' Job 8: dispensing, get-medicine and re-dispensing.
Public Class DispensingTests

    ''' <summary>
    ''' Dialect 1, traditional Chinese, location 2.
    ''' </summary>
    <Fact>
    Public Sub DispensingJob()
        Dim cSQL As clsSQL = NewSQL(1, "tc", "2")
        ' The first row has a saved id and DBNull for disp_at_site. The second is new, with TEMP-
        ' ids for both the dispense and the prescription.
        Dim dvDisp As DataView = View("dispense_id, pres_id, dispense_no, regStatus_id, dispense_staff_tc, dispense_staff_sc, dispense_staff_en, dispense_total_pack, dispense_use, dispense_no_of_day, dispense_no_of_time, dispense_no_of_pack, dispense_pack_unit_tc, dispense_pack_unit_sc, dispense_pack_unit_en, dispense_usage, dispense_caution, dispense_remark, disp_at_site",
                                      {"C-01-D1", "C-01-1", 1, 9, "陳", "陈", "Chan", 6, 1, 3, 2, 1, "包", "包", "pack", "煎服", "", "", DBNull.Value},
                                      {"TEMP-D2", "TEMP-2", 2, 9, "陳", "陈", "Chan", 4, 0, 2, 2, 1, "劑", "剂", "dose", "", "忌口", "", 0})
        ' Both TEMP- ids are renumbered from the consultation id, so TEMP-D2 becomes C-01-D2 and
        ' TEMP-2 becomes C-01-2. Counts appear as quoted strings.
        Assert.Contains(" VALUES ('C-01-D2' , 'C-01', 'C-01-2',  'R-01' , 'P-01', '2',  '9' , '陳','陈','Chan',   '4' , '0',   '2' , '2', '1', '劑', '剂', 'dose',  '' , '忌口', '',  2,  2,  0,  'amy', '2026/12/01 09:40:00', '李醫師', NOW())",
                        cSQL.frmConsultation_InsertDispenseList("C-01", "P-01", "R-01", "李醫師", "M001", dvDisp, 1, "amy", #2026-12-01 09:40#))

        Dim sDetail As String = cSQL.dispense_readDispDetail("C-01-D1", "1", "lt")
        ' The combo flag 1 is shown as '複'. The barcode column is an empty placeholder, and names
        ' come from the traditional-Chinese columns.
        Assert.StartsWith("SELECT  if(dispenseDtl_combo = 1, '複', '單') as dispense_combo, '' as dispHist_barcode, dispenseDtl_status_tc AS dispenseDtl_status, herb_id, dispenseDtl_name_tc AS dispenseDtl_name, ", sDetail)
        ' The dispense number is compared unquoted.
        Assert.EndsWith(" FROM dispense_detail  WHERE dispense_id = 'C-01-D1' and dispense_no = 1 ORDER BY herb_id", sDetail)

        ' Herb H-2 has ratio 1 and is stocked in 克.
        Dim dtItems As DataTable = View("herb_id, herb_ratio, herb_pres_unit_tc", {"H-1", 5.0, "克(濃)"}, {"H-2", 1.0, "克"}).Table
        Dim drvDetail As DataRowView = View("dispenseDtl_dispense_qty, dispenseDtl_pres_qty, herb_id, dispenseDtl_unit", {"0", "3", "H-2", "錢"})(0)
        ' The dispense quantity is "0", so the prescribed 3 錢 is used; at 3 克 per 錢 that is 9. The
        ' stock is reduced and rounded to one decimal in the query.
        Assert.Equal("UPDATE current_stock SET  currentStk_herb_stk = round(currentStk_herb_stk - 9, 1)  WHERE herb_id = 'H-2' AND  location_id = 2 ",
                     cSQL.dispense_updateHerbStk(drvDetail, dtItems))
        ' The status argument 7 is written to regStatus_id. The reason has its quote doubled.
        Assert.Equal("update dispense SET dispense_void_staff_tc = '陳', dispense_void_staff_sc = '陈', dispense_void_staff_en = 'Chan', dispense_void_reason = 'patient''s', dispense_void_dt = NOW(), regStatus_id = 7, dispense_void_status = 1,update_by = '陳', update_dt = NOW()  WHERE reg_id = 'R-01'",
                     cSQL.dispense_voidDispList("R-01", "陳", "陈", "Chan", 7, "patient's"))

        Dim sList As String = cSQL.getMedicine_readList("k3y", False, True)
        ' With these flags, only registrations whose start date matches today's date are joined.
        Assert.Contains("(SELECT * FROM registration WHERE Date_Format(reg_start_time, '%y/%M/%d') = Date_Format(Now(), '%y/%M/%d')) AS r ", sList)
        ' Both the registration status and the dispense status must be in 9 to 13.
        Assert.Contains(" WHERE r.regStatus_id IN (9,10,11,12,13) AND d.regStatus_id IN (9,10,11,12,13) ", sList)
        Dim sComplete As String = cSQL.getMedicine_readList("k3y", True, False)
        ' The other flag combination drops the date filter.
        Assert.Contains("(SELECT * FROM registration) AS r ", sComplete)
        ' It also narrows the status sets to 11-13 for registrations and 9, 11-13 for dispenses.
        Assert.Contains(" WHERE r.regStatus_id IN (11,12,13) AND d.regStatus_id IN (9,11,12,13) ", sComplete)
    End Sub

    ''' <summary>
    ''' Ratio 5 links 克 and 克(濃), and 3 links 錢 and 克. Worked cases: 10 克 at ratio 5 gives 2; 6 克(濃)
    ''' into 錢 gives 6 × 5 / 3 = 10. An unconvertible unit (包) passes through as 4.
    ''' </summary>
    <Theory>
    <InlineData("克", "克(濃)", "10", "2")>
    <InlineData("克", "錢", "9", "3")>
    <InlineData("克(濃)", "克", "2", "10")>
    <InlineData("克(濃)", "錢", "6", "10")>
    <InlineData("錢", "克(濃)", "5", "3")>
    <InlineData("包", "克", "4", "4")>
    Public Sub UpdateHerbStkConvertsThePrescribedUnit(ByVal psPresUnit As String, ByVal psHerbUnit As String, ByVal psQty As String, ByVal psTaken As String)
        Dim dtItems As DataTable = View("herb_id, herb_ratio, herb_pres_unit_tc", {"H-1", "5", psHerbUnit}).Table
        ' The dispense quantity is non-zero, so the prescribed 99 is ignored.
        Dim drvDetail As DataRowView = View("dispenseDtl_dispense_qty, dispenseDtl_pres_qty, herb_id, dispenseDtl_unit", {psQty, "99", "H-1", psPresUnit})(0)
        Assert.Contains("currentStk_herb_stk - " & psTaken & ", 1)", NewSQL(1).dispense_updateHerbStk(drvDetail, dtItems))
    End Sub

    <Fact>
    Public Sub DispenseListAndDetailForAccess()
        Dim cAccess As clsSQL = NewSQL(0, "sc")
        Dim dvDisp As DataView = View("dispense_id, pres_id, dispense_no, regStatus_id, dispense_staff_tc, dispense_staff_sc, dispense_staff_en, dispense_total_pack, dispense_use, dispense_no_of_day, dispense_no_of_time, dispense_no_of_pack, dispense_pack_unit_tc, dispense_pack_unit_sc, dispense_pack_unit_en, dispense_usage, dispense_caution, dispense_remark",
                                      {"C-01-D1", "C-01-1", 1, 9, "陳", "陈", "Chan", 6, 1, 3, 2, 1, "包", "包", "pack", "", "", ""})
        ' The True flag with "10" replaces the row's status 9 by '10'.
        Dim sList As String = cAccess.frmConsultation_InsertDispenseList("C-01", "P-01", "R-01", "李醫師", "M001", dvDisp, 0, "amy", #2026-12-01 09:40#, True, "10")
        ' Dialect 0 never writes disp_at_site.
        Assert.DoesNotContain("disp_at_site", sList)
        Assert.Contains(" '10' , '陳', '陈', 'Chan',   '6' , '1',  ", sList)
        ' Language sc switches the detail names to the simplified-Chinese column.
        Assert.Contains("dispenseDtl_name_sc AS dispenseDtl_name", cAccess.dispense_readHandDispDetail("C-01-D1", "1", "lt"))
    End Sub

    <Fact>
    Public Sub BackslashDoubledOnlyForMySQL()
        ' Dialect 1 doubles the backslash as well as the quote.
        Assert.EndsWith("WHERE consult_id = 'a\\b''c'", NewSQL(1).GetDispList("a\b'c"))
        Assert.EndsWith("WHERE consult_id = 'a\b''c'", NewSQL(0).GetDispList("a\b'c"))
    End Sub

    <Fact>
    Public Sub RedispenseSearchPresDetailUsesTheDialectsIf()
        Dim dvPres As DataView = View("pres_id", {"C-01-1"}, {"C-02-1"})
        Assert.Contains(" IIF(pd.presDtl_combo = true, '複', '單') as presDtl_combo", NewSQL(0).redispense_searchPresDetail(dvPres))
        Dim sSQL As String = NewSQL(1).redispense_searchPresDetail(dvPres)
        Assert.Contains(" IF(pd.presDtl_combo = true, '複', '單') as presDtl_combo", sSQL)
        ' The pres_id values of all rows form the IN list.
        Assert.Contains("WHERE pres_id IN ( 'C-01-1' , 'C-02-1'  ) ", sSQL)
    End Sub

    <Fact>
    Public Sub RedispenseGetItemUnitFiltersOnAStoredColumn()
        ' The unit filter always compares the traditional-Chinese unit column, whatever the
        ' language.
        Assert.Contains(" WHERE herb_pres_unit_tc <> '錢' AND herb_pres_unit_tc <> '克' ", NewSQL(1, "en").redispense_GetItemUnit())
    End Sub

    <Fact>
    Public Sub RedispenseGetPresDtlReadsTheStoredEnglishName()
        ' The fourth NewSQL argument, "4", sets the stock location used here.
        Dim sSQL As String = NewSQL(1, "tc", "1", "4").redispense_GetPresDtl("C-01")
        Assert.Contains(" pd.presDtl_name_en_lt AS presDtl_eng_name,", sSQL)
        ' like 'C-01%' matches every prescription of the consultation.
        Assert.EndsWith(" WHERE pd.pres_id like 'C-01%'  AND pd.herb_id=h.herb_id and pd.herb_id=cs.herb_id  AND cs.location_id = 4", sSQL)
    End Sub

    <Fact>
    Public Sub DispensedDetailKeepsBarcodeAndExpiryWithoutBatch()
        Dim drvDetail As DataRowView = View("dispense_id, dispense_no, herb_id, dispenseDtl_dispense_qty, dispenseDtl_barcode, dispenseDtl_batch_no, dispenseDtl_expiry_dt, dispenseDtl_status",
                                            {"D1", 1, "H-1", 3, "BC'1", DBNull.Value, #2027-12-31#, "已調配"})(0)
        Dim sSQL As String = NewSQL(1).dispense_updateHerbDB(drvDetail, "amy")
        ' A DBNull batch becomes SQL null. The expiry date is quoted as yyyy/MM/dd.
        Assert.Contains(" dispenseDtl_barcode = 'BC''1',  dispenseDtl_batch_no = null,  dispenseDtl_expiry_dt = '2027/12/31' , ", sSQL)
    End Sub

    <Fact>
    Public Sub DispensingTextIsEscaped()
        Dim cSQL As clsSQL = NewSQL(1)
        Assert.EndsWith("WHERE herb_barcode = 'A''1' or herb_id = 'A''1'", cSQL.dispense_readHerb("A'1", True))
        Assert.EndsWith("WHERE d.dispense_id = 'D''1' AND d.dispense_no = '1'", cSQL.fetchDispInfo("D'1", "1"))
        ' The batch number is escaped inside the join condition.
        Assert.Contains(" dh.dispHist_batch_no = 'B''1'", cSQL.fetchBatchHist("", "B'1", "lt"))

        ' Each dynBar_name maps a field to its index in alFields through dynBar_val.
        ' expiry_date_format holds a format string instead of an index.
        Dim dtBarcode As New DataTable()
        dtBarcode.Columns.Add("dynBar_name")
        dtBarcode.Columns.Add("dynBar_val", GetType(Object))
        For Each oRow As Object() In {New Object() {"batch_no", 0}, New Object() {"expiry_date", 1}, New Object() {"expiry_date_format", "yyyyMMdd"}, New Object() {"weight", 2},
                                      New Object() {"ratio", 3}, New Object() {"bottle_id", 4}, New Object() {"country", 5}, New Object() {"version", 6}}
            dtBarcode.Rows.Add(oRow)
        Next
        Dim alFields As New ArrayList From {"B'1", "20271231", "5", "1", "BT'1", "H'K", "V'1"}
        ' The fields are emitted in the order batch, expiry, weight, ratio, bottle, country,
        ' version. Each is escaped, and the expiry string is kept as given.
        Assert.Contains(" 'BAR''CODE', 'H-1', 'B''1', '20271231', '5', '1', 'BT''1', 'H''K', 'V''1', NOW(), ",
                        cSQL.dispense_insertDipsHist("P-01", "R-01", "D1", "1", "H-1", "BAR'CODE", alFields, "amy", dtBarcode))
    End Sub

    <Fact>
    Public Sub RedispenseNeedsTimeAndUsesLeft()
        Dim cSQL As clsSQL = NewSQL(1)
        ' Redispensing needs an expiry still in the future and fewer used times than allowed, with
        ' a null times count read as 0.
        Dim sBoth As String = " AND (pres_redispense_expiry_date >= NOW() AND IF(pres_redispense_times IS NULL,0,pres_redispense_times) < pres_redispense_total_times)"
        Assert.EndsWith(sBoth, CStr(cSQL.redispense_getRedispList("P-01")))
        Assert.EndsWith(sBoth, CStr(cSQL.redispense_getRedispDtl("P-01")))
    End Sub

    <Fact>
    Public Sub DispensingForAccessSortsCombosAndTakesTheChosenDay()
        Dim cAccess As clsSQL = NewSQL(0)
        ' Dialect 0 ranks combos through iif with -1.
        Assert.Contains(" ORDER BY iif(h.herb_combo = -1, 2, 1) desc, ", cAccess.redispense_refreshItemDetail(2, 0, "2-0001"))
        ' The chosen day is compared as a yyyy/MM/dd string through Format.
        Assert.Contains(" AND Format(r.reg_start_time, 'yyyy/MM/dd') = '2026/11/30' ", cAccess.fetchDispList(False, #2026-11-30#))
    End Sub

End Class
