Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math


Partial Public Class clsSQL

#Region "stock_take_detail"
    ''' <summary>
    ''' Builds and returns, but does not run, an INSERT that adds one herb line to stock take
    ''' psStkTakeID from the values in pdrStkTakeHerb. The text is also left in the shared SQL
    ''' field, which the next builder call overwrites. The 30 columns in the list pair with the 30
    ''' values by position, so a column added or moved needs the matching value at the same place.
    ''' </summary>
    Public Function insertStkTakeDtl(ByVal psStkTakeID As String, ByVal pdrStkTakeHerb As DataRow, ByVal psStaff As String, ByVal psItemEngName As String) As String

        SQL = "INSERT INTO stock_take_detail ("
        SQL += "stkTake_id, herb_id, stkTakeDtl_herb_name_tc, stkTakeDtl_herb_name_sc, stkTakeDtl_herb_name_en_lt, stkTakeDtl_herb_name_en_py, stkTakeDtl_herb_brand_tc, stkTakeDtl_herb_brand_sc, stkTakeDtl_herb_brand_en, "
        SQL += "stkTakeDtl_current_stk, stkTakeDtl_current_stk_unit_tc, stkTakeDtl_current_stk_unit_sc, stkTakeDtl_current_stk_unit_en, "
        SQL += "stkTakeDtl_herb_qty, stkTakeDtl_herb_unit_tc, stkTakeDtl_herb_unit_sc, stkTakeDtl_herb_unit_en, stkTakeDtl_confirm_qty, stkTakeDtl_confirm_unit_tc, stkTakeDtl_confirm_unit_sc, stkTakeDtl_confirm_unit_en, "
        SQL += "stkTakeDtl_diff_qty, stkTakeDtl_diff_unit_tc, stkTakeDtl_diff_unit_sc, stkTakeDtl_diff_unit_en, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & psStkTakeID & "', "
        SQL += "'" & pdrStkTakeHerb("herb_id").ToString & "', "
        ' Free-text values have each single quote doubled so that a name such as O'Brien stays
        ' inside its literal. Ids and quantities are inserted as they are.
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_herb_name_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_herb_name_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_herb_name_en_lt").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_herb_name_en_py").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_herb_brand_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_herb_brand_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_herb_brand_en").ToString.Replace("'", "''") & "', "
        ' Quantities are written as quoted strings, so the database has to convert them to the
        ' column's numeric type. DBNull becomes '' through ToString.
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_current_stk").ToString & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_current_stk_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_current_stk_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_current_stk_unit_en").ToString.Replace("'", "''") & "', "
        ' The herb_qty column is filled from the row's stkTakeDtl_herb_cal_qty column, not a
        ' column named stkTakeDtl_herb_qty, so the row must carry that column.
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_herb_cal_qty").ToString & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_herb_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_herb_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_herb_unit_en").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_confirm_qty").ToString & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_confirm_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_confirm_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_confirm_unit_en").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_diff_qty").ToString & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_diff_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_diff_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "'" & pdrStkTakeHerb("stkTakeDtl_diff_unit_en").ToString.Replace("'", "''") & "', "
        ' The location comes from the class field sLocationID, not from the row. The creator and
        ' the updater are both psStaff and are stamped with the same NOW() time.
        SQL += "'" & sLocationID & "', "
        SQL += "'" & psStaff & "', "
        SQL += "NOW(), "
        SQL += "'" & psStaff & "', "
        SQL += "NOW() "

        SQL += ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every name, brand, quantity and unit column of an existing
    ''' detail row. It uses the same column mapping as insertStkTakeDtl, so the row must come from
    ''' the table and carry stkTakeDtl_id.
    ''' </summary>
    Public Function updateStkTakeDtl(ByVal pdrStkTakeHerb As DataRow, ByVal psStaff As String) As String

        SQL = "UPDATE stock_take_detail SET "
        SQL += "stkTakeDtl_herb_name_tc = '" & pdrStkTakeHerb("stkTakeDtl_herb_name_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_herb_name_sc = '" & pdrStkTakeHerb("stkTakeDtl_herb_name_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_herb_name_en_lt = '" & pdrStkTakeHerb("stkTakeDtl_herb_name_en_lt").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_herb_name_en_py = '" & pdrStkTakeHerb("stkTakeDtl_herb_name_en_py").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_herb_brand_tc = '" & pdrStkTakeHerb("stkTakeDtl_herb_brand_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_herb_brand_sc = '" & pdrStkTakeHerb("stkTakeDtl_herb_brand_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_herb_brand_en = '" & pdrStkTakeHerb("stkTakeDtl_herb_brand_en").ToString.Replace("'", "''") & "', "

        SQL += "stkTakeDtl_current_stk = '" & pdrStkTakeHerb("stkTakeDtl_current_stk").ToString & "', "
        SQL += "stkTakeDtl_current_stk_unit_tc = '" & pdrStkTakeHerb("stkTakeDtl_current_stk_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_current_stk_unit_sc = '" & pdrStkTakeHerb("stkTakeDtl_current_stk_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_current_stk_unit_en = '" & pdrStkTakeHerb("stkTakeDtl_current_stk_unit_en").ToString.Replace("'", "''") & "', "

        ' As in the insert, herb_qty takes its value from stkTakeDtl_herb_cal_qty.
        SQL += "stkTakeDtl_herb_qty = '" & pdrStkTakeHerb("stkTakeDtl_herb_cal_qty").ToString & "', "
        SQL += "stkTakeDtl_herb_unit_tc = '" & pdrStkTakeHerb("stkTakeDtl_herb_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_herb_unit_sc = '" & pdrStkTakeHerb("stkTakeDtl_herb_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_herb_unit_en = '" & pdrStkTakeHerb("stkTakeDtl_herb_unit_en").ToString.Replace("'", "''") & "', "

        SQL += "stkTakeDtl_confirm_qty = '" & pdrStkTakeHerb("stkTakeDtl_confirm_qty").ToString & "', "
        SQL += "stkTakeDtl_confirm_unit_tc = '" & pdrStkTakeHerb("stkTakeDtl_confirm_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_confirm_unit_sc = '" & pdrStkTakeHerb("stkTakeDtl_confirm_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_confirm_unit_en = '" & pdrStkTakeHerb("stkTakeDtl_confirm_unit_en").ToString.Replace("'", "''") & "', "

        SQL += "stkTakeDtl_diff_qty = '" & pdrStkTakeHerb("stkTakeDtl_diff_qty").ToString & "', "
        SQL += "stkTakeDtl_diff_unit_tc = '" & pdrStkTakeHerb("stkTakeDtl_diff_unit_tc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_diff_unit_sc = '" & pdrStkTakeHerb("stkTakeDtl_diff_unit_sc").ToString.Replace("'", "''") & "', "
        SQL += "stkTakeDtl_diff_unit_en = '" & pdrStkTakeHerb("stkTakeDtl_diff_unit_en").ToString.Replace("'", "''") & "', "

        ' location_id is reset to the current sLocationID on every save, so a line saved from
        ' another location moves to that location.
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = NOW() "

        ' The id goes in without quotes, so it must be numeric. An empty id leaves the WHERE
        ' clause incomplete and the statement fails when it runs.
        SQL += "WHERE stkTakeDtl_id = " & pdrStkTakeHerb("stkTakeDtl_id").ToString & ""

        Return SQL

    End Function

#End Region


    ''' <summary>
    ''' Lists every stock adjustment header at every location, with the status names in three
    ''' languages joined from inventory_status.
    ''' </summary>
    Public Function fetchStkAdj() As String
        SQL = "SELECT "
        SQL += "stkAdj_id, stkAdj_staff_id, "
        SQL += "stkAdj_staff_name_tc AS stkAdj_staff_name_tc, "
        SQL += "stkAdj_staff_name_sc AS stkAdj_staff_name_sc, "
        SQL += "stkAdj_staff_name_en AS stkAdj_staff_name_en, "
        SQL += "stkAdj_dt, "

        SQL += "stkAdj_confirm_staff_tc, "
        SQL += "stkAdj_confirm_staff_sc, "
        SQL += "stkAdj_confirm_staff_en, "
        SQL += "stkAdj_confirm_dt, "

        SQL += "stkAdj.invStatus_id, "
        SQL += "inv.invStatus_name_tc, "
        SQL += "inv.invStatus_name_sc, "
        SQL += "inv.invStatus_name_en, "

        SQL += "stkAdj_progress_status, "
        SQL += "stkAdj_remark, "
        SQL += "location_id "
        ' The LEFT JOIN keeps adjustments whose invStatus_id has no match, and their status names
        ' come back as NULL.
        SQL += "FROM stock_adjust AS stkAdj LEFT JOIN inventory_status AS inv ON stkAdj.invStatus_id = inv.invStatus_id "

        ' Newest adjustment date comes first. Ties are broken by the newest confirm date and then
        ' by id, so the order is stable.
        SQL += "ORDER BY stkAdj_dt DESC, stkAdj_confirm_dt DESC, stkAdj_id"
        Return SQL

    End Function

    ''' <summary>
    ''' Returns the stored detail lines of one adjustment, including the stored current stock and
    ''' adjustment quantities.
    ''' </summary>
    Public Function fetchStkAdjDtl(ByVal psStkAdjID As String) As String

        SQL = "SELECT stkAdjDtl_id, stkAdj_id, herb_id, stkAdjDtl_herb_name_tc, stkAdjDtl_herb_name_sc, stkAdjDtl_herb_name_en_lt, stkAdjDtl_herb_name_en_py, "
        SQL += "stkAdjDtl_herb_brand_tc, stkAdjDtl_herb_brand_sc, stkAdjDtl_herb_brand_en, stkAdjDtl_current_stk, stkAdjDtl_current_stk_unit_tc, stkAdjDtl_current_stk_unit_sc, stkAdjDtl_current_stk_unit_en, "

        SQL += "stkAdjDtl_herb_qty, stkAdjDtl_herb_unit_tc, stkAdjDtl_herb_unit_sc, stkAdjDtl_herb_unit_en, stkAdjDtl_confirm_qty, stkAdjDtl_confirm_unit_tc, stkAdjDtl_confirm_unit_sc, stkAdjDtl_confirm_unit_en, "
        SQL += "stkAdjDtl_adj_qty, stkAdjDtl_adj_unit_tc, stkAdjDtl_adj_unit_sc, stkAdjDtl_adj_unit_en, stkAdjDtl_reason "

        SQL += "FROM stock_adjust_detail "
        ' An empty psStkAdjID drops the filter and returns the detail lines of every adjustment.
        SQL += IIf(psStkAdjID = "", "", "WHERE stkAdj_id = '" & psStkAdjID & "' ")
        SQL += "ORDER BY herb_id"

        Return SQL

    End Function


    ''' <summary>
    ''' Loads detail lines for editing, but replaces the stored current stock with the live
    ''' current_stock figure for the display location. It also computes the adjustment result from
    ''' that live figure.
    ''' </summary>
    Public Function fetchLoadStkAdjDtl(ByVal psStkAdjID As String) As String
        SQL = "SELECT stkAdjDtl_id, stkAdj_id, stkAdjDtl.herb_id, stkAdjDtl_herb_name_tc, stkAdjDtl_herb_name_sc, stkAdjDtl_herb_name_en_lt, stkAdjDtl_herb_name_en_py "
        ' The alias keeps the column name that fetchStkAdjDtl uses, so callers can read both
        ' result sets the same way.
        SQL += ", stkAdjDtl_herb_brand_tc, stkAdjDtl_herb_brand_sc, stkAdjDtl_herb_brand_en, currentStk_herb_stk AS stkAdjDtl_current_stk, "
        SQL += "stkAdjDtl_current_stk_unit_tc, stkAdjDtl_current_stk_unit_sc, stkAdjDtl_current_stk_unit_en, "
        SQL += "stkAdjDtl_herb_qty, stkAdjDtl_herb_unit_tc, stkAdjDtl_herb_unit_sc, stkAdjDtl_herb_unit_en, stkAdjDtl_confirm_qty, stkAdjDtl_confirm_unit_tc, stkAdjDtl_confirm_unit_sc, stkAdjDtl_confirm_unit_en, "
        ' The result is live stock plus the confirm quantity. For example, a live stock of 120 and
        ' a confirm quantity of -20 give 100. If no stock row matched, the sum is NULL.
        SQL += "(currentStk_herb_stk+stkAdjDtl_confirm_qty) AS stkAdjDtl_adj_qty, stkAdjDtl_adj_unit_tc, stkAdjDtl_adj_unit_sc, stkAdjDtl_adj_unit_en, stkAdjDtl_reason "
        SQL += "FROM (stock_adjust_detail AS stkAdjDtl LEFT JOIN current_stock AS curStk ON stkAdjDtl.herb_id = curStk.herb_id) "
        ' This filter on the joined table drops every detail line that has no current_stock row at
        ' sDispLocationID, so the LEFT JOIN behaves like an inner join. The location id goes in
        ' without quotes, so it must be numeric.
        SQL += "WHERE curStk.location_id = " & sDispLocationID & " "
        ' An empty psStkAdjID leaves out this AND clause and loads lines from every adjustment at
        ' that location.
        SQL += IIf(psStkAdjID = "", "", "AND stkAdj_id = '" & psStkAdjID & "' ")
        SQL += "ORDER BY stkAdjDtl.herb_id"

        Return SQL

    End Function

    ''' <summary>
    ''' Builds the INSERT for a new adjustment header. The adjustment date and both audit times are
    ''' NOW(), and no confirm fields are set.
    ''' </summary>
    Public Function insertStkAdj(ByVal psStkAdjID As String, ByVal psStaff_id As String, ByVal psStaff As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String, ByVal psRemark As String, ByVal psStatus As String) As String

        SQL = "INSERT INTO stock_adjust ("
        SQL += "stkAdj_id, stkAdj_staff_id, stkAdj_staff_name_tc, stkAdj_staff_name_sc, stkAdj_staff_name_en, stkAdj_dt, stkAdj_remark, invStatus_id, "
        SQL += "stkAdj_progress_status, location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & psStkAdjID & "', "
        SQL += "'" & psStaff_id & "', "
        ' The staff names, the remark and psStaff have their single quotes doubled. psStkAdjID,
        ' psStaff_id and psStatus are inserted verbatim.
        SQL += "'" & psStaff_tc.Replace("'", "''") & "', "
        SQL += "'" & psStaff_sc.Replace("'", "''") & "', "
        SQL += "'" & psStaff_en.Replace("'", "''") & "', "
        SQL += "NOW(), "
        SQL += "'" & psRemark.Replace("'", "''") & "', "
        SQL += "'" & psStatus & "', "
        ' Every new header starts with stkAdj_progress_status '0'. No builder in this class
        ' changes that value.
        SQL += "'0', "
        SQL += "'" & sLocationID & "', "
        SQL += "'" & psStaff.Replace("'", "''") & "', "
        SQL += "NOW(), "
        SQL += "'" & psStaff.Replace("'", "''") & "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites the staff, the date, the remark and the status of an
    ''' adjustment. It also sets or clears the confirm fields, depending on psStatus.
    ''' </summary>
    Public Function updateStkAdj(ByVal psStkAdjID As String, ByVal psStaff_id As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String, ByVal psConfirmStaff_tc As String, ByVal psConfirmStaff_sc As String, ByVal psConfirmStaff_en As String, ByVal psDate As String, ByVal psRemark As String, ByVal psStatus As String) As String
        SQL = "UPDATE stock_adjust SET "
        SQL += "stkAdj_staff_id = '" & psStaff_id & "', "
        SQL += "stkAdj_staff_name_tc = '" & psStaff_tc.Replace("'", "''") & "', "
        SQL += "stkAdj_staff_name_sc = '" & psStaff_sc.Replace("'", "''") & "', "
        SQL += "stkAdj_staff_name_en = '" & psStaff_en.Replace("'", "''") & "', "

        ' An empty psDate stamps the current time. Any other value is quoted and passed through as
        ' it is, so it must be in a date format the database accepts.
        SQL += "stkAdj_dt = " & IIf(psDate = "", "NOW()", "'" & psDate & "'") & ", "

        SQL += "stkAdj_remark = '" & psRemark.Replace("'", "''") & "', "
        SQL += "invStatus_id = '" & psStatus & "', "

        ' IIf evaluates both branches, so Replace runs on psConfirmStaff_tc, _sc and _en even when
        ' psStatus is not "8". Passing Nothing for any of them throws, whatever the status.
        SQL += "stkAdj_confirm_staff_tc = " & IIf(psStatus = "8", "'" & psConfirmStaff_tc.Replace("'", "''") & "'", "NULL") & ", "
        SQL += "stkAdj_confirm_staff_sc = " & IIf(psStatus = "8", "'" & psConfirmStaff_sc.Replace("'", "''") & "'", "NULL") & ", "
        SQL += "stkAdj_confirm_staff_en = " & IIf(psStatus = "8", "'" & psConfirmStaff_en.Replace("'", "''") & "'", "NULL") & ", "
        ' Only status "8" records the confirm names and the confirm time. Saving with any other
        ' status sets all four confirm fields back to NULL, which erases an earlier confirmation.
        SQL += "stkAdj_confirm_dt = " & IIf(psStatus = "8", "NOW()", "NULL") & ", "

        SQL += "location_id = '" & sLocationID & "', "
        ' update_by receives the staff name in its tc form, not psStaff_id. insertStkAdj writes
        ' psStaff here instead.
        SQL += "update_by = '" & psStaff_tc.Replace("'", "''") & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE stkAdj_id = '" & psStkAdjID & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that only sets invStatus_id to '9' and refreshes the location and audit
    ''' fields. The staff, the remark and the confirm fields are left as they are, unlike in
    ''' updateStkAdj.
    ''' </summary>
    Public Function cancelStkAdj(ByVal psStkAdjID As String, ByVal psStaff As String) As String

        SQL = "UPDATE stock_adjust SET "
        SQL += "invStatus_id = '9', "
        SQL += "location_id = '" & sLocationID & "', "
        ' psStaff goes in without its quotes doubled, unlike the names in insertStkAdj, so a name
        ' that contains an apostrophe ends the literal early.
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE stkAdj_id = '" & psStkAdjID & "'"

        Return SQL

    End Function


End Class
