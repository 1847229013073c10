Partial Public Class clsSQL
    ''' <summary>
    ''' Builds a new purchase order insert. The order date, create_dt and update_dt all come from
    ''' the server's NOW(). psStatus goes into invStatus_id, and the progress status starts at '0'.
    ''' psStaff fills both create_by and update_by, while psStaff_id and the three name variants
    ''' fill the po_staff columns.
    ''' </summary>
    Function insertPO(ByVal psPOID As String, ByVal psStaff_id As String, ByVal psStaff As String _
                      , ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String _
                      , ByVal psRemark As String, ByVal psTotalCost As String, ByVal psStatus As String) As String

        SQL = "INSERT INTO purchase_order ("
        SQL += "po_id, po_staff_id, po_staff_name_tc, po_staff_name_sc, po_staff_name_en, po_dt, po_remark, po_total_cost, invStatus_id, "
        SQL += "po_progress_status, location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & SqlText(psPOID) & "', "
        SQL += "'" & SqlText(psStaff_id) & "', "
        SQL += "'" & SqlText(psStaff_tc) & "', "
        SQL += "'" & SqlText(psStaff_sc) & "', "
        SQL += "'" & SqlText(psStaff_en) & "', "
        SQL += "NOW(), "
        ' The remark's single quotes are doubled with the VB Replace function.
        SQL += "'" & Replace(psRemark, "'", "''") & "', "
        ' An empty total cost becomes 0. psTotalCost must not be Nothing, because ToString is
        ' called on it.
        SQL += "'" & IIf(psTotalCost.ToString = "", 0, psTotalCost.ToString) & "', "
        SQL += "'" & SqlText(psStatus) & "', "
        SQL += "'0', "
        ' sLocationID is quoted here, unlike in the payment inserts.
        SQL += "'" & sLocationID & "', "
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW(), "
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW() "
        SQL += ")"
        Return SQL
    End Function
    ''' <summary>
    ''' Overwrites every header field of the order psPOID: staff, date, remark, cost, status,
    ''' confirmation and location.
    ''' </summary>
    Function updatePO(ByVal psPOID As String, ByVal psStaff_id As String, ByVal psStaff_tc As String _
                      , ByVal psStaff_sc As String, ByVal psStaff_en As String, ByVal psConfirmStaff_tc As String _
                      , ByVal psConfirmStaff_sc As String, ByVal psConfirmStaff_en As String, ByVal psDate As String _
                      , ByVal psRemark As String, ByVal psTotalCost As String, ByVal psStatus As String) As String


        SQL = "UPDATE purchase_order SET "
        SQL += "po_staff_id = '" & SqlText(psStaff_id) & "', "
        SQL += "po_staff_name_tc = '" & SqlText(psStaff_tc) & "', "
        SQL += "po_staff_name_sc = '" & SqlText(psStaff_sc) & "', "
        SQL += "po_staff_name_en = '" & SqlText(psStaff_en) & "', "
        ' An empty psDate sets the order date to the server's NOW(). Otherwise the given text is
        ' stored after SqlText.
        SQL += "po_dt = " & IIf(psDate = "", "NOW()", "'" & SqlText(psDate) & "'") & ", "
        SQL += "po_remark = '" & Replace(psRemark, "'", "''") & "', "
        SQL += "po_total_cost = '" & IIf(psTotalCost.ToString = "", 0, psTotalCost.ToString) & "', "
        SQL += "invStatus_id = '" & SqlText(psStatus) & "', "
        ' The confirmation fields depend on status "2". That status sets the three confirm staff
        ' names and po_confirm_dt to NOW(). Any other status writes NULL to all four, so saving an
        ' order under another status clears an earlier confirmation. IIf evaluates both branches,
        ' so SqlText runs on the confirm names even when NULL is written.
        SQL += "po_confirm_staff_tc = " & IIf(psStatus = "2", "'" & SqlText(psConfirmStaff_tc) & "'", "NULL") & ", "
        SQL += "po_confirm_staff_sc = " & IIf(psStatus = "2", "'" & SqlText(psConfirmStaff_sc) & "'", "NULL") & ", "
        SQL += "po_confirm_staff_en = " & IIf(psStatus = "2", "'" & SqlText(psConfirmStaff_en) & "'", "NULL") & ", "
        SQL += "po_confirm_dt = " & IIf(psStatus = "2", "NOW()", "NULL") & ", "
        SQL += "location_id = '" & sLocationID & "', "
        ' update_by records the _tc staff name.
        SQL += "update_by = '" & SqlText(psStaff_tc) & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE po_id = '" & SqlText(psPOID) & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Sets invStatus_id to the fixed value '9' and restamps location and update fields. psPOID and
    ''' psStaff are inserted as given, so they must not contain single quotes.
    ''' </summary>
    Function cancelPO(ByVal psPOID As String, ByVal psStaff As String) As String
        SQL = "UPDATE purchase_order SET "
        SQL += "invStatus_id = '9', "
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE po_id = '" & psPOID & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Inserts one purchase order line from pdrPOHerb under psPOID. Text columns have their single
    ''' quotes doubled. Ids, stock figures, quantities and cost go in as ToString text inside
    ''' quotes, so a DBNull value becomes an empty literal.
    ''' </summary>
    Function insertPODtl(ByVal psPOID As String, ByVal pdrPOHerb As DataRow, ByVal psStaff As String) As String

        SQL = "INSERT INTO purchase_order_detail ("
        SQL += "po_id, herb_id, poDtl_herb_name_tc, poDtl_herb_name_sc, poDtl_herb_name_en_lt, poDtl_herb_name_en_py, "
        SQL += "poDtl_herb_brand_tc, poDtl_herb_brand_sc, poDtl_herb_brand_en, "
        SQL += "poDtl_current_stk, poDtl_suggest_stk, "
        SQL += "poDtl_herb_qty, poDtl_herb_unit_tc, poDtl_herb_unit_sc, poDtl_herb_unit_en, poDtl_confirm_qty, "
        SQL += "poDtl_confirm_unit_tc, poDtl_confirm_unit_sc, poDtl_confirm_unit_en, poDtl_cost, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        ' psPOID, herb_id and psStaff are concatenated without quote doubling, so they must not
        ' contain single quotes.
        SQL += "'" & psPOID & "', "
        SQL += "'" & pdrPOHerb.Item("herb_id").ToString & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_herb_name_tc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_herb_name_sc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_herb_name_en_lt").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_herb_name_en_py").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_herb_brand_tc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_herb_brand_sc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_herb_brand_en").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_current_stk").ToString & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_suggest_stk").ToString & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_herb_qty").ToString & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_herb_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_herb_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_herb_unit_en").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_confirm_qty").ToString & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_confirm_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_confirm_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_confirm_unit_en").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrPOHerb.Item("poDtl_cost").ToString & "', "
        SQL += "'" & sLocationID & "', "
        SQL += "'" & psStaff & "', "
        SQL += "NOW(), "
        SQL += "'" & psStaff & "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Updates a line's names, brands, stock figures, units, quantities and cost from the row. The
    ''' line is found by all three of poDtl_id (unquoted, so it must be numeric), trimmed po_id and
    ''' trimmed herb_id. po_id and herb_id themselves are never changed; they only serve as the key.
    ''' </summary>
    Function updatePODtl(ByVal pdrPOHerb As DataRow, ByVal psStaff As String) As String

        SQL = "UPDATE purchase_order_detail SET "
        SQL += "poDtl_herb_name_tc = '" & pdrPOHerb.Item("poDtl_herb_name_tc").ToString().Replace("'", "''") & "', "
        SQL += "poDtl_herb_name_sc = '" & pdrPOHerb.Item("poDtl_herb_name_sc").ToString().Replace("'", "''") & "', "
        SQL += "poDtl_herb_name_en_lt = '" & pdrPOHerb.Item("poDtl_herb_name_en_lt").ToString().Replace("'", "''") & "', "
        SQL += "poDtl_herb_name_en_py = '" & pdrPOHerb.Item("poDtl_herb_name_en_py").ToString().Replace("'", "''") & "', "
        SQL += "poDtl_herb_brand_tc = '" & pdrPOHerb.Item("poDtl_herb_brand_tc").ToString().Replace("'", "''") & "', "
        SQL += "poDtl_herb_brand_sc = '" & pdrPOHerb.Item("poDtl_herb_brand_sc").ToString().Replace("'", "''") & "', "
        SQL += "poDtl_herb_brand_en = '" & pdrPOHerb.Item("poDtl_herb_brand_en").ToString().Replace("'", "''") & "', "
        SQL += "poDtl_current_stk = '" & pdrPOHerb.Item("poDtl_current_stk").ToString & "', "
        SQL += "poDtl_suggest_stk = '" & pdrPOHerb.Item("poDtl_suggest_stk").ToString & "', "
        SQL += "poDtl_herb_qty = '" & pdrPOHerb.Item("poDtl_herb_qty").ToString & "', "
        SQL += "poDtl_herb_unit_tc = '" & pdrPOHerb.Item("poDtl_herb_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "poDtl_herb_unit_sc = '" & pdrPOHerb.Item("poDtl_herb_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "poDtl_herb_unit_en = '" & pdrPOHerb.Item("poDtl_herb_unit_en").ToString.Replace("'", "''") & "', "
        SQL += "poDtl_confirm_qty = '" & pdrPOHerb.Item("poDtl_confirm_qty").ToString & "', "
        SQL += "poDtl_confirm_unit_tc = '" & pdrPOHerb.Item("poDtl_confirm_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "poDtl_confirm_unit_sc = '" & pdrPOHerb.Item("poDtl_confirm_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "poDtl_confirm_unit_en = '" & pdrPOHerb.Item("poDtl_confirm_unit_en").ToString.Replace("'", "''") & "', "
        SQL += "poDtl_cost = '" & pdrPOHerb.Item("poDtl_cost").ToString & "', "
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE poDtl_id = " & pdrPOHerb.Item("poDtl_id").ToString & " AND "
        SQL += "po_id = '" & pdrPOHerb.Item("po_id").ToString.Trim & "' AND "
        SQL += "herb_id = '" & pdrPOHerb.Item("herb_id").ToString.Trim & "'"

        Return SQL

    End Function

    ''' <summary>
    ''' Deletes a single line using the same three-part key as updatePODtl.
    ''' </summary>
    Function deletePODtl(ByVal pdr As DataRow) As String
        SQL = "DELETE FROM purchase_order_detail "
        SQL += "WHERE poDtl_id = " & pdr.Item("poDtl_id").ToString.Trim & " AND "
        SQL += "po_id = '" & pdr.Item("po_id").ToString.Trim & "' AND "
        SQL += "herb_id = '" & pdr.Item("herb_id").ToString.Trim & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Sets a herb's cost, passed as text and quoted. The WHERE limits the update to the herb at
    ''' the current location, with sLocationID unquoted there and quoted in the SET.
    ''' </summary>
    Function updateHerbCost(ByVal psHerbCost As String, ByVal psHerbID As String, ByVal psStaff As String) As String
        SQL = "UPDATE herb SET "
        SQL += "herb_cost = '" & psHerbCost & "', "
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE herb_id = '" & psHerbID & "' AND location_id = " & sLocationID

        Return SQL
    End Function
    ''' <summary>
    ''' Sets invStatus_id to the fixed value 8 for one order and restamps the updater.
    ''' </summary>
    Function updatePOStatus(ByVal psPOID As String, ByVal psStaff As String) As String
        SQL = "UPDATE purchase_order SET "
        SQL += "invStatus_id = 8, "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE po_id = '" & psPOID & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Lists every stock-in header with its status names, across all locations. The LEFT JOIN keeps
    ''' headers whose invStatus_id has no inventory_status row, with null names. Rows sort by latest
    ''' stkIn_dt, then latest confirm date, then stkIn_id as a tie-break.
    ''' </summary>
    Function fetchStkIn() As String

        SQL = "SELECT "
        SQL += "stkIn_id, "
        SQL += "po_id, "
        SQL += "stkShift_id, "
        SQL += "stkShift_location_name, "
        SQL += "stkShift_location_id, "
        SQL += "stkIn_staff_id, "
        SQL += "stkIn_staff_name_tc, "
        SQL += "stkIn_staff_name_sc, "
        SQL += "stkIn_staff_name_en, "
        SQL += "stkIn_dt, "
        SQL += "stkIn_confirm_staff_tc, "
        SQL += "stkIn_confirm_staff_sc, "
        SQL += "stkIn_confirm_staff_en, "
        SQL += "stkIn_confirm_dt, "
        SQL += "stkIn.invStatus_id, "
        SQL += "inv.invStatus_name_tc AS invStatus_name_tc, "
        SQL += "inv.invStatus_name_sc AS invStatus_name_sc, "
        SQL += "inv.invStatus_name_en AS invStatus_name_en, "
        SQL += "stkIn_progress_status, "
        SQL += "stkIn_remark, "
        SQL += "location_id "
        SQL += "FROM stock_in AS stkIn LEFT JOIN inventory_status AS inv ON stkIn.invStatus_id = inv.invStatus_id "
        SQL += "ORDER BY stkIn_dt DESC, stkIn_confirm_dt DESC, stkIn_id"

        Return SQL
    End Function

    ''' <summary>
    ''' Lists the lines of one stock-in, or of every stock-in when psStkInID is empty, sorted by
    ''' herb_id.
    ''' </summary>
    Function fetchStkInDtl(ByVal psStkInID As String) As String
        SQL = "SELECT "
        SQL += "stkInDtl_id, "
        SQL += "stkIn_id, "
        SQL += "herb_id, "
        SQL += "stkInDtl_herb_name_tc AS stkInDtl_herb_name_tc, "
        SQL += "stkInDtl_herb_name_sc AS stkInDtl_herb_name_sc, "
        SQL += "stkInDtl_herb_name_en_lt AS stkInDtl_herb_name_en_lt, "
        SQL += "stkInDtl_herb_name_en_py AS stkInDtl_herb_name_en_py, "
        SQL += "stkInDtl_herb_brand_tc AS stkInDtl_herb_brand_tc, "
        SQL += "stkInDtl_herb_brand_sc AS stkInDtl_herb_brand_sc, "
        SQL += "stkInDtl_herb_brand_en AS stkInDtl_herb_brand_en, "
        SQL += "stkInDtl_po_qty, "
        SQL += "stkInDtl_po_unit_tc AS stkInDtl_po_unit_tc, "
        SQL += "stkInDtl_po_unit_sc AS stkInDtl_po_unit_sc, "
        SQL += "stkInDtl_po_unit_en AS stkInDtl_po_unit_en, "
        SQL += "stkInDtl_herb_qty, "
        SQL += "stkInDtl_herb_unit_tc AS stkInDtl_herb_unit_tc, "
        SQL += "stkInDtl_herb_unit_sc AS stkInDtl_herb_unit_sc, "
        SQL += "stkInDtl_herb_unit_en AS stkInDtl_herb_unit_en, "
        SQL += "stkInDtl_confirm_qty, "
        SQL += "stkInDtl_confirm_unit_tc AS stkInDtl_confirm_unit_tc, "
        SQL += "stkInDtl_confirm_unit_sc AS stkInDtl_confirm_unit_sc, "
        SQL += "stkInDtl_confirm_unit_en AS stkInDtl_confirm_unit_en, "
        SQL += "stkInDtl_current_stk, "
        SQL += "stkInDtl_cost, "
        ' The line cost uses the confirmed quantity once it is non-zero, otherwise the ordered
        ' quantity. For example, po_qty 10 at cost 2.5 with confirm 0 gives 25, and with confirm 8
        ' gives 20.
        SQL += "IF(stkInDtl_confirm_qty = 0, (stkInDtl_po_qty * stkInDtl_cost)  ,(stkInDtl_confirm_qty * stkInDtl_cost) ) AS stkInDtl_sub_cost, "
        ' The expiry comes back as yyyy/MM/dd text from date_format, not as a date value.
        SQL += " stkInDtl_batch_no, date_format( stkInDtl_expiry_date, '%Y/%m/%d' ) as stkInDtl_expiry_date, stkInDtl_weight , stkInDtl_ratio , stkInDtl_bottle_id , stkInDtl_country, stkInDtl_version, stkInDtl_barcode "
        SQL += "FROM stock_in_detail "
        ' The WHERE text ends with a space so the ORDER BY that follows stays separate. psStkInID
        ' is inserted as given, so it must not contain single quotes.
        SQL += IIf(psStkInID = "", "", "WHERE stkIn_id = '" & psStkInID & "' ")
        SQL += "ORDER BY herb_id"

        Return SQL
    End Function


End Class
