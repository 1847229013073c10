Partial Public Class clsSQL

    ''' <summary>
    ''' Builds, but does not run, an INSERT for one staff row. Like every builder here, it assigns
    ''' the class-level SQL string and returns it, so each call overwrites the text of the previous
    ''' one. The staff id comes from psStaffID rather than from the row. Every other value is read
    ''' from the row, trimmed, passed through SqlText and quoted. The 29 columns listed and the 29
    ''' values appended must stay in the same order, so a column added to one list needs a value at
    ''' the same position in the other.
    ''' </summary>
    Public Function InsertStaff(ByVal pdr As DataRow, ByVal psStaffID As String, ByVal psStaff As String, ByVal psEncryptKey As String) As String
        SQL = "INSERT INTO staff ("
        SQL += "staff_id, staffGrp_id, staff_name_tc, staff_name_sc, staff_name_en,"
        SQL += "branch_id, room_id,"
        SQL += "id_number,id_type,duty_code,duty_name,duty_grade_code,duty_grade_name,birthday,staff_class,staff_education_level,"
        SQL += "staff_login_name, staff_login_pw, staff_quest, staff_answer, "
        SQL += "staff_cmp_qualification, staff_cmp_code, staff_salary, staff_status, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & SqlText(psStaffID) & "', "
        SQL += "'" & SqlText(pdr("staffGrp_id").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("staff_name_tc").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("staff_name_sc").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("staff_name_en").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("branch_id").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("room_id").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("id_number").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("id_type").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("duty_code").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("duty_name").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("duty_grade_code").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("duty_grade_name").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("birthday").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("staff_class").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("staff_education_level").ToString.Trim) & "', "
        ' The four credential columns are stored through MySQL AES_ENCRYPT with psEncryptKey, so
        ' reading them back needs AES_DECRYPT with the same key. The key is quoted as given,
        ' without going through SqlText.
        SQL += "AES_ENCRYPT('" & SqlText(pdr("staff_login_name").ToString.Trim) & "','" & psEncryptKey & "'), "
        SQL += "AES_ENCRYPT('" & SqlText(pdr("staff_login_pw").ToString.Trim) & "','" & psEncryptKey & "'), "
        SQL += "AES_ENCRYPT('" & SqlText(pdr("staff_quest").ToString.Trim) & "','" & psEncryptKey & "'), "
        SQL += "AES_ENCRYPT('" & SqlText(pdr("staff_answer").ToString.Trim) & "','" & psEncryptKey & "'), "
        SQL += "'" & SqlText(pdr("staff_cmp_qualification").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("staff_cmp_code").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("staff_salary").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("staff_status").ToString.Trim) & "', "
        ' location_id comes from the class-level sLocationID, not from the row. The create and
        ' update columns both record psStaff and the server time from NOW().
        SQL += "'" & sLocationID & "', "
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW(), "
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every editable staff column from the row and matches the
    ''' record by the row's staff_id. staff_login_pw is not among the columns set here, so saving a
    ''' staff member leaves the password as it was; only updatePSW changes it. create_by and
    ''' create_dt also keep their inserted values.
    ''' </summary>
    Public Function UpdateStaff(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psEncryptKey As String)
        SQL = "UPDATE staff SET "
        SQL += "id_type = '" & SqlText(pdr("id_type").ToString.Trim) & "', "
        SQL += "id_number = '" & SqlText(pdr("id_number").ToString.Trim) & "', "
        SQL += "duty_code = '" & SqlText(pdr("duty_code").ToString.Trim) & "', "
        SQL += "duty_name = '" & SqlText(pdr("duty_name").ToString.Trim) & "', "
        SQL += "duty_grade_code = '" & SqlText(pdr("duty_grade_code").ToString.Trim) & "', "
        SQL += "duty_grade_name = '" & SqlText(pdr("duty_grade_name").ToString.Trim) & "', "
        SQL += "staff_class = '" & SqlText(pdr("staff_class").ToString.Trim) & "', "
        SQL += "staff_education_level = '" & SqlText(pdr("staff_education_level").ToString.Trim) & "', "
        SQL += "birthday = '" & SqlText(pdr("birthday").ToString.Trim) & "', "
        SQL += "staffGrp_id = '" & SqlText(pdr("staffGrp_id").ToString.Trim) & "', "
        SQL += "branch_id = '" & SqlText(pdr("branch_id").ToString.Trim) & "', "
        SQL += "room_id = '" & SqlText(pdr("room_id").ToString.Trim) & "', "
        SQL += "staff_name_tc = '" & SqlText(pdr("staff_name_tc").ToString.Trim) & "', "
        SQL += "staff_name_sc = '" & SqlText(pdr("staff_name_sc").ToString.Trim) & "', "
        SQL += "staff_name_en = '" & SqlText(pdr("staff_name_en").ToString.Trim) & "', "
        ' Re-encrypts the login name, question and answer with psEncryptKey on every save. The key
        ' must be the one used by InsertStaff, or later decryption of these columns will not
        ' return the stored text.
        SQL += "staff_login_name = AES_ENCRYPT('" & SqlText(pdr("staff_login_name").ToString.Trim) & "','" & psEncryptKey & "'), "
        SQL += "staff_quest = AES_ENCRYPT('" & SqlText(pdr("staff_quest").ToString.Trim) & "','" & psEncryptKey & "'), "
        SQL += "staff_answer = AES_ENCRYPT('" & SqlText(pdr("staff_answer").ToString.Trim) & "','" & psEncryptKey & "'), "
        SQL += "staff_cmp_qualification = '" & SqlText(pdr("staff_cmp_qualification").ToString.Trim) & "', "
        SQL += "staff_cmp_code = '" & SqlText(pdr("staff_cmp_code").ToString.Trim) & "', "
        SQL += "staff_salary = '" & SqlText(pdr("staff_salary").ToString.Trim) & "', "
        SQL += "staff_status = '" & SqlText(pdr("staff_status").ToString.Trim) & "', "
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & SqlText(psStaff) & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE staff_id = '" & SqlText(pdr("staff_id").ToString.Trim) & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Lists every room whose location_id equals the class-level sLocationID.
    ''' </summary>
    Public Function fetchRoom() As String
        Return String.Format("Select * From room where location_id='{0}'", sLocationID)
    End Function

    ''' <summary>
    ''' Sets only the encrypted password, location and audit columns for the staff_id in the row,
    ''' leaving all other staff columns untouched.
    ''' </summary>
    Public Function updatePSW(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psEncryptKey As String) As String
        SQL = "Update staff SET "
        SQL += "staff_login_pw = AES_ENCRYPT('" & SqlText(pdr("staff_login_pw").ToString.Trim) & "','" & psEncryptKey & "'), "
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & SqlText(psStaff) & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE staff_id = '" & SqlText(pdr("staff_id").ToString.Trim) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Values are concatenated without SqlText. piOrder is written unquoted as a number; the other
    ''' values go inside quotes.
    ''' </summary>
    Public Function insertCmpOrder(ByVal psStaff_id As String, ByVal piOrder As Integer, ByVal psLocation_id As String, ByVal psStaff As String) As String
        SQL = "INSERT INTO cmp_order"
        SQL += " (staff_id, cmp_order, location_id, create_by, create_dt, update_by, update_dt)"
        SQL += " VALUES ('" & psStaff_id & "', " & piOrder & ", '" & psLocation_id & "',"
        SQL += " '" & psStaff & "', NOW(), '" & psStaff & "', NOW())"

        Return SQL
    End Function

    ''' <summary>
    ''' Changes the order value for one staff member at one location. The WHERE needs both staff_id
    ''' and location_id to match, so rows for the same staff member at other locations keep their
    ''' order.
    ''' </summary>
    Public Function updateCmpOrder(ByVal psStaff_id As String, ByVal piOrder As Integer, ByVal psLocation_id As String, ByVal psStaff As String) As String
        SQL = "UPDATE cmp_order SET"
        SQL += " cmp_order = " & piOrder & ","
        SQL += " update_by = '" & psStaff & "',"
        SQL += " update_dt = NOW()"
        SQL += " WHERE staff_id = '" & psStaff_id & "'"
        SQL += " AND location_id = " & psLocation_id
        Return SQL
    End Function

    ''' <summary>
    ''' Removes all personal_setting rows for the staff id, whatever their location.
    ''' </summary>
    Public Function deletePersonalSetting(ByVal psStaffID As String) As String
        SQL = "DELETE FROM personal_setting WHERE staff_id = '" & psStaffID & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Builds a schedule row for a staff member at the current location. Both location columns take
    ''' sLocationID, cmpSchedule_all and cmpSchedule_status are set to '1', and the window runs from
    ''' the client's current time to the same time one day later.
    ''' </summary>
    Public Function insertCMPSchedule(ByVal psStaffID As String, ByVal psStaff As String) As String
        SQL = "INSERT INTO cmp_schedule ("
        SQL += "staff_id, cmpSchedule_location_id, cmpSchedule_all, "
        SQL += "cmpSchedule_start_time, cmpSchedule_end_time, cmpSchedule_status, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & psStaffID & "', "
        SQL += "'" & sLocationID & "', "
        SQL += "'1', "
        ' Start and end are formatted on the client as yyyy/MM/dd HH:mm:ss, while create_dt and
        ' update_dt use the server's NOW(), so the two clocks can disagree.
        SQL += "'" & Now.ToString("yyyy/MM/dd HH:mm:ss") & "', "
        SQL += "'" & Now.AddDays(1).ToString("yyyy/MM/dd HH:mm:ss") & "', "
        SQL += "'1', "
        SQL += "'" & sLocationID & "', "
        SQL += "'" & psStaff & "', "
        SQL += "NOW(), "
        SQL += "'" & psStaff & "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Selects every column of the registration row whose reg_id equals regID.
    ''' </summary>
    Public Function ChkRegistrationStatus(ByVal regID As String) As String
        SQL = "SELECT * FROM registration where reg_id = '" & regID & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Copies the three name values and the code into the registration row and links it through
    ''' staff_id. Only the row with the given reg_id changes, and values are quoted as given,
    ''' without SqlText.
    ''' </summary>
    Public Function UpdateRegStaffID(ByVal regID As String, ByVal psStaffID As String, _
                                     ByVal psStaffName_tc As String, _
                                     ByVal psStaffName_sc As String, _
                                     ByVal psStaffName_en As String, _
                                     ByVal psCMPCode As String) As String
        SQL = "UPDATE registration SET "
        SQL += " reg_cmp_name_tc='" & psStaffName_tc & "', "
        SQL += " reg_cmp_name_sc='" & psStaffName_sc & "', "
        SQL += " reg_cmp_name_en='" & psStaffName_en & "', "
        SQL += " reg_cmp_code='" & psCMPCode & "', "
        SQL += " staff_id='" & psStaffID & "' "
        SQL += " WHERE (reg_id='" & regID & "')"
        Return SQL
    End Function

    ''' <summary>
    ''' Selects every massage row whose consult_id equals psConsultNo.
    ''' </summary>
    Public Function GetMassageRemark(ByVal psConsultNo As String) As String
        SQL = "SELECT * FROM `massage` WHERE consult_id = '" & psConsultNo & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' With an empty sWhere every acupoint method is returned; otherwise only rows whose
    ''' acupMethod_chi_name equals sWhere. Both forms are ordered by acupMethod_order.
    ''' </summary>
    Public Function RefreshAcupMethod(Optional ByVal sWhere As String = "") As String

        If sWhere.ToString.Length = 0 Then
            SQL = "SELECT * FROM `acupoint_method` ORDER BY acupMethod_order"
        Else
            SQL = "SELECT * FROM `acupoint_method` WHERE acupMethod_chi_name = '" & SqlText(sWhere) & "' ORDER BY acupMethod_order"
        End If

        Return SQL
    End Function

    ''' <summary>
    ''' Same pattern for acupoint_position, filtered on acupPos_chi_name and ordered by
    ''' acupPos_order.
    ''' </summary>
    Public Function RefreshAcupPosition(Optional ByVal sWhere As String = "") As String

        If sWhere.ToString.Length = 0 Then
            SQL = "SELECT * FROM `acupoint_position` ORDER BY acupPos_order"
        Else
            SQL = "SELECT * FROM `acupoint_position` WHERE acupPos_chi_name = '" & SqlText(sWhere) & "' ORDER BY acupPos_order"
        End If

        Return SQL
    End Function

    ''' <summary>
    ''' Returns every body-status record of one patient with an explicit column list. There is no
    ''' ORDER BY, so row order is left to the database.
    ''' </summary>
    Public Function RefreshPatBodyStatus(ByVal psPatNo As String) As String
        SQL = " SELECT"
        SQL = SQL & " patStat_id,"
        SQL = SQL & " pat_id,"
        SQL = SQL & " patStat_create_dt,"
        SQL = SQL & " patStat_tall,"
        SQL = SQL & " patStat_weight,"
        SQL = SQL & " patStat_upper_blood_pressure,"
        SQL = SQL & " patStat_lower_blood_pressure,"
        SQL = SQL & " patStat_breath,"
        SQL = SQL & " patStat_pulsation,"
        SQL = SQL & " create_by,"
        SQL = SQL & " create_dt,"
        SQL = SQL & " update_by,"
        SQL = SQL & " update_dt"
        SQL = SQL & " FROM `patient_body_status`"
        SQL = SQL & " WHERE pat_id = '" & psPatNo & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Builds an INSERT that adds a new body-status record from the first row of the table; any
    ''' further rows are ignored. When the table has no rows, SQL is not assigned here, so the
    ''' method returns whatever text the previous builder call left in SQL.
    ''' </summary>
    Public Function UpdatePatBodyStatus(ByVal pdtNewPatBodyStat As DataTable) As String
        If pdtNewPatBodyStat.Rows.Count > 0 Then
            With pdtNewPatBodyStat.Rows(0)
                SQL = "INSERT INTO `patient_body_status` "
                SQL &= " (`pat_id`, `patStat_create_dt`, `patStat_tall`, `patStat_weight`, "
                SQL &= " `patStat_upper_blood_pressure`, `patStat_lower_blood_pressure`, "
                SQL &= " `patStat_breath`, `patStat_pulsation`, "
                SQL &= " `create_by`, `create_dt`, `update_by`, `update_dt`) "
                SQL &= " VALUES "
                ' Values are concatenated as they stand inside quotes. The three date columns go
                ' through CDate and are formatted as yyyy/MM/dd HH:mm:ss, so each must hold a
                ' value CDate accepts; a DBNull there raises an exception.
                SQL &= " ('" _
                    & .Item("pat_id") _
                    & "', '" & CDate(.Item("patStat_create_dt")).ToString("yyyy/MM/dd HH:mm:ss") _
                    & "', '" & .Item("patStat_tall") _
                    & "', '" & .Item("patStat_weight") _
                    & "', "
                SQL &= " '" & .Item("patStat_upper_blood_pressure") _
                    & "', '" & .Item("patStat_lower_blood_pressure") _
                    & "', "
                SQL &= " '" & .Item("patStat_breath") _
                    & "', '" & .Item("patStat_pulsation") _
                    & "', "
                SQL &= " '" & .Item("create_by") _
                    & "', '" & CDate(.Item("create_dt")).ToString("yyyy/MM/dd HH:mm:ss") _
                    & "', '" & .Item("update_by") _
                    & "', '" & CDate(.Item("update_dt")).ToString("yyyy/MM/dd HH:mm:ss") & "')"
            End With
        End If

        Return SQL
    End Function

    ''' <summary>
    ''' Returns one staff member's stored words with their three counter columns and an extra
    ''' computed cmpWord_diff.
    ''' </summary>
    Public Function RefreshCommonWord(ByVal psStaffNo As String) As String
        SQL = "SELECT "
        SQL = SQL & " cmpWord_id, "
        SQL = SQL & " staff_id, "
        SQL = SQL & " cmpWord_create_dt, "
        SQL = SQL & " cmpWord_type, "
        SQL = SQL & " cmpWord_content, "
        SQL = SQL & " cmpWord_colA, "
        SQL = SQL & " cmpWord_colB, "
        SQL = SQL & " cmpWord_colC, "
        SQL = SQL & " cmpWord_expired_dt, "
        ' cmpWord_diff is the number of calendar months from the current month to the expiry
        ' month, ignoring days. An expiry three months ahead gives 3, one in the current month
        ' gives 0, and a past expiry gives a negative number.
        SQL = SQL & " PERIOD_DIFF(DATE_FORMAT(cmpWord_expired_dt,'%Y%m'),DATE_FORMAT(now(),'%Y%m')) as cmpWord_diff "
        SQL = SQL & " FROM `cmp_word_frequency`"
        SQL = SQL & " WHERE staff_id = '" & psStaffNo & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Returns all delimiter rows in delimiter_id order.
    ''' </summary>
    Public Function RefreshDelimiter() As String
        SQL = "SELECT * FROM word_delimiter ORDER BY delimiter_id"
        Return SQL
    End Function

    ''' <summary>
    ''' Builds either a new word entry or one of five counter updates, chosen by psAction and
    ''' piCase. An action other than "INSERT" or "UPDATE", or an UPDATE with piCase above 3, leaves
    ''' SQL unassigned, so the previous builder's text is returned.
    ''' </summary>
    Public Function UpdateCommonWords(ByVal psAction As String, ByVal psStaffNo As String, ByVal psID As String, ByVal psType As String, ByVal psContent As String, ByVal piCase As Integer) As String
        If psAction = "INSERT" Then
            SQL = "INSERT INTO `cmp_word_frequency` "
            SQL = SQL & " (`staff_id`, `cmpWord_create_dt`, "
            SQL = SQL & " `cmpWord_type`, `cmpWord_content`, "
            SQL = SQL & " `cmpWord_colA`, `cmpWord_colB`, `cmpWord_colC`, `cmpWord_expired_dt`) "
            SQL = SQL & " VALUES "
            SQL = SQL & " ('" & SqlText(psStaffNo) & "', NOW(), "
            SQL = SQL & " '" & SqlText(psType) & "', '" & SqlText(psContent) & "', "
            ' A new entry starts with colA at 1 and colB and colC at 0. It expires three months
            ' from today, written as a yyyy/MM/dd date.
            SQL = SQL & " '1', '0', '0', '" & Format(Now.AddMonths(3), "yyyy/MM/dd") & "') "
        ElseIf psAction = "UPDATE" Then
            ' In every case the target row is chosen by cmpWord_id when psID is non-empty.
            ' Otherwise it is chosen by the combination of type, content and staff_id, which
            ' matches several rows if duplicates exist. piCase 3 increments colA, 2 increments
            ' colA and colB, and 1 increments all three.
            Select Case piCase
                Case 3
                    SQL = " UPDATE `cmp_word_frequency` SET `cmpWord_colA`=`cmpWord_colA`+1 WHERE " & IIf(Not String.IsNullOrEmpty(psID), "cmpWord_id = '" & SqlText(psID) & "'", "`cmpWord_type`= '" & SqlText(psType) & "' AND `cmpWord_content`= '" & SqlText(psContent) & "' AND`staff_id`='" & SqlText(psStaffNo) & "'")
                Case 2
                    SQL = " UPDATE `cmp_word_frequency` SET `cmpWord_colA`=`cmpWord_colA`+1 ,`cmpWord_colB`=`cmpWord_colB`+1 WHERE " & IIf(Not String.IsNullOrEmpty(psID), "cmpWord_id = '" & SqlText(psID) & "'", "`cmpWord_type`= '" & SqlText(psType) & "' AND `cmpWord_content`= '" & SqlText(psContent) & "' AND`staff_id`='" & SqlText(psStaffNo) & "'")
                Case 1
                    SQL = " UPDATE `cmp_word_frequency` SET `cmpWord_colA`=`cmpWord_colA`+1, `cmpWord_colB`=`cmpWord_colb`+1, `cmpWord_colC`=`cmpWord_colC`+1 WHERE " & IIf(Not String.IsNullOrEmpty(psID), "cmpWord_id = '" & SqlText(psID) & "'", "`cmpWord_type`= '" & SqlText(psType) & "' AND `cmpWord_content`= '" & SqlText(psContent) & "' AND`staff_id`='" & SqlText(psStaffNo) & "'")
                ' Case 0 shifts the counters down one place and sets the expiry to one month from
                ' today. MySQL applies single-table SET assignments left to right, so colA reads
                ' colB before colB is overwritten: colA 5, colB 2, colC 1 become colA 3, colB 1,
                ' colC 0. Reordering the assignments changes the result.
                Case 0
                    SQL = " UPDATE `cmp_word_frequency` SET `cmpWord_colA`=`cmpWord_colB`+1, `cmpWord_colB`=`cmpWord_colC`, `cmpWord_colC`=0, `cmpWord_expired_dt`='" & Format(Now.AddMonths(1), "yyyy/MM/dd") & "'  WHERE " & IIf(Not String.IsNullOrEmpty(psID), "cmpWord_id = '" & SqlText(psID) & "'", "`cmpWord_type`= '" & SqlText(psType) & "' AND `cmpWord_content`= '" & SqlText(psContent) & "' AND`staff_id`='" & SqlText(psStaffNo) & "'")
                ' Any negative piCase resets all counters to 0, restamps cmpWord_create_dt with
                ' NOW() and sets a fresh three-month expiry. This is the state of a new entry,
                ' except that colA is 0 rather than 1.
                Case Is < 0
                    SQL = " UPDATE `cmp_word_frequency` SET `cmpWord_create_dt`=NOW(), `cmpWord_colA`=0, `cmpWord_colB`=0, `cmpWord_colC`=0, `cmpWord_expired_dt`='" & Format(Now.AddMonths(3), "yyyy/MM/dd") & "'  WHERE " & IIf(Not String.IsNullOrEmpty(psID), "cmpWord_id = '" & SqlText(psID) & "'", "`cmpWord_type`= '" & SqlText(psType) & "' AND `cmpWord_content`= '" & SqlText(psContent) & "' AND`staff_id`='" & SqlText(psStaffNo) & "'")
            End Select
        End If
        Return SQL
    End Function

    ''' <summary>
    ''' psRemark is a column name used both inside AES_DECRYPT and as the result alias, so the
    ''' column comes back under its own name. CONVERT to char turns the binary decrypted value into
    ''' text. The key must be the one used when the column was encrypted.
    ''' </summary>
    Public Function frmConsultation_GetRemark(ByVal pRegNo As String, ByVal psRemark As String, ByVal psEncryptKey As String) As String
        SQL = "SELECT convert(AES_DECRYPT(" & psRemark & ", '" & psEncryptKey & "'), char) as " & psRemark & " FROM consultation WHERE reg_id = '" & pRegNo & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' psRemark is the whole SET clause, so the caller supplies the complete assignment text. Every
    ''' consultation row with the given reg_id is updated.
    ''' </summary>
    Public Function frmConsultation_UpdateRemark(ByVal pRegNo As String, ByVal psRemark As String) As String
        SQL = "UPDATE consultation SET " & psRemark & " WHERE reg_id =  '" & pRegNo & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' The WHERE clause is the bare column rptType_id, which MySQL evaluates as a truth value, so
    ''' rows whose rptType_id is null or zero are left out.
    ''' </summary>
    Public Function ucConsultation_RefreshRptList()
        SQL = "SELECT * FROM report_type WHERE rptType_id"
        Return SQL
    End Function
End Class
