Imports System.Data.OleDb
Imports System.Math

Partial Public Class clsSQL

    ''' <summary> Generate sql string for insert salary. </summary>
    ''' <param name="pdr">Salary record to be inserted.</param>
    ''' <returns>String for action.</returns>
    Public Function InsertSalary(ByVal pdr As DataRow) As String

        ' SQL is a class member that every builder here reassigns, so use the returned string; the
        ' next builder call on the same object replaces it. The value list must stay in the same
        ' order as the column list above.
        SQL = "INSERT INTO salary"
        SQL += " (staff_id, payItem_name_tc, payItem_name_sc, payItem_name_en, salary_cal_method, salary_amt,"
        SQL += " payGrp_id, payGrp_item_name_tc, payGrp_item_name_sc, payGrp_item_name_en, payItem_id, payItem_package, "
        SQL += " create_by, create_dt, update_by, update_dt)"
        ' Every text value except salary_amt passes through SqlText; salary_amt goes in quoted but
        ' as its own ToString text.
        SQL += " VALUES ('" & SqlText(pdr("staff_id")) & "',"
        SQL += " '" & SqlText(pdr("payItem_name_tc")) & "',"
        SQL += " '" & SqlText(pdr("payItem_name_sc")) & "',"
        SQL += " '" & SqlText(pdr("payItem_name_en")) & "',"
        SQL += " '" & SqlText(pdr("salary_cal_method")) & "',"
        SQL += " '" & pdr("salary_amt") & "',"
        SQL += " '" & SqlText(pdr("payGrp_id")) & "',"
        SQL += " '" & SqlText(pdr("payGrp_item_name_tc")) & "',"
        SQL += " '" & SqlText(pdr("payGrp_item_name_sc")) & "',"
        SQL += " '" & SqlText(pdr("payGrp_item_name_en")) & "',"
        SQL += " '" & SqlText(pdr("payItem_id")) & "',"
        SQL += " '" & SqlText(pdr("payItem_package")) & "',"
        SQL += " '" & SqlText(pdr("create_by")) & "',"
        ' create_dt and update_dt both come from the database clock through NOW(), not from the
        ' row, so the two timestamps match on insert.
        SQL += " NOW(),"
        SQL += " '" & SqlText(pdr("update_by")) & "',"
        SQL += " NOW())"

        Return SQL
    End Function


    ''' <summary> Generate sql string for update salary. </summary>
    ''' <param name="pdr">Salary record.</param>
    ''' <returns>String for action.</returns>
    Public Function UpdateSalary(ByVal pdr As DataRow) As String

        ' Only the calculation method, the amount and the audit fields change; staff, group and
        ' item columns keep the values written by InsertSalary.
        SQL = " UPDATE salary SET "
        SQL += " salary_cal_method='" & SqlText(pdr("salary_cal_method")) & "', "
        SQL += " salary_amt='" & pdr("salary_amt") & "', "
        SQL += " update_by='" & SqlText(pdr("update_by")) & "', "
        SQL += " update_dt=NOW() "
        ' salary_id is written without quotes, so the row must hold a numeric id.
        SQL += " WHERE (salary_id=" & pdr("salary_id") & ") "

        Return SQL
    End Function


    ''' <summary> Generate sql string for delete salary. </summary>
    ''' <param name="psSalaryID">Salary ID.</param>
    ''' <returns>String for action.</returns>
    Public Function DeleteSalary(ByVal psSalaryID As String) As String

        SQL = " DELETE FROM salary "
        ' psSalaryID is placed unquoted and must be a bare number; an empty string leaves
        ' "salary_id=" with no value and the statement fails.
        SQL += " WHERE (salary_id=" & psSalaryID & ") "

        Return SQL
    End Function

    ''' <summary> Generate sql string for update staff salary discount. </summary>
    ''' <param name="pdr">Staff record.</param>
    ''' <returns>String for action.</returns>
    Public Function UpdateSalaryDiscount(ByVal pdr As DataRow) As String

        SQL = " UPDATE staff SET "
        ' Unlike the salary builders, neither value goes through SqlText; staff_id is matched as
        ' quoted text.
        SQL += " staff_salary_discount ='" & pdr("staff_salary_discount") & "' "
        SQL += " WHERE (staff_id ='" & pdr("staff_id") & "' ) "

        Return SQL
    End Function

    Public Function fetchSchedule() As String
        SQL = "SELECT * FROM schedule "
        ' sLocationID is a class member written without quotes here, while insertSchedule and
        ' updateSchedule quote it.
        SQL &= "WHERE location_id = " & sLocationID
        Return SQL
    End Function

    Public Function insertSchedule(ByVal pdr As DataRow, ByVal psStaff As String) As String
        SQL = "INSERT INTO schedule ("
        ' The ''1 to ''4 markers pair each column group with its value group further down; keep
        ' both in step when adding a column.
        SQL &= "schedule_status, schedule_period, " ''1
        SQL &= "schedule_am_start_time, schedule_am_end_time, schedule_am_duty, " ''2
        SQL &= "schedule_pm_start_time, schedule_pm_end_time, schedule_pm_duty, " ''3
        SQL &= "schedule_night_start_time, schedule_night_end_time, schedule_night_duty, " ''4
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        ' A new schedule always starts with status '1'.
        SQL &= "'1', " ''1
        SQL &= "'" & pdr("schedule_period").ToString.Trim & "', "
        ' A shift's times are written only when its trimmed duty flag is exactly "1". For example,
        ' am duty "0" gives NULL, NULL, '0'. When the flag is "1", a DBNull time makes CType
        ' throw.
        If pdr("schedule_am_duty").ToString.Trim = "1" Then
            ' Times use a fixed yyyy/MM/dd HH:mm:ss pattern, so the text does not depend on the
            ' current culture.
            SQL &= "'" & CType(pdr("schedule_am_start_time"), Date).ToString("yyyy/MM/dd HH:mm:ss") & "', " ''2
            SQL &= "'" & CType(pdr("schedule_am_end_time"), Date).ToString("yyyy/MM/dd HH:mm:ss") & "', "
        Else
            SQL &= "NULL, " ''2
            SQL &= "NULL, "
        End If
        SQL &= "'" & pdr("schedule_am_duty").ToString.Trim & "', "
        If pdr("schedule_pm_duty").ToString.Trim = "1" Then
            SQL &= "'" & CType(pdr("schedule_pm_start_time"), Date).ToString("yyyy/MM/dd HH:mm:ss") & "', " ''3
            SQL &= "'" & CType(pdr("schedule_pm_end_time"), Date).ToString("yyyy/MM/dd HH:mm:ss") & "', "
        Else
            SQL &= "NULL, " ''3
            SQL &= "NULL, "
        End If
        SQL &= "'" & pdr("schedule_pm_duty").ToString.Trim & "', "
        If pdr("schedule_night_duty").ToString.Trim = "1" Then
            SQL &= "'" & CType(pdr("schedule_night_start_time"), Date).ToString("yyyy/MM/dd HH:mm:ss") & "', " ''4
            SQL &= "'" & CType(pdr("schedule_night_end_time"), Date).ToString("yyyy/MM/dd HH:mm:ss") & "', "
        Else
            SQL &= "NULL, " ''4
            SQL &= "NULL, "
        End If
        SQL &= "'" & pdr("schedule_night_duty").ToString.Trim & "', "
        SQL &= "'" & sLocationID & "', "
        ' psStaff fills both create_by and update_by.
        SQL &= "'" & psStaff & "', "
        SQL &= "NOW(), "
        SQL &= "'" & psStaff & "', "
        SQL &= "NOW() "
        SQL &= ")"

        Return SQL
    End Function

    Public Function updateSchedule(ByVal pdr As DataRow, ByVal psStaff As String) As String
        SQL = "UPDATE schedule SET "
        SQL &= "schedule_period = '" & pdr("schedule_period").ToString.Trim & "', "
        ' An empty or DBNull time (both trim to "") becomes SQL NULL. Any other value is sent as
        ' its own ToString text, so its format follows the current culture rather than
        ' insertSchedule's fixed pattern. The duty flag is not checked here.
        SQL &= "schedule_am_start_time = " & IIf(pdr("schedule_am_start_time").ToString.Trim = "", "NULL", "'" & pdr("schedule_am_start_time").ToString.Trim & "'") & ", "
        SQL &= "schedule_am_end_time = " & IIf(pdr("schedule_am_end_time").ToString.Trim = "", "NULL", "'" & pdr("schedule_am_end_time").ToString.Trim & "'") & ", "
        SQL &= "schedule_am_duty = '" & pdr("schedule_am_duty").ToString.Trim & "', "
        SQL &= "schedule_pm_start_time = " & IIf(pdr("schedule_pm_start_time").ToString.Trim = "", "NULL", "'" & pdr("schedule_pm_start_time").ToString.Trim & "'") & ", "
        SQL &= "schedule_pm_end_time = " & IIf(pdr("schedule_pm_end_time").ToString.Trim = "", "NULL", "'" & pdr("schedule_pm_end_time").ToString.Trim & "'") & ", "
        SQL &= "schedule_pm_duty = '" & pdr("schedule_pm_duty").ToString.Trim & "', "
        SQL &= "schedule_night_start_time = " & IIf(pdr("schedule_night_start_time").ToString.Trim = "", "NULL", "'" & pdr("schedule_night_start_time").ToString.Trim & "'") & ", "
        SQL &= "schedule_night_end_time = " & IIf(pdr("schedule_night_end_time").ToString.Trim = "", "NULL", "'" & pdr("schedule_night_end_time").ToString.Trim & "'") & ", "
        SQL &= "schedule_night_duty = '" & pdr("schedule_night_duty").ToString.Trim & "', "
        SQL &= "location_id = '" & sLocationID & "', "
        SQL &= "update_by = '" & psStaff & "', "
        SQL &= "update_dt = NOW() "
        ' schedule_id is appended unquoted, so it must be numeric.
        SQL &= "WHERE schedule_id = " & pdr("schedule_id").ToString.Trim

        Return SQL
    End Function

    Public Function fetchMaxRoomID() As String
        SQL = "SELECT MAX(room_id) AS max_id FROM room "
        ' Only the first character of room_id is compared, so this matches only when sLocationID
        ' is one character. MAX compares text: with location "3", ids "3009" and "3010" give
        ' "3010", but "310" would beat "3099".
        SQL &= "WHERE MID(room_id,1,1) = '" & sLocationID & "'"
        Return SQL
    End Function

    Public Function insertRoom(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO room ("
        SQL &= "room_id, room_name, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        ' Quotes in the id and name are doubled, so a name such as O'Neil is stored as typed.
        SQL &= "'" & Replace(pdr("room_id").ToString.Trim, "'", "''") & "', "
        SQL &= "'" & Replace(pdr("room_name").ToString.Trim, "'", "''") & "', "
        ' A non-empty psLocationID overrides the class location, so a room can be written for
        ' another location.
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & psStaff & "', "
        ' When psDt is given it replaces NOW() for both create_dt and update_dt. It is quoted as
        ' passed, so it must already be in a format the database accepts.
        SQL &= "" & IIf(psDt = "", "NOW()", "'" & psDt & "'") & ", "
        SQL &= "'" & psStaff & "', "
        SQL &= "" & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= ")"

        Return SQL
    End Function

    Public Function updateRoom(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE room SET "
        ' room_id is not changed here; it is only used to find the row.
        SQL &= "room_name = '" & Replace(pdr("room_name").ToString.Trim, "'", "''") & "', "
        ' As in insertRoom, an empty psLocationID falls back to sLocationID, so an update can also
        ' move the room.
        SQL &= "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "update_by = '" & psStaff & "', "
        SQL &= "update_dt = " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= "WHERE room_id = '" & pdr("room_id").ToString.Trim & "'"

        Return SQL
    End Function

    Public Function deleteRoom(ByVal psRoomID As String) As String
        SQL = "DELETE FROM room "
        ' The id is matched as quoted text, the same way insertRoom stores it.
        SQL &= "WHERE room_id = '" & psRoomID & "'"
        Return SQL
    End Function

    Public Function fetchCMPSchedule() As String
        SQL = "SELECT * FROM cmp_schedule "
        ' All rows are returned, with no location or status filter.
        SQL &= "ORDER BY cmpSchedule_id"
        Return SQL
    End Function

    Public Function insertCMPSchedule(ByVal pdr As DataRow, ByVal psStaff As String) As String
        SQL = "INSERT INTO cmp_schedule (cmpSchedule_id, "
        SQL &= "staff_id, cmpSchedule_location_id, cmpSchedule_all, "
        SQL &= "cmpSchedule_start_time, cmpSchedule_end_time, "
        SQL &= "cmpSchedule_mon, cmpSchedule_tue, cmpSchedule_wed, "
        SQL &= "cmpSchedule_thu, cmpSchedule_fri, cmpSchedule_sat, cmpSchedule_sun, cmpSchedule_status, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        ' The caller supplies cmpSchedule_id; this statement does not generate it.
        SQL &= "'" & pdr("cmpSchedule_id").ToString.Trim & "', "
        SQL &= "'" & pdr("staff_id").ToString.Trim & "', "
        SQL &= "'" & pdr("cmpSchedule_location_id").ToString.Trim & "', "
        SQL &= "'" & pdr("cmpSchedule_all").ToString.Trim & "', "
        ' Start and end are stored as dates only (yyyy/MM/dd); a time part in the row is dropped.
        ' A DBNull date makes CType throw.
        SQL &= "'" & CType(pdr("cmpSchedule_start_time"), Date).ToString("yyyy/MM/dd") & "', "
        SQL &= "'" & CType(pdr("cmpSchedule_end_time"), Date).ToString("yyyy/MM/dd") & "', "
        SQL &= "'" & pdr("cmpSchedule_mon").ToString.Trim & "', "
        SQL &= "'" & pdr("cmpSchedule_tue").ToString.Trim & "', "
        SQL &= "'" & pdr("cmpSchedule_wed").ToString.Trim & "', "
        SQL &= "'" & pdr("cmpSchedule_thu").ToString.Trim & "', "
        SQL &= "'" & pdr("cmpSchedule_fri").ToString.Trim & "', "
        SQL &= "'" & pdr("cmpSchedule_sat").ToString.Trim & "', "
        SQL &= "'" & pdr("cmpSchedule_sun").ToString.Trim & "', "
        SQL &= "'" & pdr("cmpSchedule_status").ToString.Trim & "', "
        ' cmpSchedule_location_id comes from the row, while location_id is the current location
        ' from the class member.
        SQL &= "'" & sLocationID & "', "
        SQL &= "'" & psStaff & "', "
        SQL &= "NOW(), "
        SQL &= "'" & psStaff & "', "
        SQL &= "NOW() "
        SQL &= ")"

        Return SQL
    End Function

    Public Function inactiveCMPSchedule(ByVal psCMPScheID As String, ByVal psStaff As String) As String
        SQL = "UPDATE cmp_schedule SET "
        ' Only the status changes; update_by and update_dt keep their old values. The id is
        ' written unquoted.
        SQL &= "cmpSchedule_status = 0 "
        SQL &= "WHERE cmpSchedule_id = " & psCMPScheID

        Return SQL
    End Function

    Public Function updateCMPSchedule(ByVal pdr As DataRow, ByVal psStaff As String) As String
        ' Unlike inactiveCMPSchedule, the status comes from the row, the id is quoted and the
        ' audit fields are refreshed.
        SQL = "UPDATE cmp_schedule SET cmpSchedule_status = '" & pdr("cmpSchedule_status") & "', " &
                "update_dt = NOW() , update_by = '" & psStaff & "' " &
                "WHERE cmpSchedule_id = '" & pdr("cmpSchedule_id") & "'"
        Return SQL
    End Function

    Public Function fetchLocation() As String

        ' msLang picks the language of the status label. For any value other than tc, sc or en, no
        ' case runs, so SQL keeps its previous text and that is returned.
        Select Case msLang
            Case "tc"
                ' type 0 selects IIF, the conditional in Access SQL; any other value selects IF,
                ' the MySQL form. The rest of the query is the same for both.
                SQL = "SELECT location_id,location_name,location_addr,location_contact_name,location_tel, " & IIf(type = 0, "IIF", "IF") & "(location_status=true,'啟用','停用') AS status FROM location ORDER BY location_id"
            Case "sc"
                SQL = "SELECT location_id,location_name,location_addr,location_contact_name,location_tel, " & IIf(type = 0, "IIF", "IF") & "(location_status=true,'启用','停用') AS status FROM location ORDER BY location_id"
            Case "en"
                SQL = "SELECT location_id,location_name,location_addr,location_contact_name,location_tel," & IIf(type = 0, "IIF", "IF") & "(location_status=true,'Activated','Inactivated') AS status FROM location ORDER BY location_id"
        End Select

        Return SQL
    End Function

End Class
