Imports System.Windows.Forms

Partial Public Class clsSQL
#Region "Contact"
    ''' <summary>
    ''' Inserts the mirror of a contact link. pat_id gets pdrContact's patContact_pat_id and
    ''' patContact_pat_id gets psPatID, so the stored row lists psPatID as a contact of the person
    ''' in pdrContact. The name and phone written are the explicit psName, psEngName and psTel. The
    ''' relation names are copied unchanged from pdrContact.
    ''' </summary>
    Function insertContact(ByVal psPatID As String, ByVal pdrContact As DataRowView, ByVal psName As String, ByVal psEngName As String, ByVal psTel As String, ByVal ps_staff_name As String) As String
        SQL = "INSERT INTO patient_contact " &
                "(pat_id, patContact_pat_id, patContact_pat_name_tc, patContact_pat_name_sc, patContact_pat_name_en, patContact_pat_tel, " &
                "rel_name_tc, rel_name_sc, rel_name_en, location_id, " &
                "create_by, create_dt, update_by, update_dt) " &
                "VALUES "
        'pat_id
        SQL += " ('" & pdrContact("patContact_pat_id") & "', "
        ' psPatID fills patContact_pat_id, the second column in the list above.
        SQL += " '" & psPatID & "', "
        'patContact_pat_name
        SQL += " '" & psName.Trim.Replace("'", "''") & "', "
        ' The simplified-name column is derived rather than passed in. StrConv converts the
        ' trimmed, quote-doubled psName to simplified Chinese with locale id 2052, so a
        ' traditional name is stored in its simplified form in patContact_pat_name_sc.
        SQL += " '" & StrConv(psName.Trim.Replace("'", "''"), VbStrConv.SimplifiedChinese, 2052) & "', "
        SQL += " '" & psEngName.Trim.Replace("'", "''") & "', "
        'patContact_pat_tel
        SQL += " '" & psTel.Trim.Replace("'", "''") & "', "
        'rel_name
        SQL += " '" & pdrContact("rel_name_tc") & "', "
        SQL += " '" & pdrContact("rel_name_sc") & "', "
        SQL += " '" & pdrContact("rel_name_en") & "', "
        'location_id
        SQL += " " & sLocationID & ", "
        'create_by
        SQL += " '" & ps_staff_name & "', "
        'create_dt
        SQL += " NOW(), "
        'update_by
        SQL += " '" & ps_staff_name & "', "
        'update_dt
        SQL += " NOW())"

        Return SQL
    End Function
    ''' <summary>
    ''' Rewrites the names, phone, relation names, location and update stamp of the one contact row
    ''' keyed by psPatID and pdrContact's patContact_pat_id. Neither key column is changed, so
    ''' pointing a link at a different contact takes a delete and an insert.
    ''' </summary>
    Function updateContact(ByVal psPatID As String, ByVal pdrContact As DataRowView, ByVal ps_staff_name As String) As String
        SQL = "UPDATE patient_contact Set "
        'patContact_pat_name
        SQL += " patContact_pat_name_tc = '" & pdrContact("patContact_pat_name_tc").ToString.Trim.Replace("'", "''") & "', "
        SQL += " patContact_pat_name_sc = '" & pdrContact("patContact_pat_name_sc").ToString.Trim.Replace("'", "''") & "', "
        SQL += " patContact_pat_name_en = '" & pdrContact("patContact_pat_name_en").ToString.Trim.Replace("'", "''") & "', "
        'patContact_pat_tel
        SQL += " patContact_pat_tel = '" & pdrContact("patContact_pat_tel").ToString.Trim.Replace("'", "''") & "', "
        'rel_name
        SQL += " rel_name_tc = '" & pdrContact("rel_name_tc") & "', "
        SQL += " rel_name_sc = '" & pdrContact("rel_name_sc") & "', "
        SQL += " rel_name_en = '" & pdrContact("rel_name_en") & "', "
        'location_id
        SQL += " location_id = " & sLocationID & ", "
        'update_by
        SQL += " update_by = '" & ps_staff_name & "', "
        'update_dt
        SQL += " update_dt = NOW() "

        SQL += " WHERE pat_id = '" & psPatID & "' and "
        SQL += " patContact_pat_id = '" & pdrContact("patContact_pat_id") & "'"

        Return SQL
    End Function
    ''' <summary>
    ''' Removes every contact row owned by psPatID in one statement. Unlike patInfo_delPatient, this
    ''' is a real DELETE.
    ''' </summary>
    Function deleteContact(ByVal psPatID As String) As String
        SQL = "DELETE FROM patient_contact " &
            "WHERE pat_id = '" & psPatID & "'"
        Return SQL
    End Function
    ''' <summary>
    ''' This overload removes only the single link between psPatID and psPatContactID.
    ''' </summary>
    Function deleteContact(ByVal psPatID As String, ByVal psPatContactID As String) As String
        SQL = "DELETE FROM patient_contact " &
            "WHERE pat_id = '" & psPatID & "' and patContact_pat_id = '" & psPatContactID & "'"
        Return SQL
    End Function

#End Region
#Region "Allergy"
    ''' <summary>
    ''' Uses the same argument scheme as getPatContact. An empty psPatID lists all allergy rows, and
    ''' "empty" maps to the fixed id 'empty_table'. psPatID alone gives that patient's allergies,
    ''' and adding psHerb narrows the result to one herb. Here the id and herb go through SqlText.
    ''' </summary>
    Function getPatAllergy(Optional psPatID As String = "", Optional psHerb As String = "") As String
        If psPatID = "" Then
            SQL = "SELECT * FROM patient_allergy"
        ElseIf psPatID = "empty" Then
            SQL = "SELECT * FROM patient_allergy WHERE pat_id = 'empty_table'"
        ElseIf psPatID <> "" And psHerb = "" Then
            SQL = "SELECT * FROM patient_allergy WHERE pat_id = '" & SqlText(psPatID) & "'"
        Else
            SQL = "SELECT * FROM patient_allergy WHERE pat_id = '" & SqlText(psPatID) & "' and patAllergy_herb = '" & SqlText(psHerb) & "'"
        End If

        Return SQL
    End Function
    ''' <summary>
    ''' Inserts one allergy row for psPatID, taking the herb text from pdrAllergy, trimmed and with
    ''' its single quotes doubled.
    ''' </summary>
    Function insertAllergy(ByVal psPatID As String, ByVal pdrAllergy As DataRowView, ByVal ps_staff_name As String) As String
        SQL = "INSERT INTO patient_allergy " &
        "(pat_id, patAllergy_herb, " &
        "location_id, " &
        "create_by, create_dt, update_by, update_dt) " &
        "VALUES "
        'pat_id
        SQL += " ('" & psPatID & "', "
        'patAllergy_herb
        SQL += " '" & pdrAllergy("patAllergy_herb").ToString.Trim.Replace("'", "''") & "', "
        'location_id
        SQL += " " & sLocationID & ", "
        'create_by
        SQL += " '" & ps_staff_name & "', "
        'create_dt
        SQL += " NOW(), "
        'update_by
        SQL += " '" & ps_staff_name & "', "
        'update_dt
        SQL += " NOW())"

        Return SQL
    End Function
    ''' <summary>
    ''' Clears all allergy rows of the patient at once, since there is no per-herb delete.
    ''' </summary>
    Function deleteAllergy(ByVal psPatID As String) As String
        SQL = "DELETE FROM patient_allergy " &
            "WHERE pat_id = '" & psPatID & "'"
        Return SQL
    End Function
#End Region
#Region "last CMP"
    ''' <summary>
    ''' Returns the staff_id of the patient's consultation with the highest consult_id, so "latest"
    ''' means latest by id, not by consult_dt. With no consultations the subquery yields NULL, the
    ''' equality fails and no row is returned.
    ''' </summary>
    Function fetchLastCMP(ByVal psPatID As String) As String
        SQL = "SELECT staff_id FROM consultation "
        SQL += "WHERE pat_id = '" & psPatID & "' AND "
        SQL += "consult_id = (SELECT MAX(consult_id) FROM consultation WHERE pat_id = '" & psPatID & "')"
        Return SQL
    End Function
#End Region
    ''' <summary>
    ''' Lists the patient's contacts in the current language. With msLang "tc" it reads
    ''' patContact_pat_name_tc and rel_name_tc, so a contact named A with relation B gets
    ''' patContact_display A(B).
    ''' </summary>
    Public Function fetchPatContact(ByVal psPatID As String) As String
        SQL = " SELECT "
        SQL += " patContact_pat_id, "
        ' This column keeps its language-specific name, such as patContact_pat_name_en, while
        ' rel_name is aliased.
        SQL += " patContact_pat_name_" & msLang & ", "
        SQL += " rel_name_" & msLang & " AS rel_name, "
        SQL += " pat_id, "
        SQL += " CONCAT(patContact_pat_name_" & msLang & ", '(', rel_name_" & msLang & ", ')') AS patContact_display "
        SQL += " FROM patient_contact"
        SQL += " WHERE pat_id = '" & psPatID & "'"
        ' Rows with an empty contact id are left out.
        SQL += " AND patContact_pat_id <> ''"
        Return SQL
    End Function

#Region "consult date"
    ''' <summary>
    ''' Despite the min_year alias, MIN returns the earliest full consult_dt, not just a year. With
    ''' no consultations it returns one row holding NULL.
    ''' </summary>
    Public Function fetchEarliestConsultYear(ByVal psPatID As String) As String
        SQL = " SELECT MIN(consult_dt) AS min_year FROM consultation "
        SQL += " WHERE pat_id = '" & psPatID & "'"
        Return SQL
    End Function

#End Region

    ''' <summary>
    ''' Returns the id, English name, Chinese name and sex of one patient. Type 0 reads the plain
    ''' name columns, and type 1 decrypts pat_name_en and pat_name_tc with encryptKey. Both alias
    ''' the names to pat_eng_name and pat_chi_name, so callers see the same columns either way.
    ''' </summary>
    Public Function fetchPatInfo(ByVal psPatID As String, encryptKey As String) As String
        SQL = "SELECT pat_id, "
        Select Case type
            Case 0
                SQL += " pat_eng_name, pat_chi_name, "

            Case 1
                SQL += " convert(AES_Decrypt(pat_name_en, '" & encryptKey & "'),char) AS pat_eng_name , "
                SQL += " convert(AES_Decrypt(pat_name_tc, '" & encryptKey & "'),char) AS pat_chi_name, "
        End Select

        ' For any type other than 0 or 1, no name columns are added, so only pat_id and pat_sex
        ' come back.
        SQL += " pat_sex FROM patient "
        SQL += " WHERE pat_id = '" & psPatID & "'"
        Return SQL
    End Function
    ''' <summary>
    ''' Lists a patient's consultations newest first, one row per group. Each row holds the image
    ''' complaint name in msLang, the registration id, a formatted time, and counts of joined
    ''' prescription, acupoint-detail and payment-detail rows.
    ''' </summary>
    Function fetchPatRcd(ByVal psPatID As String, Optional psFilter As String = "") As String
        SQL = "SELECT "
        SQL += "i.img_cmp_name_" & msLang & " AS img_cmp_name, "
        SQL += "c.reg_id, "
        ' The two format strings produce the same minute-level yyyy/mm/dd hh:mm layout, so reg_dt
        ' reads alike under either type.
        SQL += "" & IIf(type = 0, "FORMAT(consult_dt,'yyyy/MM/dd HH:mm')", "DATE_FORMAT(consult_dt,'%Y/%m/%d %H:%i')") & " AS reg_dt, "
        SQL += " count(pd.pres_id) as pres_id,"
        SQL += " count(ad.acup_id) as acup_id,"
        SQL += " count(payDtl.pay_id) as pay_id"
        ' The parentheses nest the joins from left to right. Every join is LEFT, so a consultation
        ' with no image, prescription, acupoint or payment still appears with zero counts.
        SQL += " FROM ((((((consultation c"
        SQL += " LEFT JOIN image i ON c.consult_id = i.consult_id) "
        SQL += " LEFT JOIN prescription p on c.consult_id = p.consult_id)"
        SQL += " LEFT JOIN prescription pd on p.pres_id = pd.pres_id)"
        SQL += " LEFT JOIN acupoint a on c.consult_id = a.consult_id)"
        SQL += " LEFT JOIN acupoint_detail ad on a.acup_id = ad.acup_id)"
        SQL += " left JOIN payment pay on c.reg_id = pay.reg_id)"
        SQL += " LEFT JOIN payment_detail payDtl on pay.pay_id = payDtl.pay_id"

        ' psFilter is appended raw after the patient test, so it must start with its own
        ' connector, such as " AND c.reg_id = 'R1'". An empty filter leaves just the patient
        ' condition.
        SQL += " WHERE c.pat_id = '" & psPatID & "' " & psFilter & " "

        ' Type 0 groups by every selected non-aggregate expression. Type 1 groups only by the
        ' consultation time formatted to the second, so two of the patient's consultations in the
        ' same second fold into one row.
        SQL += " GROUP BY " & IIf(type = 0, "c.consult_dt, FORMAT(consult_dt,'yyyy/MM/dd HH:mm'), i.img_cmp_name_" & msLang & ", c.reg_id", "DATE_FORMAT(consult_dt,'%Y/%m/%d %H:%i:%s')")
        SQL += " ORDER BY c.consult_dt DESC"

        Return SQL
    End Function
    ''' <summary>
    ''' Type 0 returns every consultation column as stored. Type 1 lists the columns and decrypts
    ''' the clinical text fields with psEncryptKey, converting them to char under their own names so
    ''' callers read the same column names.
    ''' </summary>
    Function fetchConsultation(ByVal psRegID As String, ByVal psEncryptKey As String) As String
        Select Case type
            Case 0
                SQL = "SELECT * FROM consultation WHERE reg_id = '" & psRegID & "'"
            Case 1
                SQL = "SELECT "
                SQL += "consult_id, reg_id, pat_id, consult_dt, consult_cmp_name, consult_cmp_code, "
                SQL += "convert(AES_DECRYPT(consult_diagnosis,'" & psEncryptKey & "'),char) AS consult_diagnosis, "
                SQL += "consult_diagnosis_state, "
                SQL += "convert(AES_DECRYPT(consult_pulse,'" & psEncryptKey & "'),char) AS consult_pulse, "
                SQL += "convert(AES_DECRYPT(consult_tongue,'" & psEncryptKey & "'),char) AS consult_tongue, "
                SQL += "convert(AES_DECRYPT(consult_ill_name,'" & psEncryptKey & "'),char) AS consult_ill_name, "
                SQL += "convert(AES_DECRYPT(consult_ill_type,'" & psEncryptKey & "'),char) AS consult_ill_type, "
                SQL += "convert(AES_DECRYPT(consult_treatment,'" & psEncryptKey & "'),char) AS consult_treatment, "
                SQL += "convert(AES_DECRYPT(consult_remark,'" & psEncryptKey & "'),char) AS consult_remark, "
                SQL += "consult_sick_leave_start, "
                SQL += "consult_sick_leave_end, "
                SQL += "consult_sick_leave_days, "
                SQL += "consult_app_reg_id, "
                SQL += "consult_app_start_time, "
                SQL += "consult_dispense_staff, "
                SQL += "consult_void_status, "
                SQL += "consult_void_staff, "
                SQL += "consult_void_dt, "
                SQL += "consult_void_reason "
                SQL += "FROM consultation WHERE reg_id = '" & psRegID & "'"
        End Select
        Return SQL
    End Function

#Region "prescription"
    Function fetchPrescription(ByVal psRegID As String) As String
        ' The LEFT JOIN keeps a prescription that has no detail rows, with NULL detail columns.
        ' Rows come grouped by pres_id, and each prescription's details follow presDtl_order.
        SQL = "SELECT * FROM prescription AS pres LEFT JOIN prescription_detail AS presDtl ON pres.pres_id = presDtl.pres_id "
        SQL += "WHERE pres.reg_id = '" & psRegID & "' "
        SQL += "ORDER BY pres.pres_id, presDtl_order"
        Return SQL
    End Function
    ''' <summary>
    ''' Counts a registration's prescriptions as COUNTPres. Type 0 uses the IIF form and type 1 uses
    ''' MySQL's IF, and both yield 0 when there are none.
    ''' </summary>
    Function countPrescription(ByVal psRegID As String) As String
        Select Case type
            Case 0
                SQL = "SELECT IIF(COUNT(*) IS NULL,'0',COUNT(*)) AS COUNTPres FROM prescription WHERE reg_id = '" & psRegID & "'"
            Case 1
                SQL = "SELECT IF(COUNT(*) IS NULL,0,COUNT(*)) AS COUNTPres FROM prescription WHERE reg_id = '" & psRegID & "'"
        End Select

        Return SQL
    End Function
    ''' <summary>
    ''' Does the same count as countPrescription, but over acupoint, returned as COUNTAcup.
    ''' </summary>
    Function countAcupoint(ByVal psRegID As String) As String
        Select Case type
            Case 0
                SQL = "SELECT IIF(COUNT(*) IS NULL,'0',COUNT(*)) AS COUNTAcup FROM acupoint WHERE reg_id = '" & psRegID & "'"
            Case 1
                SQL = "SELECT IF(COUNT(*) IS NULL,0,COUNT(*)) AS COUNTAcup FROM acupoint WHERE reg_id = '" & psRegID & "'"
        End Select

        Return SQL
    End Function
#End Region

#Region "Massage"
    ''' <summary>
    ''' Returns every massage row of the registration.
    ''' </summary>
    Function fetchMassage(ByVal psRegID As String) As String
        SQL = "SELECT * FROM massage WHERE reg_id = '" & psRegID & "' "
        Return SQL
    End Function
#End Region

    ''' <summary>
    ''' Images are joined to their details through consult_id, while the filter uses img.reg_id.
    ''' Images without details still appear, ordered by img_id.
    ''' </summary>
    Function fetchImage(ByVal psRegID As String) As String
        SQL = "SELECT * FROM image AS img LEFT JOIN image_detail AS imgDtl ON img.consult_id = imgDtl.consult_id "
        SQL += "WHERE img.reg_id = '" & psRegID & "' "
        SQL += "ORDER BY img_id"
        Return SQL
    End Function
#Region "payment"
    ''' <summary>
    ''' Returns the payment header and detail rows for the registration, with details in payDtl_id
    ''' order. A payment without details comes back once with NULL detail columns.
    ''' </summary>
    Function fetchPayment(ByVal psRegID As String) As String
        SQL = "SELECT * FROM payment AS pay LEFT JOIN payment_detail AS payDtl ON pay.pay_id = payDtl.pay_id "
        SQL += "WHERE pay.reg_id = '" & psRegID & "' "
        SQL += "ORDER BY payDtl_id"
        Return SQL
    End Function
#End Region

    Function fetchDispense(ByVal psRegID As String) As String
        ' Details are matched on both dispense_id and dispense_no, so each dispense number pulls
        ' only its own lines.
        SQL = "SELECT * FROM dispense AS dis LEFT JOIN dispense_detail AS disDtl ON dis.dispense_id = disDtl.dispense_id AND dis.dispense_no = disDtl.dispense_no "
        SQL += "WHERE reg_id = '" & psRegID & "' "
        SQL += "ORDER BY herb_id"

        Return SQL
    End Function
    Function fetchDispensePres(ByVal psRegID As String) As String
        ' GROUP BY reduces the result to one row per distinct prescription that has a dispense
        ' record for the registration.
        SQL = "SELECT pres_id FROM dispense WHERE reg_id = '" & psRegID & "' GROUP BY pres_id ORDER BY pres_id"
        Return SQL
    End Function
    ''' <summary>
    ''' Counts the dispense rows of one prescription as COUNTDispense, with the same type 0/1 split
    ''' as countPrescription.
    ''' </summary>
    Function countDispense(ByVal psPresID As String) As String
        Select Case type
            Case 0
                SQL = "SELECT IIF(COUNT(*) IS NULL,'0',COUNT(*)) AS COUNTDispense FROM dispense WHERE pres_id = '" & psPresID & "'"
            Case 1
                SQL = "SELECT IF(COUNT(*) IS NULL,0,COUNT(*)) AS COUNTDispense FROM dispense WHERE pres_id = '" & psPresID & "'"
        End Select

        Return SQL
    End Function
#Region "Print"
    ''' <summary>
    ''' Lists the print history of a registration, one row per matched print_report entry. Each row
    ''' holds the report type, the print time and the staff name in msLang, with the highest
    ''' printRpt_count first.
    ''' </summary>
    Public Function fetchPrint(ByVal psRegID As String) As String
        SQL = "SELECT "
        SQL += "printRpt.rptType_id, "
        SQL += "printRpt_dt, "
        SQL += "printRpt_staff_" & msLang & " AS printRpt_staff "

        SQL += "FROM "
        SQL += "report_type AS rptType "
        SQL += "LEFT JOIN print_report AS printRpt ON rptType.rptType_id = printRpt.rptType_id "
        SQL += "WHERE reg_id = '" & psRegID & "' "
        SQL += "ORDER BY printRpt_count DESC"

        Return SQL
    End Function
    ''' <summary>
    ''' Returns the highest print count so far for one report type and registration as MAXCount. If
    ''' there was no earlier print, the row holds NULL. psRptTypeID is spliced unquoted as a number.
    ''' </summary>
    Function fetchMaxRptCount(ByVal psRptTypeID As String, ByVal psRegID As String) As String
        SQL = "SELECT MAX(printRpt_count) AS MAXCount FROM print_report WHERE "
        SQL += "rptType_id = " & psRptTypeID & " AND reg_id = '" & psRegID & "'"
        Return SQL
    End Function
    ''' <summary>
    ''' Inserts one print record, storing the staff name in all three languages. create_by and
    ''' update_by take the name matching msLang: "sc" picks psStaff_sc, "en" picks psStaff_en, and
    ''' any other value, including "tc", picks psStaff_tc.
    ''' </summary>
    Function insertPrintReport(ByVal psRptTypeID As String, ByVal psRegID As String, ByVal psCount As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String) As String
        SQL = "INSERT INTO print_report ("
        SQL += "rptType_id, reg_id, printRpt_count, printRpt_staff_tc, printRpt_staff_sc, printRpt_staff_en, printRpt_dt, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        ' Every value is written as a quoted string, even the type id, count and location.
        SQL += "'" & psRptTypeID & "', "
        SQL += "'" & psRegID & "', "
        SQL += "'" & psCount & "', "
        SQL += "'" & psStaff_tc & "', "
        SQL += "'" & psStaff_sc & "', "
        SQL += "'" & psStaff_en & "', "
        SQL += "NOW(), "
        SQL += "'" & sLocationID & "', "

        Select Case msLang
            Case "sc"
                SQL += "'" & psStaff_sc & "', "
            Case "en"
                SQL += "'" & psStaff_en & "', "
            Case Else
                SQL += "'" & psStaff_tc & "', "
        End Select

        SQL += "NOW(), "

        Select Case msLang
            Case "sc"
                SQL += "'" & psStaff_sc & "', "
            Case "en"
                SQL += "'" & psStaff_en & "', "
            Case Else
                SQL += "'" & psStaff_tc & "', "
        End Select

        SQL += "NOW()"

        SQL += ")"


        Return SQL
    End Function
#End Region

    ''' <summary>
    ''' Returns the active payment groups of the current location with their names in all three
    ''' languages, whatever msLang is.
    ''' </summary>
    Public Function GetPaymentGrp() As String
        SQL = "SELECT pg.payGrp_id,"
        SQL += " pg.payGrp_order, "
        SQL += " pg.payGrp_item_name_tc AS payGrp_item_name_tc, "
        SQL += " pg.payGrp_item_name_sc AS payGrp_item_name_sc, "
        SQL += " pg.payGrp_item_name_en AS payGrp_item_name_en "
        SQL += " FROM payment_group pg "
        ' sLocationID is quoted inside the format string, so location 2 gives location_id='2'.
        SQL += String.Format("WHERE payGrp_status = true AND location_id='{0}'", sLocationID)

        Return SQL
    End Function

End Class
