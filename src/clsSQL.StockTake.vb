' Builds SQL text for stock-take headers and their per-herb detail lines. Each method assigns the
' shared SQL field and returns it, so that field holds only the latest statement built. The read
' builders choose language-specific columns through msLang: either one language's columns are
' aliased to neutral names, or every language's columns are returned under stkTakeDtl_ names.
' fetchNewStkTakeDtl seeds a fresh count from current stock, and fetchLoadStkTakeDtl reloads a
' saved count against live stock. insertStkTake, updateStkTake and cancelStkTake write the
' stock_take header, and every quoted value passes through sqlText, whose escaping depends on
' type.
Partial Public Class clsSQL

    ''' <summary>
    ''' Returns saved detail rows with each language-suffixed column aliased to a neutral name, so
    ''' callers read stkTakeDtl_herb_unit and similar columns whatever msLang is. An empty
    ''' psStkTakeID drops the WHERE clause, and the query then returns the details of every stock
    ''' take, ordered by herb_id.
    ''' </summary>
    Public Function fetchStkTakeDtl(ByVal psStkTakeID As String, _
                                    ByVal psItemEngName As String) As String
        SQL = "SELECT "
        ' A constant '0' ID column is emitted here and by both other read builders, so their
        ' result sets share that column.
        SQL += "'0' AS ID, "
        SQL += "stkTakeDtl_id, "
        SQL += "stkTake_id, "
        SQL += "herb_id, "
        ' Only in English does the name column get a second suffix: with msLang "en" and
        ' psItemEngName "py" this reads stkTakeDtl_herb_name_en_py, while "tc" gives
        ' stkTakeDtl_herb_name_tc and ignores psItemEngName. The value becomes part of a column
        ' name, so it has to match an existing suffix such as lt or py.
        SQL += "stkTakeDtl_herb_name_" + msLang & IIf(msLang = "en", "_" & psItemEngName, "") & " AS stkTakeDtl_herb_name, "
        SQL += "stkTakeDtl_herb_brand_" + msLang + " AS stkTakeDtl_herb_brand, "
        SQL += "stkTakeDtl_current_stk, "
        SQL += "stkTakeDtl_current_stk_unit_" + msLang + " AS stkTakeDtl_current_stk_unit, "
        SQL += "stkTakeDtl_herb_qty, "
        SQL += "stkTakeDtl_herb_unit_" + msLang + " AS stkTakeDtl_herb_unit, "
        SQL += "stkTakeDtl_confirm_qty, "
        SQL += "stkTakeDtl_confirm_unit_" + msLang + " AS stkTakeDtl_confirm_unit, "
        SQL += "stkTakeDtl_diff_qty, "
        SQL += "stkTakeDtl_diff_unit_" + msLang + " AS stkTakeDtl_diff_unit "
        SQL += "FROM stock_take_detail "
        SQL += IIf(psStkTakeID = "", "", "WHERE stkTake_id = '" & sqlText(psStkTakeID) & "' ")
        SQL += "ORDER BY herb_id"

        Return SQL
    End Function

    ''' <summary>
    ''' Seeds a new count with one row per herb that has a current_stock row at the display
    ''' location. Expected, current, calculated and confirmed quantities all take the live
    ''' currentStk_herb_stk, and every unit column takes the herb's prescription units, so a fresh
    ''' sheet starts with no difference. The detail and header ids are blank because no stock take
    ''' exists yet.
    ''' </summary>
    Public Function fetchNewStkTakeDtl(ByVal psItemEngName As String) As String
        SQL = "SELECT "
        SQL += "'0' AS ID, "
        SQL += "'0' AS MODI, "
        SQL += "'' AS stkTakeDtl_id, "
        SQL += "'' AS stkTake_id, "
        SQL += "h.herb_id, "
        SQL += "herb_name_tc AS stkTakeDtl_herb_name_tc, "
        SQL += "herb_name_sc AS stkTakeDtl_herb_name_sc, "
        SQL += "herb_name_en_lt AS stkTakeDtl_herb_name_en_lt, "
        SQL += "herb_name_en_py AS stkTakeDtl_herb_name_en_py, "
        SQL += "herb_brand_tc AS stkTakeDtl_herb_brand_tc, "
        SQL += "herb_brand_sc AS stkTakeDtl_herb_brand_sc, "
        SQL += "herb_brand_en AS stkTakeDtl_herb_brand_en, "
        SQL += "h.herb_status, "
        ' The status label is computed in SQL in the session language, with herb_status 0 giving
        ' the deactivated label. The sc branch and any other msLang value give Chinese labels, and
        ' en gives English ones.
        Select Case msLang
            Case "sc" : SQL += "IF(h.herb_status = 0, '停用', '启用') AS herb_status_name, "
            Case "en" : SQL += "IF(h.herb_status = 0, 'Deactivated', 'Activated') AS herb_status_name, "
            Case Else : SQL += "IF(h.herb_status = 0, '停用', '啟用') AS herb_status_name, "
        End Select
        SQL += "h.func_id, "
        SQL += "f.func_name_tc AS func_name_tc, "
        SQL += "f.func_name_sc AS func_name_sc, "
        SQL += "f.func_name_en AS func_name_en, "
        SQL += "currentStk_herb_stk AS stkTakeDtl_herb_qty, "
        ' The same live value is repeated under a REAL_ alias. In fetchLoadStkTakeDtl that alias
        ' carries the stored snapshot while stkTakeDtl_current_stk carries live stock, so callers
        ' can compare the two under the same column names.
        SQL += "currentStk_herb_stk AS REAL_stkTakeDtl_current_stk, "
        SQL += "herb_pres_unit_tc AS stkTakeDtl_herb_unit_tc, "
        SQL += "herb_pres_unit_sc AS stkTakeDtl_herb_unit_sc, "
        SQL += "herb_pres_unit_en AS stkTakeDtl_herb_unit_en, "
        SQL += "currentStk_herb_stk AS stkTakeDtl_current_stk, "
        SQL += "herb_pres_unit_tc AS stkTakeDtl_current_stk_unit_tc, "
        SQL += "herb_pres_unit_sc AS stkTakeDtl_current_stk_unit_sc, "
        SQL += "herb_pres_unit_en AS stkTakeDtl_current_stk_unit_en, "
        SQL += "currentStk_herb_stk AS stkTakeDtl_herb_cal_qty, "
        SQL += "herb_pres_unit_tc AS stkTakeDtl_herb_cal_unit_tc, "
        SQL += "herb_pres_unit_sc AS stkTakeDtl_herb_cal_unit_sc, "
        SQL += "herb_pres_unit_en AS stkTakeDtl_herb_cal_unit_en, "
        SQL += "currentStk_herb_stk AS stkTakeDtl_confirm_qty, "
        SQL += "herb_pres_unit_tc AS stkTakeDtl_confirm_unit_tc, "
        SQL += "herb_pres_unit_sc AS stkTakeDtl_confirm_unit_sc, "
        SQL += "herb_pres_unit_en AS stkTakeDtl_confirm_unit_en, "
        SQL += "format(0,1) AS stkTakeDtl_diff_qty, "
        SQL += "herb_pres_unit_tc AS stkTakeDtl_diff_unit_tc, "
        SQL += "herb_pres_unit_sc AS stkTakeDtl_diff_unit_sc, "
        SQL += "herb_pres_unit_en AS stkTakeDtl_diff_unit_en, "
        SQL += "1 AS bEqual "
        ' Because WHERE tests curStk.location_id, this LEFT JOIN acts as an inner join, and herbs
        ' with no stock row at that location drop out. The function join stays optional and can
        ' leave the func_name columns null.
        SQL += "FROM ((herb AS h LEFT JOIN current_stock AS curStk ON h.herb_id = curStk.herb_id) "
        SQL += "LEFT JOIN function AS f ON h.func_id = f.func_id) "
        ' A herb is excluded only when its brand is that literal and herb_combo is true. Failing
        ' either test keeps the herb.
        SQL += "WHERE (herb_brand_tc <> '草藥' OR herb_combo  <> TRUE) AND "
        SQL += "curStk.location_id = " & sDispLocationID & " "
        SQL += "ORDER BY h.herb_id"

        Return SQL
    End Function

    ''' <summary>
    ''' Reloads a saved stock take's details, joined to herb for names in all languages and to
    ''' current stock at the display location. pbConfirm decides whether calculated and confirmed
    ''' quantities are the stored values or are recomputed from live stock plus the saved
    ''' difference.
    ''' </summary>
    Public Function fetchLoadStkTakeDtl(ByVal psStkTakeID As String, _
                                        ByVal pbConfirm As Boolean) As String
        SQL = "SELECT "
        SQL += "'0' AS ID, "
        ' MODI is '1' when the saved confirmed quantity differs from live stock. For example,
        ' confirmed 12 against live 10 gives 2 and so '1', while confirmed 10 gives '0'. A type of
        ' 0 emits IIF and any other value emits IF, the same switch used by every conditional
        ' below.
        SQL += IIf(type = 0, "IIF", "IF") & "((stkTakeDtl_confirm_qty-currentStk_herb_stk)=0,'0','1') AS MODI, "
        SQL += "stkTakeDtl_id, "
        SQL += "stkTake_id, "
        SQL += "h.herb_id, "
        SQL += "herb_name_tc AS stkTakeDtl_herb_name_tc, "
        SQL += "herb_name_sc AS stkTakeDtl_herb_name_sc, "
        SQL += "herb_name_en_lt AS stkTakeDtl_herb_name_en_lt, "
        SQL += "herb_name_en_py AS stkTakeDtl_herb_name_en_py, "
        SQL += "herb_brand_tc AS stkTakeDtl_herb_brand_tc, "
        SQL += "herb_brand_sc AS stkTakeDtl_herb_brand_sc, "
        SQL += "herb_brand_en AS stkTakeDtl_herb_brand_en, "
        SQL += "h.herb_status, "
        Select Case msLang
            Case "sc" : SQL += IIf(type = 0, "IIF", "IF") & "(h.herb_status = 0, '停用', '启用') AS herb_status_name, "
            Case "en" : SQL += IIf(type = 0, "IIF", "IF") & "(h.herb_status = 0, 'Deactivated', 'Activated') AS herb_status_name, "
            Case Else : SQL += IIf(type = 0, "IIF", "IF") & "(h.herb_status = 0, '停用', '啟用') AS herb_status_name, "
        End Select
        SQL += "h.func_id, "
        SQL += "f.func_name_tc AS func_name_tc, "
        SQL += "f.func_name_sc AS func_name_sc, "
        SQL += "f.func_name_en AS func_name_en, "
        SQL += "stkTakeDtl_herb_qty AS stkTakeDtl_herb_qty, "
        SQL += "stkTakeDtl_current_stk AS REAL_stkTakeDtl_current_stk, "
        SQL += "stkTakeDtl_herb_unit_tc AS stkTakeDtl_herb_unit_tc, "
        SQL += "stkTakeDtl_herb_unit_sc AS stkTakeDtl_herb_unit_sc, "
        SQL += "stkTakeDtl_herb_unit_en AS stkTakeDtl_herb_unit_en, "
        SQL += "currentStk_herb_stk AS stkTakeDtl_current_stk, "
        SQL += "stkTakeDtl_current_stk_unit_tc AS stkTakeDtl_current_stk_unit_tc, "
        SQL += "stkTakeDtl_current_stk_unit_sc AS stkTakeDtl_current_stk_unit_sc, "
        SQL += "stkTakeDtl_current_stk_unit_en AS stkTakeDtl_current_stk_unit_en, "
        If pbConfirm = True Then
            SQL += "stkTakeDtl_herb_qty AS stkTakeDtl_herb_cal_qty, "
        Else
            ' An unconfirmed count carries its saved difference onto today's stock: live stock 15
            ' with a saved difference of -3 gives 12.
            SQL += "currentStk_herb_stk + stkTakeDtl_diff_qty AS stkTakeDtl_herb_cal_qty, "
        End If
        SQL += "stkTakeDtl_herb_unit_tc AS stkTakeDtl_herb_cal_unit_tc, "
        SQL += "stkTakeDtl_herb_unit_sc AS stkTakeDtl_herb_cal_unit_sc, "
        SQL += "stkTakeDtl_herb_unit_en AS stkTakeDtl_herb_cal_unit_en, "
        ' A confirmed count keeps its saved confirmed quantity; an unconfirmed one follows live
        ' stock plus the saved difference.
        SQL += IIf(pbConfirm, "stkTakeDtl_confirm_qty", "currentStk_herb_stk + stkTakeDtl_diff_qty") & " AS stkTakeDtl_confirm_qty, "
        SQL += "stkTakeDtl_confirm_unit_tc AS stkTakeDtl_confirm_unit_tc, "
        SQL += "stkTakeDtl_confirm_unit_sc AS stkTakeDtl_confirm_unit_sc, "
        SQL += "stkTakeDtl_confirm_unit_en AS stkTakeDtl_confirm_unit_en, "
        SQL += "stkTakeDtl_diff_qty AS stkTakeDtl_diff_qty, "
        SQL += "stkTakeDtl_diff_unit_tc AS stkTakeDtl_diff_unit_tc, "
        SQL += "stkTakeDtl_diff_unit_sc AS stkTakeDtl_diff_unit_sc, "
        SQL += "stkTakeDtl_diff_unit_en AS stkTakeDtl_diff_unit_en, "
        ' bEqual is 1 while the snapshot stored with the detail still matches live stock: stored
        ' 10 with live 10 gives 1, and live 11 gives 0. fetchNewStkTakeDtl always returns 1
        ' because both sides come from one value.
        SQL += IIf(type = 0, "IIF", "IF") & "(stkTakeDtl_current_stk = currentStk_herb_stk, 1 , 0) AS bEqual "
        ' The detail rows drive the joins, but the location test in WHERE drops any detail that
        ' has no current_stock row at the display location.
        SQL += "FROM (((stock_take_detail AS stkTakeDtl LEFT JOIN herb AS h ON stkTakeDtl.herb_id = h.herb_id ) "
        SQL += "LEFT JOIN current_stock AS curStk ON h.herb_id = curStk.herb_id) "
        SQL += "LEFT JOIN function AS f ON h.func_id = f.func_id) "
        SQL += "WHERE stkTake_id = '" & sqlText(psStkTakeID) & "' AND "
        SQL += "curStk.location_id = " & sDispLocationID & " "
        SQL += "ORDER BY h.herb_id"

        Return SQL
    End Function

    ''' <summary>
    ''' Creates a header row stamped with NOW() for the count, creation and update times.
    ''' stkTake_progress_status is fixed at '0', and location_id comes from sLocationID, not from a
    ''' parameter. psStaff fills create_by and update_by, while psStaff_id and the three language
    ''' names fill the staff columns.
    ''' </summary>
    Public Function insertStkTake(ByVal psStkTakeID As String,
                                  ByVal psStaff_id As String, ByVal psStaff As String,
                                  ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String,
                                  ByVal psRemark As String, ByVal psStatus As String) As String
        SQL = "INSERT INTO stock_take ("
        SQL += "stkTake_id, stkTake_staff_id, stkTake_staff_name_tc, stkTake_staff_name_sc, stkTake_staff_name_en, stkTake_dt, stkTake_remark, invStatus_id, "
        SQL += "stkTake_progress_status, location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & sqlText(psStkTakeID) & "', "
        SQL += "'" & sqlText(psStaff_id) & "', "
        SQL += "'" & sqlText(psStaff_tc) & "', "
        SQL += "'" & sqlText(psStaff_sc) & "', "
        SQL += "'" & sqlText(psStaff_en) & "', "
        SQL += "NOW(), "
        SQL += "'" & sqlText(psRemark) & "', "
        SQL += "'" & sqlText(psStatus) & "', "
        SQL += "'0', "
        SQL += "'" & sqlText(sLocationID) & "', "
        SQL += "'" & sqlText(psStaff) & "', "
        SQL += "NOW(), "
        SQL += "'" & sqlText(psStaff) & "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Rewrites every editable header column. An empty psDate sets stkTake_dt to NOW(); any other
    ''' value is stored as quoted text. The confirm staff and confirm time are filled only when
    ''' psStatus is "8", and any other status writes NULL to all four, so saving a non-"8" status
    ''' clears an earlier confirmation. update_by takes psStaff_tc.
    ''' </summary>
    Public Function updateStkTake(ByVal psStkTakeID As String, _
                                  ByVal psStaff_id As String, _
                                  ByVal psStaff_tc As String, _
                                  ByVal psStaff_sc As String, _
                                  ByVal psStaff_en As String, _
                                  ByVal psConfirmStaff_tc As String, _
                                  ByVal psConfirmStaff_sc As String, _
                                  ByVal psConfirmStaff_en As String, _
                                  ByVal psDate As String, _
                                  ByVal psRemark As String, _
                                  ByVal psStatus As String) As String
        SQL = "UPDATE stock_take SET "
        SQL += "stkTake_staff_id = '" & sqlText(psStaff_id) & "', "
        SQL += "stkTake_staff_name_tc = '" & sqlText(psStaff_tc) & "', "
        SQL += "stkTake_staff_name_sc = '" & sqlText(psStaff_sc) & "', "
        SQL += "stkTake_staff_name_en = '" & sqlText(psStaff_en) & "', "
        SQL += "stkTake_dt = " & IIf(psDate = "", "NOW()", "'" & sqlText(psDate) & "'") & ", "
        SQL += "stkTake_remark = '" & sqlText(psRemark) & "', "
        SQL += "invStatus_id = '" & sqlText(psStatus) & "', "
        SQL += "stkTake_confirm_staff_tc = " & IIf(psStatus = "8", "'" & sqlText(psConfirmStaff_tc) & "'", "NULL") & ", "
        SQL += "stkTake_confirm_staff_sc = " & IIf(psStatus = "8", "'" & sqlText(psConfirmStaff_sc) & "'", "NULL") & ", "
        SQL += "stkTake_confirm_staff_en = " & IIf(psStatus = "8", "'" & sqlText(psConfirmStaff_en) & "'", "NULL") & ", "
        SQL += "stkTake_confirm_dt = " & IIf(psStatus = "8", "NOW()", "NULL") & ", "
        SQL += "location_id = '" & sqlText(sLocationID) & "', "
        SQL += "update_by = '" & sqlText(psStaff_tc) & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE stkTake_id = '" & sqlText(psStkTakeID) & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Sets invStatus_id to '9' and refreshes the location and update stamps for one header. Rows
    ''' in stock_take_detail are not touched by this statement.
    ''' </summary>
    Public Function cancelStkTake(ByVal psStkTakeID As String, _
                                  ByVal psStaff As String) As String
        SQL = "UPDATE stock_take SET "
        SQL += "invStatus_id = '9', "
        SQL += "location_id = '" & sqlText(sLocationID) & "', "
        SQL += "update_by = '" & sqlText(psStaff) & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE stkTake_id = '" & sqlText(psStkTakeID) & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Prepares text for a single-quoted SQL literal. Nothing becomes an empty string and
    ''' apostrophes are doubled; when type is not 0, backslashes are doubled as well. With type 1,
    ''' O'Brien\ becomes O''Brien\\, and with type 0 it becomes O''Brien\.
    ''' </summary>
    Private Function sqlText(ByVal psValue As String) As String
        If psValue Is Nothing Then Return ""
        If type <> 0 Then psValue = psValue.Replace("\", "\\")
        Return psValue.Replace("'", "''")
    End Function
End Class
