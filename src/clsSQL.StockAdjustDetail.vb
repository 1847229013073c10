Option Strict Off
Option Explicit On

Partial Public Class clsSQL

    ''' <summary>
    ''' Builds, but does not run, one INSERT for a stock adjustment detail row, and returns the
    ''' text. The header id comes from psStkAdjID, not from the row, so the caller links the detail
    ''' to its header. Location comes from the class-level sLocationID. The text is written to the
    ''' shared SQL field before it is returned, so the next builder call overwrites the field, but
    ''' the string already returned does not change.
    ''' </summary>
    Public Function insertStkAdjDtl(ByVal psStkAdjID As String, ByVal pdrStkAdjHerb As DataRow, ByVal psStaff As String) As String

        ' The column list and the VALUES list must stay in the same order and have the same count,
        ' 31 each. A column added to one list needs a value added at the same place in the other.
        SQL = "INSERT INTO stock_adjust_detail ("
        SQL &= "stkAdj_id, herb_id, stkAdjDtl_herb_name_tc, stkAdjDtl_herb_name_sc, stkAdjDtl_herb_name_en_lt, stkAdjDtl_herb_name_en_py, "
        SQL &= "stkAdjDtl_herb_brand_tc,stkAdjDtl_herb_brand_sc,stkAdjDtl_herb_brand_en, stkAdjDtl_current_stk, "
        SQL &= "stkAdjDtl_current_stk_unit_tc, stkAdjDtl_current_stk_unit_sc, stkAdjDtl_current_stk_unit_en, "
        SQL &= "stkAdjDtl_herb_qty, stkAdjDtl_herb_unit_tc, stkAdjDtl_herb_unit_sc, stkAdjDtl_herb_unit_en, stkAdjDtl_confirm_qty, "
        SQL &= "stkAdjDtl_confirm_unit_tc, stkAdjDtl_confirm_unit_sc, stkAdjDtl_confirm_unit_en, stkAdjDtl_adj_qty, stkAdjDtl_adj_unit_tc, stkAdjDtl_adj_unit_sc, stkAdjDtl_adj_unit_en, "
        SQL &= "stkAdjDtl_reason, location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        ' Each value is wrapped in single quotes, and any quote inside it is doubled, so O'Neil is
        ' written as 'O''Neil' and stays one literal. A DBNull field gives an empty string from
        ' ToString, so it is stored as '' rather than NULL.
        SQL &= "'" & psStkAdjID.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("herb_id").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_herb_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_herb_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_herb_name_en_lt").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_herb_name_en_py").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_herb_brand_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_herb_brand_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_herb_brand_en").ToString.Replace("'", "''") & "', "
        ' Quantities go in as quoted text just like names, so a stock of 12.5 is written as
        ' '12.5'. The text is whatever ToString gives for the value in the row.
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_current_stk").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_current_stk_unit_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_current_stk_unit_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_current_stk_unit_en").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_herb_qty").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_herb_unit_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_herb_unit_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_herb_unit_en").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_confirm_qty").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_confirm_unit_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_confirm_unit_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_confirm_unit_en").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_adj_qty").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_adj_unit_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_adj_unit_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_adj_unit_en").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdrStkAdjHerb("stkAdjDtl_reason").ToString.Replace("'", "''") & "', "
        ' The location is taken from class state, not from the row, so every detail built here
        ' gets the location set at the time of the call.
        SQL &= "'" & sLocationID.Replace("'", "''") & "', "
        SQL &= "'" & psStaff.Replace("'", "''") & "', "
        ' The creator and the last updater are both psStaff, and both timestamps come from the
        ' database clock through NOW(), not from the client.
        SQL &= "NOW(), "
        SQL &= "'" & psStaff.Replace("'", "''") & "', "
        SQL &= "NOW() "
        SQL &= ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every descriptive, quantity, unit and reason column of one
    ''' detail row from pdrStkAdjHerb. It also resets location_id from sLocationID and stamps
    ''' update_by and update_dt. It leaves create_by and create_dt as they are.
    ''' </summary>
    Public Function updateStkAdjDtl(ByVal pdrStkAdjHerb As DataRow, ByVal psStaff As String) As String

        SQL = "UPDATE stock_adjust_detail SET "
        SQL &= "stkAdjDtl_herb_name_tc = '" & pdrStkAdjHerb("stkAdjDtl_herb_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_herb_name_sc = '" & pdrStkAdjHerb("stkAdjDtl_herb_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_herb_name_en_lt = '" & pdrStkAdjHerb("stkAdjDtl_herb_name_en_lt").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_herb_name_en_py = '" & pdrStkAdjHerb("stkAdjDtl_herb_name_en_py").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_herb_brand_tc = '" & pdrStkAdjHerb("stkAdjDtl_herb_brand_tc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_herb_brand_sc = '" & pdrStkAdjHerb("stkAdjDtl_herb_brand_sc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_herb_brand_en = '" & pdrStkAdjHerb("stkAdjDtl_herb_brand_en").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_current_stk = '" & pdrStkAdjHerb("stkAdjDtl_current_stk").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_current_stk_unit_tc = '" & pdrStkAdjHerb("stkAdjDtl_current_stk_unit_tc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_current_stk_unit_sc = '" & pdrStkAdjHerb("stkAdjDtl_current_stk_unit_sc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_current_stk_unit_en = '" & pdrStkAdjHerb("stkAdjDtl_current_stk_unit_en").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_herb_qty = '" & pdrStkAdjHerb("stkAdjDtl_herb_qty").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_herb_unit_tc = '" & pdrStkAdjHerb("stkAdjDtl_herb_unit_tc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_herb_unit_sc = '" & pdrStkAdjHerb("stkAdjDtl_herb_unit_sc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_herb_unit_en = '" & pdrStkAdjHerb("stkAdjDtl_herb_unit_en").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_confirm_qty = '" & pdrStkAdjHerb("stkAdjDtl_confirm_qty").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_confirm_unit_tc = '" & pdrStkAdjHerb("stkAdjDtl_confirm_unit_tc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_confirm_unit_sc = '" & pdrStkAdjHerb("stkAdjDtl_confirm_unit_sc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_confirm_unit_en = '" & pdrStkAdjHerb("stkAdjDtl_confirm_unit_en").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_adj_qty = '" & pdrStkAdjHerb("stkAdjDtl_adj_qty").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_adj_unit_tc = '" & pdrStkAdjHerb("stkAdjDtl_adj_unit_tc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_adj_unit_sc = '" & pdrStkAdjHerb("stkAdjDtl_adj_unit_sc").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_adj_unit_en = '" & pdrStkAdjHerb("stkAdjDtl_adj_unit_en").ToString.Replace("'", "''") & "', "
        SQL &= "stkAdjDtl_reason = '" & pdrStkAdjHerb("stkAdjDtl_reason").ToString.Replace("'", "''") & "', "
        SQL &= "location_id = '" & sLocationID.Replace("'", "''") & "', "
        SQL &= "update_by = '" & psStaff.Replace("'", "''") & "', "
        SQL &= "update_dt = NOW() "
        ' The row is found by three keys together: the numeric detail id, the header id and the
        ' herb id. CLng turns a stored 42 into the text 42 with no quotes. A DBNull id makes CLng
        ' throw, so this method is only usable for rows that already have an id from the database.
        SQL &= "WHERE stkAdjDtl_id = " & CLng(pdrStkAdjHerb("stkAdjDtl_id")).ToString & " AND "
        ' The header and herb keys are trimmed before quoting, so a herb id of "H01 " in the row
        ' matches 'H01'. The insert does not trim, so keys saved there keep any spaces they had.
        SQL &= "stkAdj_id = '" & pdrStkAdjHerb("stkAdj_id").ToString.Trim.Replace("'", "''") & "' AND "
        SQL &= "herb_id = '" & pdrStkAdjHerb("herb_id").ToString.Trim.Replace("'", "''") & "'"
        Return SQL

    End Function

    ''' <summary>
    ''' Builds a DELETE for a single detail row, matched on the same three keys as updateStkAdjDtl,
    ''' with the same CLng and trim handling. If any key does not match, the statement removes
    ''' nothing and raises no error.
    ''' </summary>
    Public Function deleteStkAdjDtl(ByVal pdr As DataRow) As String

        SQL = "DELETE FROM stock_adjust_detail "
        ' The column is read as "StkAdjDtl_id" here. A DataRow column lookup by name ignores case
        ' when the name is unique in the table, so this finds the same column as the update does.
        SQL &= "WHERE StkAdjDtl_id = " & CLng(pdr("StkAdjDtl_id")).ToString & " AND "
        SQL &= "stkAdj_id = '" & pdr("stkAdj_id").ToString.Trim.Replace("'", "''") & "' AND "
        SQL &= "herb_id = '" & pdr("herb_id").ToString.Trim.Replace("'", "''") & "'"

        Return SQL

    End Function

    ''' <summary>
    ''' Builds a SELECT over all stock shift headers with no filter, so every location and every
    ''' status comes back.
    ''' </summary>
    Public Function fetchStkShift() As String

        SQL = "SELECT "
        SQL &= "stkShift_id, stkShift_staff_id, "
        SQL &= "stkShift_staff_name_tc AS stkShift_staff_name_tc, "
        SQL &= "stkShift_staff_name_sc AS stkShift_staff_name_sc, "
        SQL &= "stkShift_staff_name_en AS stkShift_staff_name_en, "
        SQL &= "stkShift_dt, "
        SQL &= "stkShift_location_name, "
        SQL &= "stkShift_location_id, "
        SQL &= "stkShift_confirm_staff_tc AS stkShift_confirm_staff_tc, "
        SQL &= "stkShift_confirm_staff_sc AS stkShift_confirm_staff_sc, "
        SQL &= "stkShift_confirm_staff_en AS stkShift_confirm_staff_en, "
        SQL &= "stkShift_confirm_dt, "
        SQL &= "stkShift.invStatus_id, "
        SQL &= "inv.invStatus_name_tc AS invStatus_name_tc, "
        SQL &= "inv.invStatus_name_sc AS invStatus_name_sc, "
        SQL &= "inv.invStatus_name_en AS invStatus_name_en, "
        SQL &= "stkShift_progress_status, "
        SQL &= "stkShift_remark, "
        SQL &= "location_id "
        ' The LEFT JOIN keeps shifts whose invStatus_id has no match in inventory_status. For
        ' those shifts the three status name columns come back as NULL.
        SQL &= "FROM stock_shift AS stkShift LEFT JOIN inventory_status AS inv ON stkShift.invStatus_id = inv.invStatus_id "
        ' Rows are sorted newest shift date first. Ties are broken by the newest confirm date,
        ' then by ascending stkShift_id, which gives a stable order for equal dates.
        SQL &= "ORDER BY stkShift_dt DESC, stkShift_confirm_dt DESC, stkShift_id"

        Return SQL

    End Function

    ''' <summary>
    ''' Returns the stored detail lines of one stock shift, with quantities exactly as they were
    ''' saved. An empty psStkShiftID drops the filter and returns the detail lines of every shift.
    ''' </summary>
    Public Function fetchStkShiftDtl(ByVal psStkShiftID As String) As String

        SQL = "SELECT "
        SQL &= "stkShiftDtl_id, "
        SQL &= "stkShift_id, "
        SQL &= "herb_id, "
        SQL &= "stkShiftDtl_herb_name_tc AS stkShiftDtl_herb_name_tc, "
        SQL &= "stkShiftDtl_herb_name_sc AS stkShiftDtl_herb_name_sc, "
        SQL &= "stkShiftDtl_herb_name_en_lt AS stkShiftDtl_herb_name_en_lt, "
        SQL &= "stkShiftDtl_herb_name_en_py AS stkShiftDtl_herb_name_en_py, "
        SQL &= "stkShiftDtl_herb_brand_tc AS stkShiftDtl_herb_brand_tc, "
        SQL &= "stkShiftDtl_herb_brand_sc AS stkShiftDtl_herb_brand_sc, "
        SQL &= "stkShiftDtl_herb_brand_en AS stkShiftDtl_herb_brand_en, "
        SQL &= "stkShiftDtl_current_stk, "
        SQL &= "stkShiftDtl_current_stk_unit_tc AS stkShiftDtl_current_stk_unit_tc, "
        SQL &= "stkShiftDtl_current_stk_unit_sc AS stkShiftDtl_current_stk_unit_sc, "
        SQL &= "stkShiftDtl_current_stk_unit_en AS stkShiftDtl_current_stk_unit_en, "
        SQL &= "stkShiftDtl_herb_qty, "
        SQL &= "stkShiftDtl_herb_unit_tc AS stkShiftDtl_herb_unit_tc, "
        SQL &= "stkShiftDtl_herb_unit_sc AS stkShiftDtl_herb_unit_sc, "
        SQL &= "stkShiftDtl_herb_unit_en AS stkShiftDtl_herb_unit_en, "
        SQL &= "stkShiftDtl_confirm_qty, "
        SQL &= "stkShiftDtl_confirm_unit_tc AS stkShiftDtl_confirm_unit_tc, "
        SQL &= "stkShiftDtl_confirm_unit_sc AS stkShiftDtl_confirm_unit_sc, "
        SQL &= "stkShiftDtl_confirm_unit_en AS stkShiftDtl_confirm_unit_en, "
        SQL &= "stkShiftDtl_Shift_qty, "
        SQL &= "stkShiftDtl_Shift_unit_tc AS stkShiftDtl_Shift_unit_tc, "
        SQL &= "stkShiftDtl_Shift_unit_sc AS stkShiftDtl_Shift_unit_sc, "
        SQL &= "stkShiftDtl_Shift_unit_en AS stkShiftDtl_Shift_unit_en, "
        ' The expiry date is returned as yyyy/mm/dd text, not as a date type, so callers that read
        ' this column get a string.
        SQL &= "date_format(stkShiftDtl_expiry_date, '%Y/%m/%d' ) AS stkShiftDtl_expiry_date, "
        SQL &= "stkShiftDtl_batch_no, "
        SQL &= "stkShiftDtl_weight, "
        SQL &= "stkShiftDtl_ratio, "
        SQL &= "stkShiftDtl_bottle_id, "
        SQL &= "stkShiftDtl_country, "
        SQL &= "stkShiftDtl_version, "
        SQL &= "stkShiftDtl_barCode "
        SQL &= "FROM stock_shift_detail "
        ' VB's IIf evaluates both branches every time, so Replace runs even for an empty id; only
        ' the chosen text is appended. For example, A'1 becomes WHERE stkShift_id = 'A''1'.
        SQL &= IIf(psStkShiftID = "", "", "WHERE stkShift_id = '" & Replace(psStkShiftID, "'", "''") & "' ")
        SQL &= "ORDER BY herb_id"

        Return SQL

    End Function

    ''' <summary>
    ''' Returns the same columns as fetchStkShiftDtl, but the current stock and the shift quantity
    ''' are worked out live from current_stock and herb instead of being read from the saved row.
    ''' The rows are limited to the display location.
    ''' </summary>
    Public Function fetchLoadStkShiftDtl(ByVal psStkShiftID As String) As String

        SQL = "SELECT "
        SQL &= "stkShiftDtl_id, "
        SQL &= "stkShift_id, "
        SQL &= "stkShiftDtl.herb_id, "
        SQL &= "stkShiftDtl_herb_name_tc AS stkShiftDtl_herb_name_tc, "
        SQL &= "stkShiftDtl_herb_name_sc AS stkShiftDtl_herb_name_sc, "
        SQL &= "stkShiftDtl_herb_name_en_lt AS stkShiftDtl_herb_name_en_lt, "
        SQL &= "stkShiftDtl_herb_name_en_py AS stkShiftDtl_herb_name_en_py, "
        SQL &= "stkShiftDtl_herb_brand_tc AS stkShiftDtl_herb_brand_tc, "
        SQL &= "stkShiftDtl_herb_brand_sc AS stkShiftDtl_herb_brand_sc, "
        SQL &= "stkShiftDtl_herb_brand_en AS stkShiftDtl_herb_brand_en, "
        ' The stock column is the current stock divided by the herb's weight. For example, 500 in
        ' stock with a weight of 100 gives 5. If the herb row is missing, herb_weight is NULL, so
        ' the result is NULL.
        SQL &= "(currentStk_herb_stk/herb_weight) AS stkShiftDtl_current_stk, "
        SQL &= "stkShiftDtl_current_stk_unit_tc AS stkShiftDtl_current_stk_unit_tc, "
        SQL &= "stkShiftDtl_current_stk_unit_sc AS stkShiftDtl_current_stk_unit_sc, "
        SQL &= "stkShiftDtl_current_stk_unit_en AS stkShiftDtl_current_stk_unit_en, "
        SQL &= "stkShiftDtl_herb_qty, "
        SQL &= "stkShiftDtl_herb_unit_tc AS stkShiftDtl_herb_unit_tc, "
        SQL &= "stkShiftDtl_herb_unit_sc AS stkShiftDtl_herb_unit_sc, "
        SQL &= "stkShiftDtl_herb_unit_en AS stkShiftDtl_herb_unit_en, "
        SQL &= "stkShiftDtl_confirm_qty, "
        SQL &= "stkShiftDtl_confirm_unit_tc AS stkShiftDtl_confirm_unit_tc, "
        SQL &= "stkShiftDtl_confirm_unit_sc AS stkShiftDtl_confirm_unit_sc, "
        SQL &= "stkShiftDtl_confirm_unit_en AS stkShiftDtl_confirm_unit_en, "
        ' The shift quantity is the live stock less the confirmed quantity. Continuing the
        ' example, 5 minus a confirmed 3 gives 2. A negative result means more was confirmed than
        ' is in stock.
        SQL &= "(currentStk_herb_stk/herb_weight-stkShiftDtl_confirm_qty) AS stkShiftDtl_Shift_qty, "
        SQL &= "stkShiftDtl_Shift_unit_tc AS stkShiftDtl_Shift_unit_tc, "
        SQL &= "stkShiftDtl_Shift_unit_sc AS stkShiftDtl_Shift_unit_sc, "
        SQL &= "stkShiftDtl_Shift_unit_en AS stkShiftDtl_Shift_unit_en, "
        SQL &= "date_format(stkShiftDtl_expiry_date, '%Y/%m/%d' ) AS stkShiftDtl_expiry_date, "
        SQL &= "stkShiftDtl_batch_no, "
        SQL &= "stkShiftDtl_weight, "
        SQL &= "stkShiftDtl_ratio, "
        SQL &= "stkShiftDtl_bottle_id, "
        SQL &= "stkShiftDtl_country, "
        SQL &= "stkShiftDtl_version, "
        SQL &= "stkShiftDtl_barCode "
        ' The joins are nested in parentheses: the detail row is joined to current_stock on
        ' herb_id, then herb is joined through current_stock's herb_id.
        SQL &= "FROM ((stock_shift_detail AS stkShiftDtl LEFT JOIN current_stock AS curStk ON stkShiftDtl.herb_id = curStk.herb_id) "
        SQL &= "LEFT JOIN herb AS h ON curStk.herb_id = h.herb_id) "
        ' The display location is inserted with no quotes, so it must be a literal the SQL accepts
        ' as written, for example 3. Because this filter is on the joined current_stock, detail
        ' rows with no stock record at this location are dropped.
        SQL &= "WHERE curStk.location_id = " & sDispLocationID & " "
        ' AND is used here rather than WHERE because the location filter has already opened the
        ' WHERE clause. With an empty id, the detail rows of all shifts at this location are
        ' returned.
        SQL &= IIf(psStkShiftID = "", "", "AND stkShift_id = '" & Replace(psStkShiftID, "'", "''") & "' ")
        SQL &= "ORDER BY stkShiftDtl.herb_id"

        Return SQL

    End Function

End Class
