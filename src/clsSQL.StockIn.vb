Partial Public Class clsSQL


#Region "Store In Stock Import"
    ''' <summary>
    ''' Builds an INSERT for a stock-in header. With pbStkShift False it is an ordinary receipt:
    ''' psPOID goes into po_id and location_id is sLocationID. With pbStkShift True, three stkShift
    ''' columns are added and po_id is stored as an empty string. psPOID then goes into stkShift_id,
    ''' psLocation and sLocationID fill the shift location name and id, and location_id takes
    ''' psLocationID instead.
    ''' </summary>
    Public Function insertStkIn(ByVal psStkInID As String, ByVal psPOID As String, ByVal psStaff_id As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, _
                   ByVal psStaff_en As String, ByVal psRemark As String, ByVal psStatus As String, Optional ByVal pbStkShift As Boolean = False, Optional ByVal psLocation As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO stock_in ("
        SQL += "stkIn_id, stkIn_staff_id, stkIn_staff_name_tc, stkIn_staff_name_sc, stkIn_staff_name_en, stkIn_dt, po_id, "
        ' The optional columns are added here, and their values in the matching branch below at
        ' the same position, so both places must change together or values land in the wrong
        ' columns.
        SQL += IIf(pbStkShift = False, "", "stkShift_id, stkShift_location_name, stkShift_location_id, ")
        SQL += "stkIn_remark, invStatus_id, "
        SQL += "stkIn_progress_status, location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & SqlText(psStkInID) & "', "
        SQL += "'" & SqlText(psStaff_id) & "', "
        SQL += "'" & SqlText(psStaff_tc) & "', "
        SQL += "'" & SqlText(psStaff_sc) & "', "
        SQL += "'" & SqlText(psStaff_en) & "', "
        SQL += "NOW(), "
        If pbStkShift = False Then
            SQL += "'" & SqlText(psPOID) & "', "
        Else
            SQL += "'', "
            SQL += "'" & SqlText(psPOID) & "', "
            SQL += "'" & SqlText(psLocation) & "', "
            SQL += "'" & sLocationID & "', "
        End If
        SQL += "'" & SqlText(psRemark) & "', "
        SQL += "'" & SqlText(psStatus) & "', "
        ' stkIn_progress_status always starts at '0', and create_by and update_by record
        ' psStaff_tc rather than psStaff_id.
        SQL += "'0', "
        SQL += "'" & IIf(pbStkShift = False, sLocationID, psLocationID) & "', "
        SQL += "'" & SqlText(psStaff_tc) & "', "
        SQL += "NOW(), "
        SQL += "'" & SqlText(psStaff_tc) & "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Rewrites a stock-in header matched by stkIn_id. An empty psDate stamps the server's NOW() as
    ''' the stock-in time; any other text is stored as given.
    ''' </summary>
    Public Function updateStkIn(ByVal psStkInID As String, ByVal psPOID As String, ByVal psStaff_id As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, _
                   ByVal psStaff_en As String, ByVal psConfirmStaff_tc As String, ByVal psConfirmStaff_sc As String, ByVal psConfirmStaff_en As String, ByVal psDate As String, ByVal psRemark As String, ByVal psStatus As String) As String
        SQL = "UPDATE stock_in SET "
        SQL += "stkIn_staff_id = '" & SqlText(psStaff_id) & "', "
        SQL += "stkIn_staff_name_tc = '" & SqlText(psStaff_tc) & "', "
        SQL += "stkIn_staff_name_sc = '" & SqlText(psStaff_sc) & "', "
        SQL += "stkIn_staff_name_en = '" & SqlText(psStaff_en) & "', "
        SQL += "stkIn_dt = " & IIf(psDate = "", "NOW()", "'" & SqlText(psDate) & "'") & ", "
        SQL += "po_id = '" & SqlText(psPOID) & "', "
        SQL += "stkIn_remark = '" & SqlText(psRemark) & "', "
        SQL += "invStatus_id = '" & SqlText(psStatus) & "', "
        ' The four confirm columns are filled only when psStatus is "8"; every other status writes
        ' NULL to all four. Saving with another status therefore clears a confirmation recorded
        ' earlier.
        SQL += "stkIn_confirm_staff_tc = " & IIf(psStatus = "8", "'" & SqlText(psConfirmStaff_tc) & "'", "NULL") & ", "
        SQL += "stkIn_confirm_staff_sc = " & IIf(psStatus = "8", "'" & SqlText(psConfirmStaff_sc) & "'", "NULL") & ", "
        SQL += "stkIn_confirm_staff_en = " & IIf(psStatus = "8", "'" & SqlText(psConfirmStaff_en) & "'", "NULL") & ", "
        SQL += "stkIn_confirm_dt = " & IIf(psStatus = "8", "NOW()", "NULL") & ", "
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & SqlText(psStaff_tc) & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE stkIn_id = '" & SqlText(psStkInID) & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Sets the stock-in's invStatus_id to '9' and updates its location and audit columns. Detail
    ''' rows are not touched by this statement.
    ''' </summary>
    Public Function cancelStkIn(ByVal psStkInID As String, ByVal psStaff As String) As String
        SQL = "UPDATE stock_in SET "
        SQL += "invStatus_id = '9', "
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE stkIn_id = '" & psStkInID & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds an INSERT for one detail line from a row, and the 33 listed columns and the values
    ''' appended below must stay in the same order. Text columns have single quotes doubled by
    ''' Replace before quoting, while quantity columns are quoted as they stand.
    ''' </summary>
    Public Function insertStkInDtl(ByVal psStkInID As String, ByVal pdrStkInHerb As DataRow, ByVal psStaff As String) As String
        SQL = "INSERT INTO stock_in_detail ("
        SQL += "stkIn_id, herb_id, stkInDtl_herb_name_tc, stkInDtl_herb_name_sc, stkInDtl_herb_name_en_lt, stkInDtl_herb_name_en_py, "
        SQL += "stkInDtl_herb_brand_tc, stkInDtl_herb_brand_sc, stkInDtl_herb_brand_en, stkInDtl_current_stk, stkInDtl_po_qty, "
        SQL += "stkInDtl_po_unit_tc, stkInDtl_po_unit_sc, stkInDtl_po_unit_en, stkInDtl_herb_qty, stkInDtl_herb_unit_tc, "
        SQL += "stkInDtl_herb_unit_sc, stkInDtl_herb_unit_en, stkInDtl_confirm_qty, "
        SQL += "stkInDtl_confirm_unit_tc, stkInDtl_confirm_unit_sc, stkInDtl_confirm_unit_en, stkInDtl_cost, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt, "
        SQL += "stkInDtl_batch_no, stkInDtl_expiry_date, stkInDtl_weight, stkInDtl_ratio , stkInDtl_bottle_id, stkInDtl_country, stkInDtl_version, stkInDtl_barcode "
        SQL += ") VALUES ("
        SQL += "'" & SqlText(psStkInID) & "', "
        SQL += "'" & SqlText(pdrStkInHerb("herb_id").ToString) & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_herb_name_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_herb_name_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_herb_name_en_lt").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_herb_name_en_py").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_herb_brand_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_herb_brand_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_herb_brand_en").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_current_stk").ToString() & "', "
        ' Empty purchase-order quantity and unit values become SQL NULL instead of an empty
        ' string. The unit check runs on the already-escaped text, which is empty only when the
        ' original is.
        SQL += IIf(pdrStkInHerb("stkInDtl_po_qty").ToString = "", "NULL", "'" & pdrStkInHerb("stkInDtl_po_qty").ToString & "'") & ", "
        SQL += IIf(pdrStkInHerb("stkInDtl_po_unit_tc").ToString().Replace("'", "''") = "", "NULL", "'" & pdrStkInHerb("stkInDtl_po_unit_tc").ToString().Replace("'", "''") & "'") & ", "
        SQL += IIf(pdrStkInHerb("stkInDtl_po_unit_sc").ToString().Replace("'", "''") = "", "NULL", "'" & pdrStkInHerb("stkInDtl_po_unit_sc").ToString().Replace("'", "''") & "'") & ", "
        SQL += IIf(pdrStkInHerb("stkInDtl_po_unit_en").ToString().Replace("'", "''") = "", "NULL", "'" & pdrStkInHerb("stkInDtl_po_unit_en").ToString().Replace("'", "''") & "'") & ", "
        SQL += "'" & pdrStkInHerb("stkInDtl_herb_qty").ToString() & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_herb_unit_tc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_herb_unit_sc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_herb_unit_en").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_confirm_qty").ToString() & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_confirm_unit_tc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_confirm_unit_sc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrStkInHerb("stkInDtl_confirm_unit_en").ToString().Replace("'", "''") & "', "
        ' An empty cost is stored as '0', so the cost column always receives a value.
        SQL += "'" & IIf(pdrStkInHerb("stkInDtl_cost").ToString() = "", 0, pdrStkInHerb("stkInDtl_cost").ToString()) & "', "
        SQL += "'" & sLocationID & "', "
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW(), "
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW(), "
        ' Batch, bottle, country, version and barcode are always quoted text, possibly empty.
        ' Expiry date, weight and ratio become NULL when blank after trimming.
        SQL += "'" & SqlText(pdrStkInHerb("stkInDtl_batch_no").ToString().Trim) & "' , "
        SQL += If(pdrStkInHerb("stkInDtl_expiry_date").ToString().Trim = "", "null", "'" & SqlText(pdrStkInHerb("stkInDtl_expiry_date")) & "' ") & ","
        SQL += If(pdrStkInHerb("stkInDtl_weight").ToString().Trim = "", "null", "'" & SqlText(pdrStkInHerb("stkInDtl_weight").ToString().Trim) & "' ") & ", "
        SQL += If(pdrStkInHerb("stkInDtl_ratio").ToString().Trim = "", "null", "'" & SqlText(pdrStkInHerb("stkInDtl_ratio").ToString().Trim) & "' ") & ", "
        SQL += "'" & SqlText(pdrStkInHerb("stkInDtl_bottle_id").ToString().Trim) & "' , "
        SQL += "'" & SqlText(pdrStkInHerb("stkInDtl_country").ToString().Trim) & "' , "
        SQL += "'" & SqlText(pdrStkInHerb("stkInDtl_version").ToString().Trim) & "' ,"
        SQL += "'" & SqlText(pdrStkInHerb("stkInDtl_barcode").ToString().Trim) & "' "
        SQL += ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Updates one detail line matched by stkInDtl_id, stkIn_id and herb_id together. Only names,
    ''' brands, current stock, herb and confirm quantities with units, cost, batch and expiry
    ''' change. The purchase-order columns, weight, ratio, bottle, country, version and barcode keep
    ''' their inserted values.
    ''' </summary>
    Public Function updateStkInDtl(ByVal pdrStkInHerb As DataRow, ByVal psStaff As String) As String
        SQL = "UPDATE stock_in_detail SET "
        SQL += "stkInDtl_herb_name_tc = '" & pdrStkInHerb("stkInDtl_herb_name_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_herb_name_sc = '" & pdrStkInHerb("stkInDtl_herb_name_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_herb_name_en_lt = '" & pdrStkInHerb("stkInDtl_herb_name_en_lt").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_herb_name_en_py = '" & pdrStkInHerb("stkInDtl_herb_name_en_py").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_herb_brand_tc = '" & pdrStkInHerb("stkInDtl_herb_brand_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_herb_brand_sc = '" & pdrStkInHerb("stkInDtl_herb_brand_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_herb_brand_en = '" & pdrStkInHerb("stkInDtl_herb_brand_en").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_current_stk = '" & pdrStkInHerb("stkInDtl_current_stk").ToString() & "', "
        SQL += "stkInDtl_herb_qty = '" & pdrStkInHerb("stkInDtl_herb_qty").ToString() & "', "
        SQL += "stkInDtl_herb_unit_tc = '" & pdrStkInHerb("stkInDtl_herb_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_herb_unit_sc = '" & pdrStkInHerb("stkInDtl_herb_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_herb_unit_en = '" & pdrStkInHerb("stkInDtl_herb_unit_en").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_confirm_qty = '" & pdrStkInHerb("stkInDtl_confirm_qty").ToString() & "', "
        SQL += "stkInDtl_confirm_unit_tc = '" & pdrStkInHerb("stkInDtl_confirm_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_confirm_unit_sc = '" & pdrStkInHerb("stkInDtl_confirm_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_confirm_unit_en = '" & pdrStkInHerb("stkInDtl_confirm_unit_en").ToString.Replace("'", "''") & "', "
        SQL += "stkInDtl_cost = '" & pdrStkInHerb("stkInDtl_cost").ToString() & "', "
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & SqlText(psStaff) & "', "
        SQL += "stkInDtl_batch_no = '" & SqlText(pdrStkInHerb("stkInDtl_batch_no").ToString().Trim) & "', "
        ' A blank expiry date clears the column to NULL rather than storing an empty string.
        SQL += "stkInDtl_expiry_date =" & If(pdrStkInHerb("stkInDtl_expiry_date").ToString().Trim = "", "null", "'" & SqlText(pdrStkInHerb("stkInDtl_expiry_date").ToString().Trim) & "' ") & ", "
        SQL += "update_dt = NOW() "
        ' stkInDtl_id is appended unquoted, so the row value must be numeric text for the
        ' comparison to parse.
        SQL += "WHERE stkInDtl_id = " & pdrStkInHerb("stkInDtl_id").ToString & " AND "
        SQL += "stkIn_id = '" & SqlText(pdrStkInHerb("stkIn_id").ToString.Trim) & "' AND "
        SQL += "herb_id = '" & SqlText(pdrStkInHerb("herb_id").ToString.Trim) & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Deletes a single detail line using the same three-key match as updateStkInDtl. Values are
    ''' trimmed and appended without SqlText.
    ''' </summary>
    Public Function deleteStkInDtl(ByVal pdr As DataRow) As String
        SQL = "DELETE FROM stock_in_detail "
        SQL += "WHERE StkInDtl_id = " & pdr("StkInDtl_id").ToString.Trim & " AND "
        SQL += "stkIn_id = '" & pdr("stkIn_id").ToString.Trim & "' AND "
        SQL += "herb_id = '" & pdr("herb_id").ToString.Trim & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Returns one column, stkShiftMode, which is true when stkShift_id is neither NULL nor empty
    ''' and false otherwise. The class-level type field picks the conditional function name: 0 gives
    ''' IIF, any other value gives IF.
    ''' </summary>
    Public Function fetchStkShiftMode(ByVal psStkInID As String) As String
        SQL = "SELECT " & IIf(type = 0, "IIF", "IF") & "(stkShift_id IS NULL OR stkShift_id = '',False,True) AS stkShiftMode "
        SQL += "FROM stock_in WHERE stkIn_id = '" & psStkInID & "'"

        Return SQL
    End Function

#End Region

#Region "Stock Take"

    ''' <summary>
    ''' Lists every stock take, with no WHERE and so across all locations, along with the three
    ''' status name columns. The LEFT JOIN keeps stock takes whose invStatus_id has no
    ''' inventory_status row; their names come back null. Rows are ordered newest stkTake_dt first,
    ''' then newest confirm date, then stkTake_id as the final tiebreak.
    ''' </summary>
    Public Function fetchStkTake() As String
        SQL = "SELECT "
        SQL += "stkTake_id, stkTake_staff_id, "
        SQL += "stkTake_staff_name_tc AS stkTake_staff_name_tc, "
        SQL += "stkTake_staff_name_sc AS stkTake_staff_name_sc, "
        SQL += "stkTake_staff_name_en AS stkTake_staff_name_en, "
        SQL += "stkTake_dt, "
        SQL += "stkTake_confirm_staff_tc ,"
        SQL += "stkTake_confirm_staff_sc ,"
        SQL += "stkTake_confirm_staff_en ,"
        SQL += "stkTake_confirm_dt, "
        ' invStatus_id exists in both joined tables, so it is qualified with the stkTake alias to
        ' keep the column reference unambiguous.
        SQL += "stkTake.invStatus_id, "
        SQL += "inv.invStatus_name_tc, "
        SQL += "inv.invStatus_name_sc, "
        SQL += "inv.invStatus_name_en, "
        SQL += "stkTake_progress_status, "
        SQL += "stkTake_remark, "
        SQL += "location_id  "
        SQL += "FROM stock_take AS stkTake LEFT JOIN inventory_status AS inv ON stkTake.invStatus_id = inv.invStatus_id "
        SQL += "ORDER BY stkTake_dt DESC, stkTake_confirm_dt DESC, stkTake_id"

        Return SQL
    End Function

#End Region

End Class
