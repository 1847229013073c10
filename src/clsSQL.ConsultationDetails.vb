Partial Public Class clsSQL
#Region "frmConsultation"
    ''' <summary>
    ''' Returns every allergy herb row recorded for one patient, with its audit columns.
    ''' </summary>
    Public Function frmConsultation_GetPatallergy(ByVal sPatNo As String) As String
        SQL = "SELECT pa.pat_id, pa.patAllergy_herb, "
        SQL += " pa.create_by, "
        SQL += " pa.create_dt, "
        SQL += " pa.update_by, "
        SQL += " pa.update_dt  "
        SQL += " FROM patient_allergy pa"
        SQL += " WHERE pa.pat_id = '" & sPatNo & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' The column list depends on the type field. Type 0 reads the diagnosis columns as stored,
    ''' while type 1 decrypts them with psencrypt_key and adds the dispense staff and appointment
    ''' columns. Any other value adds nothing, leaving only consult_id and the audit columns. Each
    ''' branch ends in a comma so the audit columns can follow.
    ''' </summary>
    Public Function frmConsultation_GetConsultInfo(ByVal psConsultNo As String, Optional ByVal psencrypt_key As String = "") As String
        SQL = "SELECT c.consult_id, "
        Select Case type
            Case 0
                SQL += " c.consult_diagnosis, "
                SQL += " c.consult_diagnosis_state, "
                SQL += " c.consult_pulse, "
                SQL += " c.consult_tongue, "
                SQL += " c.consult_ill_name, "
                SQL += " c.consult_ill_type, "
                SQL += " c.consult_treatment, "
                SQL += " c.consult_remark, "
                SQL += " c.consult_sick_leave_start, "
                SQL += " c.consult_sick_leave_end, "
                SQL += " c.consult_sick_leave_days, "
            ' psencrypt_key defaults to empty and is read only in this branch, so type 1 callers
            ' must pass the key.
            Case 1
                SQL += " consult_dispense_staff, "
                SQL += " convert(AES_DECRYPT(c.consult_diagnosis,'" & psencrypt_key & "'),char) AS consult_diagnosis, "
                SQL += " c.consult_diagnosis_state, "
                SQL += " convert(AES_DECRYPT(c.consult_pulse,'" & psencrypt_key & "'),char) AS consult_pulse, "
                SQL += " convert(AES_DECRYPT(c.consult_tongue,'" & psencrypt_key & "'),char) AS consult_tongue, "
                SQL += " convert(AES_DECRYPT(c.consult_ill_name,'" & psencrypt_key & "'),char) AS consult_ill_name, "
                SQL += " convert(AES_DECRYPT(c.consult_ill_type,'" & psencrypt_key & "'),char) AS consult_ill_type, "
                SQL += " convert(AES_DECRYPT(c.consult_treatment,'" & psencrypt_key & "'),char) AS consult_treatment, "
                SQL += " convert(AES_DECRYPT(c.consult_remark,'" & psencrypt_key & "'),char) AS consult_remark, "
                SQL += "c.consult_app_reg_id, "
                SQL += "c.consult_app_start_time, "
                SQL += " c.consult_sick_leave_start, "
                SQL += " c.consult_sick_leave_end, "
                SQL += " c.consult_sick_leave_days, "

        End Select
        SQL += " c.create_by, "
        SQL += " c.create_dt, "
        SQL += " c.update_by, "
        SQL += " c.update_dt "
        SQL += " FROM consultation c "
        SQL += " WHERE c.consult_id = '" & psConsultNo & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Returns every column of the consultation rows tied to one registration.
    ''' </summary>
    Public Function frmConsultation_GetConsultID(ByVal psRegID As String) As String
        SQL = "SELECT * FROM consultation WHERE reg_id = '" & psRegID & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' psConsultNo is either a single consult_id or a ready-made parenthesised list of pres_ids;
    ''' for example "('P1','P2')" gives "WHERE p.pres_id in ('P1','P2')". With iGetRedisp = 1, only
    ''' prescriptions flagged pres_redispense = 1 are returned.
    ''' </summary>
    Public Function frmConsultation_GetPresList(ByVal psConsultNo As String, Optional ByVal iGetRedisp As Integer = 0) As String
        SQL = "SELECT p.pres_id, "
        SQL += " p.consult_id, "
        SQL += " p.pres_show,"
        SQL += " p.pres_use,"
        SQL += " p.pres_day,"
        SQL += " p.pres_time,"
        SQL += " p.pres_pack,"
        SQL += " p.pres_pack_unit_tc,"
        SQL += " p.pres_pack_unit_sc,"
        SQL += " p.pres_pack_unit_en,"
        SQL += " p.pres_usage,"
        SQL += " p.pres_caution,"
        SQL += " p.pres_remark, "
        SQL += " p.pres_dispense,"
        ' The redispense and disp_at_site columns are selected only when type is 1.
        If type = 1 Then
            SQL += " p.pres_redispense,"
            SQL += " p.pres_redispense_expiry_date, "
            SQL += " p.pres_redispense_times,"
            SQL += " p.pres_redispense_total_times,"
            SQL += " p.disp_at_site, "
        End If
        SQL += " p.create_by, "
        SQL += " p.create_dt, "
        SQL += " p.update_by, "
        SQL += " p.update_dt "
        SQL += " FROM prescription p"

        ' Any "(" in the argument switches to the IN form, so a plain consult number must not
        ' contain one.
        If psConsultNo.IndexOf("(") >= 0 Then
            SQL += " WHERE p.pres_id in " & psConsultNo
        Else
            SQL += " WHERE p.consult_id = '" & psConsultNo & "'"
        End If
        If iGetRedisp = 1 Then
            SQL += " AND p.pres_redispense = 1"
        End If

        Return SQL
    End Function

    ''' <summary>
    ''' Loads the herb lines of prescriptions, joined to herb and to current_stock at
    ''' sDispLocationID, so herbs with no stock row there are left out. The argument is either a
    ''' pres_id prefix ("C100" matches every pres_id starting with C100) or, if it contains "(", an
    ''' IN list.
    ''' </summary>
    Public Function frmConsultation_GetPresDetail(ByVal psConsultNo As String, Optional ByVal isChinaVer As Boolean = False) As String
        ' This branch uses MySQL IF and adds zero placeholder columns (presDtl_raw_qty,
        ' herb_disp_total_cost, total_cost) for the caller to fill. Here herb_disp_cost is the
        ' cost per unit of herb_weight.
        If isChinaVer Then
            SQL = "SELECT pd.pres_id, pd.herb_id, "
            SQL &= " pd.presDtl_name_tc AS presDtl_name_tc, pd.presDtl_name_sc AS presDtl_name_sc, pd.presDtl_name_en_lt AS presDtl_name_en_lt, pd.presDtl_name_en_py AS presDtl_name_en_py, "
            SQL &= " pd.presDtl_brand_tc AS presDtl_brand_tc, pd.presDtl_brand_sc AS presDtl_brand_sc, pd.presDtl_brand_en AS presDtl_brand_en, "
            ' presDtl_combo is returned as a label in the current language instead of the stored
            ' flag. Languages other than tc, sc and en get the tc label.
            Select Case msLang
                Case "tc"
                    SQL &= " if(pd.presDtl_combo=1,'複','單') as presDtl_combo,"
                Case "sc"
                    SQL &= " if(pd.presDtl_combo=1,'复', '单') as presDtl_combo,"
                Case "en"
                    SQL &= " if(pd.presDtl_combo=1,'Combo','Single') as presDtl_combo,"
                Case Else
                    SQL &= " if(pd.presDtl_combo=1,'複','單') as presDtl_combo,"
            End Select

            SQL &= " pd.presDtl_qty, 0.0 AS presDtl_raw_qty, "
            SQL &= " pd.presDtl_unit_tc AS presDtl_unit_tc, pd.presDtl_unit_sc AS presDtl_unit_sc, pd.presDtl_unit_en AS presDtl_unit_en, "
            SQL &= " pd.presDtl_ratio, pd.presDtl_weight, "
            SQL &= " pd.presDtl_disp_cost, pd.presDtl_exp_day_cost, cs.currentStk_herb_stk AS usable_stk, cs.currentStk_herb_stk, "
            SQL &= " pd.presDtl_remark, pd.presDtl_order, pd.presDtl_dispense, pd.allergy_id, "
            SQL &= " pd.presDtl_exp_max_unit, pd.presDtl_exp_unit_cost, "
            ' For the extra cost, a positive day cost wins. Otherwise a positive unit cost charges
            ' the quantity beyond presDtl_exp_max_unit. For example, day cost 0, unit cost 3,
            ' quantity 12 and max 10 give (12 - 10) * 3 = 6, while quantity 8 gives 0.
            SQL &= " IF ( pd.presDtl_exp_day_cost > 0, pd.presDtl_exp_day_cost, "
            SQL &= " IF ( pd.presDtl_exp_unit_cost > 0 AND pd.presDtl_qty - pd.presDtl_exp_max_unit >= 0, ( pd.presDtl_qty - pd.presDtl_exp_max_unit ) * presDtl_exp_unit_cost, 0 )) "
            SQL &= " AS presDtl_exp_cost, "
            SQL &= " h.herb_pres_unit_tc AS herb_pres_unit_tc, h.herb_pres_unit_sc AS herb_pres_unit_sc, h.herb_pres_unit_en AS herb_pres_unit_en, "
            SQL &= " h.herb_min_stk AS minstk, h.herb_safe_val AS safestk, (h.herb_disp_cost/h.herb_weight) as herb_disp_cost, 0.0 AS herb_disp_total_cost, 0.0 AS total_cost "
            SQL &= " FROM prescription_detail pd, herb h, current_stock cs "
            SQL &= " WHERE "
            If psConsultNo.IndexOf("(") >= 0 Then
                SQL &= " pd.pres_id in " & psConsultNo
            Else
                SQL &= " pd.pres_id like '" & psConsultNo & "%' "
            End If
            SQL &= " AND pd.herb_id = h.herb_id "
            SQL &= " AND pd.herb_id = cs.herb_id "
            SQL &= " AND cs.location_id = " & sDispLocationID
            SQL &= " ORDER BY pd.presDtl_order"
        Else
            SQL = "SELECT pd.pres_id, "
            SQL += " pd.herb_id,"
            SQL += " pd.presDtl_name_tc AS presDtl_name_tc,"
            SQL += " pd.presDtl_name_sc AS presDtl_name_sc,"
            SQL += " pd.presDtl_name_en_lt AS presDtl_name_en_lt,"
            SQL += " pd.presDtl_name_en_py AS presDtl_name_en_py,"
            SQL += " pd.presDtl_brand_tc AS presDtl_brand_tc, "
            SQL += " pd.presDtl_brand_sc AS presDtl_brand_sc, "
            SQL += " pd.presDtl_brand_en AS presDtl_brand_en, "
            ' Type 0 builds the label with iif and treats -1 as combo; type 1 uses if and treats 1
            ' as combo. Any other type adds no presDtl_combo column.
            Select Case type
                Case 0
                    Select Case msLang
                        Case "tc"
                            SQL &= " iif(pd.presDtl_combo=-1,'複','單') as presDtl_combo,"
                        Case "sc"
                            SQL &= " iif(pd.presDtl_combo=-1,'复', '单') as presDtl_combo,"
                        Case "en"
                            SQL &= " iif(pd.presDtl_combo=-1,'Combo','Single') as presDtl_combo,"
                        Case Else
                            SQL &= " iif(pd.presDtl_combo=-1,'複','單') as presDtl_combo,"
                    End Select
                Case 1
                    Select Case msLang
                        Case "tc"
                            SQL &= " if(pd.presDtl_combo=1,'複','單') as presDtl_combo,"
                        Case "sc"
                            SQL &= " if(pd.presDtl_combo=1,'复', '单') as presDtl_combo,"
                        Case "en"
                            SQL &= " if(pd.presDtl_combo=1,'Combo','Single') as presDtl_combo,"
                        Case Else
                            SQL &= " if(pd.presDtl_combo=1,'複','單') as presDtl_combo,"
                    End Select
            End Select


            SQL += " pd.presDtl_qty, "
            SQL += " pd.presDtl_unit_tc AS presDtl_unit_tc, "
            SQL += " pd.presDtl_unit_sc AS presDtl_unit_sc, "
            SQL += " pd.presDtl_unit_en AS presDtl_unit_en, "
            SQL += " pd.presDtl_ratio, "
            SQL += " pd.presDtl_weight, "
            SQL += " pd.presDtl_disp_cost, "
            SQL += " pd.presDtl_exp_day_cost, "
            SQL += " cs.currentStk_herb_stk as usable_stk, "
            SQL += " cs.currentStk_herb_stk, "
            SQL += " pd.presDtl_remark, "
            SQL += " pd.presDtl_order, "
            SQL += " pd.presDtl_dispense,"
            SQL += " pd.allergy_id, "
            ' The extra-cost and prescription-unit columns are added only when type is 1, using
            ' the same cost rule as the other branch.
            If type = 1 Then
                SQL += " pd.presDtl_exp_max_unit, "
                SQL += " pd.presDtl_exp_unit_cost, "
                SQL += " if(pd.presDtl_exp_day_cost > 0, pd.presDtl_exp_day_cost, "
                SQL += " if(pd.presDtl_exp_unit_cost > 0 and pd.presDtl_qty - pd.presDtl_exp_max_unit >= 0 ,(pd.presDtl_qty - pd.presDtl_exp_max_unit) * presDtl_exp_unit_cost,0 ) "
                SQL += " ) as presDtl_exp_cost, "
                SQL += " h.herb_pres_unit_tc AS herb_pres_unit_tc, "
                SQL += " h.herb_pres_unit_sc AS herb_pres_unit_sc, "
                SQL += " h.herb_pres_unit_en AS herb_pres_unit_en, "
            End If
            SQL += " h.herb_min_stk as minstk, "
            SQL += " h.herb_safe_val as safestk "
            SQL += " FROM prescription_detail pd, herb h, current_stock cs"
            If psConsultNo.IndexOf("(") >= 0 Then
                SQL += " WHERE pd.pres_id in " & psConsultNo & ""
            Else
                SQL += " WHERE pd.pres_id like '" & psConsultNo & "%' "
            End If

            SQL += " and pd.herb_id=h.herb_id and pd.herb_id=cs.herb_id "
            SQL += " and cs.location_id = " & sDispLocationID
            SQL += " ORDER BY pd.presDtl_order"
        End If
        Return SQL
    End Function

    ''' <summary>
    ''' Counts the detail lines of a consultation whose herb has herb_exp &gt; 0, limited to
    ''' prescriptions at sLocationID. A result of 0 means no such herb was prescribed there.
    ''' </summary>
    Public Function frmConsultation_GetPresDtlExpCount(ByVal psConsultNo As String) As String
        SQL = "Select count(*) from prescription p "
        SQL += "join prescription_detail pd on p.pres_id = pd.pres_id "
        SQL += "join herb h on pd.herb_id = h.herb_id "
        SQL += "where p.consult_id = '" & psConsultNo & "' and h.herb_exp > 0 "
        SQL += "and p.location_id = " & sLocationID
        Return SQL
    End Function
    ''' <summary>
    ''' Returns the acupuncture records for one consultation, matched by exact consult_id.
    ''' </summary>
    Public Function frmConsultation_GetAcupList(ByVal psConsultNo As String) As String
        SQL = "SELECT a.acup_id, "
        SQL += " a.consult_id, "
        SQL += " a.acup_remark "
        SQL += " FROM acupoint a"
        SQL += " WHERE a.consult_id = '" & psConsultNo & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' The position name is shown in msLang by joining on any of the three stored names after
    ''' trimming. A detail whose position matches none gets NULL, and one matching several position
    ''' rows appears once per match. acup_id is matched as a prefix of psConsultNo.
    ''' </summary>
    Public Function frmConsultation_GetAcupDetail(ByVal psConsultNo As String) As String
        SQL = "SELECT ad.acup_id, "
        SQL += " ad.acupDtl_id, "
        SQL += " ad.acupDtl_grp_id, "
        SQL += " ad.acupDtl_main_id, "
        SQL += " ad.acupDtl_grp_tc AS acupDtl_grp_tc, "
        SQL += " ad.acupDtl_main_tc AS acupDtl_main_tc, "
        SQL += " ad.acupDtl_grp_sc AS acupDtl_grp_sc, "
        SQL += " ad.acupDtl_main_sc AS acupDtl_main_sc, "
        SQL += " ad.acupDtl_grp_en AS acupDtl_grp_en, "
        SQL += " ad.acupDtl_main_en AS acupDtl_main_en, "
        SQL += " ad.acupDtl_method_tc AS acupDtl_method_tc, "
        SQL += " ad.acupDtl_method_sc AS acupDtl_method_sc, "
        SQL += " ad.acupDtl_method_en AS acupDtl_method_en, "
        SQL += " ap.acupPos_name_" & msLang & " AS acupDtl_position, "
        SQL += " ad.acupDtl_order "
        SQL += " FROM acupoint_detail ad left join acupoint_position ap on trim(ap.acupPos_name_tc)= ad.acupDtl_position OR trim(ap.acupPos_name_sc)= ad.acupDtl_position OR trim(ap.acupPos_name_en)= ad.acupDtl_position"
        SQL += " WHERE ad.acup_id like '" & psConsultNo & "%' "
        Return SQL
    End Function

    ''' <summary>
    ''' Returns the images attached to one consultation, with the image name in all three languages.
    ''' </summary>
    Public Function frmConsultation_GetImageList(ByVal psConsultNo As String) As String
        SQL = "SELECT i.consult_id, "
        SQL += " i.reg_id, "
        SQL += " i.img_cmp_name_tc, "
        SQL += " i.img_cmp_name_sc, "
        SQL += " i.img_cmp_name_en, "
        SQL += " i.img_cmp_code,"
        SQL += " i.img_remark"
        SQL += " FROM image i"
        SQL += " WHERE i.consult_id = '" & psConsultNo & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' With bUsed false, returns the raw stock of sItemNo at sDispLocationID. With bUsed true, it
    ''' subtracts quantity times days for every line of that herb on prescriptions at sLocationID
    ''' whose registration status is 5 to 8, rounded to one decimal. For example, stock 100 with
    ''' lines of 2 × 3 days and 1.5 × 2 days gives 100 - 9 = 91.0.
    ''' </summary>
    Public Function frmConsultation_GetCurrentStock(ByVal sItemNo As String, bUsed As Boolean) As String
        If bUsed Then
            If type = 0 Then
                ' When no prescription line matches, the sum is NULL and 0 is subtracted, so the
                ' stock is returned unchanged.
                SQL = "SELECT round(cs.currentStk_herb_stk - iif(sum(pd.presDtl_qty) is null,0,sum(pd.presDtl_qty * pd.pres_day)),1) as  curr_stk "
                SQL &= " FROM  (current_stock cs LEFT JOIN "
                SQL &= " (select ppd.*, pp.pres_day from  prescription_detail ppd,prescription pp, registration r "
                SQL &= " WHERE  pp.pres_id = ppd.pres_id and  pp.reg_id = r.reg_id "
                SQL &= " AND r.regStatus_id > 4 AND r.regStatus_id < 9 "
                SQL &= " AND pp.location_id = " & sLocationID & " "
                SQL &= " AND ppd.herb_id =  '" & sItemNo & "' ) pd ON cs.herb_id=pd.herb_id ) "
                SQL &= " WHERE "
                SQL &= " cs.location_id = " & sDispLocationID & " AND cs.herb_id =  '" & sItemNo & "'"
                SQL &= " GROUP BY cs.currentStk_herb_stk"
            ElseIf type = 1 Then
                SQL = "SELECT round(cs.currentStk_herb_stk - if(sum(pd.presDtl_qty) is null,0,sum(pd.presDtl_qty * pd.pres_day)),1) as  curr_stk "
                SQL &= " FROM  (current_stock cs LEFT JOIN "
                SQL &= " (select ppd.*, pp.pres_day from  prescription_detail ppd,prescription pp, registration r "
                SQL &= " WHERE  pp.pres_id = ppd.pres_id and  pp.reg_id = r.reg_id "
                SQL &= " AND r.regStatus_id IN(5,6,7,8) "
                SQL &= " AND DATE(r.reg_start_time)='" & Format(Now, "yyyy/MM/dd") & "' "
                SQL &= " AND pp.location_id = " & sLocationID & " "
                SQL &= " AND ppd.herb_id =  '" & sItemNo & "' ) pd ON cs.herb_id=pd.herb_id ) "
                SQL &= " WHERE "
                SQL &= " cs.location_id = " & sDispLocationID & " AND cs.herb_id =  '" & sItemNo & "'"
            End If
        Else
            SQL = "SELECT (cs.currentStk_herb_stk) as "
            SQL &= " curr_stk FROM "
            SQL &= " current_stock cs "
            SQL &= " WHERE cs.herb_id = '" & sItemNo & "' AND "
            SQL &= " location_id = " & sDispLocationID & " "
        End If


        Return SQL
    End Function
#End Region
End Class
