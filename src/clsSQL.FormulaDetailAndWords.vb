Partial Public Class clsSQL

#Region "CREATED DATE: 20140528 / UPDATE DATE: 20150127."

#Region "Data Fetch/Save for tblMedical"

    ''' <summary>
    ''' Returns one statement for cmp_formula_detail: piAction 0 builds an INSERT, 1 an UPDATE and 2
    ''' a DELETE. The DataRow supplies the values for 0 and 1, while 2 uses only psID. Any other
    ''' piAction leaves the shared SQL field unchanged, so the previous builder's text is returned.
    ''' </summary>
    Public Function SaveCMPFormulaDetail(ByVal piAction As Integer, _
     ByVal psLocationID As String, _
     Optional ByVal sMaxID As String = "", _
     Optional ByVal pdrCMPAcupDetail As DataRow = Nothing, _
     Optional ByVal psID As String = "") As String

        With pdrCMPAcupDetail
            Select Case piAction
                Case 0 'Add
                    ' An id that already contains a dash is kept as it is. Otherwise the row's
                    ' number is added to the numeric suffix after the last dash of sMaxID, and the
                    ' sum is padded to nine digits after psLocationID. Example: sMaxID
                    ' "A-000000120", row id 3 and location "A" give "A-000000123". An sMaxID
                    ' without a numeric suffix makes CInt throw.
                    If .Item("cmpFormula_id").ToString.IndexOf("-") > -1 Then
                        sMaxID = .Item("cmpFormula_id").ToString
                    Else
                        sMaxID = psLocationID & "-" & Convert.ToString(CInt(sMaxID.Substring(sMaxID.LastIndexOf("-") + 1)) + .Item("cmpFormula_id").ToString).PadLeft(9, "0"c)
                    End If
                    SQL = " INSERT INTO `cmp_formula_detail` "
                    SQL &= " (`cmpFormula_id`, "
                    SQL &= " `herb_id`, "
                    SQL &= " `cmpFormulaDtl_name_tc`, "
                    SQL &= " `cmpFormulaDtl_name_sc`, "
                    SQL &= " `cmpFormulaDtl_name_en_lt`, "
                    SQL &= " `cmpFormulaDtl_name_en_py`, "
                    SQL &= " `cmpFormulaDtl_brand_tc`, "
                    SQL &= " `cmpFormulaDtl_brand_sc`, "
                    SQL &= " `cmpFormulaDtl_brand_en`, "
                    SQL &= " `cmpFormulaDtl_combo`, "
                    SQL &= " `cmpFormulaDtl_combo_txt`, "
                    SQL &= " `cmpFormulaDtl_qty`, "
                    SQL &= " `cmpFormulaDtl_unit_tc`, "
                    SQL &= " `cmpFormulaDtl_unit_sc`, "
                    SQL &= " `cmpFormulaDtl_unit_en`, "
                    SQL &= " `cmpFormulaDtl_ratio`, "
                    SQL &= " `cmpFormulaDtl_weight`, "
                    SQL &= " `cmpFormulaDtl_disp_cost`, "
                    SQL &= " `cmpFormulaDtl_exp_day_cost`, "
                    SQL &= " `cmpFormulaDtl_remark`, "
                    SQL &= " `cmpFormulaDtl_order`, "
                    SQL &= " `cmpFormulaDtl_dispense`, "
                    SQL &= " `location_id`, "
                    SQL &= " `create_by`, `create_dt`, `update_by`, `update_dt`) "
                    SQL &= " VALUES "
                    SQL &= " ('" & sMaxID & "', "
                    SQL &= " '" & .Item("herb_id").ToString & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_name_tc").ToString.Replace("'", "''") & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_name_sc").ToString.Replace("'", "''") & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_name_en_lt").ToString.Replace("'", "''") & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_name_en_py").ToString.Replace("'", "''") & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_brand_tc").ToString.Replace("'", "''") & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_brand_sc").ToString.Replace("'", "''") & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_brand_en").ToString.Replace("'", "''") & "', "
                    ' Both the flag and the label come from cmpFormulaDtl_combo_txt. Any of the
                    ' three single labels gives 0 and the tc single label, and any other text
                    ' gives 1 and the tc combo label. The stored label is therefore always tc,
                    ' whatever language was shown.
                    SQL += " '" & IIf(.Item("cmpFormulaDtl_combo_txt").ToString = "Single" Or .Item("cmpFormulaDtl_combo_txt").ToString = "單" Or .Item("cmpFormulaDtl_combo_txt").ToString = "单", "0", "1") & "', "
                    SQL += " '" & IIf(.Item("cmpFormulaDtl_combo_txt").ToString = "Single" Or .Item("cmpFormulaDtl_combo_txt").ToString = "單" Or .Item("cmpFormulaDtl_combo_txt").ToString = "单", "單", "複") & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_qty").ToString & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_unit_tc").ToString.Replace("'", "''") & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_unit_sc").ToString.Replace("'", "''") & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_unit_en").ToString.Replace("'", "''") & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_ratio").ToString & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_weight").ToString & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_disp_cost").ToString & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_exp_day_cost").ToString & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_remark").ToString.Replace("'", "''") & "', "
                    SQL &= " '" & .Item("cmpFormulaDtl_order").ToString & "', "
                    ' Only the exact text True stores 1; False, an empty value or a null value all
                    ' store 0.
                    SQL += " '" & IIf(.Item("cmpFormulaDtl_dispense").ToString = "True", 1, 0) & "', "
                    SQL &= " '" & psLocationID & "', "
                    ' create_dt and update_dt both use the database clock through NOW().
                    SQL &= " '" & .Item("create_by").ToString & "', NOW(), '" & .Item("update_by").ToString & "', NOW())"
                ' The update rewrites the descriptive columns but matches only when detail id,
                ' formula id and herb id all equal the row's current values. herb_id itself is not
                ' among the SET columns.
                Case 1 'Update
                    SQL = " UPDATE `cmp_formula_detail` SET "
                    SQL &= " `cmpFormula_id`='" & .Item("cmpFormula_id").ToString & "', "
                    SQL &= " `cmpFormulaDtl_name_tc`='" & .Item("cmpFormulaDtl_name_tc").ToString.Replace("'", "''") & "', "
                    SQL &= " `cmpFormulaDtl_name_sc`='" & .Item("cmpFormulaDtl_name_sc").ToString.Replace("'", "''") & "', "
                    SQL &= " `cmpFormulaDtl_name_en_lt`='" & .Item("cmpFormulaDtl_name_en_lt").ToString.Replace("'", "''") & "', "
                    SQL &= " `cmpFormulaDtl_name_en_py`='" & .Item("cmpFormulaDtl_name_en_py").ToString.Replace("'", "''") & "', "
                    SQL &= " `cmpFormulaDtl_brand_tc`='" & .Item("cmpFormulaDtl_brand_tc").ToString.Replace("'", "''") & "', "
                    SQL &= " `cmpFormulaDtl_brand_sc`='" & .Item("cmpFormulaDtl_brand_sc").ToString.Replace("'", "''") & "', "
                    SQL &= " `cmpFormulaDtl_brand_en`='" & .Item("cmpFormulaDtl_brand_en").ToString.Replace("'", "''") & "', "
                    SQL += " `cmpFormulaDtl_combo`='" & IIf(.Item("cmpFormulaDtl_combo_txt").ToString = "Single" Or .Item("cmpFormulaDtl_combo_txt").ToString = "單" Or .Item("cmpFormulaDtl_combo_txt").ToString = "单", "0", "1") & "', "
                    SQL += " `cmpFormulaDtl_combo_txt`='" & IIf(.Item("cmpFormulaDtl_combo_txt").ToString = "Single" Or .Item("cmpFormulaDtl_combo_txt").ToString = "單" Or .Item("cmpFormulaDtl_combo_txt").ToString = "单", "單", "複") & "', "
                    SQL &= " `cmpFormulaDtl_qty`='" & .Item("cmpFormulaDtl_qty").ToString & "', "
                    SQL &= " `cmpFormulaDtl_unit_tc`='" & .Item("cmpFormulaDtl_unit_tc").ToString.Replace("'", "''") & "', "
                    SQL &= " `cmpFormulaDtl_unit_sc`='" & .Item("cmpFormulaDtl_unit_sc").ToString.Replace("'", "''") & "', "
                    SQL &= " `cmpFormulaDtl_unit_en`='" & .Item("cmpFormulaDtl_unit_en").ToString.Replace("'", "''") & "', "
                    SQL &= " `cmpFormulaDtl_ratio`='" & .Item("cmpFormulaDtl_ratio").ToString & "', "
                    SQL &= " `cmpFormulaDtl_weight`='" & .Item("cmpFormulaDtl_weight").ToString & "', "
                    SQL &= " `cmpFormulaDtl_disp_cost`='" & .Item("cmpFormulaDtl_disp_cost").ToString & "', "
                    SQL &= " `cmpFormulaDtl_exp_day_cost`='" & .Item("cmpFormulaDtl_exp_day_cost").ToString & "', "
                    SQL &= " `cmpFormulaDtl_remark`='" & .Item("cmpFormulaDtl_remark").ToString.Replace("'", "''") & "', "
                    SQL &= " `cmpFormulaDtl_order`='" & .Item("cmpFormulaDtl_order").ToString.Replace("'", "''") & "', "
                    SQL += " `cmpFormulaDtl_dispense`='" & IIf(.Item("cmpFormulaDtl_dispense").ToString = "True", 1, 0) & "', "
                    SQL &= " `update_by`='" & .Item("update_by").ToString.Replace("'", "''") & "', `update_dt`= NOW() "
                    SQL &= " WHERE (`cmpFormulaDtl_id`='" & .Item("cmpFormulaDtl_id").ToString & "') "
                    SQL &= " AND (`cmpFormula_id`='" & .Item("cmpFormula_id").ToString & "') AND (`herb_id`='" & .Item("herb_id").ToString & "')"
                ' Removes every detail row of formula psID at once, not just a single line.
                Case 2 'Delete
                    SQL = " DELETE FROM `cmp_formula_detail` "
                    SQL &= " WHERE (`cmpFormula_id`='" & psID & "')"
            End Select
        End With

        Return SQL

    End Function

#End Region

#End Region

#Region "CREATED DATE: 20150205 / UPDATE DATE: 20150205."
#Region "Data Fetch/Save for tblSetting"

    ''' <summary>
    ''' Builds the save statement for one personal setting. A Modified state (the default) gives an
    ''' UPDATE keyed by staff_id and personal_type, and Added gives an INSERT. Any other state
    ''' leaves the shared SQL field as it was and returns that text.
    ''' </summary>
    Public Function SaveCMPPersonalSetting(ByVal psLocationID As String, _
                                           ByVal pdrCMPPersonalSetting As DataRow, _
                                           Optional ByVal pdrRowState As DataRowState = DataRowState.Modified) As String

        With pdrCMPPersonalSetting

            If pdrRowState = DataRowState.Modified Then
                SQL = " UPDATE `personal_setting` SET "
                SQL &= " `personal_val`='" & .Item("personal_val").ToString.Replace("'", "''").Trim & "', "
                SQL &= " `location_id`='" & psLocationID & "', "
                SQL &= " `update_by`='" & .Item("update_by").ToString.Trim & "', "
                SQL &= " `update_dt`=NOW() "
                SQL &= " WHERE (`staff_id` = '" & .Item("staff_id").ToString.Trim & "')"
                SQL &= " AND (`personal_type` = '" & .Item("personal_type").ToString.Trim & "')"
            ElseIf pdrRowState = DataRowState.Added Then
                SQL = "INSERT INTO `personal_setting` (`staff_id`, `personal_type`, "
                SQL &= " `personal_val`, `location_id`, "
                SQL &= " `create_by`, `create_dt`, `update_by`, `update_dt`) "
                SQL &= " VALUES "
                SQL &= " ('" & .Item("staff_id").ToString.Trim & "', '" & .Item("personal_type").ToString.Trim & "', "
                SQL &= " '" & .Item("personal_val").ToString.Replace("'", "''").Trim & "', '" & psLocationID & "', "
                ' On insert, create_by is also filled from update_by, so the creator recorded is
                ' whoever saved the row.
                SQL &= " '" & .Item("update_by").ToString.Trim & "', NOW(), '" & .Item("update_by").ToString.Trim & "', NOW())"
            End If

        End With

        Return SQL

    End Function


#End Region
#Region "Data Fetch/Save for tblInitSetting"

    ''' <summary>
    ''' Returns the highest psColName value in psTblName among rows whose first character equals
    ''' sLocationID. Because MID takes one character, only a one-character sLocationID can match,
    ''' and no match gives a single NULL. Column and table names are spliced in as given.
    ''' </summary>
    Function fetchMaxFreqID(ByVal psColName As String, ByVal psTblName As String) As String
        SQL = " SELECT MAX(" & psColName & ") AS max_id FROM " & psTblName
        SQL &= " WHERE MID(" & psColName & ",1,1) = '" & sLocationID & "'"

        Return SQL
    End Function

#End Region

    ''' <summary>
    ''' Lists the distinct word categories a staff member has used. Each stored category, whether
    ''' saved in tc, sc or English, is rewritten to its label in the current language. The nested
    ''' ifs test six categories in turn, and a value that matches none of them gets the tc treatment
    ''' label in all three branches.
    ''' </summary>
    Function fetchCMPWordGroup(ByVal psStaffID As String) As String

        SQL = ""

        Select Case msLang
            Case "tc"
                SQL &= "SELECT if(cmpWord_type = '現病史' OR cmpWord_type = '现病史' OR cmpWord_type = 'Complaint', '現病史',  "
                SQL &= "if(cmpWord_type = '脈診' OR cmpWord_type = '脉诊' OR cmpWord_type = 'Pulse', '脈診', "
                SQL &= "if(cmpWord_type = '舌診' OR cmpWord_type = '舌诊' OR cmpWord_type = 'Tongue', '舌診', "
                SQL &= "if(cmpWord_type = '病名' OR cmpWord_type = '病名' OR cmpWord_type = 'Diagnosis', '病名', "
                SQL &= "if(cmpWord_type = '證型' OR cmpWord_type = '证型' OR cmpWord_type = 'Syndrome', '證型', "
                SQL &= "if(cmpWord_type = '治則治法' OR cmpWord_type = '治则治法' OR cmpWord_type = 'Treatment', '治則治法', "
                SQL &= "'治則治法'"
                SQL &= " ))))))"
            Case "sc"
                SQL &= "SELECT if(cmpWord_type = '現病史' OR cmpWord_type = '现病史' OR cmpWord_type = 'Complaint', '现病史',  "
                SQL &= "if(cmpWord_type = '脈診' OR cmpWord_type = '脉诊' OR cmpWord_type = 'Pulse', '脉诊', "
                SQL &= "if(cmpWord_type = '舌診' OR cmpWord_type = '舌诊' OR cmpWord_type = 'Tongue', '舌诊', "
                SQL &= "if(cmpWord_type = '病名' OR cmpWord_type = '病名' OR cmpWord_type = 'Diagnosis', '病名', "
                SQL &= "if(cmpWord_type = '證型' OR cmpWord_type = '证型' OR cmpWord_type = 'Syndrome', '证型', "
                SQL &= "if(cmpWord_type = '治則治法' OR cmpWord_type = '治则治法' OR cmpWord_type = 'Treatment', '治则治法', "
                SQL &= "'治則治法'"
                SQL &= " ))))))"
            Case "en"
                SQL &= "SELECT if(cmpWord_type = '現病史' OR cmpWord_type = '现病史' OR cmpWord_type = 'Complaint', 'Complaint',  "
                SQL &= "if(cmpWord_type = '脈診' OR cmpWord_type = '脉诊' OR cmpWord_type = 'Pulse', 'Pulse', "
                SQL &= "if(cmpWord_type = '舌診' OR cmpWord_type = '舌诊' OR cmpWord_type = 'Tongue', 'Tongue', "
                SQL &= "if(cmpWord_type = '病名' OR cmpWord_type = '病名' OR cmpWord_type = 'Diagnosis', 'Diagnosis', "
                SQL &= "if(cmpWord_type = '證型' OR cmpWord_type = '证型' OR cmpWord_type = 'Syndrome', 'Syndrome', "
                SQL &= "if(cmpWord_type = '治則治法' OR cmpWord_type = '治则治法' OR cmpWord_type = 'Treatment', 'Treatment', "
                SQL &= "'治則治法'"
                SQL &= " ))))))"
            Case Else

        End Select

        SQL &= " AS 'cmpWord_type' "
        SQL &= "FROM cmp_word_frequency "
        SQL &= "WHERE staff_id = '" & psStaffID & "' "

        SQL &= "GROUP BY cmpWord_type ORDER BY cmpWord_type"
        Return SQL

    End Function

    ''' <summary>
    ''' Returns every word entry of the staff member across all categories, sorted by content.
    ''' </summary>
    Function fetchCMPWordContent(ByVal psStaffID As String) As String

        SQL = "SELECT cmpWord_id, staff_id, cmpWord_type, cmpWord_content FROM cmp_word_frequency "
        SQL &= "WHERE staff_id = '" & psStaffID & "' "
        SQL &= "ORDER BY cmpWord_content"

        Return SQL
    End Function

    ''' <summary>
    ''' Inserts one word entry; only the content has its apostrophes doubled. The creation date is
    ''' today and the expiry three months later, both as yyyy/MM/dd text from the client clock.
    ''' AddMonths clamps the day, so an entry made on the 31st can expire on the 30th. The three
    ''' spare columns are set to '0'.
    ''' </summary>
    Function insertCMPWordContent(ByVal pdr As DataRow, ByVal psStaff As String) As String

        SQL = "INSERT INTO cmp_word_frequency ("
        SQL &= "cmpWord_id, staff_id, cmpWord_type, cmpWord_content, "
        SQL &= "cmpWord_create_dt, cmpWord_colA, cmpWord_colB, cmpWord_colC, cmpWord_expired_dt) VALUES ("
        SQL &= "'" & pdr.Item("cmpWord_id").ToString & "', "
        SQL &= "'" & pdr.Item("staff_id").ToString & "', "
        SQL &= "'" & pdr.Item("cmpWord_type").ToString & "', "
        SQL &= "'" & pdr.Item("cmpWord_content").ToString.Replace("'", "''") & "', "
        SQL &= "'" & Now.ToString("yyyy/MM/dd") & "', "
        SQL &= "'0', '0', '0', "
        SQL &= "'" & Now.AddMonths(3).ToString("yyyy/MM/dd") & "' "
        SQL &= ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Changes only the content of one entry. cmpWord_id is placed unquoted, so it has to be
    ''' numeric text for the statement to parse.
    ''' </summary>
    Function updateCMPWordContent(ByVal pdr As DataRow, ByVal psStaff As String) As String

        SQL = "UPDATE cmp_word_frequency SET "
        SQL &= "cmpWord_content = '" & pdr.Item("cmpWord_content").ToString.Replace("'", "''") & "' "
        SQL &= "WHERE cmpWord_id = " & pdr.Item("cmpWord_id").ToString

        Return SQL
    End Function

    ''' <summary>
    ''' Deletes exactly one entry by its id, which is also placed unquoted.
    ''' </summary>
    Function deleteCMPWordContent(ByVal psID As String) As String
        SQL = "DELETE FROM cmp_word_frequency WHERE cmpWord_id = " & psID & ""
        Return SQL
    End Function

#End Region

#Region "CREATED DATE: 20160225 / UPDATE DATE: 20160225"

    ''' <summary>
    ''' Lists the patient's prescriptions, reached through registrations, that are flagged for
    ''' redispensing, whose expiry is now or later, and whose used count is below the allowed total.
    ''' A NULL used count reads as 0: with a total of 2, counts NULL and 1 qualify but 2 does not.
    ''' </summary>
    Function redispense_getRedispList(ByVal psPatID As String)
        SQL = " SELECT p.* FROM prescription p, registration r "
        SQL &= " WHERE r.pat_id ='" & psPatID & "' AND r.reg_id = p.reg_id AND p.pres_redispense = 1 "
        SQL &= " AND (pres_redispense_expiry_date >= NOW() AND IF(pres_redispense_times IS NULL,0,pres_redispense_times) < pres_redispense_total_times)"

        Return SQL
    End Function


    ''' <summary>
    ''' Uses the same patient and redispense filter as redispense_getRedispList but returns those
    ''' prescriptions' prescription_detail rows, which line up with the list by pres_id.
    ''' </summary>
    Function redispense_getRedispDtl(ByVal psPatID As String)
        SQL = " SELECT pd.* FROM prescription p, registration r,prescription_detail pd "
        SQL &= " WHERE r.pat_id ='" & psPatID & "' AND r.reg_id = p.reg_id "
        SQL &= " AND p.pres_redispense = 1 AND p.pres_id = pd.pres_id"
        SQL &= " AND (pres_redispense_expiry_date >= NOW() AND IF(pres_redispense_times IS NULL,0,pres_redispense_times) < pres_redispense_total_times)"

        Return SQL
    End Function

    ''' <summary>
    ''' Writes piAdd unquoted as the new pres_redispense_times instead of adding it to the stored
    ''' count, so the value passed must already be the new total.
    ''' </summary>
    Function redispense_updateRedispList(ByVal psPresID As String, ByVal piAdd As String)
        SQL = "UPDATE `prescription` SET "
        SQL &= " `pres_redispense_times` = " & piAdd
        SQL &= " WHERE (`pres_id`='" & psPresID & "') "

        Return SQL
    End Function

    ''' <summary>
    ''' Lists every function id with its current-language name, unsorted.
    ''' </summary>
    Public Function redispense_getFunctionInfo() As String
        SQL = "SELECT "
        SQL &= "func_id, "
        SQL &= "func_name_" & msLang & " AS func_name "
        SQL &= "FROM "
        SQL &= "function"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds the same brand list as GetItemBrand but without the excluded brand, grouping and
    ''' sorting on the language column itself.
    ''' </summary>
    Public Function redispense_getItemBrand() As String
        SQL = "SELECT "
        SQL &= "herb_brand_" & msLang & " AS herb_brand "
        SQL &= " FROM herb "
        SQL &= " GROUP BY herb_brand_" & msLang & " "
        SQL &= " ORDER BY herb_brand_" & msLang & " desc"

        Return SQL
    End Function

#End Region
End Class
