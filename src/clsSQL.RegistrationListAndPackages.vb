Partial Public Class clsSQL

    ''' <summary>
    ''' Builds, stores in the shared SQL field and returns the query for one dispense header, keyed
    ''' by both dispense id and dispense number, with the patient names decrypted and the
    ''' prescription's company names in three languages. The LEFT JOINs keep the dispense row even
    ''' when the patient or prescription row is absent, and those columns then come back NULL.
    ''' </summary>
    Public Function fetchDispInfo(ByVal psDispId As String, ByVal psDispNo As String) As String

        SQL = "SELECT d.pat_id, "
        SQL += " pres.pres_cmp_name_tc,"
        SQL += " pres.pres_cmp_name_sc,"
        SQL += " pres.pres_cmp_name_en,"
        SQL += " convert(AES_DECRYPT(p.pat_name_tc,'tcma'),char) as pat_name_tc, "
        SQL += " convert(AES_DECRYPT(p.pat_name_sc,'tcma'),char) as pat_name_sc, "
        SQL += " convert(AES_DECRYPT(p.pat_name_en,'tcma'),char) as pat_name_en, "
        ' Age in whole years is the year difference minus the boolean result, 1 or 0, of whether
        ' today's month-day sorts before the birth month-day. The '00-' prefix gives both sides
        ' the same string shape, so they compare by month and then by day. Example: born
        ' 1990-08-20, run on 2024-05-01 gives 34 - 1 = 33.
        SQL += " p.pat_dob, DATE_FORMAT(NOW(), '%Y') - DATE_FORMAT(p.pat_dob, '%Y') - ( DATE_FORMAT(NOW(), '00-%m-%d') < DATE_FORMAT(p.pat_dob, '00-%m-%d')) AS pat_age, "
        SQL += " p.pat_sex, "
        SQL += " d.dispense_id, d.consult_id, d.pres_id, d.reg_id, d.dispense_no, d.regStatus_id, "
        SQL += " d.dispense_staff_tc, d.dispense_staff_sc, d.dispense_staff_en, "
        SQL += " d.dispense_total_pack, d.dispense_use, d.dispense_no_of_day, d.dispense_no_of_time, d.dispense_no_of_pack, "
        SQL += " d.dispense_pack_unit_tc, d.dispense_pack_unit_sc, d.dispense_pack_unit_en, "
        SQL += " d.dispense_usage, d.dispense_caution, d.dispense_remark, d.dispense_void_status, "
        SQL += " d.dispense_void_staff_tc, d.dispense_void_staff_sc, d.dispense_void_staff_en, d.dispense_void_reason, "
        SQL += " d.disp_at_site, d.dispense_void_dt, d.dispense_location_id, d.location_id, "
        SQL += " d.create_by, d.create_dt, d.update_by, d.update_dt "
        SQL += " FROM dispense d LEFT JOIN patient p ON d.pat_id = p.pat_id "
        SQL += " LEFT JOIN prescription pres on d.pres_id = pres.pres_id"
        ' The id alone does not select the row; the dispense number must match as well.
        SQL += " WHERE d.dispense_id = '" & SqlText(psDispId) & "' AND d.dispense_no = '" & SqlText(psDispNo) & "'"

        Return SQL

    End Function

    ''' <summary>
    ''' Returns the herb lines of the same dispense that fetchDispInfo reads, adding ratio, weight
    ''' and cost from herb.
    ''' </summary>
    Public Function fetchDispDtl(ByVal psDispId As String, ByVal psDispNo As String) As String

        SQL = "SELECT dd.dispense_id, dd.dispense_no, dd.herb_id, "
        SQL += " dd.dispenseDtl_name_tc, dd.dispenseDtl_name_sc, dd.dispenseDtl_name_en_py, dd.dispenseDtl_name_en_lt, "
        SQL += " dd.dispenseDtl_pres_qty, dd.dispenseDtl_unit_tc, dd.dispenseDtl_unit_sc, dd.dispenseDtl_unit_en, "
        SQL += " dd.dispenseDtl_barcode,"
        SQL += " h.herb_ratio, h.herb_weight, h.herb_cost, h.herb_disp_cost "
        SQL += " FROM dispense_detail dd LEFT JOIN herb h "
        SQL += " ON dd.herb_id = h.herb_id "
        SQL += " WHERE dispense_id = '" & psDispId & "' "
        SQL += " AND dispense_no = '" & psDispNo & "' "
        ' Repeating the join condition in WHERE drops detail lines whose herb_id has no herb row,
        ' so this LEFT JOIN behaves as an inner join.
        SQL += " AND dd.herb_id = h.herb_id "
        ' Lines come back in herb id order, not in prescription order.
        SQL += " ORDER BY h.herb_id"

        Return SQL

    End Function

    ''' <summary>
    ''' Builds the consultation record for one registration, joining staff, patient and payment
    ''' group. The chi name, staff_name and the alias payGrp_item_name_tc all hold the sc columns,
    ''' and callers read them by these aliases.
    ''' </summary>
    Public Function fetchPatCN(ByVal regID As String, Optional psEncryptKey As String = "", Optional piPrintLang As Integer = -1) As String
        SQL = "SELECT"
        SQL += " p.pat_id,"
        SQL += " p.pat_sex,"
        SQL += " p.pat_tel_1,"
        SQL += " p.pat_med_hist,"
        SQL += " p.pat_dob,"
        SQL += " CONVERT (AES_DECRYPT(p.pat_name_sc, 'tcma'),CHAR) AS pat_chi_name,"
        SQL += " CONVERT (AES_DECRYPT(p.pat_name_en, 'tcma'),CHAR) AS pat_eng_name,"
        SQL += " CONVERT (AES_DECRYPT(p.pat_hkid, 'tcma'),CHAR) AS pat_hkid,"

        SQL += " pat_addr,"
        ' TIMESTAMPDIFF counts completed years, so the age drops by one until the birthday is
        ' reached, as in fetchDispInfo.
        SQL += " TIMESTAMPDIFF(YEAR, pat_dob, CURDATE()) AS pat_age,"
        SQL += " pg.payGrp_item_name_sc as payGrp_item_name_tc,"
        SQL += " c.staff_id,"
        SQL += " consult_dt,"
        SQL += " consult_cmp_name,"
        SQL += " consult_cmp_code,"
        SQL += " consult_id,"
        SQL += " consult_dispense_staff,"
        SQL += " sf.staff_name_sc AS staff_name,"
        SQL += " sf.staff_name_en AS staff_eng_name,"
        SQL += " sf.staff_cmp_qualification,"
        SQL += " sf.staff_cmp_code,"
        SQL += " CONVERT (AES_DECRYPT(c.consult_diagnosis, 'tcma'),CHAR) AS consult_diagnosis,"
        SQL += " consult_diagnosis_state,"
        SQL += " CONVERT (AES_DECRYPT(c.consult_pulse, 'tcma'),CHAR) AS consult_pulse,"
        SQL += " CONVERT (AES_DECRYPT(c.consult_tongue, 'tcma'),CHAR) AS consult_tongue,"
        SQL += " CONVERT (AES_DECRYPT(c.consult_ill_name, 'tcma'),CHAR) AS consult_ill_name,"
        SQL += " CONVERT (AES_DECRYPT(c.consult_ill_type, 'tcma'),CHAR) AS consult_ill_type,"
        SQL += " CONVERT (AES_DECRYPT(c.consult_treatment, 'tcma'),CHAR) AS consult_treatment"

        SQL += " FROM"
        SQL += " consultation c"
        SQL += " LEFT JOIN staff sf ON c.staff_id = sf.staff_id"
        SQL += " LEFT JOIN patient p ON p.pat_id = c.pat_id"
        SQL += " LEFT JOIN payment_group pg ON p.payGrp_id = pg.payGrp_id"

        SQL += " WHERE"

        ' Each consultation on the registration gives its own row, so a registration with two
        ' consultations returns two rows.
        SQL += " c.reg_id = '" & regID & "'"


        Return SQL
    End Function
    ''' <summary>
    ''' Returns every prescription column for prescriptions whose consultation belongs to the
    ''' registration.
    ''' </summary>
    Public Function fetchPresListCN(ByVal regID As String) As String
        SQL = "SELECT"
        SQL += " p.*"
        SQL += " FROM"
        SQL += " prescription AS p"
        SQL += " LEFT JOIN consultation AS c ON p.consult_id = c.consult_id"
        SQL += " WHERE"
        ' Filtering on c after the LEFT JOIN drops prescriptions that have no matching
        ' consultation.
        SQL += " c.reg_id = '" & regID & "'"

        Return SQL
    End Function
    ''' <summary>
    ''' Returns prescription lines with their herb columns and method names for a registration. It
    ''' filters on p.reg_id directly rather than going through consultation as fetchPresListCN does.
    ''' </summary>
    Public Function fetchPresDtlCN(ByVal regID As String) As String
        SQL = "SELECT "
        SQL += " pd.*, h.*, pm.presMethod_name_sc AS presMethod_chi_name, "
        SQL += " pm.presMethod_name_en AS presMethod_eng_name "
        SQL += " FROM prescription p left join prescription_detail pd on p.pres_id = pd.pres_id"
        ' The method is matched by text: the detail remark must equal the method's tc name. A
        ' remark with no match leaves both method names NULL.
        SQL += " LEFT OUTER JOIN prescription_method pm ON pd.presDtl_remark = pm.presMethod_name_tc"
        SQL += " LEFT JOIN herb h on pd.herb_id = h.herb_id "
        SQL += " WHERE"
        SQL += " p.reg_id = '" & regID & "'"
        SQL += " ORDER BY"
        ' Lines keep the order they were prescribed in, by presDtl_order.
        SQL += " pd.presDtl_order "
        Return SQL
    End Function
    ''' <summary>
    ''' Reaches the payment items of the patient's payment group through the registration's patient.
    ''' </summary>
    Public Function fetchPaymentGrp(ByVal regID As String) As String
        SQL = "SELECT pi.payGrp_id, pi.payItem_id, pi.payItem_order, "
        SQL += " pi.payItem_name_tc, pi.payItem_name_sc, pi.payItem_name_en, "
        SQL += " pi.payItem_default, pi.payItem_display, "
        SQL += " pi.payItem_type_tc, pi.payItem_type_sc, pi.payItem_type_en, "
        SQL += " pi.payItem_herb_cost_setting_tc, pi.payItem_herb_cost_setting_sc, pi.payItem_herb_cost_setting_en, "
        SQL += " pi.payItem_herb_day, pi.payItem_cost, "
        SQL += " pi.payItem_default_prepaid, pi.payItem_prepaid_amt, pi.location_id "
        SQL += " from registration r left join patient p on r.pat_id = p.pat_id "
        SQL += " left join payment_item pi on p.payGrp_id = pi.payGrp_id "
        ' Only items whose sc type equals this literal are kept. Because the test is on pi, a
        ' registration whose group has no such item returns no rows.
        SQL += " where pi.payItem_type_sc = '药费' "
        SQL += " AND r.reg_id = '" & regID & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Lists the registrations that start on one date, optionally for a single patient.
    ''' </summary>
    Public Function fetchRegList(psPatID As String, ByVal psDate As String) As String
        SQL = "SELECT p.pat_id, r.reg_id, "
        SQL += " CONVERT(AES_DECRYPT(p.pat_name_" & msLang & " ,'tcma'),char) AS pat_name, "
        SQL += " DATE_FORMAT(r.reg_start_time, '%Y/%m/%d %T') AS reg_start_time, "
        SQL += " r.regStatus_id,"
        ' The status name always comes from the tc column, while the patient name follows msLang.
        SQL += " rs.regStatus_name_tc AS regStatus_name, "
        SQL += " r.reg_status "
        SQL += " FROM registration r "
        SQL += " LEFT JOIN patient p "
        SQL += " ON p.pat_id = r.pat_id "
        SQL += " LEFT JOIN reg_status rs "
        SQL += " ON rs.regStatus_id = r.regStatus_id "
        ' DATE() removes the time part, so psDate must be a plain date that MySQL can compare,
        ' such as 2024-05-01.
        SQL += " WHERE DATE(r.reg_start_time) = '" & SqlText(psDate) & "' "

        ' A blank or whitespace-only id means all patients. A Nothing id throws at Trim.
        If psPatID.Trim.Length > 0 Then
            SQL += " AND p.pat_id = '" & SqlText(psPatID.Trim) & "'"
        End If

        Return SQL
    End Function


    ''' <summary>
    ''' Reads the status log of one registration from the tcma_log schema and takes the status names
    ''' from the tcma schema.
    ''' </summary>
    Public Function fetchRegChange(ByVal psRegID As String) As String
        SQL = "SELECT "
        ' @s is reset to 0 in the derived table s and raised by 1 on each output row, which
        ' numbers the rows 1, 2, 3. With no ORDER BY, the numbering follows the order in which
        ' rows are produced.
        SQL += " @s :=@s + 1 AS log_no,"
        SQL += " r.log_dt,"
        SQL += " rs.regStatus_name_" & msLang & " AS regStatus_name,"
        SQL += " r.update_by "
        SQL += " FROM (SELECT @s:= 0) AS s,"
        SQL += " tcma_log.registration r"
        SQL += " LEFT JOIN tcma.reg_status rs ON r.regStatus_id = rs.regStatus_id"
        SQL += " WHERE"
        ' A blank id produces a condition that is always false, so the query returns no rows
        ' instead of the whole log.
        If psRegID.Trim.Length > 0 Then
            SQL += " r.reg_id = '" & psRegID & "'"
        Else
            SQL += " 1 <> 1"
        End If

        Return SQL
    End Function

    ''' <summary>
    ''' Status ids with their names in the current language.
    ''' </summary>
    Public Function fetchRegStatus() As String
        SQL = "SELECT regStatus_id, "
        SQL += " regStatus_name_" & msLang & " AS regStatus_name "
        SQL += " FROM reg_status"
        Return SQL
    End Function

    ''' <summary>
    ''' Sets the status, the reg_status flag and the update time on one registration. update_by gets
    ''' the suffix _SelfDiag; for example, staff name X is stored as X_SelfDiag.
    ''' </summary>
    Public Function updateRegStatus(ByVal psStatus As String, ByVal psCancelled As Integer,
                                    ByVal psRegID As String, ByVal psStaffName As String) As String

        SQL = "UPDATE registration SET "
        SQL += " regStatus_id = '" & SqlText(psStatus) & "',"
        SQL += " reg_status = '" & psCancelled & "',"
        SQL += " update_dt= NOW(),"
        SQL += " update_by = '" & SqlText(psStaffName) & "_SelfDiag' "
        SQL += " WHERE reg_id = '" & SqlText(psRegID) & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Produces the same UPDATE on registration as updateRegStatus.
    ''' </summary>
    Public Function updateDispStatus(ByVal psStatus As String, ByVal psCancelled As Integer,
                                    ByVal psRegID As String, ByVal psStaffName As String) As String

        SQL = "UPDATE registration SET "
        SQL += " regStatus_id = '" & psStatus & "',"
        SQL += " reg_status = '" & psCancelled & "',"
        SQL += " update_dt= NOW(),"
        SQL += " update_by = '" & psStaffName & "_SelfDiag' "
        SQL += " WHERE reg_id = '" & psRegID & "'"

        Return SQL
    End Function

#Region "Billing"
    ''' <summary>
    ''' Lists a patient's package lines, reached from package through payment and registration to
    ''' patient.
    ''' </summary>
    Public Function fetchPackageList(psPatId As String) As String
        SQL = "SELECT p.pat_id, "
        SQL += " CONVERT(AES_DECRYPT(pat.pat_name_" & msLang & " ,'tcma'),char) AS pat_name, "
        SQL += " r.reg_id,"
        SQL += " p.pay_id,"
        SQL += " date(r.reg_start_time) as reg_start_time,"
        SQL += " pp.patpack_pack_name_" & msLang & " as patpack_pack_name,"
        SQL += " pp.patpack_packDtl_name_" & msLang & " as patpack_packDtl_name,"
        SQL += " pp.patpack_used,"
        SQL += " pp.patpack_total,"
        SQL += " pp.patpack_id,"
        SQL += " pp.payDtl_id"
        SQL += " FROM tcma.patient_package pp LEFT JOIN payment p on p.pay_id = pp.pay_id"
        SQL += " LEFT JOIN registration r ON p.reg_id = r.reg_id "
        SQL += " LEFT JOIN patient pat ON r.pat_id = pat.pat_id"
        ' Testing pat in WHERE drops any package whose payment, registration or patient link is
        ' missing.
        SQL += " WHERE pat.pat_id = '" & psPatId & "' "
        ' Ordering by pay_id keeps the lines of each payment together.
        SQL += " ORDER BY pay_id"

        Return SQL
    End Function

    ''' <summary>
    ''' Lists each recorded use of one package line, with the date of the registration where it was
    ''' used.
    ''' </summary>
    Public Function fetchUsedDetails(psPatId As String, psCurrentPayId As String, psPatPackId As String, psPackDtlId As String) As String
        SQL = " SELECT"
        SQL += " date(r.reg_start_time) AS reg_start_time,"
        SQL += " ph.packHist_used_pay_id,"
        SQL += " ph.packHist_packDtl_name_" & msLang & " AS payDtl_name"
        SQL += " FROM"
        SQL += " package_history ph"
        SQL += " LEFT JOIN payment p ON p.pay_id = ph.packHist_used_pay_id"
        ' All three keys, payment, package and detail, tie a history row to one package line, the
        ' same keys that UpdatePatPackUsed matches.
        SQL += " LEFT JOIN patient_package pp ON ph.packHist_pay_id = pp.pay_id"
        SQL += " AND ph.packHist_pack_id = pp.patPack_id"
        SQL += " AND ph.packHist_packDtl_id = pp.payDtl_id"
        SQL += " LEFT JOIN registration r ON p.reg_id = r.reg_id"
        SQL += " WHERE"
        SQL += " ph.packHist_pay_id = '" & psCurrentPayId & "'"
        ' r is reached through the payment that used the package, so the patient test applies to
        ' the registration where the use happened.
        SQL += " AND r.pat_id = '" & psPatId & "'"
        SQL += " AND ph.packHist_pack_id = '" & psPatPackId & "'"
        SQL += " AND ph.packHist_packDtl_id = '" & psPackDtlId & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Lists a patient's registrations with reg_status 1, ordered by status order, then pay order,
    ''' then date.
    ''' </summary>
    Public Function fetchPaymentList(psPatId As String)
        SQL = "SELECT"
        SQL += " s.regStatus_name_tc AS regStatus_name,"
        SQL += " DATE(r.reg_start_time) AS reg_start_time,"
        SQL += " r.reg_id,"
        SQL += " p.pat_id,"
        SQL += " c.consult_id,"
        ' The name falls back to English only when the tc name decrypts to an empty string. A NULL
        ' tc name makes the test NULL, so IF takes the tc branch and the result stays NULL.
        SQL += " IF (CONVERT (	AES_DECRYPT(p.pat_name_tc, 'tcma'),	CHAR) = '', CONVERT (AES_DECRYPT(p.pat_name_en, 'tcma'),CHAR),CONVERT (AES_DECRYPT(p.pat_name_tc, 'tcma'),CHAR))" & " AS pat_name,"
        SQL += " l.location_name,"
        SQL += " c.consult_cmp_name AS reg_cmp_name,"
        SQL += " s.regStatus_order,"
        SQL += " r.reg_pay_order,"
        SQL += " s.regStatus_id"
        SQL += " FROM reg_status AS s"
        ' Starting from reg_status with the filters on r and p means only statuses that have a
        ' matching registration of this patient appear.
        SQL += " LEFT JOIN registration AS r ON r.regStatus_id = s.regStatus_id"
        SQL += " LEFT JOIN consultation AS c ON c.reg_id = r.reg_id"
        SQL += " LEFT JOIN patient AS p ON p.pat_id = r.pat_id"
        SQL += " LEFT JOIN dispense AS d ON d.reg_id = r.reg_id"
        SQL += " LEFT JOIN location AS l ON d.dispense_location_id = l.location_id"
        SQL += " WHERE p.pat_id = '" & psPatId & "'"
        SQL += " AND r.reg_status = 1"
        ' Grouping folds several dispense rows of one registration and location into a single row.
        SQL += " GROUP BY d.consult_id, r.reg_id, l.location_name"
        SQL += " ORDER BY regStatus_order, reg_pay_order, reg_start_time"

        Return SQL
    End Function

    ''' <summary>
    ''' Writes a used count computed by the caller, for example 3, and stamps the row with
    ''' sLocationID. The four keys select one package line.
    ''' </summary>
    Public Function UpdatePatPackUsed(piUsed As Integer, psPatId As String, psCurrentPayId As String, psCurrentPackId As String, psCurrentPackDtlId As String) As String
        SQL = "UPDATE patient_package "
        SQL += " SET patPack_used = '" & piUsed & "', "
        SQL += " location_id = '" & sLocationID & "' "
        SQL += " WHERE pat_id = '" & psPatId & "' "
        SQL += " AND pay_id = '" & psCurrentPayId & "' "
        SQL += " AND patPack_id =  '" & psCurrentPackId & "' "
        SQL += " AND payDtl_id =  '" & psCurrentPackDtlId & "'"


        Return SQL
    End Function
#End Region

#Region "Dispense"
    ''' <summary>
    ''' Builds dispense batch history filtered by consultation, by batch, or by both.
    ''' </summary>
    Public Function fetchBatchHist(ByVal psConsultID As String, ByVal psBatch As String, ByVal psItemEnName As String) As String
        SQL = "SELECT"
        SQL += " p.pat_id,"
        SQL += " convert(AES_DECRYPT(p.pat_name_" & msLang & ",'tcma'),char) as pat_name,"
        SQL += " d.dispense_id,"
        SQL += " d.dispense_no,"
        SQL += " c.consult_dt,"
        SQL += " h.herb_id,"

        If msLang = "en" Then
            ' English adds psItemEnName as a column suffix; for example, lt gives
            ' h.herb_name_en_lt.
            SQL += " h.herb_name_" & msLang & "_" & psItemEnName & " as herb_name,"
        Else
            SQL += " h.herb_name_" & msLang & " as herb_name,"
        End If

        SQL += " dd.dispenseDtl_pres_qty as presDtl_qty,"
        SQL += " dd.dispenseDtl_dispense_qty as dispenseDtl_qty,"
        SQL += " dd.dispenseDtl_unit_" & msLang & " as dispenseDtl_unit,"
        SQL += " dh.dispHist_batch_no,"
        SQL += " dh.dispHist_expiry_dt"
        SQL += " FROM"
        SQL += " consultation c"
        SQL += " LEFT JOIN patient p on c.pat_id = p.pat_id"
        SQL += " LEFT JOIN dispense d ON c.reg_id = d.reg_id"
        SQL += " LEFT JOIN dispense_detail dd ON d.dispense_id = dd.dispense_id AND d.dispense_no = dd.dispense_no"
        ' The history is joined on dispense id, number and herb, so a herb line dispensed from two
        ' batches gives two rows.
        SQL += " LEFT JOIN dispense_history dh ON dd.dispense_id = dh.dispense_id AND dd.dispense_no = dh.dispense_no AND dd.herb_id = dh.herb_id"
        SQL += " LEFT JOIN herb h ON dd.herb_id = h.herb_id "
        ' With only one value, that single condition is used. With both, they are joined by AND.
        If Not (String.IsNullOrEmpty(psConsultID)) Or Not (String.IsNullOrEmpty(psBatch)) Then
            SQL += " WHERE"
            If Not (String.IsNullOrEmpty(psConsultID)) Then
                SQL += " c.consult_id = '" & SqlText(psConsultID) & "'"
            End If

            If Not (String.IsNullOrEmpty(psBatch)) Then
                If Not (String.IsNullOrEmpty(psConsultID)) Then
                    SQL += " AND"
                End If
                SQL += " dh.dispHist_batch_no = '" & SqlText(psBatch) & "'"
            End If
        Else
            ' When both values are empty, consult_id is matched against an empty literal rather
            ' than the filter being dropped.
            SQL += " WHERE"
            SQL += " c.consult_id = ''"
        End If

        Return SQL
    End Function
#End Region


End Class
