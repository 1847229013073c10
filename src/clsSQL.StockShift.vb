Partial Public Class clsSQL

#Region "   Fetch/Insert/Update Stock Shift  "

    ''' <summary>
    ''' Builds the INSERT text for a stock-shift header and returns it without running it. The text
    ''' is also left in the class-level SQL field, which every builder here overwrites, so a caller
    ''' must take the result before building another statement.
    ''' </summary>
    Function insertStkShift(ByVal psStkShiftID As String, ByVal psStaff_id As String, ByVal psStaff As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String,
                           ByVal psLocation As String, ByVal psLocationID As String, ByVal psRemark As String, ByVal psStatus As String) As String

        SQL = "INSERT INTO stock_shift ("
        ' The VALUES list below must keep this column order. stkShift_dt, create_dt and update_dt
        ' take the database's NOW(), never a caller value.
        SQL += "stkShift_id, stkShift_staff_id, stkShift_staff_name_tc, stkShift_staff_name_sc, stkShift_staff_name_en, stkShift_dt, stkShift_location_name, stkShift_location_id, stkShift_remark, invStatus_id, "
        SQL += "stkShift_progress_status, location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        ' SqlText doubles single quotes, and also backslashes when type is not 0, so a name such
        ' as O'Neil is written as 'O''Neil'.
        SQL += "'" & SqlText(psStkShiftID) & "', "
        SQL += "'" & SqlText(psStaff_id) & "', "
        SQL += "'" & SqlText(psStaff_tc) & "', "
        SQL += "'" & SqlText(psStaff_sc) & "', "
        SQL += "'" & SqlText(psStaff_en) & "', "
        SQL += "NOW(), "
        SQL += "'" & SqlText(psLocation) & "', "
        SQL += "'" & SqlText(psLocationID) & "', "
        SQL += "'" & SqlText(psRemark) & "', "
        SQL += "'" & SqlText(psStatus) & "', "
        ' A new shift always starts with progress status '0'.
        SQL += "'0', "
        ' location_id comes from this instance's sLocationID, while psLocationID fills
        ' stkShift_location_id; the two are separate values.
        SQL += "'" & sLocationID & "', "
        ' psStaff fills only create_by and update_by; the per-language staff names go to the
        ' stkShift_staff_name columns.
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW(), "
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE for one stock-shift header, matched by stkShift_id. Every listed column is
    ''' rewritten, so a caller must pass the current values for any field it does not mean to
    ''' change.
    ''' </summary>
    Function updateStkShift(ByVal psStkShiftID As String, ByVal psStaff_id As String, ByVal psStaff As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String,
                            ByVal psConfirmStaff_tc As String, ByVal psConfirmStaff_sc As String, ByVal psConfirmStaff_en As String, ByVal psDate As String,
                            ByVal psLocation As String, ByVal psLocationID As String, ByVal psRemark As String, ByVal psStatus As String) As String

        SQL = "UPDATE stock_shift SET "
        SQL += "stkShift_staff_id = '" & SqlText(psStaff_id) & "', "
        SQL += "stkShift_staff_name_tc = '" & SqlText(psStaff_tc) & "', "
        SQL += "stkShift_staff_name_sc = '" & SqlText(psStaff_sc) & "', "
        SQL += "stkShift_staff_name_en = '" & SqlText(psStaff_en) & "', "
        ' An empty psDate stamps the database's NOW(); any other value is quoted and left for the
        ' database to convert.
        SQL += "stkShift_dt = " & IIf(psDate = "", "NOW()", "'" & SqlText(psDate) & "'") & ", "
        SQL += "stkShift_location_name = '" & SqlText(psLocation) & "', "
        SQL += "stkShift_location_id = '" & SqlText(psLocationID) & "', "
        SQL += "stkShift_remark = '" & SqlText(psRemark) & "', "
        SQL += "invStatus_id = '" & SqlText(psStatus) & "', "
        ' Confirming staff names are written only for status "8". Any other status writes NULL, so
        ' saving with a different status clears an earlier confirmation.
        SQL += "stkShift_confirm_staff_tc = " & IIf(psStatus = "8", "'" & SqlText(psConfirmStaff_tc) & "'", "NULL") & ", "
        SQL += "stkShift_confirm_staff_sc = " & IIf(psStatus = "8", "'" & SqlText(psConfirmStaff_sc) & "'", "NULL") & ", "
        SQL += "stkShift_confirm_staff_en = " & IIf(psStatus = "8", "'" & SqlText(psConfirmStaff_en) & "'", "NULL") & ", "
        ' The confirm time follows the same rule and is restamped with NOW() each time status "8"
        ' is saved, so it does not keep the first confirmation time.
        SQL += "stkShift_confirm_dt = " & IIf(psStatus = "8", "NOW()", "NULL") & ", "
        ' As in the insert, location_id is rewritten from sLocationID on every update.
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & SqlText(psStaff) & "', "
        SQL += "update_dt = NOW() "
        ' If no row has this stkShift_id, the UPDATE changes nothing, and nothing here checks for
        ' that.
        SQL += "WHERE stkShift_id = '" & SqlText(psStkShiftID) & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Cancelling sets status '9' and the audit fields only. Staff, date, remark and confirmation
    ''' columns keep their values.
    ''' </summary>
    Function cancelStkShift(ByVal psStkShiftID As String, ByVal psStaff As String) As String

        SQL = "UPDATE stock_shift SET "
        SQL += "invStatus_id = '9', "
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE stkShift_id = '" & psStkShiftID & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds the INSERT for one detail line of a shift from a DataRow. The row must hold herb_id
    ''' and every stkShiftDtl_ column named below, or the DataRow lookup throws an
    ''' ArgumentException.
    ''' </summary>
    Function insertStkShiftDtl(ByVal psStkShiftID As String, ByVal pdrStkShiftHerb As DataRow, ByVal psStaff As String) As String

        SQL = "INSERT INTO stock_shift_detail ("
        SQL += "stkShift_id, herb_id, stkShiftDtl_herb_name_tc, stkShiftDtl_herb_name_sc, stkShiftDtl_herb_name_en_lt, stkShiftDtl_herb_name_en_py, "
        SQL += "stkShiftDtl_herb_brand_tc, stkShiftDtl_herb_brand_sc, stkShiftDtl_herb_brand_en, stkShiftDtl_current_stk, "
        SQL += "stkShiftDtl_current_stk_unit_tc, stkShiftDtl_current_stk_unit_sc, stkShiftDtl_current_stk_unit_en, "
        SQL += "stkShiftDtl_herb_qty, stkShiftDtl_herb_unit_tc, stkShiftDtl_herb_unit_sc, stkShiftDtl_herb_unit_en, stkShiftDtl_confirm_qty, "
        SQL += "stkShiftDtl_confirm_unit_tc, stkShiftDtl_confirm_unit_sc, stkShiftDtl_confirm_unit_en, stkShiftDtl_Shift_qty, "
        SQL += "stkShiftDtl_Shift_unit_tc, stkShiftDtl_Shift_unit_sc, stkShiftDtl_Shift_unit_en, "
        SQL += "stkShiftDtl_expiry_date, "
        SQL += "stkShiftDtl_batch_no, "
        SQL += "stkShiftDtl_weight, "
        SQL += "stkShiftDtl_ratio, "
        SQL += "stkShiftDtl_bottle_id, "
        SQL += "stkShiftDtl_country, "
        SQL += "stkShiftDtl_version, "
        SQL += "stkShiftDtl_barCode, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("

        ' The shift ID comes from psStkShiftID; the row's own stkShift_id column is not read by
        ' this insert.
        SQL += "'" & SqlText(psStkShiftID) & "', "
        SQL += "'" & SqlText(pdrStkShiftHerb("herb_id").ToString) & "', "
        ' Text cells pass through ToString, so a DBNull cell is written as an empty string '' and
        ' not as NULL.
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_herb_name_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_herb_name_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_herb_name_en_lt").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_herb_name_en_py").ToString.Replace("'", "''") & "', "

        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_herb_brand_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_herb_brand_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_herb_brand_en").ToString.Replace("'", "''") & "', "

        ' Quantities are quoted as text as well, leaving the conversion to the database. An empty
        ' cell is sent as ''.
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_current_stk").ToString & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_current_stk_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_current_stk_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_current_stk_unit_en").ToString.Replace("'", "''") & "', "

        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_herb_qty").ToString & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_herb_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_herb_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_herb_unit_en").ToString.Replace("'", "''") & "', "

        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_confirm_qty").ToString & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_confirm_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_confirm_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_confirm_unit_en").ToString.Replace("'", "''") & "', "

        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_Shift_qty").ToString & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_Shift_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_Shift_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_Shift_unit_en").ToString.Replace("'", "''") & "', "

        ' Expiry date, weight and ratio are trimmed and sent as SQL null when blank. A cell of "
        ' " becomes null, while "2.5" becomes '2.5'.
        SQL += If(pdrStkShiftHerb("stkShiftDtl_expiry_date").ToString.Trim = "", "null", "'" & SqlText(pdrStkShiftHerb("stkShiftDtl_expiry_date").ToString.Trim) & "' ") & ", "

        ' Batch number, bottle ID, version and barcode are never null: a blank cell is written as
        ' ''.
        SQL += "'" & SqlText(pdrStkShiftHerb("stkShiftDtl_batch_no").ToString) & "', "

        SQL += If(pdrStkShiftHerb("stkShiftDtl_weight").ToString.Trim = "", "null", "'" & SqlText(pdrStkShiftHerb("stkShiftDtl_weight").ToString.Trim) & "' ") & ", "

        SQL += If(pdrStkShiftHerb("stkShiftDtl_ratio").ToString.Trim = "", "null", "'" & SqlText(pdrStkShiftHerb("stkShiftDtl_ratio").ToString.Trim) & "' ") & ", "

        SQL += "'" & SqlText(pdrStkShiftHerb("stkShiftDtl_bottle_id").ToString) & "', "
        SQL += "'" & pdrStkShiftHerb("stkShiftDtl_country").ToString.Replace("'", "''") & "', "
        SQL += "'" & SqlText(pdrStkShiftHerb("stkShiftDtl_version").ToString) & "', "
        SQL += "'" & SqlText(pdrStkShiftHerb("stkShiftDtl_barCode").ToString) & "', "
        ' The detail line takes the same sLocationID as its header, whatever the row holds.
        SQL += "'" & sLocationID & "', "
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW(), "
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE for one existing detail line. The row's stkShiftDtl_id, stkShift_id and
    ''' herb_id pick the line in the WHERE clause and are not themselves changed.
    ''' </summary>
    Function updateStkShiftDtl(ByVal pdrStkShiftHerb As DataRow, ByVal psStaff As String) As String

        SQL = "UPDATE stock_shift_detail SET "
        SQL += "stkShiftDtl_herb_name_tc = '" & pdrStkShiftHerb("stkShiftDtl_herb_name_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_herb_name_sc = '" & pdrStkShiftHerb("stkShiftDtl_herb_name_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_herb_name_en_lt = '" & pdrStkShiftHerb("stkShiftDtl_herb_name_en_lt").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_herb_name_en_py = '" & pdrStkShiftHerb("stkShiftDtl_herb_name_en_py").ToString.Replace("'", "''") & "', "

        SQL += "stkShiftDtl_herb_brand_tc = '" & pdrStkShiftHerb("stkShiftDtl_herb_brand_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_herb_brand_sc = '" & pdrStkShiftHerb("stkShiftDtl_herb_brand_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_herb_brand_en = '" & pdrStkShiftHerb("stkShiftDtl_herb_brand_en").ToString.Replace("'", "''") & "', "

        SQL += "stkShiftDtl_current_stk = '" & pdrStkShiftHerb("stkShiftDtl_current_stk").ToString & "', "
        SQL += "stkShiftDtl_current_stk_unit_tc = '" & pdrStkShiftHerb("stkShiftDtl_current_stk_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_current_stk_unit_sc = '" & pdrStkShiftHerb("stkShiftDtl_current_stk_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_current_stk_unit_en = '" & pdrStkShiftHerb("stkShiftDtl_current_stk_unit_en").ToString.Replace("'", "''") & "', "

        SQL += "stkShiftDtl_herb_qty = '" & pdrStkShiftHerb("stkShiftDtl_herb_qty").ToString & "', "
        SQL += "stkShiftDtl_herb_unit_tc = '" & pdrStkShiftHerb("stkShiftDtl_herb_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_herb_unit_sc = '" & pdrStkShiftHerb("stkShiftDtl_herb_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_herb_unit_en = '" & pdrStkShiftHerb("stkShiftDtl_herb_unit_en").ToString.Replace("'", "''") & "', "

        SQL += "stkShiftDtl_confirm_qty = '" & pdrStkShiftHerb("stkShiftDtl_confirm_qty").ToString & "', "
        SQL += "stkShiftDtl_confirm_unit_tc = '" & pdrStkShiftHerb("stkShiftDtl_confirm_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_confirm_unit_sc = '" & pdrStkShiftHerb("stkShiftDtl_confirm_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_confirm_unit_en = '" & pdrStkShiftHerb("stkShiftDtl_confirm_unit_en").ToString.Replace("'", "''") & "', "

        SQL += "stkShiftDtl_Shift_qty = '" & pdrStkShiftHerb("stkShiftDtl_Shift_qty").ToString & "', "
        SQL += "stkShiftDtl_Shift_unit_tc = '" & pdrStkShiftHerb("stkShiftDtl_Shift_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_Shift_unit_sc = '" & pdrStkShiftHerb("stkShiftDtl_Shift_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_Shift_unit_en = '" & pdrStkShiftHerb("stkShiftDtl_Shift_unit_en").ToString.Replace("'", "''") & "', "

        ' A blank expiry date, weight or ratio clears the stored value to null, following the same
        ' rule as insertStkShiftDtl.
        SQL += "stkShiftDtl_expiry_date = " & If(pdrStkShiftHerb("stkShiftDtl_expiry_date").ToString.Trim = "", "null", "'" & SqlText(pdrStkShiftHerb("stkShiftDtl_expiry_date").ToString.Trim) & "' ") & ", "

        SQL += "stkShiftDtl_batch_no = '" & SqlText(pdrStkShiftHerb("stkShiftDtl_batch_no").ToString) & "', "

        SQL += "stkShiftDtl_weight = " & If(pdrStkShiftHerb("stkShiftDtl_weight").ToString.Trim = "", "null", "'" & SqlText(pdrStkShiftHerb("stkShiftDtl_weight").ToString.Trim) & "' ") & ", "

        SQL += "stkShiftDtl_ratio = " & If(pdrStkShiftHerb("stkShiftDtl_ratio").ToString.Trim = "", "null", "'" & SqlText(pdrStkShiftHerb("stkShiftDtl_ratio").ToString.Trim) & "' ") & ", "

        SQL += "stkShiftDtl_bottle_id = '" & SqlText(pdrStkShiftHerb("stkShiftDtl_bottle_id").ToString) & "', "
        SQL += "stkShiftDtl_country = '" & pdrStkShiftHerb("stkShiftDtl_country").ToString.Replace("'", "''") & "', "
        SQL += "stkShiftDtl_version = '" & SqlText(pdrStkShiftHerb("stkShiftDtl_version").ToString) & "', "
        SQL += "stkShiftDtl_barCode = '" & SqlText(pdrStkShiftHerb("stkShiftDtl_barCode").ToString) & "', "

        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & SqlText(psStaff) & "', "
        SQL += "update_dt = NOW() "
        ' stkShiftDtl_id is placed without quotes, so the cell must hold a number. An empty cell
        ' yields "stkShiftDtl_id =  AND", which the database rejects.
        SQL += "WHERE stkShiftDtl_id = " & pdrStkShiftHerb("stkShiftDtl_id").ToString & " AND "
        ' stkShift_id and herb_id are trimmed, so trailing spaces in the row's cells are not part
        ' of the match.
        SQL += "stkShift_id = '" & SqlText(pdrStkShiftHerb("stkShift_id").ToString.Trim) & "' AND "
        SQL += "herb_id = '" & SqlText(pdrStkShiftHerb("herb_id").ToString.Trim) & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for one detail line, matched on the same three keys that updateStkShiftDtl
    ''' uses. The row's values are trimmed and inserted as they stand.
    ''' </summary>
    Function deleteStkShiftDtl(ByVal pdr As DataRow) As String

        SQL = "DELETE FROM stock_shift_detail "
        ' The id is unquoted and must be numeric. The different letter case in StkShiftDtl_id
        ' still finds the row's stkShiftDtl_id column, because a DataTable column lookup falls
        ' back to a case-insensitive match.
        SQL += "WHERE StkShiftDtl_id = " & pdr("StkShiftDtl_id").ToString.Trim & " AND "
        SQL += "stkShift_id = '" & pdr("stkShift_id").ToString.Trim & "' AND "
        SQL += "herb_id = '" & pdr("herb_id").ToString.Trim & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Returns a query for the oldest date in one of five document tables. The column is the
    ''' abbreviation plus "_dt", so "stock_take" gives SELECT MIN(stkTake_dt) AS min_year FROM
    ''' stock_take. min_year holds that earliest _dt value, not a year on its own.
    ''' </summary>
    Public Function fetchEarliestRecordYear(ByVal psTableName As String) As String
        'Purpose        : Fetch Earliest Record Year

        Dim tableAbbrev As String = ""

        ' Any table name not listed leaves tableAbbrev empty, so the query reads MIN(_dt) from
        ' that table.
        Select Case psTableName
            Case "purchase_order"
                tableAbbrev = "po"
            Case "stock_in"
                tableAbbrev = "stkIn"
            Case "stock_take"
                tableAbbrev = "stkTake"
            Case "stock_adjust"
                tableAbbrev = "stkAdj"
            Case "stock_shift"
                tableAbbrev = "stkShift"
        End Select

        'compose SQL
        SQL = "SELECT MIN(" & tableAbbrev & "_dt) AS min_year FROM " & psTableName

        Return SQL
    End Function

    ''' <summary>
    ''' Lists every location except the given one. psLocationID is placed without quotes, so it must
    ''' be a numeric ID.
    ''' </summary>
    Public Function fetchLocation(ByVal psLocationID As String) As String
        'Purpose        : Fetch Location

        'compose SQL
        SQL = "select location_id, location_name FROM location WHERE location_id <> " & psLocationID & ""

        Return SQL
    End Function

    ''' <summary>
    ''' Lists inventory statuses whose invStatus_type contains psStatusType, plus those of type
    ''' 'ALL', in ID order. invStatus_name is taken from the column for the current msLang, so "en"
    ''' reads invStatus_name_en.
    ''' </summary>
    Public Function fetchStatus(ByVal psStatusType As String) As String
        'Purpose        : Fetch Status

        'compose SQL
        SQL = "SELECT *, invStatus_name_" & msLang & " invStatus_name  FROM inventory_status "
        ' The LIKE with % on both sides matches substrings, so a short type matches every longer
        ' type that contains it. An empty psStatusType matches every row with a type.
        SQL += "WHERE invStatus_type LIKE '%" & psStatusType & "%' OR invStatus_type LIKE 'ALL' "
        SQL += "ORDER BY invStatus_id"

        Return SQL
    End Function

    ''' <summary>
    ''' Lists brand names in one language. pbByPara True uses psLang ("tc" by default), otherwise
    ''' the instance's msLang, so "sc" yields herb_brand_sc AS herb_brand.
    ''' </summary>
    Public Function fetchBrand(Optional ByVal pbByPara As Boolean = False, Optional ByVal psLang As String = "tc") As String
        'Purpose        : Fetch Brand

        'compose SQL

        SQL = "SELECT "
        SQL += "herb_brand_" & IIf(pbByPara, psLang, msLang) & " AS herb_brand "
        SQL += "FROM "
        SQL += "herb "
        ' Grouping on the output alias returns each brand name once, however many herbs share it.
        SQL += "GROUP BY herb_brand "
        SQL += "ORDER BY herb_brand"

        Return SQL
    End Function

    ''' <summary>
    ''' Lists every function in func_id order. func_name comes from the msLang column, so msLang
    ''' "tc" reads func_name_tc.
    ''' </summary>
    Public Function fetchFunction() As String
        'Purpose        : Fetch Function
        SQL = "SELECT *, func_name_" & msLang & " AS func_name FROM function ORDER BY func_id"

        Return SQL
    End Function

#End Region

End Class
