Partial Public Class clsSQL

    'Multi-Lingual

#Region "frmConsultaion"

    ''' <summary>
    ''' Builds one UPDATE for the patient row keyed by sPatNo. The SET list is assembled in a fixed
    ''' order: blood (optional), G6PD, pregnancy flag, pregnancy count, history, update_by,
    ''' update_dt, then the optional consult counter. Every clause except update_dt ends with a
    ''' comma, so update_dt must stay last among the plain assignments. With bReEdit False the
    ''' statement ends like "update_dt=NOW()  , `pat_consult_count`=`pat_consult_count`+1  WHERE
    ''' (pat_id='P1')".
    ''' </summary>
    Public Function frmConsultation_UpdatePatient(ByVal bReEdit As Boolean, _
                                                  ByVal bG6PD As Boolean, _
                                                  ByVal bPregnant As Boolean, _
                                                  ByVal iPregCount As Integer, _
                                                  ByVal sPatHistory As String, _
                                                  ByVal sPatNo As String, _
                                                  ByVal sStaffName As String, _
                                                  Optional ByVal psPatBlood As String = "") As String

        Dim sCount As String = ""

        ' Only a first save (not a re-edit) bumps pat_consult_count, so re-editing the same
        ' consultation does not count the visit twice. sCount begins with its own comma because it
        ' is appended after update_dt.
        If bReEdit = False Then
            sCount = " , `pat_consult_count`=`pat_consult_count`+1 "
        End If

        SQL = "UPDATE patient SET "


        ' An empty blood value leaves pat_blood untouched rather than blanking it. The clause ends
        ' in a comma, so the next appended clause must begin with an assignment.
        If psPatBlood <> "" Then
            SQL += "pat_blood = '" & SqlText(psPatBlood) & "', "
        End If

        ' The two branches differ only in how the Boolean flags are written: when type is 0, VB
        ' string concatenation turns a Boolean into the text True or False; otherwise IIf turns it
        ' into 0 or 1.
        If type = 0 Then
            ' Medical history has its single quotes doubled by Replace here, not by SqlText.
            SQL &= " pat_g6pd=" & bG6PD & ",pat_pg=" & bPregnant & ", " & _
                             "pat_pg_time = " & iPregCount & ", " & _
                             "pat_med_hist = '" & Replace(sPatHistory, "'", "''") & "', "
        Else
            SQL &= " pat_g6pd=" & IIf(bG6PD = False, 0, 1) & _
            ",pat_pg=" & IIf(bPregnant = False, 0, 1) & ", " & _
            "pat_pg_time = " & iPregCount & ", " & _
            "pat_med_hist = '" & Replace(sPatHistory, "'", "''") & "', "

        End If

        SQL &= " update_by='" & SqlText(sStaffName) & "', " & _
               "update_dt=NOW() " & sCount

        SQL &= " WHERE (pat_id='" & SqlText(sPatNo) & "')"

        Return SQL

    End Function


    ''' <summary>
    ''' A pregnancy record counts as current while pg_end_dt is null, so this returns the patient's
    ''' open pregnancy rows, if any.
    ''' </summary>
    Public Function frmConsultation_GetLastPregnant(ByVal sPatNo As String) As String

        SQL = "SELECT * " & _
                "FROM pregnant " & _
                "WHERE pat_id = '" & SqlText(sPatNo) & "' " & _
                "AND pg_end_dt is null"

        Return SQL

    End Function

    ''' <summary>
    ''' sPatPeriod is placed unquoted, so it must already be numeric text; an empty string leaves a
    ''' bare comma and the statement will not parse. Start, create and update times all come from
    ''' the server's NOW().
    ''' </summary>
    Public Function frmConsultation_InsertPregnant(ByVal sPatNo As String, ByVal sPatPeriod As String, _
                                                    ByVal sStaffName As String) As String


        SQL = "INSERT INTO pregnant (pat_id, pg_start_dt, pg_period, create_by, create_dt, update_by, update_dt) VALUES "
        SQL &= "('" & SqlText(sPatNo) & "', NOW(), " & sPatPeriod & ", '" & SqlText(sStaffName) & "', NOW(), '" & SqlText(sStaffName) & "', NOW())"

        Return SQL
    End Function

    ''' <summary>
    ''' Both branches add one to pat_pg_time. When type is 0, pat_pg is set to -1; otherwise it is
    ''' set to 1.
    ''' </summary>
    Public Function frmConsultation_UpdatePregnant(ByVal sPatNo As String) As String

        If type = 0 Then
            SQL = "UPDATE `patient` SET "
            SQL &= " `pat_pg`= -1, `pat_pg_time` = `pat_pg_time`+ 1"
            SQL &= " WHERE (`pat_id`='" & SqlText(sPatNo) & "')"

        Else
            SQL = "UPDATE patient SET "
            SQL &= " pat_pg = 1, pat_pg_time = pat_pg_time + 1"
            SQL &= " WHERE pat_id='" & SqlText(sPatNo) & "'"
        End If

        Return SQL

    End Function

    ''' <summary>
    ''' Picks the pg_id whose start date equals the patient's latest pg_start_dt. If two records
    ''' share that latest timestamp, both ids are returned.
    ''' </summary>
    Public Function frmConsultation_GetMaxPregnantID(ByVal sPatNo As String) As String
        SQL = "SELECT pg_id " & _
                "FROM pregnant " & _
                "WHERE pat_id = '" & SqlText(sPatNo) & "' AND "
        SQL &= "pg_start_dt IN (SELECT max(pg_start_dt) FROM pregnant WHERE pat_id = '" & SqlText(sPatNo) & "')"

        Return SQL

    End Function

    ''' <summary>
    ''' sEndPeriod chooses the action. "END" closes the pregnancy by stamping pg_end_dt. "PERIOD"
    ''' rewrites pg_period, with sPatPeriod placed unquoted. For any other value SQL is not assigned
    ''' here, and the method returns whatever the shared SQL field already holds. sPregnantID is
    ''' also placed unquoted, so it must be numeric text.
    ''' </summary>
    Public Function frmConsultation_UpdatePregnantDate(ByVal sStaffName As String, _
                                                        ByVal sPregnantID As String, _
                                                        ByVal sPatPeriod As String, ByVal sEndPeriod As String) As String

        If sEndPeriod = "END" Then
            SQL = "UPDATE pregnant SET "
            SQL &= "pg_end_dt = NOW(), "
            SQL &= "update_by = '" & SqlText(sStaffName) & "', "
            SQL &= "update_dt = NOW() "
            SQL &= "WHERE pg_id = " & sPregnantID

        ElseIf sEndPeriod = "PERIOD" Then
            SQL = "UPDATE pregnant SET "
            SQL &= "pg_period = " & sPatPeriod & ", "
            SQL &= "update_by = '" & SqlText(sStaffName) & "', "
            SQL &= "update_dt = NOW() "
            SQL &= "WHERE pg_id = " & sPregnantID
        End If


        Return SQL
    End Function

    ''' <summary>
    ''' Inserts one allergy row per call. The item name is trimmed and its single quotes doubled
    ''' before it is quoted. location_id comes unquoted from the sLocationID field.
    ''' </summary>
    Public Function frmConsultation_InsertAllergyItem(ByVal sPatNo As String, ByVal sItemName As String, _
                                                        ByVal sStaffName As String) As String

        SQL = "INSERT INTO patient_allergy "
        SQL &= " (pat_id, patAllergy_herb, location_id , create_by, create_dt, update_by, update_dt) "
        SQL &= " VALUES "
        SQL &= " ('" & SqlText(sPatNo) & "', '" & Replace(sItemName.Trim, "'", "''") & "', " & sLocationID & " ,'" & SqlText(sStaffName) & "', NOW(),'" & SqlText(sStaffName) & "', NOW())"

        Return SQL

    End Function

    ''' <summary>
    ''' Removes every allergy row of the patient. Calling this first and then the insert once per
    ''' item replaces the whole list.
    ''' </summary>
    Public Function frmConsultation_DeleteAllergyItem(ByVal sPatNo As String) As String
        SQL = "DELETE FROM patient_allergy WHERE pat_id = '" & SqlText(sPatNo) & "'"

        Return SQL
    End Function


    ''' <summary>
    ''' Only the first row of pdvMassage is read, for massage_remark; an empty view makes Item(0)
    ''' throw. The massage id is the consult number plus "-M01", so a consultation gets one fixed
    ''' id, e.g. consult C100 gives C100-M01. Running DeleteMassage for the same consult first
    ''' clears an earlier row with that id. create_dt uses the caller's date, while update_by takes
    ''' the traditional-Chinese staff name and update_dt the server's NOW().
    ''' </summary>
    Public Function InsertMassage(ByVal psConsultNo As String, ByVal psRegNo As String, ByVal psStaffName_tc As String, ByVal psStaffName_sc As String, ByVal psStaffName_en As String, ByVal pdvMassage As DataView, ByVal psCreateBy As String, ByVal pdtCreateDt As Date) As String
        Dim drv As DataRowView = pdvMassage.Item(0)

        SQL = "INSERT INTO `massage` (`massage_id`, `reg_id`, `consult_id`, "
        SQL &= " `massage_cmp_name_tc`, `massage_cmp_name_sc`, `massage_cmp_name_en`,`massage_remark`, `location_id`, "
        SQL &= " `create_by`, `create_dt`, `update_by`, `update_dt`) "
        SQL &= " VALUES "
        SQL &= " ('" & SqlText(psConsultNo) & "-M01', '" & SqlText(psRegNo) & "', '" & SqlText(psConsultNo) & "', "
        SQL &= " '" & SqlText(psStaffName_tc) & "','" & SqlText(psStaffName_sc) & "','" & SqlText(psStaffName_en) & "','" & Replace(drv("massage_remark").ToString(), "'", "''") & "', " & sLocationID & ", "
        SQL &= " '" & SqlText(psCreateBy) & "', '" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "', '" & SqlText(psStaffName_tc) & "', NOW())"

        drv = Nothing

        Return SQL
    End Function

    Public Function DeleteMassage(ByVal psConsultNo As String) As String
        SQL = "DELETE FROM massage WHERE consult_id = '" & SqlText(psConsultNo) & "'"

        Return SQL
    End Function


#Region "ucConsult"

    ''' <summary>
    ''' Builds today's consultation queue for the current location, one row per active registration.
    ''' It joins patient, status and a per-patient count of registrations with regStatus_id &gt;= 5
    ''' and reg_status = 1; that count falls back to 0 through ifnull. Names are decrypted with
    ''' psencrypt_key through AES_DECRYPT.
    ''' </summary>
    Public Function ucConsultation_RefreshList(ByVal sStaffNo As String, _
                                                ByVal sCMPCode As String, _
                                                ByVal sqlExtra As String, _
                                                ByVal iShowAll As Integer, _
                                                ByVal psencrypt_key As String, _
                                                ByVal psStaffGrp_Auth As String) As String

        SQL = "SELECT "
        SQL &= "s.regStatus_name_" & msLang & " AS regStatus_name , "
        SQL &= "r.reg_id as reg_id, "
        SQL &= "p.pat_id as pat_id, "
        ' pat_chi_name tests the name column for msLang, using tc when msLang is en. If that value
        ' is empty it falls back to the English name; otherwise it returns the tc name. Example:
        ' with msLang sc and an empty sc name, the result is the en name.
        SQL &= "if(convert(AES_DECRYPT(p.pat_name_" & IIf(msLang = "en", "tc", msLang) & ", '" & psencrypt_key & "'), char) = '', " & _
                  "convert(AES_DECRYPT(p.pat_name_en, '" & psencrypt_key & "'), char), convert(AES_DECRYPT(p.pat_name_tc, '" & psencrypt_key & "'), char) ) as pat_chi_name, "
        SQL &= "if(convert(AES_DECRYPT(p.pat_name_en, '" & psencrypt_key & "'), char) = '', " & _
                  "convert(AES_DECRYPT(p.pat_name_tc, '" & psencrypt_key & "'), char), convert(AES_DECRYPT(p.pat_name_en, '" & psencrypt_key & "'), char) ) as pat_eng_name, "
        SQL &= "r.reg_consult_order, "
        SQL &= "r.reg_cmp_code as reg_cmp_code, "
        SQL &= "r.reg_cmp_name_" & msLang & " as reg_cmp_name, "
        SQL &= " ifnull(rc.pat_consult_count, 0) AS pat_consult_count, "
        SQL &= "p.pat_sex, "
        ' Formats the time as start and then arrival, e.g. "09:30(09:42)". The result is null when
        ' either time is null, because concat returns null on any null input.
        SQL &= "concat(Date_Format(r.reg_start_time, '%H:%i'), '(', Date_Format(r.reg_arrive_time, '%H:%i'), ')') as reg_arrive_time "

        SQL &= " FROM ((registration r LEFT JOIN patient p ON p.pat_id = r.pat_id)"
        SQL &= " LEFT JOIN reg_status s ON r.regStatus_id = s.regStatus_id)"
        SQL &= " LEFT JOIN (select pat_id, count(pat_id) as pat_consult_count from registration where regStatus_id >= 5 AND reg_status = 1 GROUP BY pat_id) AS rc ON r.pat_id = rc.pat_id "
        SQL &= " WHERE r.reg_status = true AND"
        SQL &= " r.reg_cmp_name_" & msLang & " IS NOT NULL AND"

        ' psStaffGrp_Auth is a String compared to 0, so VB converts it for the comparison. "0"
        ' limits the list to unassigned registrations (staff_id = ''). Otherwise the staff filter
        ' applies only when iShowAll is 0 and a CMP code is given.
        If psStaffGrp_Auth = 0 Then
            SQL &= " r.staff_id = '' AND"
        Else
            If iShowAll = 0 AndAlso sCMPCode <> "" Then
                SQL &= " r.staff_id = '" & SqlText(sStaffNo) & "' AND"
            End If
        End If

        SQL &= " r.reg_location_id = " & sLocationID & " AND"
        ' The date is taken from the client clock, not the database server.
        SQL &= " date(r.reg_start_time)='" & Format(Now, "yyyy/MM/dd") & "'"

        ' sqlExtra follows the date condition directly, so it must be empty or start with " AND
        ' ...", and it must come before ORDER BY.
        SQL &= sqlExtra

        SQL &= " ORDER BY s.regStatus_order, r.reg_consult_order, r.reg_id"

        Return SQL

    End Function

    ''' <summary>
    ''' Returns the highest tempStatus_id for each distinct non-zero regStatus_id recorded for this
    ''' registration, one row per status.
    ''' </summary>
    Public Function ucConsultation_GetTempStatus(ByVal sRegNo As String) As String

        SQL = "SELECT  MAX(tempStatus_id) as max_tempStatus_id, reg_id, regStatus_id "
        SQL &= " FROM temp_status WHERE reg_id = '" & SqlText(sRegNo) & "' AND regStatus_id <> 0 GROUP BY reg_id, regStatus_id"

        Return SQL
    End Function

    ''' <summary>
    ''' Moves the registration to status 4; the value is written as the quoted literal '4'.
    ''' </summary>
    Public Function ucConsultation_UpdateStatus(ByVal sRegNo As String, ByVal sStaffName As String) As String

        SQL = "UPDATE `registration` SET "
        SQL &= " `regStatus_id`='4', update_by = '" & SqlText(sStaffName) & "', update_dt = now() "
        SQL &= " WHERE (`reg_id`='" & SqlText(sRegNo) & "')"

        Return SQL

    End Function

    ''' <summary>
    ''' Adds a temp_status row. GetTempStatus reads these rows back grouped by status.
    ''' </summary>
    Public Function ucConsultation_InsertStatus(ByVal sRegNo As String, _
                                                ByVal iStatusID As Integer) As String

        SQL = "INSERT INTO temp_status (reg_id, regStatus_id) VALUES "
        SQL &= "('" & SqlText(sRegNo) & "'," & iStatusID & ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Without a CMP code, only the status and audit fields change. With a code, sStaffName is also
    ''' written to reg_cmp_name for the current msLang only, and reg_cmp_code is set. The other
    ''' language name columns and staff_id stay as they were.
    ''' </summary>
    Public Function frmConsultation_RollBackStatus(ByVal sRegNo As String, ByVal iStatusID As Integer, ByVal sStaffName As String, Optional ByVal sCMPCode As String = "") As String

        '-------------------------------ROLLBACK STATUS-----------------------------------
        If sCMPCode = "" Then
            SQL = "UPDATE `registration` SET "
            SQL &= " `regStatus_id`=" & iStatusID & ", update_by = '" & SqlText(sStaffName) & "', update_dt = now() "
            SQL &= " WHERE (`reg_id`='" & SqlText(sRegNo) & "')"
        Else
            '-------------------------------UDPATE CMP, STATUS-----------------------------------
            SQL = "UPDATE `registration` SET "
            SQL &= " `reg_cmp_name_" & msLang & "` = " & " '" & SqlText(sStaffName) & "', `reg_cmp_code` = '" & SqlText(sCMPCode) & "', "
            SQL &= " `regStatus_id`=" & iStatusID & ", update_by = '" & SqlText(sStaffName) & "', update_dt = now() "
            SQL &= " WHERE (`reg_id`='" & SqlText(sRegNo) & "')"

        End If

        Return SQL

    End Function

    ''' <summary>
    ''' Unlike the rollback above, assigning a CMP here writes the name columns for all three
    ''' languages plus reg_cmp_code and staff_id together. update_by always takes the
    ''' traditional-Chinese name.
    ''' </summary>
    Public Function frmConsultation_UpdateStatus(ByVal sRegNo As String, ByVal iStatusID As Integer, ByVal sStaffName_tc As String, ByVal sStaffName_sc As String, ByVal sStaffName_en As String, Optional ByVal sCMPCode As String = "", Optional ByVal sStaff_no As String = "") As String

        '-------------------------------UDPATE STATUS ONLY-----------------------------------
        If sCMPCode = "" Then
            SQL = "UPDATE `registration` SET "
            SQL &= " `regStatus_id`=" & iStatusID & " , update_by = '" & SqlText(sStaffName_tc) & "', update_dt = now() "
            SQL &= " WHERE (`reg_id`='" & SqlText(sRegNo) & "')"
        Else
            '-------------------------------UDPATE CMP, STATUS-----------------------------------
            SQL = "UPDATE `registration` SET "
            SQL &= " `reg_cmp_name_tc` = " & " '" & SqlText(sStaffName_tc) & "',`reg_cmp_name_sc` = " & " '" & SqlText(sStaffName_sc) & "',`reg_cmp_name_en` = " & " '" & SqlText(sStaffName_en) & "', `reg_cmp_code` = '" & SqlText(sCMPCode) & "', `staff_id` =  '" & SqlText(sStaff_no) & "' ,"
            SQL &= " `regStatus_id`=" & iStatusID & " , update_by = '" & SqlText(sStaffName_tc) & "', update_dt = now() "
            SQL &= " WHERE (`reg_id`='" & SqlText(sRegNo) & "')"

        End If

        Return SQL
    End Function

#End Region

    ''' <summary>
    ''' count_id is 0 when no consultation exists yet for the registration, and positive otherwise.
    ''' </summary>
    Public Function frmConsultation_CheckPK(ByVal sRegNo As String) As String


        SQL = "SELECT COUNT(*) as count_id FROM consultation WHERE reg_id = '" & SqlText(sRegNo) & "'"


        Return SQL
    End Function

    Public Function frmConsultation_GetReEditPK(ByVal sRegNo As String) As String

        SQL = "SELECT consult_id FROM consultation WHERE reg_id = '" & SqlText(sRegNo) & "'"


        Return SQL
    End Function


    ''' <summary>
    ''' Returns this staff member's per-herb usage counters.
    ''' </summary>
    Public Function frmConsultation_GetCMPItemFreq(ByVal sStaffNo As String) As String

        SQL = "SELECT * FROM cmp_herb_frequency where staff_id = '" & SqlText(sStaffNo) & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Each use subtracts one, so the stored count grows more negative the more often a herb is
    ''' used. Example: a new row starts at -1, and two later updates leave -3. If no row exists for
    ''' the pair, nothing changes, which is why the insert exists.
    ''' </summary>
    Public Function frmConsultation_UpdateCMPItemFreq(ByVal sStaffNo As String, ByVal sItemNo As String) As String

        '-------------------------------UPDATE FREQ-----------------------------------
        SQL = "UPDATE `cmp_herb_frequency` SET "
        SQL &= " `cmpHerbFreq_count`=" & "`cmpHerbFreq_count` - 1 "
        SQL &= " WHERE (`staff_id`='" & SqlText(sStaffNo) & "'"
        SQL &= " AND `herb_id`='" & SqlText(sItemNo) & "')"

        Return SQL

    End Function

    ''' <summary>
    ''' There is no column list, so the three values fill the table's columns in declared order:
    ''' staff, herb, then the starting count of -1.
    ''' </summary>
    Public Function frmConsultation_InsertCMPItemFreq(ByVal sStaffNo As String, ByVal sItemNo As String) As String

        '-------------------------------INSERT FREQ-----------------------------------
        SQL = "INSERT INTO `cmp_herb_frequency` VALUES "
        SQL &= " ('" & SqlText(sStaffNo) & "', '" & SqlText(sItemNo) & "', -1)"


        Return SQL

    End Function

    ''' <summary>
    ''' Writes one linking row holding the patient, registration and consultation ids. update_dt is
    ''' the consultation date formatted yyyy/MM/dd HH:mm:ss. The return type is not declared, so the
    ''' function is typed as Object.
    ''' </summary>
    Public Function frmConsultation_InsertCentralize(ByVal psConsultNo As String, ByVal psPatNo As String, ByVal psRegNo As String, ByVal psStaffNo As String, ByVal sStaffName As String, ByVal sCMPCode As String, ByVal pdvConsult As DataView, ByVal pdtConsultDt As Date, ByVal psCreateBy As String, ByVal pdtCreateDt As Date, Optional ByVal psencrypt_key As String = "", Optional ByVal psReDiagnosis As String = "", Optional ByVal psReDispStaffNo As String = "")

        SQL = "INSERT INTO telsato_clinic_centralize (pat_id,reg_id,consult_id,update_dt) VALUES "
        SQL &= "('" & SqlText(psPatNo) & "', "
        SQL &= "'" & SqlText(psRegNo) & "', "
        SQL &= "'" & SqlText(psConsultNo) & "', "
        SQL &= "'" & Format(pdtConsultDt, "yyyy/MM/dd HH:mm:ss") & "')"

        Return SQL
    End Function


#End Region

End Class
