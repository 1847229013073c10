Partial Public Class clsSQL

    Public Function report_getPatData(ByVal encryptKey As String) As String
        ' Each method here builds its query text in the shared member SQL and returns it, so every
        ' call overwrites what the previous call left there. This query returns one row per
        ' patient, with the name and ID-card columns decrypted using encryptKey.
        SQL = "SELECT "
        SQL &= "p.pat_id, "
        'Patient Data
        SQL &= "convert(AES_DECRYPT(p.pat_name_" & IIf(msLang = "sc", "sc", "tc") & ", '" & encryptKey & "'), char) as pat_chi_name, "
        ' convert(..., char) turns the binary output of AES_DECRYPT into text. A wrong key gives
        ' NULL or unreadable text for these columns rather than an error.
        SQL &= "convert(AES_DECRYPT(p.pat_name_en, '" & encryptKey & "'), char) as pat_eng_name, "
        SQL &= "date_format(p.pat_dob,'%Y/%m/%d') as pat_dob, "
        SQL &= "p.pat_email, "
        Select Case msLang
            Case LCase("en")
                ' In English mode, any value other than '男' becomes 'F', including NULL, because a
                ' NULL comparison makes IF take its else branch.
                SQL &= "IF(p.pat_sex = '男', 'M', 'F') as pat_sex, "
            Case Else
                SQL &= "p.pat_sex, "
        End Select
        SQL &= "convert(AES_DECRYPT(p.pat_hkid, '" & encryptKey & "'),char) as pat_hkid, "
        ' msLang is compared exactly, so it must be one of the lowercase codes "tc", "sc" or "en".
        ' For any other value no columns are added here, and the list before FROM ends with a
        ' comma.
        Select Case msLang
            Case LCase("tc")
                SQL &= "p.pat_tel_1, p.pat_tel_2, p.pat_addr, p.pat_blood, IF(p.pat_g6pd=0, '否', '是') AS g6pd, "
                SQL &= "IF(p.pat_pg=0, '否', '是') AS pat_pg, p.pat_pg_time, p.pat_consult_count, "
                ' pat_referal is read one character at a time at positions 1, 3, 5, 7, 9 and 11,
                ' and each '1' adds a label. For example, if the characters at positions 1 and 7
                ' are '1' and the rest are not, the result is '朋友,互聯網,'. The sixth flag adds the
                ' free text in pat_referal_other, and a trailing comma is kept after each label.
                SQL &= "CONCAT(IF(SUBSTRING(pat_referal, 1, 1) = 1, '朋友,', ''), IF(SUBSTRING(pat_referal, 3, 1) = 1, '傳單,', ''), IF(SUBSTRING(pat_referal, 5, 1) = 1, '報章雜誌,', ''), IF(SUBSTRING(pat_referal, 7, 1) = 1, '互聯網,', ''),IF(SUBSTRING(pat_referal, 9, 1) = 1, '電郵,', ''), IF(SUBSTRING(pat_referal, 11, 1) = 1, pat_referal_other, '')) AS referal, "
                SQL &= "p.pat_remark, g.payGrp_item_name_tc AS payGrp_item_name, IF(p.pat_status = 0, '停用', '啟用') AS status, date_format(p.create_dt,'%Y/%m/%d') as create_dt "
            Case LCase("sc")
                SQL &= "p.pat_tel_1, p.pat_tel_2, p.pat_addr, p.pat_blood, IF(p.pat_g6pd=0,'否','是') AS g6pd, "
                SQL &= "IF(p.pat_pg=0,'否','是') AS pat_pg, p.pat_pg_time, p.pat_consult_count, "
                SQL &= "CONCAT(IF(SUBSTRING(pat_referal,1,1)=1,'朋友,',''),IF(SUBSTRING(pat_referal,3,1)=1,'传单,',''),IF(SUBSTRING(pat_referal,5,1)=1,'报章杂志,',''),IF(SUBSTRING(pat_referal,7,1)=1,'互联网,',''),IF(SUBSTRING(pat_referal,9,1)=1,'电邮,',''),IF(SUBSTRING(pat_referal,11,1)=1,pat_referal_other,'')) AS referal, "
                SQL &= "p.pat_remark, g.payGrp_item_name_sc AS payGrp_item_name, IF(p.pat_status=0,'停用','启用') AS status, date_format(p.create_dt,'%Y/%m/%d') as create_dt "
            Case LCase("en")
                SQL &= "p.pat_tel_1, p.pat_tel_2, p.pat_addr, p.pat_blood, IF(p.pat_g6pd=0,'No','Yes') AS g6pd, "
                SQL &= "IF(p.pat_pg=0,'No','Yes') AS pat_pg, p.pat_pg_time, p.pat_consult_count, "
                SQL &= "CONCAT(IF(SUBSTRING(pat_referal,1,1)=1,'Friends,',''),IF(SUBSTRING(pat_referal,3,1)=1,'Leaflet,',''),IF(SUBSTRING(pat_referal,5,1)=1,'News,',''),IF(SUBSTRING(pat_referal,7,1)=1,'Internet,',''),IF(SUBSTRING(pat_referal,9,1)=1,'Email,',''),IF(SUBSTRING(pat_referal,11,1)=1,pat_referal_other,'')) AS referal, "
                SQL &= "p.pat_remark, g.payGrp_item_name_en AS payGrp_item_name, IF(p.pat_status=0, 'Disabled', 'Enabled') AS status ,date_format(p.create_dt,'%Y/%m/%d') as create_dt "
        End Select

        ' The comma join with the WHERE condition is an inner join, so patients whose payGrp_id
        ' has no payment_group row are left out.
        SQL &= "FROM patient p, payment_group g "
        SQL &= "WHERE p.payGrp_id = g.payGrp_id"


        Return SQL
    End Function

    Public Function report_fetchAllCMPSetting(ByVal psRegID As String) As String
        ' The lookup goes from the registration to its staff member's personal_setting rows. No
        ' rows are returned if the registration's staff_id has no matching staff record.
        SQL = "SELECT ps.* FROM registration r, staff s, personal_setting ps where r.staff_id = s.staff_id and r.staff_id = ps.staff_id and r.reg_id  = '" & psRegID & "'"
        Return SQL
    End Function

    Public Function report_fetchPatInfo(ByVal patID As String, ByVal regID As String, Optional ByVal psEncryptKey As String = "", Optional ByVal piPrintLang As Integer = -1) As String

        ' Maps piPrintLang to a column suffix: 0 gives tc, 1 gives sc, and both 2 and 3 give en.
        ' Any other value except -1 raises an index error in branch 1.
        Dim langType() As String = {"tc", "sc", "en", "en"}

        ' Branch 0 returns raw columns with nothing decrypted, so psEncryptKey and piPrintLang are
        ' not used there. Branch 1 decrypts the patient and consultation fields.
        Select Case type
            Case 0
                SQL = "Select * From patient p, consultation c, staff sf WHERE p.pat_id = '" & patID & "' and "
                SQL &= " c.reg_id = '" & regID & "' and "
                SQL &= " sf.staff_id = c.staff_id and "
                SQL &= " p.pat_id = c.pat_id"

            Case 1
                SQL = "Select"
                SQL &= " p.pat_id, p.pat_sex, p.pat_tel_1, p.pat_med_hist, p.pat_dob,"

                'pat_name
                SQL &= " convert(AES_DECRYPT(p.pat_name_" & If(piPrintLang = -1, If(msLang = "sc", "sc", "tc"), langType(piPrintLang)) & ", '" & psEncryptKey & "'), char) as pat_chi_name,"

                'pat_eng_name
                SQL &= " convert(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), char) as pat_eng_name,"

                'pat_hkid
                SQL &= " convert(AES_DECRYPT(p.pat_hkid, '" & psEncryptKey & "'), char) as pat_hkid,"

                SQL &= " consult_dt, consult_cmp_name, consult_cmp_code, consult_id, consult_dispense_staff,sf.staff_id,"

                'staff_name
                SQL &= " sf.staff_name_" & If(piPrintLang = -1, If(msLang = "sc", "sc", "tc"), langType(piPrintLang)) & " AS staff_name,"

                SQL &= " sf.staff_name_en AS staff_eng_name,"

                SQL &= " sf.staff_cmp_qualification, sf.staff_cmp_code,"

                'consult_diagnosis
                SQL &= " convert(AES_DECRYPT(c.consult_diagnosis, '" & psEncryptKey & "'), char) as consult_diagnosis,"
                SQL &= " consult_diagnosis_state,"

                'consult_pulse
                SQL &= " convert(AES_DECRYPT(c.consult_pulse, '" & psEncryptKey & "'), char) as consult_pulse,"
                'consult_tongue
                SQL &= " convert(AES_DECRYPT(c.consult_tongue, '" & psEncryptKey & "'), char) as consult_tongue,"

                'consult_ill_name
                SQL &= " convert(AES_DECRYPT(c.consult_ill_name, '" & psEncryptKey & "'), char) as consult_ill_name,"
                'consult_ill_type
                SQL &= " convert(AES_DECRYPT(c.consult_ill_type, '" & psEncryptKey & "'), char) as consult_ill_type,"
                'consult_treatment
                SQL &= " convert(AES_DECRYPT(c.consult_treatment, '" & psEncryptKey & "'), char) as consult_treatment,"

                SQL &= " c.consult_sick_leave_start, c.consult_sick_leave_end, c.consult_sick_leave_days, "
                'staff_id
                SQL &= " c.staff_id From patient p, consultation c, staff sf WHERE p.pat_id = '" & patID & "' and"
                SQL &= " c.reg_id = '" & regID & "' and"
                SQL &= " c.staff_id = sf.staff_id and"
                SQL &= " p.pat_id = c.pat_id"
        End Select

        Return SQL
    End Function

    Public Function report_fetchAllergy(ByVal psPatID As String) As String
        SQL = "SELECT * FROM patient_allergy WHERE pat_id = '" & psPatID & "'"
        Return SQL
    End Function

    Public Function report_fetchAcupoint(ByVal psRegID As String) As String
        ' The LEFT JOIN keeps acupoint rows that have no detail, with NULL detail columns. A row
        ' with several details repeats once for each detail.
        SQL = "SELECT * FROM acupoint a LEFT JOIN acupoint_detail ad ON a.acup_id = ad.acup_id WHERE a.reg_id = '" & psRegID & "'"
        Return SQL
    End Function

    Public Function report_fetchAcupointRemark(ByVal psRegID As String) As String
        ' Same filter as report_fetchAcupoint but without details, giving one row per acupoint
        ' record.
        SQL = "SELECT * FROM acupoint a WHERE a.reg_id = '" & psRegID & "'"
        Return SQL
    End Function

    Public Function report_fetchPres(ByVal psPatID As String, ByVal psRegID As String) As String
        ' Because WHERE filters on consultation columns, prescriptions with no matching
        ' consultation are dropped, as with an inner join.
        SQL = "SELECT p.* FROM prescription AS p LEFT JOIN consultation AS c ON p.consult_id = c.consult_id WHERE c.pat_id = '" & psPatID & "' AND c.reg_id = '" & psRegID & "'"
        Return SQL
    End Function
    Public Function report_fetchPresByID(ByVal psPresID As String) As String
        ' pres_pack_unit always comes from the traditional Chinese column, whatever msLang is.
        SQL = "SELECT *, pres_pack_unit_tc AS pres_pack_unit FROM prescription WHERE pres_id = '" & psPresID & "'"
        Return SQL
    End Function

    Public Function report_fetchPresDetail(ByVal psPresID As String, ByVal piOrder As Integer) As String
        Select Case type
            Case 0
                SQL = "SELECT pd.*, h.* FROM prescription_detail pd, herb h WHERE pd.herb_id = h.herb_id AND pres_id = '" & psPresID & "' ORDER by pd.presDtl_order"
            Case 1
                SQL = "SELECT "
                SQL &= "pd.*, h.*, pm.presMethod_name_tc AS presMethod_chi_name, "
                SQL &= "pm.presMethod_name_sc AS presMethod_sc_name, "
                SQL &= "pm.presMethod_name_en AS presMethod_eng_name "
                SQL &= "FROM "
                SQL &= "prescription_detail pd "
                ' A remark matches a method if it equals that method's name in any of the three
                ' languages, so one remark gives all three names. If no method matches, the name
                ' columns are NULL, and if several match, the detail row repeats. The comma after
                ' the ON clause starts a separate join with herb, which is tied in by the WHERE
                ' clause.
                SQL &= "LEFT OUTER JOIN prescription_method pm ON pd.presDtl_remark = pm.presMethod_name_tc or pd.presDtl_remark = pm.presMethod_name_sc or  pd.presDtl_remark = pm.presMethod_name_en, "
                SQL &= "herb h "
                SQL &= "WHERE "
                SQL &= "pd.herb_id = h.herb_id "
                SQL &= "AND pres_id = '" & psPresID & "' "
                SQL &= "ORDER BY "

                ' piOrder 0 keeps the stored line order of the prescription; any other value sorts
                ' by herb_id.
                If piOrder = 0 Then
                    SQL &= "pd.presDtl_order "
                Else
                    SQL &= "pd.herb_id "
                End If

        End Select
        Return SQL
    End Function

    Public Function report_fetchPresComboDetail(ByVal psHerbID As String, ByVal psItemEngName As String, Optional ByVal piPrintLang As Integer = -1) As String

        SQL = "SELECT "
        ' With piPrintLang -1, the Chinese columns follow msLang and the English name suffix is
        ' psItemEngName. Otherwise, 1 picks sc and every other value picks tc. For the English
        ' name, 2 picks "lt", 3 picks "py", and other values fall back to psItemEngName.
        If piPrintLang = -1 Then
            SQL &= "hcd.herbComboDtl_herb_name_" & IIf(msLang = "sc", "sc", "tc") & " AS herbComboDtl_herb_name, "
            SQL &= "hcd.herbComboDtl_herb_name_en_" & psItemEngName & " AS herbComboDtl_herb_eng_name, "
            SQL &= "hcd.herbComboDtl_combo_unit_" & IIf(msLang = "sc", "sc", "tc") & " As herbComboDtl_combo_unit, "
            SQL &= "hcd.herbComboDtl_herb_unit_" & IIf(msLang = "sc", "sc", "tc") & " As herbComboDtl_herb_unit, "
        Else
            SQL &= "hcd.herbComboDtl_herb_name_" & IIf(piPrintLang = 1, "sc", "tc") & " AS herbComboDtl_herb_name, "
            SQL &= "hcd.herbComboDtl_herb_name_en_" & IIf(piPrintLang = 2, "lt", IIf(piPrintLang = 3, "py", psItemEngName)) & " AS herbComboDtl_herb_eng_name, "
            SQL &= "hcd.herbComboDtl_combo_unit_" & IIf(piPrintLang = 1, "sc", "tc") & " As herbComboDtl_combo_unit, "
            SQL &= "hcd.herbComboDtl_herb_unit_" & IIf(piPrintLang = 1, "sc", "tc") & " As herbComboDtl_herb_unit, "
        End If
        SQL &= "hcd.herbComboDtl_herb_amt, "
        SQL &= "hcd.herbComboDtl_combo_amt, "
        SQL &= "hcd.herbComboDtl_combo_unit_en As herbComboDtl_combo_eng_unit, "
        SQL &= "hcd.herbComboDtl_herb_unit_en As herbComboDtl_herb_eng_unit "
        SQL &= "FROM "
        SQL &= "herb_combo_detail hcd, "
        SQL &= "herb h "
        SQL &= "WHERE "
        SQL &= "h.herb_id = '" & psHerbID & "' "
        SQL &= "AND h.herb_id = hcd.herb_id "
        ' The subquery's WHERE refers to the outer h, so it returns rows only when the requested
        ' herb is itself flagged TRUE in herb_combo. For a herb not flagged as a combo, the result
        ' is empty.
        SQL &= "AND h.herb_combo IN ( "
        SQL &= "SELECT "
        SQL &= "herb.herb_combo "
        SQL &= "FROM "
        SQL &= "herb "
        SQL &= "WHERE "
        SQL &= "h.herb_combo = TRUE"
        SQL &= ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Unlike report_fetchAllCMPSetting, this looks up settings directly by staff ID, with no
    ''' registration join.
    ''' </summary>
    Public Function report_fetchCMPSetting(ByVal psStaffID As String) As String
        SQL = "SELECT * FROM personal_setting WHERE staff_id = '" & psStaffID & "'"
        Return SQL
    End Function

    Public Function fetchCMPInfo(ByVal psStaffID As String) As String
        ' Returns every column of the matching staff row.
        SQL = "SELECT * FROM staff WHERE staff_id = '" & psStaffID & "'"
        Return SQL
    End Function

    Public Function report_fetchDispList(ByVal psDispID As String, ByVal psDispNo As String) As String
        ' dispense columns are returned under pres_* aliases. psDispNo is inserted without quotes,
        ' so it must be numeric text: an empty string leaves "dispense_no = " with no value.
        SQL = "SELECT pres_id, dispense_no_of_day as pres_day, dispense_no_of_time as pres_time, dispense_usage as pres_usage, dispense_caution as pres_caution, dispense_remark as pres_remark, dispense_use as pres_use FROM dispense WHERE dispense_id = '" & psDispID & "' AND dispense_no = " & psDispNo
        Return SQL
    End Function

    Public Function report_fetchDispDetail(ByVal psDispID As String, ByVal psDispNo As String) As String
        ' Same key pair and the same unquoted psDispNo rule as report_fetchDispList.
        SQL = "SELECT * FROM dispense_detail WHERE dispense_id = '" & psDispID & "' AND dispense_no = " & psDispNo
        Return SQL
    End Function

    Public Function report_fetchRecPatInfo(ByVal psRegID As String, ByVal psPatID As String, Optional ByVal psEncryptKey As String = "", Optional ByVal piPrintLang As Integer = -1) As String
        Select Case type
            Case 0

                ' Branch 0 returns every column of the joined tables with no decryption; DISTINCT
                ' removes duplicate rows.
                SQL = "SELECT distinct * FROM patient p, payment pay, consultation c, staff sf WHERE"
                SQL &= " c.reg_id = '" & psRegID & "' and p.pat_id = '" & psPatID & "' and"
                SQL &= " sf.staff_id = pay.staff_id"
                SQL &= " and pay.reg_id = '" & psRegID & "'"

            Case 1
                ' Branch 1 joins the registration's consultation, the patient, and payments with
                ' pay_status 1, 2 or 3. It also joins cs, a derived table holding the consulting
                ' staff's names, which is only needed for the names.
                SQL = "SELECT pay.*, r.*, consult_dt, c.consult_cmp_code as staff_cmp_code, consult_id,"
                'pat_name
                SQL &= " convert(AES_DECRYPT(p.pat_name_" & IIf(piPrintLang = -1, IIf(msLang = "sc", "sc", "tc"), IIf(piPrintLang = 1, "sc", "tc")) & ", '" & psEncryptKey & "'), char) as pat_chi_name,"
                SQL &= " convert(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), char) as pat_eng_name,"
                SQL &= " convert(AES_DECRYPT(p.pat_hkid, '" & psEncryptKey & "'), char) as pat_hkid,"
                'consult_ill_name
                SQL &= " convert(AES_DECRYPT(c.consult_ill_name, '" & psEncryptKey & "'), char) as consult_ill_name,c.staff_id as cmp_staff_id, "
                SQL &= " cs.staff_name_" & IIf(piPrintLang = -1, IIf(msLang = "sc", "sc", "tc"), IIf(piPrintLang = 1, "sc", "tc")) & " as consult_staff_chi_name,"
                SQL &= " cs.staff_name_en as consult_staff_eng_name,"
                'staff_cmp_qualification
                SQL &= " cs.staff_cmp_qualification,"

                ' Payment staff names always come from the tc and en columns stored on the payment
                ' row, whatever the print language.
                SQL &= " pay.pay_staff_name_tc as pay_staff_chi_name,"
                SQL &= " pay.pay_staff_name_en as pay_staff_eng_name"

                ' cs has no join condition, so each row is repeated once for every consultation
                ' that matches the registration and patient.
                SQL &= " FROM patient p, registration r, payment pay, consultation c, staff sf,"
                SQL &= " (select s.staff_name_tc, s.staff_name_sc, s.staff_name_en, s.staff_cmp_qualification"
                SQL &= " from consultation c, staff s"
                SQL &= " where c.reg_id = '" & psRegID & "'"
                SQL &= " and c.pat_id = '" & psPatID & "'"
                SQL &= " and c.staff_id = s.staff_id) as cs "
                SQL &= " WHERE"
                SQL &= " r.reg_id = c.reg_id AND "
                SQL &= " c.reg_id = '" & psRegID & "' and p.pat_id = '" & psPatID & "' and"
                ' sf supplies no columns, but joining through it keeps only payments whose
                ' staff_id exists in staff.
                SQL &= " pay.staff_id = sf.staff_id"
                SQL &= " and pay.reg_id = '" & psRegID & "'"
                SQL &= " and pay.pay_status in (1,2,3)"
        End Select

        Return SQL
    End Function

    Public Function report_fetchPayDetail(ByVal psPayID As String) As String
        ' payDtl_Combine_subTotal is the subtotal plus the prepaid amount, for example 80 + 20 =
        ' 100. If either value is NULL the sum is NULL. Rows are grouped by class in descending
        ' order, then by payDtl_order.
        SQL = "SELECT *, (payDtl_subTotal + payDtl_prepaid_amt) as payDtl_Combine_subTotal FROM payment_detail WHERE pay_id = '" & psPayID & "' order by payDtl_class DESC, payDtl_order ASC"
        Return SQL
    End Function

End Class
