Imports System.Data

Partial Public Class clsSQL
#Region "Field"

#End Region

    Public Function frmConsultation_InsertDispenseDetail(ByVal psConsultNo As String, _
                                                         ByVal psStaffName As String, _
                                                         ByVal psCMPCode As String, _
                                                         ByVal dvDispDetail As DataView, _
                                                         ByVal iRow As Integer, _
                                                         ByVal psCreateBy As String, _
                                                         ByVal pdtCreateDt As DateTime) As String

        ' Clearing the filter makes iRow index the full, unfiltered view, so a filter left by a
        ' caller cannot shift which row is read. The cleared filter stays on the view after this
        ' returns.
        dvDispDetail.RowFilter = ""

        With dvDispDetail(iRow)
            ' A temporary id becomes permanent by prefixing the consult number and removing
            ' "TEMP". For example, "TEMP-3" under consult "C001" becomes "C001-3". The new id is
            ' written back into the row, so a second call finds no "TEMP-" and keeps the id as it
            ' is.
            If .Item("dispense_id").ToString.IndexOf("TEMP-") > -1 Then
                .Item("dispense_id") = psConsultNo & Replace(.Item("dispense_id").ToString, "TEMP", "")
            End If

            SQL = "INSERT INTO dispense_detail (dispense_id, dispense_no, "
            SQL += " herb_id, dispenseDtl_name_tc, dispenseDtl_name_sc, dispenseDtl_name_en_lt, dispenseDtl_name_en_py, dispenseDtl_brand_tc, dispenseDtl_brand_sc, dispenseDtl_brand_en, "
            SQL += " dispenseDtl_combo, dispenseDtl_pres_qty, "
            SQL += " dispenseDtl_dispense_qty, dispenseDtl_unit_tc, dispenseDtl_unit_sc, dispenseDtl_unit_en, "
            SQL += " dispenseDtl_status_tc ,"
            SQL += " dispenseDtl_status_sc ,"
            SQL += " dispenseDtl_status_en ,"
            ' The remark column is added only when type is 1. The matching value is added under
            ' the same condition further down, so the column list and the value list must change
            ' together.
            If type = 1 Then
                SQL += " dispenseDtl_remark ,"
            End If
            SQL += " location_id, "
            SQL += " create_by, create_dt, update_by, update_dt)"
            SQL += " VALUES ('" & SqlText(.Item("dispense_id")) & "' ,  '" & SqlText(.Item("dispense_no")) & "', "
            SQL += " '" & SqlText(.Item("herb_id")) & "', '" & SqlText(.Item("dispenseDtl_name_tc")) & "', '" & _
                    SqlText(.Item("dispenseDtl_name_sc")) & "', '" & SqlText(.Item("dispenseDtl_name_en_lt")) & _
                    "', '" & SqlText(.Item("dispenseDtl_name_en_py")) & "', '"
            SQL += SqlText(.Item("dispenseDtl_brand_tc")) & "','" & SqlText(.Item("dispenseDtl_brand_sc")) & "','" & _
                   SqlText(.Item("dispenseDtl_brand_en")) & "',"
            ' Stored as '1' only when the combo value equals 1; every other value is stored as
            ' '0'.
            SQL += " '" & IIf(.Item("dispenseDtl_combo") = 1, 1, 0) & "' , '" & SqlText(.Item("dispenseDtl_pres_qty")) & "',  "
            SQL += " '" & SqlText(.Item("dispenseDtl_dispense_qty")) & "' , '" & SqlText(.Item("dispenseDtl_unit_tc")) & "', '" & SqlText(.Item("dispenseDtl_unit_sc")) & "' , '" & SqlText(.Item("dispenseDtl_unit_en")) & "',  "
            SQL += " '" & SqlText(.Item("dispenseDtl_status_tc")) & "', "
            SQL += " '" & SqlText(.Item("dispenseDtl_status_sc")) & "', "
            SQL += " '" & SqlText(.Item("dispenseDtl_status_en")) & "', "
            If type = 1 Then
                SQL += " '" & SqlText(.Item("dispenseDtl_remark")) & "', "
            End If
            ' Inserted without quotes, so sLocationID must be numeric text. An empty value breaks
            ' the statement.
            SQL += " " & sLocationID & ", "
            ' create_dt keeps the supplied creation time, formatted to the second in 24-hour time.
            ' update_by is the staff name, and update_dt is the database's current time.
            SQL += " '" & SqlText(psCreateBy) & "', '" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "', '" & SqlText(psStaffName) & "', NOW())"
        End With

        ' Only builds the statement and leaves it in the shared SQL field; running it is up to the
        ' caller.
        Return SQL
    End Function

    Function frmConsultation_InsertStkAdj(ByVal psStaff_id As String, _
                                          ByVal psStaffName_tc As String, _
                                          ByVal psStaffName_sc As String, _
                                          ByVal psStaffName_en As String, _
                                          ByVal dtAddStkAdj As DataTable) As String
        ' Only the first row of the table is read. An empty table fails on Rows(0).
        With dtAddStkAdj.Rows(0)
            SQL = "INSERT INTO `stock_adjust` (`stkAdj_id`, `stkAdj_staff_id`, `stkAdj_staff_name_tc`, `stkAdj_staff_name_sc`, `stkAdj_staff_name_en`, "
            SQL += " `stkAdj_dt`, `stkAdj_remark`, `invStatus_id`, `stkAdj_progress_status`, "
            SQL += " `location_id`, "
            SQL += " `create_by`, `create_dt`, `update_by`, `update_dt`) "
            SQL += " VALUES "
            SQL += " ('" & SqlText(.Item("stkAdj_id")) & "', '" & SqlText(psStaff_id) & "', '" & SqlText(psStaffName_tc) & "', '" & SqlText(psStaffName_sc) & "', '" & SqlText(psStaffName_en) & "', "
            ' The adjustment date, create_dt and update_dt all come from the database's NOW(), not
            ' from client data.
            SQL += " NOW(), "
            SQL += " '" & SqlText(.Item("stkAdj_remark")) & "', "
            ' Unlike the dispense insert, the location id is quoted here.
            SQL += " '" & SqlText(.Item("invStatus_id")) & "', '" & SqlText(.Item("stkAdj_progress_status")) & "', '" & SqlText(sLocationID) & "', "
            ' Both create_by and update_by take the tc staff name.
            SQL += " '" & SqlText(psStaffName_tc) & "', NOW(), '" & SqlText(psStaffName_tc) & "', NOW())"
        End With
        Return SQL
    End Function

    Function frmConsultation_InsertStkAdjDtl(ByVal psStaffName As String, _
                                             ByVal drAddStkAdjDtl As DataRow) As String

        ' Builds the insert for one detail row per call, so several details need one call each.
        ' The row's own stkAdj_id column is what ties it to an adjustment header.
        With drAddStkAdjDtl
            SQL = "INSERT INTO `stock_adjust_detail` (`stkAdj_id`, "
            SQL += " `herb_id`, `stkAdjDtl_herb_name_tc`, `stkAdjDtl_herb_name_sc`, `stkAdjDtl_herb_name_en_lt`, `stkAdjDtl_herb_name_en_py`, `stkAdjDtl_herb_brand_tc`, `stkAdjDtl_herb_brand_sc`, `stkAdjDtl_herb_brand_en`, "
            SQL += " `stkAdjDtl_current_stk`, `stkAdjDtl_current_stk_unit_tc`, `stkAdjDtl_current_stk_unit_sc`, `stkAdjDtl_current_stk_unit_en`, "
            SQL += " `stkAdjDtl_herb_qty`, `stkAdjDtl_herb_unit_tc`, `stkAdjDtl_herb_unit_sc`, `stkAdjDtl_herb_unit_en`, "
            SQL += " `stkAdjDtl_confirm_qty`, `stkAdjDtl_confirm_unit_tc`, `stkAdjDtl_confirm_unit_sc`, `stkAdjDtl_confirm_unit_en`, "
            SQL += " `stkAdjDtl_adj_qty`, `stkAdjDtl_adj_unit_tc`, `stkAdjDtl_adj_unit_sc`, `stkAdjDtl_adj_unit_en`, "
            SQL += " `stkAdjDtl_reason`, `location_id`, "
            SQL += " `create_by`, `create_dt`, `update_by`, `update_dt`) "
            SQL += " VALUES ('" & SqlText(.Item("stkAdj_id")) & "', "
            SQL += " '" & SqlText(.Item("herb_id")) & "', '" & SqlText(.Item("stkAdjDtl_herb_name_tc")) & "', '" & SqlText(.Item("stkAdjDtl_herb_name_sc")) & "', '" & SqlText(.Item("stkAdjDtl_herb_name_en_lt")) & "', '" & SqlText(.Item("stkAdjDtl_herb_name_en_py")) & "', '" & SqlText(.Item("stkAdjDtl_herb_brand_tc")) & "', '" & SqlText(.Item("stkAdjDtl_herb_brand_sc")) & "', '" & SqlText(.Item("stkAdjDtl_herb_brand_en")) & "', "
            SQL += " '" & SqlText(.Item("stkAdjDtl_current_stk")) & "', '" & SqlText(.Item("stkAdjDtl_current_stk_unit_tc")) & "', '" & SqlText(.Item("stkAdjDtl_current_stk_unit_sc")) & "', '" & SqlText(.Item("stkAdjDtl_current_stk_unit_en")) & "', "
            SQL += " '" & SqlText(.Item("stkAdjDtl_herb_qty")) & "', '" & SqlText(.Item("stkAdjDtl_herb_unit_tc")) & "', '" & SqlText(.Item("stkAdjDtl_herb_unit_sc")) & "', '" & SqlText(.Item("stkAdjDtl_herb_unit_en")) & "', "
            SQL += " '" & SqlText(.Item("stkAdjDtl_confirm_qty")) & "', '" & SqlText(.Item("stkAdjDtl_confirm_unit_tc")) & "', '" & SqlText(.Item("stkAdjDtl_confirm_unit_sc")) & "', '" & SqlText(.Item("stkAdjDtl_confirm_unit_en")) & "', "
            SQL += " '" & SqlText(.Item("stkAdjDtl_adj_qty")) & "', '" & SqlText(.Item("stkAdjDtl_adj_unit_tc")) & "', '" & SqlText(.Item("stkAdjDtl_adj_unit_sc")) & "', '" & SqlText(.Item("stkAdjDtl_adj_unit_en")) & "', "
            SQL += " '" & SqlText(.Item("stkAdjDtl_reason")) & "', '" & SqlText(sLocationID) & " ', "
            SQL += " '" & SqlText(psStaffName) & "', NOW(), '" & SqlText(psStaffName) & "', NOW())"

        End With

        Return SQL
    End Function

    Function frmConsultation_GetStkAdj() As String
        ' The condition is never true, so the query returns no rows, only the table's column
        ' layout.
        SQL = "SELECT * FROM `stock_adjust` WHERE 1=0"
        Return SQL
    End Function

    Function frmConsultation_GetStkAdjDtl() As String
        ' Like the header query, this gives only the column layout of the detail table.
        SQL = "SELECT * FROM `stock_adjust_detail`WHERE 1=0"
        Return SQL
    End Function

    Function frmConsultation_DeletePrescriptionDetail(ByVal sConsultNo As String) As String
        ' Prefix match: every pres_id that begins with the consult number is removed. For example,
        ' "C001-1" and "C001-2" both go for "C001".
        SQL = "DELETE FROM prescription_detail WHERE pres_id like '" & SqlText(sConsultNo) & "%'"
        Return SQL
    End Function

    Function frmConsultation_DeletePrescription(ByVal sConsultNo As String) As String
        ' Prescription headers are matched by prefix on consult_id, the same way as their details.
        SQL = "DELETE FROM prescription WHERE consult_id like '" & SqlText(sConsultNo) & "%'"
        Return SQL
    End Function

    Function frmConsultation_DeleteAcupointDetail(ByVal sConsultNo As String) As String
        ' Acupoint details are matched by prefix on acup_id, while the acupoint header below needs
        ' an exact consult_id.
        SQL = "DELETE FROM acupoint_detail WHERE acup_id like '" & SqlText(sConsultNo) & "%'"
        Return SQL
    End Function

    Function frmConsultation_DeleteAcupoint(ByVal sConsultNo As String) As String
        SQL = "DELETE FROM acupoint WHERE consult_id  = '" & SqlText(sConsultNo) & "'"
        Return SQL
    End Function

    Function frmConsultation_DeleteDiagnosis(ByVal sConsultNo As String) As String
        ' Removes the consultation row itself, matched exactly on consult_id.
        SQL = "DELETE FROM consultation WHERE consult_id  = '" & SqlText(sConsultNo) & "'"
        Return SQL
    End Function

    Function frmConsultation_DeleteImageDtl(ByVal sConsultNo As String) As String
        ' Image details go by exact consult_id; the image rows are removed by the next builder.
        SQL = "DELETE FROM image_detail WHERE consult_id  = '" & SqlText(sConsultNo) & "'"
        Return SQL
    End Function


    Function frmConsultation_DeleteImageInfo(ByVal sConsultNo As String) As String
        SQL = "DELETE FROM image WHERE consult_id = '" & SqlText(sConsultNo) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' No return type is declared, so the string comes back typed as Object.
    ''' </summary>
    Function frmConsultation_GetPersonalSetting(ByVal sStaffNo As String)
        SQL = "SELECT * FROM `personal_setting` where staff_id = '" & SqlText(sStaffNo) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' psBrand may be given in any of the three languages, and psLang picks which language's name
    ''' is returned. For example, psLang "en" with a tc brand name selects herb_brand_en as
    ''' herb_brand. psLang becomes part of a column name, so it must be a suffix that exists, such
    ''' as tc, sc or en.
    ''' </summary>
    Function FetchBrandByLang(ByVal psBrand As String, ByVal psLang As String)

        SQL = "SELECT "
        SQL += "herb_brand_" & psLang & " AS herb_brand "
        SQL += "FROM herb "
        SQL += "WHERE "
        SQL += "herb_brand_tc = '" & SqlText(psBrand) & "' OR herb_brand_sc = '" & SqlText(psBrand) & "' OR herb_brand_en = '" & SqlText(psBrand) & "' "
        ' Many herbs share a brand, so grouping returns each translated name once instead of once
        ' per herb.
        SQL += "GROUP BY "
        SQL += "herb_brand "

        Return SQL
    End Function

    Function frmConsultation_GetConsultCU(ByVal sConsultNo As String) As String
        ' Prefix LIKE, so any consultation whose id starts with sConsultNo is returned, which may
        ' be several rows.
        SQL = "SELECT consult_dt,create_by, create_dt FROM consultation WHERE consult_id like '" & SqlText(sConsultNo) & "%'"
        Return SQL
    End Function

    Function frmConsultation_GetPresCU(ByVal sConsultNo As String) As String
        SQL = "SELECT create_by, create_dt FROM prescription WHERE pres_id like '" & SqlText(sConsultNo) & "%'"
        Return SQL
    End Function

    Function frmConsultation_GetAcupCU(ByVal sConsultNo As String) As String
        SQL = "SELECT create_by, create_dt FROM acupoint WHERE acup_id like '" & SqlText(sConsultNo) & "%'"
        Return SQL
    End Function

    Function frmConsultation_GetImageCU(ByVal sConsultNo As String) As String
        ' Matched by prefix here, while GetImage and DeleteImageInfo use an exact consult_id.
        SQL = "SELECT create_by, create_dt FROM image WHERE consult_id like '" & SqlText(sConsultNo) & "%'"
        Return SQL
    End Function

    Function frmConsultation_GetImage(ByVal sConsultNo As String) As String
        ' The left join keeps image rows that have no details, with null detail columns. Rows come
        ' back in img_id order.
        SQL = "SELECT * FROM image AS img LEFT JOIN image_detail AS imgDtl ON img.consult_id = imgDtl.consult_id WHERE img.consult_id = '" & SqlText(sConsultNo) & "' ORDER BY img_id"
        Return SQL
    End Function

    Function frmConsultation_DeleteImage(ByVal sImageNo As String) As String
        ' Removes one image detail by img_id; the image row for the consultation is left in place.
        SQL = "DELETE FROM image_detail WHERE img_id = '" & SqlText(sImageNo) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Lists the components of the combo item sItemNo, ordered by combo_id.
    ''' </summary>
    Function frmConsultation_GetComboDetail(ByVal sItemNo As String) As String
        SQL = "SELECT "
        SQL += "hcd.herb_id, "
        SQL += "hcd.combo_id, "
        SQL += "herbComboDtl_herb_id, "
        ' Each name is taken from the herb table when that column is non-null there. It falls back
        ' to the copy stored on the combo detail when there is no matching herb or that column is
        ' null.
        SQL += "IF (h.herb_name_tc IS NULL, hcd.herbComboDtl_herb_name_tc, h.herb_name_tc) AS herbComboDtl_herb_name_tc, "
        SQL += "IF (h.herb_name_sc IS NULL, hcd.herbComboDtl_herb_name_sc, h.herb_name_sc) AS herbComboDtl_herb_name_sc, "
        SQL += "IF (h.herb_name_en_lt IS NULL, hcd.herbComboDtl_herb_name_en_lt, h.herb_name_en_lt) AS herbComboDtl_herb_name_en_lt, "
        SQL += "IF (h.herb_name_en_py IS NULL, hcd.herbComboDtl_herb_name_en_py, h.herb_name_en_py) AS herbComboDtl_herb_name_en_py, "
        ' Brands always come from the combo detail row, never from the herb table.
        SQL += "herbComboDtl_herb_brand_tc AS herbComboDtl_herb_brand_tc, "
        SQL += "herbComboDtl_herb_brand_sc AS herbComboDtl_herb_brand_sc, "
        SQL += "herbComboDtl_herb_brand_en AS herbComboDtl_herb_brand_en, "
        SQL += "hcd.herbComboDtl_herb_amt, "
        SQL += "hcd.herbComboDtl_herb_unit_tc, "
        SQL += "hcd.herbComboDtl_herb_unit_sc, "
        SQL += "hcd.herbComboDtl_herb_unit_en, "
        SQL += "hcd.herbComboDtl_type, "
        SQL += "hcd.herbComboDtl_combo_amt, "
        SQL += "hcd.herbComboDtl_combo_unit_tc, "
        SQL += "hcd.herbComboDtl_combo_unit_sc, "
        SQL += "hcd.herbComboDtl_combo_unit_en "
        SQL += "FROM "
        SQL += "herb_combo_detail hcd "
        ' A left join, so components whose herb id has no herb row are still listed, using their
        ' stored names.
        SQL += "LEFT JOIN herb h ON hcd.herbComboDtl_herb_id = h.herb_id "
        SQL += "WHERE "
        SQL += "hcd.herb_id = '" & SqlText(sItemNo) & "' "
        SQL += "ORDER BY "
        SQL += "combo_id"
        Return SQL
    End Function

End Class
