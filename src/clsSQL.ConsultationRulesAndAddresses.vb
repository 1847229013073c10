Partial Public Class clsSQL

#Region "Consultation"
    ''' <summary>
    ''' Lists the component rows of a combo item, each joined to the herb master through its
    ''' component herb id. The aliases cross over: herb master names appear as
    ''' herbComboDtl_herb_name_*, while the names stored on the detail row appear as herb_name_*.
    ''' bType is concatenated as the text True or False.
    ''' </summary>
    Public Function frmConsultation_GetItemCombo(ByVal sItemID As String, ByVal bType As Boolean) As String
        SQL = "SELECT "
        SQL += "hcd.herb_id, "
        SQL += "hcd.combo_id, "
        SQL += "hcd.herbComboDtl_type, "
        SQL += "hcd.herbComboDtl_combo_amt, "
        SQL += "hcd.herbComboDtl_combo_unit_tc, "
        SQL += "hcd.herbComboDtl_combo_unit_sc, "
        SQL += "hcd.herbComboDtl_combo_unit_en, "
        SQL += "hcd.herbComboDtl_herb_id, "
        SQL += "h.herb_name_tc AS herbComboDtl_herb_name_tc, "
        SQL += "h.herb_name_sc AS herbComboDtl_herb_name_sc, "
        SQL += "h.herb_name_en_lt AS herbComboDtl_herb_name_en_lt, "
        SQL += "h.herb_name_en_py AS herbComboDtl_herb_name_en_py, "
        SQL += "hcd.herbComboDtl_herb_name_tc AS herb_name_tc, "
        SQL += "hcd.herbComboDtl_herb_name_sc AS herb_name_sc, "
        SQL += "hcd.herbComboDtl_herb_name_en_lt AS herb_name_en_lt, "
        SQL += "hcd.herbComboDtl_herb_name_en_py AS herb_name_en_py, "
        SQL += "hcd.herbComboDtl_herb_pinyin, "
        SQL += "hcd.herbComboDtl_herb_brand_tc AS herbComboDtl_herb_brand_tc, "
        SQL += "hcd.herbComboDtl_herb_brand_sc AS herbComboDtl_herb_brand_sc, "
        SQL += "hcd.herbComboDtl_herb_brand_en AS herbComboDtl_herb_brand_en, "
        SQL += "hcd.herbComboDtl_herb_amt, "
        SQL += "hcd.herbComboDtl_herb_unit_tc, "
        SQL += "hcd.herbComboDtl_herb_unit_sc, "
        SQL += "hcd.herbComboDtl_herb_unit_en, "
        SQL += "hcd.location_id, "
        SQL += "hcd.create_by, "
        SQL += "hcd.create_dt, "
        SQL += "hcd.update_by, "
        SQL += "hcd.update_dt "
        SQL += "FROM "
        SQL += "herb_combo_detail hcd "
        SQL += "LEFT JOIN herb h ON hcd.herbComboDtl_herb_id = h.herb_id "
        SQL += "WHERE "
        SQL += "hcd.herb_id = '" & EscapeText(sItemID) & "' "
        SQL += "AND hcd.herbComboDtl_type = " & bType & " "
        SQL += "AND (hcd.herbComboDtl_herb_id <> '' OR hcd.herbComboDtl_herb_id IS NOT NULL) "
        Return SQL
    End Function

    ''' <summary>
    ''' Display Dispense List
    ''' </summary>
    ''' <param name="psConsultNo"></param>
    ''' <returns></returns>
    ''' <remarks>7 Feb 11</remarks>
    Public Function GetDispList(ByVal psConsultNo As String) As String
        ' Matches consult_id exactly, whereas the delete methods below match by prefix.
        SQL = "SELECT  dispense_id, consult_id, pres_id, "
        SQL += " reg_id, pat_id, dispense_no, "
        SQL += " regStatus_id, dispense_staff_tc, dispense_staff_sc, dispense_staff_en, "
        SQL += " dispense_total_pack, dispense_use, "
        SQL += " dispense_no_of_day, dispense_no_of_time, dispense_no_of_pack, dispense_pack_unit_tc, dispense_pack_unit_sc, dispense_pack_unit_en,"
        SQL += " dispense_usage, dispense_caution, dispense_remark, disp_at_site "
        SQL += " FROM dispense WHERE consult_id = '" & EscapeText(psConsultNo) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Display detail from the dispense details
    ''' </summary>
    ''' <param name="psConsultNo"></param>
    ''' <returns></returns>
    ''' <remarks>7 Feb 11</remarks>
    Public Function GetDispDetail(ByVal psConsultNo As String) As String
        SQL = "SELECT "
        SQL += "dispense_id, "
        SQL += "dispense_no, "
        SQL += "herb_id, "
        SQL += "dispenseDtl_name_tc AS dispenseDtl_name_tc, "
        SQL += "dispenseDtl_name_sc AS dispenseDtl_name_sc, "
        SQL += "dispenseDtl_name_en_lt AS dispenseDtl_name_en_lt, "
        SQL += "dispenseDtl_name_en_py AS dispenseDtl_name_en_py, "
        SQL += "dispenseDtl_brand_tc AS dispenseDtl_brand_tc, "
        SQL += "dispenseDtl_brand_sc AS dispenseDtl_brand_sc, "
        SQL += "dispenseDtl_brand_en AS dispenseDtl_brand_en, "
        SQL += "dispenseDtl_combo, "
        SQL += "dispenseDtl_pres_qty, "
        SQL += "dispenseDtl_dispense_qty, "
        SQL += "dispenseDtl_unit_tc AS dispenseDtl_unit_tc, "
        SQL += "dispenseDtl_unit_sc AS dispenseDtl_unit_sc, "
        SQL += "dispenseDtl_unit_en AS dispenseDtl_unit_en, "
        SQL += "dispenseDtl_barcode, "
        SQL += "dispenseDtl_batch_no, "
        SQL += "dispenseDtl_expiry_dt, "
        SQL += "dispenseDtl_status_tc AS dispenseDtl_status_tc, "
        SQL += "dispenseDtl_status_sc AS dispenseDtl_status_sc, "
        SQL += "dispenseDtl_status_en AS dispenseDtl_status_en, "
        SQL += "dispenseDtl_remark "
        ' Prefix match: every dispense_id that begins with the consult number is returned, e.g.
        ' C001 matches C001-1 and C001-2.
        SQL += " FROM dispense_detail WHERE dispense_id like '" & EscapeText(psConsultNo) & "%'"
        Return SQL
    End Function

    Public Function frmConsultation_DeleteDispenseDtl(ByVal sConsultNo As String) As String
        ' Deletes every detail row whose dispense_id starts with the consult number. The overload
        ' taking three ids deletes a single row instead.
        SQL = "DELETE FROM dispense_detail WHERE dispense_id like '" & EscapeText(sConsultNo) & "%'"
        Return SQL
    End Function

    Public Function frmConsultation_DeleteDispenseList(ByVal sConsultNo As String) As String
        ' Deletes by consult_id prefix, which clears all dispense headers of the consultation.
        SQL = "DELETE FROM dispense WHERE consult_id like '" & EscapeText(sConsultNo) & "%'"
        Return SQL
    End Function

    Public Function frmConsultation_DeleteDispenseDtl(ByVal psDispId As String, ByVal psDispNo As String, _
                                                      ByVal psHerbId As String) As String
        ' Removes exactly one detail line, identified by dispense id, dispense number and herb id
        ' together.
        SQL = "DELETE FROM dispense_detail WHERE dispense_id = '" & EscapeText(psDispId) & "' AND dispense_no = '" & EscapeText(psDispNo) & "' AND herb_id = '" & EscapeText(psHerbId) & "'"
        Return SQL
    End Function

    Public Function frmConsultation_DeleteDispenseList(ByVal psDispId As String, ByVal psDispNo As String) As String
        ' Removes one dispense header, identified by its id and number.
        SQL = "DELETE FROM dispense WHERE dispense_id = '" & EscapeText(psDispId) & "' AND dispense_no = '" & EscapeText(psDispNo) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Display the prescription preparation methods
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>x Feb 11</remarks>
    Public Function PresPreparation() As String
        SQL = "SELECT * FROM `prescription_method`"
        Return SQL
    End Function

    Public Function GetPresReason(ByVal psConsultNo As String) As String
        ' Prefix match on pres_id, so every reason row of every prescription under this
        ' consultation is returned.
        SQL = "SELECT * FROM prescription_reason WHERE pres_id LIKE '" & EscapeText(psConsultNo) & "%'"
        Return SQL
    End Function

    ''' <summary>
    ''' Get listed herb item
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>10 feb 11</remarks>
    Public Function getListedCMPHerb() As String
        SQL = "SELECT * FROM listedcmp_herb_rule "
        SQL += " ORDER BY rule_no"
        Return SQL
    End Function

    ''' <summary>
    ''' Lists each distinct item pair with its remark in the current language, sorted by remark
    ''' descending.
    ''' </summary>
    Public Function RefreshRuleInfo() As String
        SQL = "SELECT "
        SQL += " hr.rule_item_a, "
        SQL += " hr.rule_item_b, "
        SQL += " hr.rule_remark_" & msLang & " AS rule_remark "
        SQL += " FROM `herb_rule` hr "
        SQL += " GROUP BY hr.rule_item_a, hr.rule_item_b, rule_remark "
        SQL += " ORDER BY rule_remark DESC"
        Return SQL
    End Function

    ''' <summary>
    ''' Limited to the two fixed remark values in the WHERE clauses. The second SELECT swaps
    ''' rule_item_a and rule_item_b, so a rule stored as (X, Y) comes back as both (X, Y) and (Y,
    ''' X). A lookup can then test only rule_item_a. The ORDER BY applies to the whole UNION.
    ''' </summary>
    Public Function MixRuleInfo() As String
        SQL = "SELECT "
        SQL += " hr.rule_item_a, "
        SQL += " hr.rule_item_b, "
        SQL += " hr.rule_remark_" & msLang & " AS rule_remark "
        SQL += " FROM herb_rule hr  WHERE hr.rule_remark_" & msLang & " IN ('十八反') or  hr.rule_remark_" & msLang & " IN ('十九畏')"
        SQL += " GROUP BY hr.rule_item_a, hr.rule_item_b, rule_remark_" & msLang & ""
        SQL += " UNION ALL"
        SQL += " SELECT "
        SQL += " hr.rule_item_b as rule_item_a, "
        SQL += " hr.rule_item_a as rule_item_b, "
        SQL += " hr.rule_remark_" & msLang & " AS rule_remark "
        SQL += " FROM herb_rule hr  WHERE hr.rule_remark_" & msLang & " IN ('十八反') or  hr.rule_remark_" & msLang & " IN ('十九畏')"
        SQL += " GROUP BY hr.rule_item_a, hr.rule_item_b, hr.rule_remark_" & msLang & ""
        SQL += " ORDER BY rule_remark ,rule_item_a DESC"
        Return SQL
    End Function

    ''' <summary>
    ''' Save Pres Reason
    ''' </summary>
    ''' <param name="psConsultNo"></param>
    ''' <param name="psStaffName"></param>
    ''' <param name="psCMPCode"></param>
    ''' <returns></returns>
    ''' <remarks>11 Feb 2011</remarks>
    Public Function SavePresResson(ByVal psConsultNo As String, ByVal psStaffName As String, ByVal psCMPCode As String, ByVal pdvGetPresReason As DataView, ByVal psCreateBy As String, ByVal pdtCreateDt As Date) As String
        ' With an empty view the method returns "", since SQL is cleared first.
        Dim sNewPresID As String = ""
        SQL = ""
        If pdvGetPresReason.Count > 0 Then
            With pdvGetPresReason
                ' The id comes from the first row only and is shared by all inserted rows. A
                ' temporary id has TEMP removed and the consult number put in front, e.g. consult
                ' C001 and TEMP-2 give C001-2. A non-temporary id is kept as it is.
                If pdvGetPresReason.Item(0).Item("pres_id").ToString.IndexOf("TEMP-") > -1 Then
                    sNewPresID = psConsultNo & Replace(pdvGetPresReason.Item(0).Item("pres_id").ToString, "TEMP", "")
                Else
                    sNewPresID = pdvGetPresReason.Item(0).Item("pres_id").ToString
                End If
                SQL = "INSERT INTO `prescription_reason` (`pres_id`, `allergy_id` ,`pres_reason_item_a`, `pres_reason_item_b`,"
                SQL += " `pres_reason`, `create_by`, `create_dt`, `update_by`, `update_dt`) "
                ' When type is 0, the rows are built as SELECT ... UNION ALL SELECT ... wrapped as
                ' "SELECT * FROM (...) AS r". Each SELECT reads from a one-row COUNT(*) derived
                ' table so it has a FROM source. Otherwise a multi-row VALUES list is built.
                SQL += IIf(type = 0, " SELECT * FROM (", " VALUES ")
                For i As Integer = 0 To pdvGetPresReason.Count - 1
                    If i > 0 Then SQL += IIf(type = 0, " UNION ALL", ",")
                    SQL += IIf(type = 0, " SELECT '", " ('") & EscapeText(sNewPresID) & "', '" & EscapeText(.Item(i).Item("allergy_id").ToString) & "', "
                    SQL += " '" & EscapeText(.Item(i).Item("pres_reason_item_a").ToString) & "', '" & EscapeText(.Item(i).Item("pres_reason_item_b").ToString) & "', "
                    SQL += " '" & EscapeText(.Item(i).Item("pres_reason").ToString) & "', "
                    ' create_by and create_dt come from the caller; update_by is psStaffName and
                    ' update_dt is the server's NOW().
                    SQL += " '" & EscapeText(psCreateBy) & "','" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "','" & EscapeText(psStaffName) & "',NOW()" & IIf(type = 0, " FROM (SELECT COUNT(*) AS n FROM `prescription_reason`) AS t", ")")
                Next
                If type = 0 Then SQL += ") AS r"
            End With
        End If
        Return SQL
    End Function

    Public Function fetchRegistration(ByVal psRegID As String) As String
        SQL = "SELECT * FROM registration WHERE reg_id = '" & EscapeText(psRegID) & "'"
        Return SQL
    End Function

    Public Function updateAppointment(ByVal psConsultID As String, ByVal psRegID As String, ByVal psRegStartTime As String) As String
        SQL = "UPDATE consultation SET "
        SQL += "consult_app_reg_id = '" & EscapeText(psRegID) & "', "
        ' An empty start time stores NULL instead of an empty string.
        SQL += "consult_app_start_time = " & IIf(psRegStartTime = "", "NULL", "'" & EscapeText(psRegStartTime) & "'") & " "
        SQL += "WHERE consult_id = '" & EscapeText(psConsultID) & "'"
        Return SQL
    End Function

    Public Function frmConsultation_void(ByVal psRegID As String, ByVal psStaff As String, ByVal psReason As String) As String
        ' Keyed by reg_id, so every consultation row of that registration is voided, stamped with
        ' the same staff, reason and time.
        SQL = "UPDATE consultation SET consult_void_status = 1, "
        SQL += " consult_void_staff = '" & EscapeText(psStaff) & "', "
        SQL += " consult_void_dt = NOW(), "
        SQL += " consult_void_reason = '" & EscapeText(psReason) & "', "
        SQL += " update_by = '" & EscapeText(psStaff) & "', "
        SQL += " update_dt = NOW()"
        SQL += " WHERE reg_id = '" & EscapeText(psRegID) & "'"
        Return SQL
    End Function

    Public Function frmConsultation_recoverHerbStk(ByVal sHerbID As String, ByVal dQty As Double) As String
        SQL = "UPDATE current_stock SET "
        ' Adds dQty to the stock and rounds to one decimal place; a negative dQty reduces the
        ' stock. Example: 10.2 + 1.37 stores 11.6. Only the row for the dispensing location
        ' sDispLocationID is touched.
        SQL += " currentStk_herb_stk = round(currentStk_herb_stk + " & dQty & ",1) "
        SQL += " WHERE herb_id = '" & EscapeText(sHerbID) & "' AND "
        SQL += " location_id = " & sDispLocationID & " "
        Return SQL
    End Function

#End Region

#Region "Address"
    Public Function fetchAddressArea() As String
        SQL = "SELECT addrArea_id, addrArea_content FROM address_area ORDER BY addrArea_id"
        Return SQL
    End Function

    Public Function fetchAddressEstate(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT addrEstate_id, addrArea_id, addrEstate_order, addrEstate_content "
        ' pbLog True adds the location and audit columns to the selected columns; the rows and
        ' their order are the same either way.
        SQL += IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL += "FROM address_estate ORDER BY addrEstate_order"
        Return SQL
    End Function

    Public Function fetchAddressBuilding(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT addrBuilding_id, addrEstate_id, addrBuilding_order, addrBuilding_content "
        SQL += IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL += "FROM address_building ORDER BY addrBuilding_order"
        Return SQL
    End Function

    ''' <summary>
    ''' The location falls back to the sLocationID field when psLocationID is empty. When psDt is
    ''' empty, both create_dt and update_dt use NOW(); otherwise both take psDt. psStaff fills both
    ''' create_by and update_by.
    ''' </summary>
    Public Function insertAddressEstate(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO address_estate ("
        SQL += "addrEstate_id, addrArea_id, addrEstate_order, addrEstate_content, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & EscapeText(pdr.Item("addrEstate_id").ToString) & "', "
        SQL += "'" & EscapeText(pdr.Item("addrArea_id").ToString) & "', "
        SQL += "'" & EscapeText(pdr.Item("addrEstate_order").ToString) & "', "
        SQL += "'" & EscapeText(pdr.Item("addrEstate_content").ToString) & "', "
        SQL += "'" & EscapeText(CStr(IIf(psLocationID = "", sLocationID, psLocationID))) & "', "
        SQL += "'" & EscapeText(psStaff) & "', "
        SQL += "" & IIf(psDt = "", "NOW()", "'" & EscapeText(psDt) & "'") & ", "
        SQL += "'" & EscapeText(psStaff) & "', "
        SQL += "" & IIf(psDt = "", "NOW()", "'" & EscapeText(psDt) & "'") & " "
        SQL += ")"
        Return SQL
    End Function

    ''' <summary>
    ''' Rewrites every editable field of the estate whose id is in the row, using the same location
    ''' and date fallbacks as the insert. create_by and create_dt are left as they were.
    ''' </summary>
    Public Function updateAddressEstate(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE address_estate SET "
        SQL += "addrArea_id = '" & EscapeText(pdr.Item("addrArea_id").ToString) & "', "
        SQL += "addrEstate_order = '" & EscapeText(pdr.Item("addrEstate_order").ToString) & "', "
        SQL += "addrEstate_content = '" & EscapeText(pdr.Item("addrEstate_content").ToString) & "', "
        SQL += "location_id = '" & EscapeText(CStr(IIf(psLocationID = "", sLocationID, psLocationID))) & "', "
        SQL += "update_by = '" & EscapeText(psStaff) & "', "
        SQL += "update_dt = " & IIf(psDt = "", "NOW()", "'" & EscapeText(psDt) & "'") & " "
        SQL += "WHERE addrEstate_id = '" & EscapeText(pdr.Item("addrEstate_id").ToString) & "'"
        Return SQL
    End Function

    Public Function deleteAddressEstate(ByVal psID As String) As String
        SQL = "DELETE FROM address_estate WHERE addrEstate_id = '" & EscapeText(psID) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Same defaults as insertAddressEstate: the location falls back to sLocationID, and a given
    ''' psDt replaces NOW() in both timestamps.
    ''' </summary>
    Public Function insertAddressBuilding(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO address_building ("
        SQL += "addrBuilding_id, addrEstate_id, addrBuilding_order, addrBuilding_content, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & EscapeText(pdr.Item("addrBuilding_id").ToString) & "', "
        SQL += "'" & EscapeText(pdr.Item("addrEstate_id").ToString) & "', "
        SQL += "'" & EscapeText(pdr.Item("addrBuilding_order").ToString) & "', "
        SQL += "'" & EscapeText(pdr.Item("addrBuilding_content").ToString) & "', "
        SQL += "'" & EscapeText(CStr(IIf(psLocationID = "", sLocationID, psLocationID))) & "', "
        SQL += "'" & EscapeText(psStaff) & "', "
        SQL += "" & IIf(psDt = "", "NOW()", "'" & EscapeText(psDt) & "'") & ", "
        SQL += "'" & EscapeText(psStaff) & "', "
        SQL += "" & IIf(psDt = "", "NOW()", "'" & EscapeText(psDt) & "'") & " "
        SQL += ")"
        Return SQL
    End Function

    ''' <summary>
    ''' Updates the building found through addrBuilding_id in the row. addrEstate_id can be changed
    ''' here to move the building under another estate.
    ''' </summary>
    Public Function updateAddressBuilding(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE address_building SET "
        SQL += "addrEstate_id = '" & EscapeText(pdr.Item("addrEstate_id").ToString) & "', "
        SQL += "addrBuilding_order = '" & EscapeText(pdr.Item("addrBuilding_order").ToString) & "', "
        SQL += "addrBuilding_content = '" & EscapeText(pdr.Item("addrBuilding_content").ToString) & "', "
        SQL += "location_id = '" & EscapeText(CStr(IIf(psLocationID = "", sLocationID, psLocationID))) & "', "
        SQL += "update_by = '" & EscapeText(psStaff) & "', "
        SQL += "update_dt = " & IIf(psDt = "", "NOW()", "'" & EscapeText(psDt) & "'") & " "
        SQL += "WHERE addrBuilding_id = '" & EscapeText(pdr.Item("addrBuilding_id").ToString) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Deletes only the building row itself.
    ''' </summary>
    Public Function deleteAddressBuilding(ByVal psID As String) As String
        SQL = "DELETE FROM address_building WHERE addrBuilding_id = '" & EscapeText(psID) & "'"
        Return SQL
    End Function

#End Region

End Class
