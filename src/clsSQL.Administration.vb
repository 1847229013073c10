Partial Public Class clsSQL



    ''' <summary>
    ''' Builds an UPDATE for one location from a DataRow holding location_name, status and
    ''' location_id. The text is stored in the shared SQL field and also returned, so the next
    ''' builder call on this object overwrites it.
    ''' </summary>
    Public Function updateLocation(ByVal pdr As DataRow) As String

        SQL = "UPDATE location SET "
        SQL += "location_name = '" & SqlText(pdr.Item("location_name").ToString.Trim) & "', "
        ' The status cell holds a display label in the current language (msLang). Only an exact
        ' match with that language's active label stores 1, and anything else stores 0. With
        ' msLang "en" and status "Activated", the clause reads "location_status = 1 ".
        Select Case msLang
            Case "tc"
                SQL += "location_status = " & IIf(pdr.Item("status").ToString.Trim = "啟用", 1, 0) & " "
            Case "sc"
                SQL += "location_status = " & IIf(pdr.Item("status").ToString.Trim = "启用", 1, 0) & " "
            Case "en"
                SQL += "location_status = " & IIf(pdr.Item("status").ToString.Trim = "Activated", 1, 0) & " "
            ' Any language code other than tc, sc or en is compared with the tc label.
            Case Else
                SQL += "location_status = " & IIf(pdr.Item("status").ToString.Trim = "啟用", 1, 0) & " "
        End Select
        ' location_id is appended without quotes, so the row must hold a numeric id.
        SQL += "WHERE location_id = " & pdr.Item("location_id").ToString.Trim

        Return SQL

    End Function

    ''' <summary>
    ''' psAction and psStaff are placed inside quotes as given, with no quote doubling. The backup
    ''' time comes from the database clock through NOW().
    ''' </summary>
    Public Function insertDatabaseBackup(ByVal psAction As String, ByVal psStaff As String) As String

        SQL = "INSERT INTO database_backup ("
        SQL += "dbBackup_action, dbBackup_by, dbBackup_dt) VALUES ("
        SQL += "'" & psAction & "', "
        SQL += "'" & psStaff & "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Sorting is newest first, so the first row of the result is the latest backup time.
    ''' </summary>
    Public Function fetchDatabaseBackup() As String

        SQL = "SELECT dbBackup_dt FROM database_backup "
        SQL += "ORDER BY dbBackup_dt DESC "

        Return SQL

    End Function

    ''' <summary>
    ''' Returns the staff order for one location in two halves joined by UNION: staff with a
    ''' positive cmp_order, and staff with cmp_order 0 who are also active (staff_status = 1). The
    ''' name column follows msLang, so msLang "en" selects staff_name_en. psLocationId is inserted
    ''' unquoted.
    ''' </summary>
    Public Function fetchCmpOrder(ByVal psLocationId As String) As String

        SQL = "SELECT * FROM"
        SQL += " (SELECT co.staff_id, co.cmp_order, s.staff_name_" & msLang & " AS staff_name, s.staff_cmp_code"
        SQL += " FROM cmp_order AS co LEFT JOIN staff AS s ON co.staff_id = s.staff_id"
        SQL += " WHERE co.location_id = " & psLocationId
        SQL += " AND co.cmp_order > 0"
        SQL += " ORDER BY co.cmp_order, co.staff_id"
        SQL += ") AS partA"
        SQL += " UNION"
        SQL += " (SELECT co.staff_id, co.cmp_order, s.staff_name_" & msLang & " AS staff_name, s.staff_cmp_code"
        SQL += " FROM cmp_order AS co LEFT JOIN staff AS s ON co.staff_id = s.staff_id"
        SQL += " WHERE co.location_id = " & psLocationId
        ' Zero-order staff appear only if active. Staff with a positive order appear in the first
        ' half whatever their status.
        SQL += " AND co.cmp_order = 0"
        SQL += " AND s.staff_status = 1)"

        Return SQL

    End Function

    ''' <summary>
    ''' psFrom is used as the table name. For example ("R1", "payment") counts payment rows with
    ''' reg_id 'R1', and a count above zero means that registration already has a row there.
    ''' </summary>
    Public Function chkRegID(ByVal psRegID As String, ByVal psFrom As String)

        SQL = "SELECT COUNT(*) as NoOfRecord FROM " & psFrom & " WHERE reg_id = '" & psRegID & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Picks the id column by table: consult_id for "consultation" and pay_id for "payment". Any
    ''' other psFrom leaves SQL as the previous builder call left it, and that text is returned.
    ''' </summary>
    Public Function getConsPayID(ByVal psRegID As String, ByVal psFrom As String)

        Select Case psFrom
            Case "consultation"
                SQL = "SELECT consult_id FROM " & psFrom & " WHERE reg_id = '" & psRegID & "'"
            Case "payment"
                SQL = "SELECT pay_id FROM " & psFrom & " WHERE reg_id = '" & psRegID & "'"
        End Select

        Return SQL
    End Function

    ''' <summary>
    ''' Lists active herbs whose stock at the dispensing location (sDispLocationID) is below
    ''' herb_min_stk. The WHERE tests current_stock columns, so herbs with no stock row at that
    ''' location drop out despite the LEFT JOIN. For example, min 50 with stock 30 is listed, while
    ''' stock 50 is not.
    ''' </summary>
    Public Function fetchStock() As String

        SQL = "SELECT * FROM herb AS h "
        SQL += "LEFT JOIN current_stock AS c ON h.herb_id = c.herb_id "
        SQL += "WHERE c.currentStk_herb_stk < h.herb_min_stk AND "
        SQL += "h.herb_status = 1 AND "
        SQL += "c.location_id = " & sDispLocationID & " "
        SQL += "ORDER BY h.herb_id"

        Return SQL

    End Function

    ''' <summary>
    ''' Reads the general_setting row named payment_dispense, whose value the caller interprets.
    ''' </summary>
    Public Function getPayDispSetting() As String

        SQL = " SELECT * FROM general_setting WHERE genSet_name = 'payment_dispense'"

        Return SQL

    End Function

    ''' <summary>
    ''' Returns lab results for one patient and one consultation, ordered by patLabResult_id. The
    ''' six language columns are selected again under their own names after *, so each appears twice
    ''' in the result.
    ''' </summary>
    Public Function fetchPatLabResult(ByVal psPatID As String, ByVal psConsultID As String) As String

        SQL = "SELECT *, "
        SQL += "patLabResult_type_tc patLabResult_type_tc,  "
        SQL += "patLabResult_type_sc patLabResult_type_sc,  "
        SQL += "patLabResult_type_en patLabResult_type_en,  "
        SQL += "patLabResult_name_tc patLabResult_name_tc, "
        SQL += "patLabResult_name_sc patLabResult_name_sc, "
        SQL += "patLabResult_name_en patLabResult_name_en "
        SQL += "FROM patient_laboratory_result "
        SQL += "WHERE patient_id = '" & psPatID & "' AND "
        SQL += "consult_id = '" & psConsultID & "' "
        SQL += "ORDER BY patLabResult_id"

        Return SQL

    End Function

    Public Function fetchLabResult() As String

        SQL = "SELECT * FROM laboratory_result"

        Return SQL

    End Function

    ''' <summary>
    ''' Returns one row per consultation that has lab results, with consult_id returned under the
    ''' name reg_id. The ORDER BY sees the formatted text. Because the year/month/day hour:minute
    ''' format is zero-padded, descending text order matches newest first.
    ''' </summary>
    Public Function fetchPatLabResultDate(ByVal psPatID As String) As String

        SQL = "SELECT consult_id reg_id, DATE_FORMAT(consult_dt,'%Y/%m/%d %H:%i') AS consult_dt FROM patient_laboratory_result "
        SQL += "WHERE patient_id = '" & psPatID & "' "
        SQL += "GROUP BY patient_id, consult_id "
        SQL += "ORDER BY consult_dt DESC"

        Return SQL

    End Function

    ''' <summary>
    ''' Inserts one lab result. Text values go through SqlText, while patLabResult_val has each
    ''' single quote doubled, so 5'2 becomes '5''2'. consult_dt, create_dt and update_dt all take
    ''' NOW(), and the location comes from the sLocationID field rather than the row.
    ''' </summary>
    Public Function insertPatLabResult(ByVal pdr As DataRow, ByVal psRegID As String, ByVal psConsultID As String, ByVal psPatGrp As String, ByVal psStaff As String) As String

        SQL = "INSERT INTO patient_laboratory_result ("
        SQL += "labResult_id, reg_id, consult_id, consult_dt, patLabResult_patient_grp, "
        SQL += "patient_id, patLabResult_type_tc, patLabResult_type_sc, patLabResult_type_en, patLabResult_name_tc, patLabResult_name_sc, patLabResult_name_en, "
        SQL += "patLabResult_val, patLabResult_result, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & SqlText(pdr("labResult_id").ToString.Trim) & "', "
        SQL += "'" & SqlText(psRegID) & "', "
        SQL += "'" & SqlText(psConsultID) & "', "
        SQL += "NOW(), "
        SQL += "'" & SqlText(psPatGrp) & "', "
        SQL += "'" & SqlText(pdr("patient_id").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("patLabResult_type_tc").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("patLabResult_type_sc").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("patLabResult_type_en").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("patLabResult_name_tc").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("patLabResult_name_sc").ToString.Trim) & "', "
        SQL += "'" & SqlText(pdr("patLabResult_name_en").ToString.Trim) & "', "
        SQL += "'" & Replace(pdr("patLabResult_val").ToString.Trim, "'", "''") & "', "
        SQL += "'" & SqlText(pdr("patLabResult_result").ToString.Trim) & "', "
        SQL += "'" & sLocationID & "', "
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW(), "
        SQL += "'" & SqlText(psStaff) & "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Updates a result by its unquoted patLabResult_id. Only the group, value, result, location
    ''' and audit columns change, so the type and name columns keep their inserted values.
    ''' </summary>
    Public Function updatePatLabResult(ByVal pdr As DataRow, ByVal psPatGrp As String, ByVal psStaff As String) As String

        SQL = "UPDATE patient_laboratory_result SET "
        SQL += "patLabResult_patient_grp = '" & SqlText(psPatGrp) & "', "
        SQL += "patLabResult_val = '" & Replace(pdr("patLabResult_val").ToString.Trim, "'", "''") & "', "
        SQL += "patLabResult_result = '" & SqlText(pdr("patLabResult_result").ToString.Trim) & "', "
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "update_by = '" & SqlText(psStaff) & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE patLabResult_id = " & pdr("patLabResult_id").ToString.Trim

        Return SQL

    End Function

    ''' <summary>
    ''' location_sync is a NULL placeholder, so the result carries that column for the caller to
    ''' fill.
    ''' </summary>
    Public Function fetchLocationIPAddress() As String

        SQL = "SELECT location_id, NULL as location_sync, location_name, location_ip_addr FROM location"

        Return SQL

    End Function

    ''' <summary>
    ''' New locations are always stored as active ('1'), and only location_name has its quotes
    ''' doubled.
    ''' </summary>
    Public Function insertLocationIPAddress(ByVal pdr As DataRow, ByVal psStaff As String) As String

        SQL = "INSERT INTO location ("
        SQL += "location_id, location_name, location_ip_addr, location_status "
        SQL += ") VALUES ("
        SQL += "'" & pdr.Item("location_id").ToString.Trim & "', "
        SQL += "'" & pdr.Item("location_name").ToString.Trim.Replace("'", "''") & "', "
        SQL += "'" & pdr.Item("location_ip_addr").ToString.Trim & "', "
        SQL += "'1' "
        SQL += ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Changes only the IP address and audit columns of the location whose numeric id is in the
    ''' row.
    ''' </summary>
    Public Function updateLocationIPAddress(ByVal pdr As DataRow, ByVal psStaff As String) As String

        SQL = "UPDATE location SET "
        SQL += "location_ip_addr = '" & pdr.Item("location_ip_addr").ToString.Trim & "', "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE location_id = " & pdr.Item("location_id").ToString.Trim

        Return SQL

    End Function

    Public Function fetchSynchronization() As String

        SQL = "SELECT * FROM synchronization ORDER BY sync_dt DESC"

        Return SQL

    End Function

    ''' <summary>
    ''' Reads patient change-log rows. An empty psSyncDt returns every row; otherwise only rows with
    ''' log_dt at or after it are returned, oldest first. Name and ID columns are decrypted with
    ''' psEncryptKey through MySQL AES_DECRYPT and converted to text.
    ''' </summary>
    Public Function fetchLogPatient(ByVal psSyncDt As String, ByVal psEncryptKey As String) As String

        SQL = "SELECT "
        SQL += "log_id, "
        SQL += " convert(AES_DECRYPT(pat_name_tc, '" + psEncryptKey + "'), char) as pat_chi_name, "
        SQL += " convert(AES_DECRYPT(pat_name_en, '" + psEncryptKey + "'), char) as pat_eng_name, "
        SQL += "convert(AES_DECRYPT(pat_hkid, '" + psEncryptKey + "'), char) as pat_hkid, "
        SQL += "pat_id, pat_dob, pat_sex, pat_tel_1, pat_tel_2, pat_addr, pat_blood, pat_g6pd, pat_pg, "
        SQL += "pat_pg_time, pat_consult_count, pat_status, payGrp_id, pat_med_hist, pat_referal, "
        SQL += "pat_referal_other, pat_remark, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt, "
        SQL += "log_sql_action, log_sql, log_dt "
        SQL += "FROM patient "
        ' The comparison is inclusive (>=), so a row logged exactly at psSyncDt is returned again.
        SQL += IIf(psSyncDt = "", "", "WHERE log_dt >= '" & psSyncDt & "' ")
        SQL += "ORDER BY log_dt"

        Return SQL

    End Function

    ''' <summary>
    ''' Uses the same sync-time filter and ordering as fetchLogPatient. The clinical text columns
    ''' are decrypted with psEncryptKey, while dates and ids pass through as stored.
    ''' </summary>
    Public Function fetchLogConsultation(ByVal psSyncDt As String, ByVal psEncryptKey As String) As String

        SQL = "SELECT "
        SQL += "log_id, "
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
        SQL += "location_id, create_by, create_dt, update_by, update_dt, "
        SQL += "log_sql_action, log_sql, log_dt "
        SQL += "FROM consultation "
        SQL += IIf(psSyncDt = "", "", "WHERE log_dt >= '" & psSyncDt & "' ")
        SQL += "ORDER BY log_dt"

        Return SQL

    End Function

    ''' <summary>
    ''' Login name, password, question and answer are decrypted with psEncryptKey. The display name
    ''' follows msLang, and the English name is always returned as well, as staff_eng_name.
    ''' </summary>
    Public Function fetchLogStaff(ByVal psSyncDt As String, ByVal psEncryptKey As String) As String

        SQL = "SELECT "
        SQL += "log_id, "
        SQL += "staff_id, "
        SQL += "staffGrp_id, "
        SQL += "staff_name_" & msLang & " AS staff_name, "
        SQL += "staff_name_en AS staff_eng_name, "
        SQL += "convert(AES_DECRYPT(staff_login_name,'" & psEncryptKey & "'),char) AS staff_login_name, "
        SQL += "convert(AES_DECRYPT(staff_login_pw,'" & psEncryptKey & "'),char) AS staff_login_pw, "
        SQL += "convert(AES_DECRYPT(staff_quest,'" & psEncryptKey & "'),char) AS staff_quest, "
        SQL += "convert(AES_DECRYPT(staff_answer,'" & psEncryptKey & "'),char) AS staff_answer, "
        SQL += "staff_cmp_code, staff_status, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt, "
        SQL += "log_sql_action, log_sql, log_dt "
        SQL += "FROM staff "
        SQL += IIf(psSyncDt = "", "", "WHERE log_dt >= '" & psSyncDt & "' ")
        SQL += "ORDER BY log_dt"

        Return SQL

    End Function

    ''' <summary>
    ''' Returns a full snapshot of stock at sDispLocationID, ordered by herb_id, with no log_dt
    ''' filter.
    ''' </summary>
    Public Function fetchLogCurrentStock(ByVal psEncryptKey As String) As String

        SQL = "SELECT "
        SQL += "* "
        SQL += "FROM current_stock "
        SQL += "WHERE location_id = " & sDispLocationID & " "
        SQL += "ORDER BY herb_id"

        Return SQL

    End Function

    ''' <summary>
    ''' psTableName goes in verbatim, so any table with a log_dt column can be read with the same
    ''' sync-time filter as the other log readers.
    ''' </summary>
    Public Function fetchLogOther(ByVal psTableName As String, ByVal psSyncDt As String, ByVal psEncryptKey As String) As String

        SQL = "SELECT "
        SQL += "* "
        SQL += "FROM "
        SQL += psTableName & " "
        SQL += IIf(psSyncDt = "", "", "WHERE log_dt >= '" & psSyncDt & "' ")
        SQL += "ORDER BY log_dt"

        Return SQL

    End Function

    ''' <summary>
    ''' Stock rows are keyed by herb_id plus location_id, and the insert, update and delete here all
    ''' take both values from the same DataRow.
    ''' </summary>
    Public Function insertCurrentStock(ByVal pdr As DataRow)

        SQL = "INSERT INTO current_stock ("
        SQL += "herb_id, currentStk_herb_stk, location_id) VALUES ("
        SQL += "'" & pdr("herb_id").ToString.Trim & "', "
        SQL += "'" & pdr("currentStk_herb_stk").ToString.Trim & "', "
        SQL += "'" & pdr("location_id").ToString.Trim & "'"
        SQL += ")"

        Return SQL

    End Function

    ''' <summary>
    ''' herb_id is compared as quoted text and location_id as a bare number, the same key form that
    ''' deleteCurrentStock builds.
    ''' </summary>
    Public Function updateCurrentStock(ByVal pdr As DataRow)

        SQL = "UPDATE current_stock SET "
        SQL += "currentStk_herb_stk = '" & pdr("currentStk_herb_stk").ToString.Trim & "' "
        SQL += "WHERE herb_id = '" & pdr("herb_id").ToString.Trim & "' AND "
        SQL += "location_id = " & pdr("location_id").ToString.Trim

        Return SQL

    End Function

    Public Function deleteCurrentStock(ByVal pdr As DataRow)

        SQL = "DELETE FROM current_stock WHERE herb_id = '" & pdr("herb_id").ToString.Trim & "' AND "
        SQL += "location_id = " & pdr("location_id").ToString.Trim

        Return SQL

    End Function

    Public Function fetchSyncRoom() As String

        SQL = "SELECT * FROM room"

        Return SQL

    End Function

    ''' <summary>
    ''' There is no WHERE clause, so every row of psTableName is removed.
    ''' </summary>
    Public Function deleteTable(ByVal psTableName As String) As String

        SQL = "DELETE FROM " & psTableName & ""

        Return SQL

    End Function

    ''' <summary>
    ''' Returns the row with the highest sync_id. With an empty table the subquery yields NULL and
    ''' no row comes back.
    ''' </summary>
    Public Function fetchLatestSynchronization() As String

        SQL = "SELECT * "
        SQL += "FROM synchronization "
        SQL += "WHERE sync_id = (SELECT MAX(sync_id) FROM synchronization)"

        Return SQL

    End Function

    Public Function fetchImageDetail(ByVal psLoactionID As String) As String

        SQL = "SELECT * "
        SQL += "FROM image_detail "

        Return SQL

    End Function

    ''' <summary>
    ''' Records one sync run. Every value, including psSyncDt and psLogTxt, is placed in quotes as
    ''' given, and create_dt comes from NOW().
    ''' </summary>
    Public Function insertSynchronization(ByVal psServerIP As String, ByVal psSyncDt As String, ByVal psSyncStatus As String, ByVal psLogTxt As String, ByVal psSyncLogStatus As String, ByVal psStaff As String) As String

        SQL = "INSERT INTO synchronization ("
        SQL += "sync_server_ip_addr, sync_dt, sync_status, sync_log_text, sync_log_status, "
        SQL += "create_by, create_dt) VALUES ("
        SQL += "'" & psServerIP & "', "
        SQL += "'" & psSyncDt & "', "
        SQL += "'" & psSyncStatus & "', "
        SQL += "'" & psLogTxt & "', "
        SQL += "'" & psSyncLogStatus & "', "
        SQL += "'" & psStaff & "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL

    End Function

    ''' <summary>
    ''' psSync_id is inserted unquoted as a number, and only the log text and log status of that run
    ''' change.
    ''' </summary>
    Public Function updateSynchronization(ByVal psSync_id As String, ByVal psLogTxt As String, ByVal psSyncLogStatus As String) As String

        SQL = "UPDATE synchronization SET "
        SQL += "sync_log_text = '" & psLogTxt & "', "
        SQL += "sync_log_status = '" & psSyncLogStatus & "' "
        SQL += "WHERE sync_id = " & psSync_id

        Return SQL

    End Function

    ''' <summary>
    ''' Lists the columns of psTableName in the fixed schema tcma. In MySQL, COLUMN_KEY is 'PRI' for
    ''' primary-key columns, so a caller can find a table's key from this result.
    ''' </summary>
    Public Function GetTableSchema(ByVal psTableName As String) As String

        SQL = " SELECT TABLE_SCHEMA, "
        SQL += " TABLE_NAME,COLUMN_NAME,COLUMN_KEY "
        SQL += " FROM information_schema.COLUMNS "
        SQL += " WHERE TABLE_SCHEMA = 'tcma' "
        SQL += " AND TABLE_NAME = '" & psTableName & "'"

        Return SQL

    End Function

End Class
