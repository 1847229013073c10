Partial Public Class clsSQL

    ''' <summary>
    ''' Converts any value to text for a quoted SQL literal. Convert.ToString turns Nothing and
    ''' DBNull into an empty string, so missing row values become ''. Single quotes are doubled
    ''' (O'Brien becomes O''Brien), and when type is 1 backslashes are doubled too (C:\img becomes
    ''' C:\\img), so they stay literal characters where the server treats a backslash inside a
    ''' quoted string as an escape.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Dim s As String = Convert.ToString(value)
        If type = 1 Then
            s = s.Replace("\", "\\")
        End If
        Return s.Replace("'", "''")
    End Function

#Region "Consultation"

    ''' <summary>
    ''' Builds one INSERT for prescription_detail from row iRow of the view and returns it. The text
    ''' is also left in the shared SQL field. The column list and the VALUES list change together on
    ''' type, so both must be edited in step when columns are added.
    ''' </summary>
    Public Function frmConsultation_InsertPrescriptionDetail(ByVal psConsultNo As String, _
                                                            ByVal psPatNo As String, _
                                                            ByVal psRegNo As String, _
                                                            ByVal sCMPName As String, _
                                                            ByVal sCMPCode As String, _
                                                            ByVal pdvPrescriptionDtl As DataView, _
                                                            ByVal iRow As Integer, _
                                                            ByVal psCreateBy As String, _
                                                            ByVal pdtCreateDt As Date _
                                                            ) As String

        ' The row is edited in place, so after this call the caller's view holds the permanent id.
        ' That is the same id written into the SQL.
        Dim drv As DataRowView = pdvPrescriptionDtl(iRow)
        With drv
            ' The TEMP- check looks anywhere in the id, but Replace then removes every "TEMP". For
            ' example, consult C001 with pres_id TEMP-3 becomes C001-3.
            ' frmConsultation_InsertDispenseList rewrites pres_id with the same rule, so a
            ' dispense row built from the same temporary id points at this prescription id.
            If .Item("pres_id").ToString.IndexOf("TEMP-") > -1 Then
                .Item("pres_id") = psConsultNo & Replace(.Item("pres_id").ToString, "TEMP", "")
            End If
        End With

        SQL = "INSERT INTO `prescription_detail` (pres_id, herb_id, "
        SQL &= " presDtl_name_tc,presDtl_name_sc,presDtl_name_en_lt,presDtl_name_en_py, presDtl_brand_tc, presDtl_brand_sc, presDtl_brand_en, presDtl_combo, "
        SQL &= " presDtl_qty, presDtl_unit_tc, presDtl_unit_sc, presDtl_unit_en, presDtl_ratio, presDtl_weight, "
        SQL &= " presDtl_disp_cost, presDtl_exp_day_cost, "
        ' These two columns are listed only when type is 1. The matching values are added in the
        ' later type = 1 block, keeping the column and value counts equal.
        If type = 1 Then
            SQL &= " presDtl_exp_max_unit, presDtl_exp_unit_cost, "
        End If
        SQL &= " presDtl_remark, presDtl_order, presDtl_dispense, allergy_id, "
        SQL &= " location_id, "
        SQL &= " create_by, create_dt, update_by, update_dt)"

        With drv
            SQL &= " VALUES ('" & SqlText(.Item("pres_id")) & "', '" & SqlText(.Item("herb_id")) & "', "

            SQL &= " '" & SqlText(.Item("presDtl_name_tc")) & "',  '" & SqlText(.Item("presDtl_name_sc")) & "',  '" & SqlText(.Item("presDtl_name_en_lt")) & "',  '" & SqlText(.Item("presDtl_name_en_py")) & "', '" & SqlText(.Item("presDtl_brand_tc")) & "', '" & SqlText(.Item("presDtl_brand_sc")) & "', '" & SqlText(.Item("presDtl_brand_en")) & "', "
            ' The combo flag is written as an unquoted number. When type is 0, only the first
            ' literal marker counts and true is written as -1. Otherwise any of the three markers
            ' gives 1. Anything else gives 0.
            If type = 0 Then
                SQL &= " " & IIf(.Item("presDtl_combo") = "複", -1, 0) & ", "
            Else
                SQL &= " " & IIf(.Item("presDtl_combo") = "複" Or .Item("presDtl_combo") = "Combo" Or .Item("presDtl_combo") = "复", 1, 0) & ", "
            End If

            SQL &= " '" & SqlText(.Item("presDtl_qty")) & "', "
            SQL &= " '" & SqlText(.Item("presDtl_unit_tc")) & "', '" & SqlText(.Item("presDtl_unit_sc")) & "','" & SqlText(.Item("presDtl_unit_en")) & "', '" & SqlText(.Item("presDtl_ratio")) & "', '" & SqlText(.Item("presDtl_weight")) & "', "
            SQL &= " '" & SqlText(.Item("presDtl_disp_cost")) & "', '" & SqlText(.Item("presDtl_exp_day_cost")) & "', "

            If type = 1 Then
                ' Blank or whitespace-only values for the max unit and unit cost are sent as '0'
                ' instead of ''. Non-blank values are trimmed first.
                SQL &= " '" & SqlText(IIf(.Item("presDtl_exp_max_unit").ToString.Trim = "", "0", .Item("presDtl_exp_max_unit").ToString.Trim)) & "', "
                SQL &= "'" & SqlText(IIf(.Item("presDtl_exp_unit_cost").ToString.Trim = "", "0", .Item("presDtl_exp_unit_cost").ToString.Trim)) & "', "
            End If

            ' presDtl_order is appended without quotes or SqlText, so it goes in as a bare numeric
            ' literal straight from the row.
            SQL &= " '" & SqlText(.Item("presDtl_remark")) & "'," & .Item("presDtl_order") & ", "

            ' When type is 0, dispense is true only when the row's text is exactly "True", written
            ' as -1. Otherwise a value whose text compares equal to 1 gives 1. All other values
            ' give 0.
            If type = 0 Then
                SQL &= " " & IIf(.Item("presDtl_dispense").ToString = "True", -1, 0) & ", "
            Else
                SQL &= " " & IIf(.Item("presDtl_dispense").ToString = 1, 1, 0) & ", "
            End If

            ' A DBNull allergy_id is written as '0', so the column never receives an empty string
            ' from a missing allergy.
            SQL &= " '" & SqlText(IIf(.Item("allergy_id") Is System.DBNull.Value, 0, .Item("allergy_id"))) & "',"

            ' sLocationID is concatenated unquoted, as a bare value.
            SQL &= " " & sLocationID & ", "
            ' create_by and create_dt come from the caller, with the date formatted as yyyy/MM/dd
            ' HH:mm:ss. update_by is set to the sCMPName argument, and update_dt uses the server's
            ' NOW(). The same pattern closes each INSERT here.
            SQL &= " '" & SqlText(psCreateBy) & "', '" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "', '" & SqlText(sCMPName) & "',NOW())"
        End With

        Return SQL
    End Function

    ''' <summary>
    ''' Builds the INSERT for one acupoint header row. Only acup_id and acup_remark come from the
    ''' view row. The registration, consultation and the two sCMP values come from the arguments.
    ''' </summary>
    Public Function frmConsultation_InsertAcupoint(ByVal psConsultNo As String, _
                                                        ByVal psPatNo As String, _
                                                        ByVal psRegNo As String, _
                                                        ByVal sCMPName As String, _
                                                        ByVal sCMPCode As String, _
                                                        ByVal pdvAcupoint As DataView, _
                                                        ByVal iRow As Integer, _
                                                        ByVal psCreateBy As String, _
                                                        ByVal pdtCreateDt As Date _
                                                        ) As String

        Dim drv As DataRowView = pdvAcupoint(iRow)
        With drv
            ' Applies the same TEMP-id rewrite as the other builders. acup_id is therefore
            ' permanent before frmConsultation_InsertAcupointDtl uses the same rule on its own
            ' rows.
            If .Item("acup_id").ToString.IndexOf("TEMP-") > -1 Then
                .Item("acup_id") = psConsultNo & Replace(.Item("acup_id").ToString, "TEMP", "")
            End If
        End With

        SQL = "INSERT INTO `acupoint` (acup_id, reg_id, consult_id, "
        SQL &= " acup_cmp_name, acup_cmp_code, acup_remark, "
        SQL &= " location_id, "
        SQL &= " create_by, create_dt, update_by, update_dt)"
        With drv
            SQL &= " VALUES ('" & SqlText(.Item("acup_id")) & "' , '" & SqlText(psRegNo) & "', '" & SqlText(psConsultNo) & "', "
            SQL &= " '" & SqlText(sCMPName) & "', '" & SqlText(sCMPCode) & "', '" & SqlText(.Item("acup_remark")) & "',"
            SQL &= " " & sLocationID & ", "
            SQL &= " '" & SqlText(psCreateBy) & "', '" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "', '" & SqlText(sCMPName) & "', NOW())"
        End With

        Return SQL

    End Function

    ''' <summary>
    ''' Builds the INSERT for one acupoint_detail row. The three method names are resolved against
    ''' the pdvMethod lookup view rather than copied straight from the row.
    ''' </summary>
    Public Function frmConsultation_InsertAcupointDtl(ByVal psConsultNo As String, _
                                                        ByVal psPatNo As String, _
                                                        ByVal psRegNo As String, _
                                                        ByVal sCMPName As String, _
                                                        ByVal sCMPCode As String, _
                                                        ByVal pdvAcupointDtl As DataView, _
                                                        ByVal iRow As Integer, _
                                                        ByVal psCreateBy As String, _
                                                        ByVal pdtCreateDt As Date, _
                                                        ByVal pdvMethod As DataView) As String

        Dim drv As DataRowView = pdvAcupointDtl(iRow)
        With drv
            If .Item("acup_id").ToString.IndexOf("TEMP-") > -1 Then
                .Item("acup_id") = psConsultNo & Replace(.Item("acup_id").ToString, "TEMP", "")
            End If
        End With

        SQL = "INSERT INTO `acupoint_detail` (acup_id, acupDtl_id, "
        SQL &= "acupDtl_grp_id, acupDtl_main_id, "
        SQL &= "acupDtl_grp_tc, acupDtl_main_tc, "
        SQL &= "acupDtl_grp_sc, acupDtl_main_sc, "
        SQL &= "acupDtl_grp_en, acupDtl_main_en, "
        SQL &= "acupDtl_method_tc,acupDtl_method_sc,acupDtl_method_en, acupDtl_position, "
        SQL &= "acupDtl_order,"
        SQL &= " location_id, "
        SQL &= " create_by, create_dt, update_by, update_dt)"
        With drv
            SQL &= " VALUES ('" & SqlText(.Item("acup_id")) & "' , '" & SqlText(.Item("acupDtl_id")) & "', "
            SQL &= " '" & SqlText(.Item("acupDtl_grp_id")) & "', '" & SqlText(.Item("acupDtl_main_id")) & "', "
            SQL &= " '" & SqlText(.Item("acupDtl_grp_tc")) & "', '" & SqlText(.Item("acupDtl_main_tc")) & "',"
            SQL &= " '" & SqlText(.Item("acupDtl_grp_sc")) & "', '" & SqlText(.Item("acupDtl_main_sc")) & "',"
            SQL &= " '" & SqlText(.Item("acupDtl_grp_en")) & "', '" & SqlText(.Item("acupDtl_main_en")) & "',"
            ' The filter matches a method row by any one of its three names. Quotes are doubled
            ' here for DataView expression syntax, which is separate from SqlText escaping for
            ' SQL. For example, a row whose only filled name is the English one can still pick up
            ' the stored Chinese names.
            pdvMethod.RowFilter = " acupMethod_name_tc = '" & .Item("acupDtl_method_tc").ToString.Replace("'", "''") & "' OR acupMethod_name_sc = '" & .Item("acupDtl_method_sc").ToString.Replace("'", "''") & "' OR acupMethod_name_en = '" & .Item("acupDtl_method_en").ToString.Replace("'", "''") & "'"
            ' When a match is found, the first matching method row supplies all three names,
            ' trimmed. With no match, the three method columns get SQL NULL, not empty strings.
            If pdvMethod.Count > 0 Then
                SQL &= " '" & SqlText(pdvMethod.Item(0).Item("acupMethod_name_tc").ToString.Trim) & "','" & SqlText(pdvMethod.Item(0).Item("acupMethod_name_sc").ToString.Trim) & "','" & SqlText(pdvMethod.Item(0).Item("acupMethod_name_en").ToString.Trim) & "', '" & SqlText(.Item("acupDtl_position")) & "',"
            Else
                SQL &= " NULL , NULL , NULL, '" & SqlText(.Item("acupDtl_position")) & "',"
            End If
            ' The filter is cleared so pdvMethod is unfiltered again for the next call and for any
            ' other code sharing the view.
            pdvMethod.RowFilter = ""
            ' Unlike presDtl_order in the prescription insert, acupDtl_order is quoted and escaped
            ' here.
            SQL &= " '" & SqlText(.Item("acupDtl_order")) & "', "
            SQL &= " " & sLocationID & ", "
            SQL &= " '" & SqlText(psCreateBy) & "', '" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "', '" & SqlText(sCMPName) & "', NOW())"
        End With

        Return SQL

    End Function

    ''' <summary>
    ''' Builds the INSERT for an image header row. The consult, registration, staff names and code
    ''' come from the arguments; the row supplies only img_remark. Unlike the other builders, no id
    ''' column is written.
    ''' </summary>
    Public Function frmConsultation_InsertImageInfo(ByVal psConsultNo As String, _
                                                    ByVal psRegNo As String, _
                                                    ByVal psStaffName_tc As String, _
                                                    ByVal psStaffName_sc As String, _
                                                    ByVal psStaffName_en As String, _
                                                    ByVal psCMPCode As String, _
                                                    ByVal pdvImageInfo As DataView, _
                                                    ByVal iRow As Integer, _
                                                    ByVal psCreateBy As String, _
                                                    ByVal pdtCreateDt As Date) As String

        Dim drv As DataRowView
        ' Clearing the filter before indexing means iRow counts positions in the unfiltered view.
        ' It also leaves the caller's view unfiltered afterwards.
        pdvImageInfo.RowFilter = ""
        drv = pdvImageInfo.Item(iRow)

        SQL = "INSERT INTO `image` ( consult_id, reg_id, img_cmp_name_tc, img_cmp_name_sc, img_cmp_name_en, img_cmp_code, img_remark, "
        SQL &= " location_id, "
        SQL &= " create_by, create_dt, update_by, update_dt)"
        SQL &= " VALUES ('" & SqlText(psConsultNo) & "' , '" & SqlText(psRegNo) & "', '" & SqlText(psStaffName_tc) & "', '" & SqlText(psStaffName_sc) & "', '" & SqlText(psStaffName_en) & "', "
        SQL &= " '" & SqlText(psCMPCode) & "', '" & SqlText(drv.Item("img_remark")) & "', "
        SQL &= " " & sLocationID & ", "
        ' update_by takes the traditional-Chinese staff name argument, not psCreateBy.
        SQL &= " '" & SqlText(psCreateBy) & "', '" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "', '" & SqlText(psStaffName_tc) & "', NOW())"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds the INSERT for one image_detail row. img_id is linked to the consultation through the
    ''' TEMP- rewrite below.
    ''' </summary>
    Public Function frmConsultation_InsertImageDtl(ByVal psConsultNo As String, _
                                                    ByVal psStaffName As String, _
                                                    ByVal psCMPCode As String, _
                                                    ByVal pdvImageDtl As DataView, _
                                                    ByVal iRow As Integer, _
                                                    ByVal psCreateBy As String, _
                                                    ByVal pdtCreateDt As Date) As String

        Dim drv As DataRowView
        pdvImageDtl.RowFilter = ""
        ' As in the image header builder, iRow indexes the unfiltered view because the filter is
        ' cleared first.
        drv = pdvImageDtl.Item(iRow)

        ' Uses the same rewrite rule as the other builders. An img_id of TEMP-2 under consultation
        ' C001 becomes C001-2.
        If drv("img_id").ToString.IndexOf("TEMP-") > -1 Then
            drv("img_id") = psConsultNo & Replace(drv("img_id").ToString, "TEMP", "")
        End If

        SQL = "INSERT INTO `image_detail` ( img_id, consult_id, imgDtl_path, imgDtl_name, "
        SQL &= " location_id, "
        SQL &= " create_by, create_dt, update_by, update_dt)"
        SQL &= " VALUES ('" & SqlText(drv.Item("img_id")) & "' , '" & SqlText(psConsultNo) & "', '"
        ' For type 0 and 1, img_path from the row fills imgDtl_path, and img_name then fills
        ' imgDtl_name.
        Select Case type
            Case 0
                SQL &= SqlText(drv.Item("img_path")) & "', '"
            Case 1
                SQL &= SqlText(drv.Item("img_path")) & "', '"
        End Select
        SQL &= SqlText(drv.Item("img_name")) & "',"
        SQL &= " " & sLocationID & ", "
        SQL &= " '" & SqlText(psCreateBy) & "', '" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "', '" & SqlText(psStaffName) & "', NOW())"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds the INSERT for one dispense row. It ties the dispense to a consultation, patient,
    ''' registration and prescription, and optionally overrides the row's status.
    ''' </summary>
    Public Function frmConsultation_InsertDispenseList(ByVal psConsultNo As String, _
                                                        ByVal psPatNo As String, _
                                                        ByVal psRegNo As String, _
                                                        ByVal psStaffName As String, _
                                                        ByVal psCMPCode As String, _
                                                        ByVal pdvDispList As DataView, _
                                                        ByVal iRow As Integer, _
                                                        ByVal psCreateBy As String, _
                                                        ByVal pdtCreateDt As Date, _
                                                        Optional ByVal iDispAtSite As Boolean = True, _
                                                        Optional ByVal psDispenseStatus As String = "" _
                                                        ) As String

        Dim drv As DataRowView
        pdvDispList.RowFilter = ""
        drv = pdvDispList.Item(iRow)

        With drv
            ' Both dispense_id and pres_id are rewritten with the same rule used by
            ' frmConsultation_InsertPrescriptionDetail. A TEMP pres_id here therefore resolves to
            ' the id that method inserted for the same temporary value.
            If .Item("dispense_id").ToString.IndexOf("TEMP-") > -1 Then
                .Item("dispense_id") = psConsultNo & Replace(.Item("dispense_id").ToString, "TEMP", "")
            End If

            If .Item("pres_id").ToString.IndexOf("TEMP-") > -1 Then
                .Item("pres_id") = psConsultNo & Replace(.Item("pres_id").ToString, "TEMP", "")
            End If
        End With

        SQL = "INSERT INTO dispense (dispense_id, consult_id, pres_id, "
        SQL &= " reg_id, pat_id, dispense_no, "
        SQL &= " regStatus_id, dispense_staff_tc, dispense_staff_sc, dispense_staff_en, "
        SQL &= " dispense_total_pack, dispense_use, "
        SQL &= " dispense_no_of_day, dispense_no_of_time, dispense_no_of_pack, dispense_pack_unit_tc, dispense_pack_unit_sc, dispense_pack_unit_en, "
        SQL &= " dispense_usage, dispense_caution, dispense_remark,"
        SQL &= " location_id, "
        SQL &= " dispense_location_id, "

        ' disp_at_site is listed only when type is 1. Its value is appended in the matching type =
        ' 1 block further down.
        If type = 1 Then
            SQL &= " disp_at_site, "
        End If

        SQL &= " create_by, create_dt, update_by, update_dt) "
        SQL &= " VALUES ('" & SqlText(drv.Item("dispense_id")) & "' , '" & SqlText(psConsultNo) & "', '" & SqlText(drv.Item("pres_id")) & "', "
        SQL &= " '" & SqlText(psRegNo) & "' , '" & SqlText(psPatNo) & "', '" & SqlText(drv.Item("dispense_no")) & "', "
        ' A non-empty psDispenseStatus replaces the row's regStatus_id. With the default empty
        ' string, the row's own status is kept.
        If psDispenseStatus <> "" Then
            SQL &= " '" & SqlText(psDispenseStatus) & "' , '" & SqlText(drv.Item("dispense_staff_tc")) & "', '" & SqlText(drv.Item("dispense_staff_sc")) & "', '" & SqlText(drv.Item("dispense_staff_en")) & "',  "
        Else
            SQL &= " '" & SqlText(drv.Item("regStatus_id")) & "' , '" & SqlText(drv.Item("dispense_staff_tc")) & "','" & SqlText(drv.Item("dispense_staff_sc")) & "','" & SqlText(drv.Item("dispense_staff_en")) & "',  "
        End If
        ' dispense_use is reduced to 1 when the row value equals 1 and to 0 otherwise. It is
        ' written as a quoted digit.
        SQL &= " '" & SqlText(drv.Item("dispense_total_pack")) & "' , '" & IIf(drv.Item("dispense_use") = 1, 1, 0) & "',  "
        SQL &= " '" & SqlText(drv.Item("dispense_no_of_day")) & "' , '" & SqlText(drv.Item("dispense_no_of_time")) & "', '" & SqlText(drv.Item("dispense_no_of_pack")) & "', '" & SqlText(drv.Item("dispense_pack_unit_tc")) & "', '" & SqlText(drv.Item("dispense_pack_unit_sc")) & "', '" & SqlText(drv.Item("dispense_pack_unit_en")) & "', "
        SQL &= " '" & SqlText(drv.Item("dispense_usage")) & "' , '" & SqlText(drv.Item("dispense_caution")) & "', '" & SqlText(drv.Item("dispense_remark")) & "', "
        SQL &= " " & sLocationID & ", "
        ' Both location values are concatenated unquoted, as bare values.
        SQL &= " " & sDispLocationID & ", "

        If type = 1 Then
            ' A DBNull disp_at_site defaults to 1. Any other value is appended unquoted exactly as
            ' it converts to text.
            SQL &= " " & IIf(Object.Equals(drv.Item("disp_at_site"), System.DBNull.Value), "1", drv.Item("disp_at_site")) & ", "
        End If

        SQL &= " '" & SqlText(psCreateBy) & "', '" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "', '" & SqlText(psStaffName) & "', NOW())"

        Return SQL

    End Function

    ''' <summary>
    ''' Builds a SELECT of regStatus_id for every dispense row of the given consultation. The text
    ''' is stored in the shared SQL field and returned without being run.
    ''' </summary>
    Public Function frmConsultation_GetDispenseStatus(ByVal psConsultId As String) As String
        SQL = "Select regStatus_id from dispense where consult_id = '" & SqlText(psConsultId) & "'"
        Return SQL
    End Function

#End Region

End Class
