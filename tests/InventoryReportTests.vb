' Job 15: inventory reports.
Public Class InventoryReportTests

    <Fact>
    Public Sub InventoryReportJob()
        Dim cSQL As clsSQL = NewSQL(1, "en", "2")
        ' The item name column follows the language and the lt or py variant. The PO id is
        ' escaped.
        Dim sPO As String = cSQL.report_fetchPODetail("PO'1", "lt")
        Assert.StartsWith("SELECT pod.herb_id as item_no, pod.poDtl_herb_name_en_lt AS item_name, pod.poDtl_herb_brand_en as item_brand, ", sPO)
        Assert.EndsWith("WHERE po.po_id = 'PO''1' ORDER BY pod.herb_id", sPO)
        Dim sSI As String = cSQL.report_fetchSIDetail("SI-1", "py")
        ' The combo flag maps to '複' for combo herbs and '單' otherwise.
        Assert.Contains("sd.stkInDtl_herb_name_en_py AS item_name, sd.stkInDtl_herb_brand_en as item_brand, IF(h.herb_combo = true, '複', '單') AS item_type, ", sSI)
        ' Stock-in lines are split into confirmed (qty > 0) and unconfirmed (qty = 0) branches
        ' joined by UNION ALL, and the outer query orders by ID, then item_no.
        Assert.Contains("s.stkIn_id = 'SI-1' AND sd.stkInDtl_confirm_qty > 0 group by sd.herb_id UNION ALL ", sSI)
        Assert.Contains(" SUM(sd.stkInDtl_confirm_qty * sd.stkInDtl_cost) as herb_cost FROM ", sSI)
        Assert.EndsWith("s.stkIn_id = 'SI-1' AND sd.stkInDtl_confirm_qty = 0 ) AS temp_stockin ORDER BY ID, item_no", sSI)

        ' Brand filtering uses the English brand column under an English builder. The location, 2,
        ' comes from the builder.
        Dim sST As String = cSQL.report_fetchSTListDetail("lt", "甲", "item_brand", False, 1, False)
        Assert.StartsWith("SELECT h.herb_id as item_no, h.herb_name_en_lt as item_chi_name, ", sST)
        ' The sort column is descending and is followed by item_no in the same direction. Only
        ' active herbs with positive stock are listed.
        Assert.EndsWith(" WHERE l.location_id = 2 AND h.herb_brand_en = '甲' AND h.herb_status = 1 AND cs.currentStk_herb_stk > 0 ORDER BY item_brand DESC, item_no DESC", sST)

        ' The location argument is written bare. False limits the results to on-site dispensing.
        Dim sUsed As String = cSQL.fetchHerbUsed("2-0001", "2026/12/01", "2026/12/31", "甲", "H-1", "py", "3", False)
        Assert.StartsWith("SELECT dispDtl.herb_id, dispDtl.dispenseDtl_name_en_py AS dispenseDtl_name, dispDtl.dispenseDtl_brand_en AS dispenseDtl_brand,", sUsed)
        Assert.Contains(" WHERE consult.staff_id = '2-0001' AND dispDtl.herb_id IS NOT NULL AND DATE_Format(consult.consult_dt, '%Y/%m/%d') >= '2026/12/01' AND DATE_Format(consult.consult_dt, '%Y/%m/%d') <= '2026/12/31' AND  h.herb_id = 'H-1' AND h.herb_brand_en = '甲' AND disp.location_id = 3 AND", sUsed)
        Assert.EndsWith(" AND dispenseDtl_status_tc IN ('已調配') AND disp.disp_at_site = 1 ORDER BY dispDtl.herb_id", sUsed)
        ' A "-" staff adds no staff filter, empty brand and herb add nothing, equal dates collapse
        ' to =, and True accepts both on-site and off-site dispensing.
        Dim sEveryone As String = cSQL.fetchHerbUsed("-", "2026/12/01", "2026/12/01", "", "", "py", "0", True)
        Assert.Contains(" WHERE dispDtl.herb_id IS NOT NULL AND DATE_Format(consult.consult_dt, '%Y/%m/%d') = '2026/12/01' AND  consult_void_status IS NULL", sEveryone)
        Assert.Contains("(disp.disp_at_site = 1 OR disp.disp_at_site = 0)", sEveryone)

        ' The arguments are the later and the earlier stock take, then their times. BETWEEN puts
        ' the earlier time first and reformats "yyyy/MM/dd HH:mm" as "yyyy-MM-dd HH:mm:ss".
        Dim sVariance As String = cSQL.fetchStkVarience("ST-2", "ST-1", "2026/12/31 18:00", "2026/11/30 18:00", "lt", "3", "H-1")
        Assert.StartsWith("SELECT h.herb_id, h.herb_name_en_lt AS herb_chi_name, h.herb_pres_unit_en AS herb_pres_unit,", sVariance)
        ' Only the earlier stock take is required to have invStatus_id 8.
        Assert.Contains(" AND st.stkTake_id = 'ST-1' AND st.location_id = 3 AND st.invStatus_id = 8", sVariance)
        Assert.Contains(" AND si.stkIn_confirm_dt BETWEEN '2026-11-30 18:00:00' AND '2026-12-31 18:00:00' AND si.location_id = 3", sVariance)
        Assert.Contains(" AND st.stkTake_id =  'ST-2' AND h.herb_id = stkd.herb_id", sVariance)
        Assert.EndsWith(" WHERE (herb_brand_tc <> '草藥' OR herb_combo <> TRUE) AND h.herb_id = 'H-1'  GROUP BY h.herb_id", sVariance)
    End Sub

    <Fact>
    Public Sub InventoryReportsForAccessAndChinese()
        ' Access output falls back to the pinyin when the chosen name is NULL, using IIF.
        Dim sPO As String = NewSQL(0, "tc").report_fetchPODetail("PO-1", "lt")
        Assert.Contains("IIF(h.herb_name_tc IS NULL,h.herb_pinyin,h.herb_name_tc) AS item_name, ", sPO)
        Dim sStockIn As String = NewSQL(0, "en").report_fetchSIDetail("SI-1", "py")
        Assert.Contains("IIF(h.herb_name_en_py IS NULL,h.herb_pinyin,h.herb_name_en_py) AS item_name, ", sStockIn)
        ' Access grouping lists every non-aggregated column, not just herb_id.
        Assert.Contains("group by sd.herb_id, h.herb_name_en_py, h.herb_pinyin, sd.stkInDtl_herb_brand_en, h.herb_combo, sd.stkInDtl_herb_unit_en, sd.stkInDtl_confirm_unit_en UNION ALL ", sStockIn)
        Dim sShift As String = NewSQL(0).report_fetchSSDetail("SS-1", "lt")
        Assert.StartsWith("SELECT h.herb_id as herb_id, IIF(h.herb_name_tc IS NULL,", sShift)
        Assert.EndsWith(" group by h.herb_id, h.herb_name_tc, h.herb_pinyin, h.herb_brand_tc, h.herb_stk_unit_tc, s.stkShiftDtl_shift_qty, s.stkShiftDtl_shift_unit_tc, s.stkShiftDtl_current_stk_unit_tc, s.stkShiftDtl_confirm_unit_tc", sShift)
    End Sub

    ''' <summary>
    ''' The sort key is matched without regard to case and emitted in lower case. An unlisted key
    ''' falls back to item_no alone, though the direction still applies.
    ''' </summary>
    <Theory>
    <InlineData("item_pinyin", True, " ORDER BY item_pinyin, item_no")>
    <InlineData("ITEM_TYPE", True, " ORDER BY item_type, item_no")>
    <InlineData("herb_cost; DROP TABLE herb", False, " ORDER BY item_no DESC")>
    <InlineData("", True, " ORDER BY item_no")>
    Public Sub StockTakeListSortsByAListedColumnOrItemNo(ByVal psSort As String, ByVal pbAsc As Boolean, ByVal psEnd As String)
        Assert.EndsWith(psEnd, NewSQL(1).report_fetchSTListDetail("lt", "All", psSort, pbAsc, 0, True))
    End Sub

    <Fact>
    Public Sub StockNumbersAreWrittenBareOrRejected()
        Dim cSQL As clsSQL = NewSQL(1)
        ' The location is written bare. Text that is not numeric throws InvalidCastException, not
        ' the FormatException thrown by the income overview.
        Assert.Contains(" AND sAdj.location_id = 12", cSQL.fetchStkVarience("ST-2", "ST-1", "2026/12/31", "2026/11/30", "lt", "12"))
        Assert.Throws(Of InvalidCastException)(Function() cSQL.fetchStkVarience("ST-2", "ST-1", "2026/12/31", "2026/11/30", "lt", "3 OR 1=1"))
    End Sub

    <Fact>
    Public Sub BrandAndTypeAllWordsAddNoFilter()
        Dim cSQL As clsSQL = NewSQL(1)
        For Each sAll As String In {"全部", "All"}
            ' An All brand and type add no filter, but the query still excludes type-0 combo
            ' herbs.
            Assert.EndsWith(" AND cs.location_id = 2 AND h.herb_id NOT IN (SELECT herb_id FROM herb WHERE herb_type = 0 AND herb_combo = true) ORDER BY h.herb_id",
                            cSQL.report_fetch_stockInfo(sAll, sAll, False, "lt", "2", True))
            Assert.DoesNotContain("herb_brand_tc =", cSQL.report_fetchSTListDetail("lt", sAll, "", True, 0, True))
            Assert.DoesNotContain("WHERE", cSQL.report_fetch_cmbType(sAll))
        Next
        Dim sOne As String = cSQL.report_fetch_stockInfo("甲", "單", True, "lt", "2")
        ' "單" maps to herb_combo = false and "複" to true. True restricts the list to active herbs
        ' below their minimum stock.
        Assert.Contains(" AND herb_brand_tc ='甲' AND herb_combo = false  AND cs.currentStk_herb_stk < h.herb_min_stk AND h.herb_status = 1", sOne)
        Assert.Contains(" AND herb_combo = true", cSQL.report_fetch_stockInfo("All", "複", False, "lt", "2"))
        ' A brand adds a WHERE clause, and the All words leave it out entirely.
        Assert.Contains(" WHERE herb_brand_tc = '甲' Group By", cSQL.report_fetch_cmbType("甲"))
    End Sub

End Class
