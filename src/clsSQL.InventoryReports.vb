' Builds SELECT statements for report headers and item lines of purchase orders, stock-ins, stock
' shifts and stock takes, and returns the text without running it. Each method rebuilds the shared
' SQL field from scratch and returns it, so the field keeps only the latest statement. Column
' names take a language suffix from msLang. The type field picks between two SQL spellings: FORMAT
' and IIF when it is 0, and DATE_FORMAT and IF otherwise. Info methods give one header row per
' document id and Detail methods give its lines, with any single quote in the id doubled before it
' is embedded.
Partial Public Class clsSQL

#Region "Report"

    Public Function report_fetchPOInfo(ByVal psPO_no As String) As String
        ' Starting with an assignment discards any text left in SQL by an earlier build, so the
        ' field holds this statement only until the next method runs.
        SQL = "SELECT "
        SQL = SQL & "po.po_id as po_no, "
        SQL = SQL & "po.po_staff_name_" & msLang & " as po_staff, "
        SQL = SQL & "i.invStatus_name_" & msLang & " as po_status, "
        ' Both branches yield a yyyy/MM/dd text: FORMAT takes a pattern string and DATE_FORMAT
        ' takes %-codes.
        If type = 0 Then
            SQL = SQL & "FORMAT(po.po_confirm_dt,'yyyy/MM/dd') AS po_chk_dt, "
        Else
            SQL = SQL & "DATE_FORMAT(po.po_confirm_dt,'%Y/%m/%d') AS po_chk_dt, "
        End If
        SQL = SQL & "po.po_remark as po_remark "
        SQL = SQL & "FROM "
        ' The comma join with its match in WHERE acts as an inner join, so an order whose
        ' invStatus_id has no inventory_status row returns no row.
        SQL = SQL & "purchase_order po, inventory_status i "
        SQL = SQL & "WHERE "
        SQL = SQL & "po.invStatus_id = i.invStatus_id "
        ' Quotes are doubled before embedding, so an id such as A'1 is sent as 'A''1'.
        SQL = SQL & "AND po.po_id = '" & Replace(psPO_no, "'", "''") & "'"

        Return SQL


    End Function

    Public Function report_fetchPODetail(ByVal psPO_no As String, ByVal psItemEngName As String) As String
        SQL = "SELECT "
        SQL = SQL & "pod.herb_id as item_no, "
        ' When msLang is en, the name column gets _lt if psItemEngName is lt and _py for any other
        ' value, so en with lt reads herb_name_en_lt; other languages get no suffix. Type 0 reads
        ' the herb table and falls back to herb_pinyin on null, while the other branch reads the
        ' name stored on the detail row with no fallback.
        If type = 0 Then
            SQL = SQL & "IIF(h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " IS NULL,h.herb_pinyin,h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & ") AS item_name, "
        Else
            SQL = SQL & "pod.poDtl_herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " AS item_name, "
        End If
        SQL = SQL & "pod.poDtl_herb_brand_" & msLang & " as item_brand, "
        SQL = SQL & "pod.poDtl_herb_qty as po_item_herb_amt, "
        SQL = SQL & "pod.poDtl_herb_unit_" & msLang & " as po_herb_unit, "
        SQL = SQL & "pod.poDtl_confirm_qty as po_item_chk_amt, "
        SQL = SQL & "pod.poDtl_confirm_unit_" & msLang & " as po_chk_unit_name, "
        SQL = SQL & "pod.poDtl_cost   as po_price, "
        ' Total is cost times confirmed quantity, so 12.5 and 4 give 50, and a null confirmed
        ' quantity gives a null total.
        SQL = SQL & "pod.poDtl_cost * pod.poDtl_confirm_qty as po_total_price "
        SQL = SQL & "FROM "
        ' Left joins keep the order row, so an order with no detail lines returns one row with
        ' null item columns, and lines with an unknown herb_id still appear.
        SQL = SQL & "((purchase_order po LEFT JOIN purchase_order_detail as pod on po.po_id = pod.po_id) "
        SQL = SQL & "LEFT JOIN herb as h on pod.herb_id = h.herb_id) "
        SQL = SQL & "WHERE "
        SQL = SQL & "po.po_id = '" & Replace(psPO_no, "'", "''") & "' "
        SQL = SQL & "ORDER BY pod.herb_id"

        Return SQL

    End Function

    Public Function report_fetchSIInfo(ByVal psSI_no As String) As String
        SQL = "SELECT "
        SQL = SQL & "s.stkIn_id as stockin_no, "
        SQL = SQL & "s.stkIn_staff_name_" & msLang & " as stockin_staff, "
        If type = 0 Then
            SQL = SQL & "FORMAT(s.stkIn_dt,'yyyy/MM/dd') AS stockin_dt, "
        Else
            SQL = SQL & "DATE_FORMAT(s.stkIn_dt,'%Y/%m/%d') AS stockin_dt, "
        End If
        SQL = SQL & "s.stkIn_confirm_staff_" & msLang & " as stockin_chk_staff, "
        If type = 0 Then
            SQL = SQL & "FORMAT(s.stkIn_confirm_dt,'yyyy/MM/dd') AS stockin_chk_dt, "
        Else
            SQL = SQL & "DATE_FORMAT(s.stkIn_confirm_dt,'%Y/%m/%d') AS stockin_chk_dt, "
        End If
        SQL = SQL & "i.invStatus_name_" & msLang & " as stockin_status, "
        SQL = SQL & "s.stkIn_remark As stockin_remark, "
        SQL = SQL & "s.po_id as po_no, "
        SQL = SQL & "s.stkShift_location_name as stkShift_location_name, "
        SQL = SQL & "l.location_name as location_location_name, "
        SQL = SQL & "s.stkShift_id as stk_no "
        ' The stock-in row comes back only when both its status and its location_id match existing
        ' rows.
        SQL = SQL & "FROM stock_in s, inventory_status i, location l "
        SQL = SQL & "WHERE "
        SQL = SQL & "s.invStatus_id = i.invStatus_id "
        SQL = SQL & "AND s.location_id = l.location_id "
        SQL = SQL & "AND s.stkIn_id = '" & Replace(psSI_no, "'", "''") & "'"

        Return SQL

    End Function

    ''' <summary>
    ''' Two blocks come back in one result. ID '1' rows sum the positively confirmed lines per herb,
    ''' and ID '2' rows list each zero-confirmed line unsummed. Ordering by ID then item_no puts the
    ''' confirmed block first.
    ''' </summary>
    Public Function report_fetchSIDetail(ByVal psSI_no As String, ByVal psItemEngName As String) As String
        SQL = "SELECT * FROM "
        SQL = SQL & "("

        SQL = SQL & "SELECT "
        SQL = SQL & "'1' AS ID, "
        SQL = SQL & "sd.herb_id as item_no, "
        If type = 0 Then
            SQL = SQL & "IIF(h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " IS NULL,h.herb_pinyin,h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & ") AS item_name, "
        Else
            SQL = SQL & "sd.stkInDtl_herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " AS item_name, "
        End If
        SQL = SQL & "sd.stkInDtl_herb_brand_" & msLang & " as item_brand, "
        If type = 0 Then
            ' A true herb_combo gives the first label, and anything else, including null from an
            ' unmatched herb, gives the second.
            SQL = SQL & "IIF(h.herb_combo = true, '複', '單') AS item_type, "
        Else
            SQL = SQL & "IF(h.herb_combo = true, '複', '單') AS item_type, "
        End If
        ' Summed per herb, so confirmed lines of 5 and 3 for one herb give a single row of 8.
        SQL = SQL & "SUM(sd.stkInDtl_herb_qty) as stockin_amt, "
        SQL = SQL & "sd.stkInDtl_herb_unit_" & msLang & " as unit_name, "
        SQL = SQL & "SUM(sd.stkInDtl_confirm_qty) as stockin_chk_amt, "
        SQL = SQL & "sd.stkInDtl_confirm_unit_" & msLang & " as unit_name_chk, "
        ' Each line's cost is applied before summing. For example, confirmed lines of 10 at a cost
        ' of 100 and 10 at 110 give 2100.
        SQL = SQL & "SUM(sd.stkInDtl_confirm_qty * sd.stkInDtl_cost) as herb_cost "
        SQL = SQL & "FROM "
        SQL = SQL & "((stock_in as s LEFT JOIN stock_in_detail as sd on s.stkIn_id = sd.stkIn_id) "
        SQL = SQL & "LEFT JOIN herb as h on sd.herb_id = h.herb_id) "
        SQL = SQL & "WHERE "
        SQL = SQL & "s.stkIn_id = '" & Replace(psSI_no, "'", "''") & "' AND "
        ' Testing a left-joined column drops null detail rows, so a stock-in with no lines returns
        ' nothing. Lines with a negative confirmed quantity fail both this test and the = 0 test
        ' below, so they appear in neither block.
        SQL = SQL & "sd.stkInDtl_confirm_qty > 0 "
        ' For type 0 every unsummed selected column follows herb_id, so lines of one herb with
        ' differing brand or units stay as separate rows. For the other type only herb_id is
        ' grouped.
        SQL = SQL & "group by sd.herb_id" & IIf(type = 0, ", h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & ", h.herb_pinyin, sd.stkInDtl_herb_brand_" & msLang & ", h.herb_combo, sd.stkInDtl_herb_unit_" & msLang & ", sd.stkInDtl_confirm_unit_" & msLang, "") & " "

        SQL = SQL & "UNION ALL "

        SQL = SQL & "SELECT "
        SQL = SQL & "'2' AS ID, "
        SQL = SQL & "sd.herb_id as item_no, "
        If type = 0 Then
            SQL = SQL & "IIF(h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " IS NULL,h.herb_pinyin,h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & ") AS item_name, "
        Else
            SQL = SQL & "sd.stkInDtl_herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " AS item_name, "

        End If
        SQL = SQL & "sd.stkInDtl_herb_brand_" & msLang & " as item_brand, "
        If type = 0 Then
            SQL = SQL & "IIF(h.herb_combo = true, '複', '單') AS item_type, "
        Else
            SQL = SQL & "IF(h.herb_combo = true, '複', '單') AS item_type, "
        End If
        SQL = SQL & "sd.stkInDtl_herb_qty as stockin_amt, "
        SQL = SQL & "sd.stkInDtl_herb_unit_" & msLang & " as unit_name, "
        SQL = SQL & "sd.stkInDtl_confirm_qty as stockin_chk_amt, "
        SQL = SQL & "sd.stkInDtl_confirm_unit_" & msLang & " as unit_name_chk, "
        ' These lines are not grouped, and with a zero confirmed quantity herb_cost is 0, or null
        ' when the cost is null.
        SQL = SQL & "sd.stkInDtl_confirm_qty * sd.stkInDtl_cost as herb_cost "
        SQL = SQL & "FROM "
        SQL = SQL & "((stock_in as s LEFT JOIN stock_in_detail as sd on s.stkIn_id = sd.stkIn_id) "
        SQL = SQL & "LEFT JOIN herb as h on sd.herb_id = h.herb_id) "
        SQL = SQL & "WHERE "
        SQL = SQL & "s.stkIn_id = '" & Replace(psSI_no, "'", "''") & "' AND "
        SQL = SQL & "sd.stkInDtl_confirm_qty = 0 "
        ' Wrapping the union in a derived table lets the ORDER BY sort the combined rows by their
        ' aliases.
        SQL = SQL & ") AS temp_stockin "
        SQL = SQL & "ORDER BY ID, item_no"

        Return SQL

    End Function

    Public Function report_fetchSSInfo(ByVal psSI_no As String) As String
        SQL = "SELECT "
        SQL = SQL & "s.stkShift_id as stkShift_id, "
        SQL = SQL & " s.stkShift_staff_name_" & msLang & " as stkShift_staff_name, "
        If type = 0 Then
            SQL = SQL & "FORMAT(s.stkShift_dt,'yyyy/MM/dd') AS stkShift_dt, "
        Else
            SQL = SQL & "DATE_FORMAT(s.stkShift_dt,'%Y/%m/%d') AS stkShift_dt, "
        End If
        SQL = SQL & "s.stkShift_confirm_staff_" & msLang & " as stkShift_confirm_staff, "
        If type = 0 Then
            SQL = SQL & "FORMAT(s.stkShift_confirm_dt,'yyyy/MM/dd') AS stkShift_confirm_dt, "
        Else
            SQL = SQL & "DATE_FORMAT(s.stkShift_confirm_dt,'%Y/%m/%d') AS stkShift_confirm_dt, "
        End If
        SQL = SQL & " i.invStatus_name_" & msLang & " as stkShift_progress_status, "
        SQL = SQL & " s.stkShift_remark As stkShift_remark, "
        SQL = SQL & "s.stkShift_location_name as stkShift_location_name, "
        SQL = SQL & "l.location_name as location_location_name "
        ' As in the stock-in header, the shift row is returned only if its status and location
        ' both match.
        SQL = SQL & "FROM stock_shift s, inventory_status i, location l "
        SQL = SQL & "WHERE "
        SQL = SQL & "s.invStatus_id = i.invStatus_id "
        SQL = SQL & "AND s.location_id = l.location_id "
        ' The psSI_no argument is matched against stkShift_id here.
        SQL = SQL & "AND s.stkShift_id = '" & Replace(psSI_no, "'", "''") & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Grouping by herb_id merges repeated detail lines for one herb, summing current stock and
    ''' confirmed quantity. The name test is spelled IIF for type 0 and IF otherwise, and type 0
    ''' also groups by the other selected columns, as Access asks.
    ''' </summary>
    Public Function report_fetchSSDetail(ByVal psSI_no As String, ByVal psItemEngName As String) As String
        SQL = "SELECT "
        SQL = SQL + "h.herb_id as herb_id, "
        ' Unlike the stock-in detail, both types read the name from herb and fall back to
        ' herb_pinyin when it is null.
        SQL = SQL & IIf(type = 0, "IIF", "IF") & "(h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & " IS NULL,h.herb_pinyin,h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & ") AS herb_name, "
        SQL = SQL + "h.herb_brand_" + msLang + " as herb_brand, "
        SQL = SQL + "h.herb_stk_unit_" + msLang + " as stkShiftDtl_herb_unit, "
        ' The shift quantity is not summed and is a group key for type 0, so two lines of one herb
        ' with different shift quantities give two rows there.
        SQL = SQL + "s.stkShiftDtl_shift_qty as stkShiftDtl_shift_qty, "
        SQL = SQL + "s.stkShiftDtl_shift_unit_" + msLang + " as stkShiftDtl_shift_unit, "
        SQL = SQL + "SUM(s.stkShiftDtl_current_stk) as stkShiftDtl_current_stk, "
        SQL = SQL + "s.stkShiftDtl_current_stk_unit_" + msLang + " as stkShiftDtl_current_stk_unit, "
        SQL = SQL + "SUM(s.stkShiftDtl_confirm_qty) as stkShiftDtl_confirm_qty, "
        SQL = SQL + "s.stkShiftDtl_confirm_unit_" + msLang + " as stkShiftDtl_confirm_unit "
        SQL = SQL + "FROM "
        ' The WHERE match makes this an inner join, so shift lines whose herb_id has no herb row
        ' are left out.
        SQL = SQL + "stock_shift_detail s, herb h "
        SQL = SQL + "WHERE "
        SQL = SQL + "s.herb_id = h.herb_id AND "
        SQL = SQL + "s.stkShift_id = '" & Replace(psSI_no, "'", "''") & "'"
        SQL = SQL & " group by h.herb_id" & IIf(type = 0, ", h.herb_name_" & msLang & IIf(msLang = "en", IIf(psItemEngName = "lt", "_lt", "_py"), "") & ", h.herb_pinyin, h.herb_brand_" & msLang & ", h.herb_stk_unit_" & msLang & ", s.stkShiftDtl_shift_qty, s.stkShiftDtl_shift_unit_" & msLang & ", s.stkShiftDtl_current_stk_unit_" & msLang & ", s.stkShiftDtl_confirm_unit_" & msLang, "")
        Return SQL
    End Function

    Public Function report_fetchSTInfo(ByVal psSI_no As String) As String

        SQL = "SELECT "
        SQL = SQL & "s.stkTake_id as stocktk_no, "
        SQL = SQL & "s.stkTake_staff_name_" & msLang & " as stocktk_staff, "
        If type = 0 Then
            SQL = SQL & "FORMAT(s.stkTake_dt,'yyyy/MM/dd') AS stocktk_dt, "
        Else
            SQL = SQL & "Date_FORMAT(s.stkTake_dt,'%Y/%m/%d') AS stocktk_dt, "
        End If
        SQL = SQL & "s.stkTake_confirm_staff_" & msLang & " as stocktk_chk_staff, "
        If type = 0 Then
            SQL = SQL & "FORMAT(stkTake_confirm_dt,'yyyy/MM/dd') AS stocktk_chk_dt, "
        Else
            SQL = SQL & "Date_FORMAT(stkTake_confirm_dt,'%Y/%m/%d') AS stocktk_chk_dt, "
        End If
        SQL = SQL & "l.location_name AS stocktk_location_name, "
        SQL = SQL & "i.invStatus_name_" & msLang & " as stocktk_status, "
        SQL = SQL & "s.stkTake_remark AS stocktk_remark "
        ' The take row returns only when its status and location_id both match existing rows.
        SQL = SQL & "FROM stock_take as s, inventory_status as i, location as l "
        SQL = SQL & "WHERE s.invStatus_id = i.invStatus_id "
        SQL = SQL & "AND s.location_id = l.location_id "
        ' Quotes in the id are doubled before embedding, as in the other methods.
        SQL = SQL & "AND s.stkTake_id = '" & Replace(psSI_no, "'", "''") & "' "

        Return SQL

    End Function

#End Region

End Class
