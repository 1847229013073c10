' Job 12: stock movements.
Public Class StockMovementTests

    ''' <summary>
    ''' NamedRow over this list yields a row in which each value is its own column name. The
    ''' expected SQL then shows where each stock-in detail column lands.
    ''' </summary>
    Private Const StkInColumns As String = "herb_id, stkInDtl_herb_name_tc, stkInDtl_herb_name_sc, stkInDtl_herb_name_en_lt, stkInDtl_herb_name_en_py, stkInDtl_herb_brand_tc, stkInDtl_herb_brand_sc, stkInDtl_herb_brand_en, stkInDtl_current_stk, stkInDtl_po_qty, stkInDtl_po_unit_tc, stkInDtl_po_unit_sc, stkInDtl_po_unit_en, stkInDtl_herb_qty, stkInDtl_herb_unit_tc, stkInDtl_herb_unit_sc, stkInDtl_herb_unit_en, stkInDtl_confirm_qty, stkInDtl_confirm_unit_tc, stkInDtl_confirm_unit_sc, stkInDtl_confirm_unit_en, stkInDtl_cost, stkInDtl_batch_no, stkInDtl_expiry_date, stkInDtl_weight, stkInDtl_ratio, stkInDtl_bottle_id, stkInDtl_country, stkInDtl_version, stkInDtl_barcode"

    ''' <summary>
    ''' Uses MySQL, traditional Chinese and location 2. Covers purchase orders and their details,
    ''' stock in, stock take, adjustments, shifts and shift-detail updates.
    ''' </summary>
    <Fact>
    Public Sub StockMovementJob()
        Dim cSQL As clsSQL = NewSQL(1, "tc", "2")
        ' The empty total-cost argument becomes '0' and the progress status starts at '0'. The
        ' order date and both audit timestamps take NOW().
        Assert.Equal("INSERT INTO purchase_order (po_id, po_staff_id, po_staff_name_tc, po_staff_name_sc, po_staff_name_en, po_dt, po_remark, po_total_cost, invStatus_id, po_progress_status, location_id, create_by, create_dt, update_by, update_dt) VALUES ('PO-1', '2-0001', '陳', '陈', 'O''Chan', NOW(), 'O''K', '0', '1', '0', '2', 'amy', NOW(), 'amy', NOW() )",
                     cSQL.insertPO("PO-1", "2-0001", "amy", "陳", "陈", "O'Chan", "O'K", "", "1"))
        Dim drPO As DataRow = NamedRow("herb_id, poDtl_herb_name_tc, poDtl_herb_name_sc, poDtl_herb_name_en_lt, poDtl_herb_name_en_py, poDtl_herb_brand_tc, poDtl_herb_brand_sc, poDtl_herb_brand_en, poDtl_current_stk, poDtl_suggest_stk, poDtl_herb_qty, poDtl_herb_unit_tc, poDtl_herb_unit_sc, poDtl_herb_unit_en, poDtl_confirm_qty, poDtl_confirm_unit_tc, poDtl_confirm_unit_sc, poDtl_confirm_unit_en, poDtl_cost")
        ' After the order id, each detail value is copied in column order. The configured location
        ' and the user argument follow.
        Assert.EndsWith("VALUES ('PO-1', 'herb_id', 'poDtl_herb_name_tc', 'poDtl_herb_name_sc', 'poDtl_herb_name_en_lt', 'poDtl_herb_name_en_py', 'poDtl_herb_brand_tc', 'poDtl_herb_brand_sc', 'poDtl_herb_brand_en', 'poDtl_current_stk', 'poDtl_suggest_stk', 'poDtl_herb_qty', 'poDtl_herb_unit_tc', 'poDtl_herb_unit_sc', 'poDtl_herb_unit_en', 'poDtl_confirm_qty', 'poDtl_confirm_unit_tc', 'poDtl_confirm_unit_sc', 'poDtl_confirm_unit_en', 'poDtl_cost', '2', 'amy', NOW(), 'amy', NOW() )",
                        cSQL.insertPODtl("PO-1", drPO, "amy"))

        ' The remark's quote is doubled. This overload takes no user argument, and the staff's
        ' traditional-Chinese name fills create_by and update_by.
        Assert.EndsWith("VALUES ('SI-1', '2-0001', '陳', '陈', 'Chan', NOW(), 'PO-1', 'it''s', '3', '0', '2', '陳', NOW(), '陳', NOW() )",
                        cSQL.insertStkIn("SI-1", "PO-1", "2-0001", "陳", "陈", "Chan", "it's", "3"))
        ' True selects the shift-in column list. po_id is written empty, and the shift id,
        ' 'Central' and the configured location fill the shift columns. The final argument '4'
        ' appears after the progress status.
        Dim sShiftIn As String = cSQL.insertStkIn("SI-2", "SS-1", "2-0001", "陳", "陈", "Chan", "", "3", True, "Central", "4")
        Assert.Contains("po_id, stkShift_id, stkShift_location_name, stkShift_location_id, stkIn_remark,", sShiftIn)
        Assert.Contains("NOW(), '', 'SS-1', 'Central', '2', '', '3', '0', '4', '陳', ", sShiftIn)
        Dim drStkIn As DataRow = NamedRow(StkInColumns)
        drStkIn("stkInDtl_batch_no") = "B'1"
        ' Apart from the batch number, every column holds its own name. Only the batch number's
        ' quote needs doubling.
        Dim sStkInDtl As String = cSQL.insertStkInDtl("SI-1", drStkIn, "amy")
        Assert.Contains("VALUES ('SI-1', 'herb_id', 'stkInDtl_herb_name_tc', ", sStkInDtl)
        Assert.Contains("'stkInDtl_current_stk', 'stkInDtl_po_qty', 'stkInDtl_po_unit_tc', 'stkInDtl_po_unit_sc', 'stkInDtl_po_unit_en', 'stkInDtl_herb_qty', ", sStkInDtl)
        ' The batch, expiry, weight, ratio, bottle, country, version and barcode values come after
        ' the audit columns, not among the other detail values.
        Assert.EndsWith("'stkInDtl_cost', '2', 'amy', NOW(), 'amy', NOW(), 'B''1' , 'stkInDtl_expiry_date' ,'stkInDtl_weight' , 'stkInDtl_ratio' , 'stkInDtl_bottle_id' , 'stkInDtl_country' , 'stkInDtl_version' ,'stkInDtl_barcode' )", sStkInDtl)

        ' On MySQL a backslash in the remark is doubled.
        Assert.EndsWith("VALUES ('ST-1', '2-0001', '陳', '陈', 'Chan', NOW(), 'a\\b', '7', '0', '2', 'amy', NOW(), 'amy', NOW() )",
                        cSQL.insertStkTake("ST-1", "2-0001", "amy", "陳", "陈", "Chan", "a\b", "7"))
        ' False selects the unconfirmed take. Its calculated quantity is current stock plus the
        ' difference, and the rows are limited to the configured location.
        Dim sTake As String = cSQL.fetchLoadStkTakeDtl("ST-1", False)
        Assert.StartsWith("SELECT '0' AS ID, IF((stkTakeDtl_confirm_qty-currentStk_herb_stk)=0,'0','1') AS MODI, ", sTake)
        Assert.Contains("currentStk_herb_stk + stkTakeDtl_diff_qty AS stkTakeDtl_herb_cal_qty, ", sTake)
        Assert.EndsWith("WHERE stkTake_id = 'ST-1' AND curStk.location_id = 2 ORDER BY h.herb_id", sTake)
        ' This time the traditional-name argument carries the apostrophe, so its quote is doubled.
        ' create_by comes from the user argument instead.
        Assert.EndsWith("VALUES ('SA-1', '2-0001', 'O''Neil', '陈', 'Chan', NOW(), '', '7', '0', '2', 'amy', NOW(), 'amy', NOW() )",
                        cSQL.insertStkAdj("SA-1", "2-0001", "amy", "O'Neil", "陈", "Chan", "", "7"))
        ' The shift insert doubles the quote in its remark, and 'Central' and '4' keep their
        ' argument order.
        Assert.EndsWith("VALUES ('SS-1', '2-0001', '陳', '陈', 'Chan', NOW(), 'Central', '4', 'it''s', '5', '0', '2', 'amy', NOW(), 'amy', NOW() )",
                        cSQL.insertStkShift("SS-1", "2-0001", "amy", "陳", "陈", "Chan", "Central", "4", "it's", "5"))

        ' The shift row is overridden with a numeric detail id, a whitespace-only weight and a
        ' batch number that holds a quote.
        Dim drShift As DataRow = NamedRow("stkShiftDtl_id, stkShift_id, herb_id, stkShiftDtl_herb_name_tc, stkShiftDtl_herb_name_sc, stkShiftDtl_herb_name_en_lt, stkShiftDtl_herb_name_en_py, stkShiftDtl_herb_brand_tc, stkShiftDtl_herb_brand_sc, stkShiftDtl_herb_brand_en, stkShiftDtl_current_stk, stkShiftDtl_current_stk_unit_tc, stkShiftDtl_current_stk_unit_sc, stkShiftDtl_current_stk_unit_en, stkShiftDtl_herb_qty, stkShiftDtl_herb_unit_tc, stkShiftDtl_herb_unit_sc, stkShiftDtl_herb_unit_en, stkShiftDtl_confirm_qty, stkShiftDtl_confirm_unit_tc, stkShiftDtl_confirm_unit_sc, stkShiftDtl_confirm_unit_en, stkShiftDtl_Shift_qty, stkShiftDtl_Shift_unit_tc, stkShiftDtl_Shift_unit_sc, stkShiftDtl_Shift_unit_en, stkShiftDtl_expiry_date, stkShiftDtl_batch_no, stkShiftDtl_weight, stkShiftDtl_ratio, stkShiftDtl_bottle_id, stkShiftDtl_country, stkShiftDtl_version, stkShiftDtl_barCode")
        drShift("stkShiftDtl_id") = "9"
        drShift("stkShiftDtl_weight") = " "
        drShift("stkShiftDtl_batch_no") = "B'1"
        ' The whitespace-only weight is written as a bare null. The batch number's quote is
        ' doubled, and the other columns keep their self-named values.
        Dim sShift As String = cSQL.updateStkShiftDtl(drShift, "bob")
        Assert.StartsWith("UPDATE stock_shift_detail SET stkShiftDtl_herb_name_tc = 'stkShiftDtl_herb_name_tc', ", sShift)
        Assert.Contains("stkShiftDtl_Shift_qty = 'stkShiftDtl_Shift_qty', stkShiftDtl_Shift_unit_tc = 'stkShiftDtl_Shift_unit_tc', ", sShift)
        Assert.Contains("stkShiftDtl_expiry_date = 'stkShiftDtl_expiry_date' , stkShiftDtl_batch_no = 'B''1', stkShiftDtl_weight = null, stkShiftDtl_ratio = 'stkShiftDtl_ratio' , ", sShift)
        ' The numeric detail id is unquoted in the WHERE clause, while the shift id and herb id
        ' from the row are quoted. The location comes from the settings.
        Assert.EndsWith("location_id = '2', update_by = 'bob', update_dt = NOW() WHERE stkShiftDtl_id = 9 AND stkShift_id = 'stkShift_id' AND herb_id = 'herb_id'", sShift)
    End Sub

    ''' <summary>
    ''' Empty order quantity and units become NULL, and the empty cost becomes '0'. Empty expiry,
    ''' weight and ratio become null, and the configured location '1' follows the cost.
    ''' </summary>
    <Fact>
    Public Sub StockInDetailWithoutOrderOrBatchValues()
        Dim drStkIn As DataRow = NamedRow(StkInColumns)
        For Each sCol As String In {"stkInDtl_po_qty", "stkInDtl_po_unit_tc", "stkInDtl_po_unit_sc", "stkInDtl_po_unit_en", "stkInDtl_cost", "stkInDtl_expiry_date", "stkInDtl_weight", "stkInDtl_ratio"}
            drStkIn(sCol) = ""
        Next
        Dim sSQL As String = NewSQL(1).insertStkInDtl("SI-1", drStkIn, "amy")
        Assert.Contains("'stkInDtl_current_stk', NULL, NULL, NULL, NULL, 'stkInDtl_herb_qty', ", sSQL)
        Assert.Contains("'stkInDtl_confirm_unit_en', '0', '1', ", sSQL)
        Assert.Contains("'stkInDtl_batch_no' , null,null, null, 'stkInDtl_bottle_id' ", sSQL)
    End Sub

    ''' <summary>
    ''' Uses Access with a confirmed take. The quote in the id is doubled and IIF replaces IF. The
    ''' quantity columns read the stored take values instead of computing from current stock.
    ''' </summary>
    <Fact>
    Public Sub ConfirmedStockTakeForAccess()
        Dim sTake As String = NewSQL(0).fetchLoadStkTakeDtl("ST'1", True)
        Assert.StartsWith("SELECT '0' AS ID, IIF((stkTakeDtl_confirm_qty-currentStk_herb_stk)=0,'0','1') AS MODI, ", sTake)
        Assert.Contains("stkTakeDtl_herb_qty AS stkTakeDtl_herb_cal_qty, ", sTake)
        Assert.Contains("WHERE stkTake_id = 'ST''1' AND ", sTake)
        Assert.Contains("stkTakeDtl_confirm_qty AS stkTakeDtl_confirm_qty, ", sTake)
        ' Access labels herb status in Chinese and flags rows whose recorded stock equals current
        ' stock.
        Assert.Contains("h.herb_status, IIF(h.herb_status = 0, '停用', '啟用') AS herb_status_name, ", sTake)
        Assert.Contains(" IIF(stkTakeDtl_current_stk = currentStk_herb_stk, 1 , 0) AS bEqual ", sTake)
    End Sub

    ''' <summary>
    ''' Uses MySQL. The update methods and the shift-detail insert double quotes in staff names,
    ''' remarks, batch numbers and barcodes.
    ''' </summary>
    <Fact>
    Public Sub StockMovementTextIsEscaped()
        Dim cSQL As clsSQL = NewSQL(1)
        Dim sPO As String = cSQL.updatePO("PO-1", "2-0001", "O'Neil", "", "", "D'Arcy", "", "", "", "", "", "2")
        Assert.Contains("po_staff_name_tc = 'O''Neil', ", sPO)
        Assert.Contains("po_confirm_staff_tc = 'D''Arcy', ", sPO)
        Assert.Contains("stkIn_remark = 'it''s', ", cSQL.updateStkIn("SI-1", "PO-1", "2-0001", "O'Neil", "", "", "", "", "", "", "it's", "3"))
        ' updateStkInDtl also reads the detail id and the header id, so both are added to the
        ' shared column list.
        Dim drStkIn As DataRow = NamedRow(StkInColumns & ", stkInDtl_id, stkIn_id")
        drStkIn("stkInDtl_batch_no") = "B'1"
        Assert.Contains("stkInDtl_batch_no = 'B''1', ", cSQL.updateStkInDtl(drStkIn, "amy"))
        Dim sShift As String = cSQL.updateStkShift("SS-1", "2-0001", "amy", "O'Neil", "", "", "D'Arcy", "", "", "", "Central", "4", "it's", "8")
        Assert.Contains("stkShift_remark = 'it''s', ", sShift)
        Assert.Contains("stkShift_confirm_staff_tc = 'D''Arcy', ", sShift)
        ' This is the full shift-detail column list again. Only the batch number and barcode are
        ' changed, to quoted text.
        Dim drShift As DataRow = NamedRow("stkShiftDtl_id, stkShift_id, herb_id, stkShiftDtl_herb_name_tc, stkShiftDtl_herb_name_sc, stkShiftDtl_herb_name_en_lt, stkShiftDtl_herb_name_en_py, stkShiftDtl_herb_brand_tc, stkShiftDtl_herb_brand_sc, stkShiftDtl_herb_brand_en, stkShiftDtl_current_stk, stkShiftDtl_current_stk_unit_tc, stkShiftDtl_current_stk_unit_sc, stkShiftDtl_current_stk_unit_en, stkShiftDtl_herb_qty, stkShiftDtl_herb_unit_tc, stkShiftDtl_herb_unit_sc, stkShiftDtl_herb_unit_en, stkShiftDtl_confirm_qty, stkShiftDtl_confirm_unit_tc, stkShiftDtl_confirm_unit_sc, stkShiftDtl_confirm_unit_en, stkShiftDtl_Shift_qty, stkShiftDtl_Shift_unit_tc, stkShiftDtl_Shift_unit_sc, stkShiftDtl_Shift_unit_en, stkShiftDtl_expiry_date, stkShiftDtl_batch_no, stkShiftDtl_weight, stkShiftDtl_ratio, stkShiftDtl_bottle_id, stkShiftDtl_country, stkShiftDtl_version, stkShiftDtl_barCode")
        drShift("stkShiftDtl_batch_no") = "B'1"
        drShift("stkShiftDtl_barCode") = "BC'1"
        Dim sShiftDtl As String = cSQL.insertStkShiftDtl("SS-1", drShift, "amy")
        Assert.Contains(" 'B''1', ", sShiftDtl)
        Assert.Contains(" 'BC''1', ", sShiftDtl)
    End Sub

End Class
