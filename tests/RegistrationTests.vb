' Job 5: registration, appointments, schedules and rooms.
Public Class RegistrationTests

    ''' <summary>
    ''' Uses MySQL, English and location 2. Covers registration insert and update, day lists, the
    ''' general and staff schedules, rooms, and the patient registration list.
    ''' </summary>
    <Fact>
    Public Sub RegistrationJob()
        Dim cSQL As clsSQL = NewSQL(1, "en", "2")
        ' Only the doctor's English name has an apostrophe, and it comes back doubled. The '5'
        ' argument is written ahead of the configured '2'. The traditional-Chinese staff name
        ' fills both create_by and update_by.
        Assert.Contains("VALUES ('R-01', 'P-01', '2-0001', '李醫師', '李医师', 'Dr O''Lee', 'M001', '陳', '陈', 'Chan', '2026/12/01 09:00', '2026/12/01 09:15', '1', '1', '0', 'RM1', '5', '2', '陳', NOW(), '陳', NOW() )",
                        cSQL.insertReg("R-01", "P-01", "2-0001", "李醫師", "李医师", "Dr O'Lee", "M001", "陳", "陈", "Chan", "2026/12/01 09:00", "2026/12/01 09:15", "5", "RM1"))
        ' Each empty argument leaves its column assigned to itself, so this update changes only
        ' the start time, status and updater. The arrive time is set to NOW().
        Dim sUpdate As String = cSQL.updateReg("R-01", "", "", "", "", "", "陳", "2026/12/01 10:00", "", "3", "")
        Assert.StartsWith("UPDATE registration SET staff_id = staff_id, reg_cmp_name_tc = reg_cmp_name_tc, ", sUpdate)
        Assert.Contains("reg_start_time = '2026/12/01 10:00', reg_end_time = reg_end_time, reg_arrive_time = NOW(), room_id = room_id, regStatus_id = '3', reg_status = reg_status, reg_location_id = reg_location_id, update_by = '陳'", sUpdate)
        Assert.EndsWith("WHERE reg_id = 'R-01'", sUpdate)

        ' By default fetchReg filters on the registration start day, active rows and the
        ' configured location. It decrypts the patient name with the key and reads the English
        ' status name.
        Dim sReg As String = cSQL.fetchReg(#2026-12-01#, "k3y")
        Assert.Contains("convert(AES_DECRYPT(pat_name_tc,'k3y'),char) AS pat_chi_name", sReg)
        Assert.Contains("regStatus.regStatus_name_en AS regStatus_name", sReg)
        Assert.Contains(" DATE(reg.reg_start_time) = '2026/12/01' AND reg.reg_status = 1 ", sReg)
        Assert.Contains(" AND reg.reg_location_id = 2 ", sReg)
        ' The third argument overrides the location, here with 4. True switches the query to the
        ' queue table, which filters on the queue date instead of the start time.
        Dim sQueue As String = cSQL.fetchReg(#2026-12-01#, "k3y", "4", True)
        Assert.Contains(" registration_queue AS q", sQueue)
        Assert.Contains(" DATE(q.regQueue_dt) = '2026/12/01'", sQueue)
        Assert.Contains(" AND reg.reg_location_id = 4 ", sQueue)

        ' On MySQL, fetchSche keeps schedules created on or before the day and sorts by highest
        ' schedule id first.
        Assert.Equal("SELECT * FROM schedule WHERE DATE(create_dt) <= '2026/12/01' AND location_id = 2 ORDER BY schedule_id DESC", cSQL.fetchSche(#2026-12-01#))
        ' The column name argument goes into the SET clause as is. The order number is written
        ' unquoted.
        Assert.Equal("UPDATE registration SET reg_consult_order = 3  WHERE reg_id = 'R-01'", cSQL.ucRegistration_updateOrder("R-01", "reg_consult_order", 3))

        ' Only the morning shift is on duty. The afternoon and night shifts have no time columns
        ' in this row and get NULL. The Date values are written with seconds.
        Dim sSchedule As String = cSQL.insertSchedule(Row("schedule_period", "P1", "schedule_am_duty", "1", "schedule_am_start_time", #2026-12-01 09:00#,
                                                          "schedule_am_end_time", #2026-12-01 13:00#, "schedule_pm_duty", "0", "schedule_night_duty", "0"), "amy")
        Assert.EndsWith("VALUES ('1', 'P1', '2026/12/01 09:00:00', '2026/12/01 13:00:00', '1', NULL, NULL, '0', NULL, NULL, '0', '2', 'amy', NOW(), 'amy', NOW() )", sSchedule)
        ' The apostrophe in the room name is doubled. The room insert uses the configured
        ' location.
        Assert.Equal("INSERT INTO room (room_id, room_name, location_id, create_by, create_dt, update_by, update_dt) VALUES ('RM1', 'Room O''Neil', '2', 'amy', NOW(), 'amy', NOW() )",
                     cSQL.insertRoom(Row("room_id", "RM1", "room_name", "Room O'Neil"), "amy"))
        ' The staff schedule row carries its own location column, which is written as given. Its
        ' Date values are written as day only, and the weekday flags follow the Monday to Sunday
        ' order.
        Dim sCMPSchedule As String = cSQL.insertCMPSchedule(Row("cmpSchedule_id", "S1", "staff_id", "2-0001", "cmpSchedule_location_id", "2", "cmpSchedule_all", "0",
                                                                "cmpSchedule_start_time", #2026-12-01#, "cmpSchedule_end_time", #2026-12-31#, "cmpSchedule_mon", "1",
                                                                "cmpSchedule_tue", "0", "cmpSchedule_wed", "1", "cmpSchedule_thu", "0", "cmpSchedule_fri", "1",
                                                                "cmpSchedule_sat", "0", "cmpSchedule_sun", "0", "cmpSchedule_status", "1"), "amy")
        Assert.EndsWith("VALUES ('S1', '2-0001', '2', '0', '2026/12/01', '2026/12/31', '1', '0', '1', '0', '1', '0', '0', '1', '2', 'amy', NOW(), 'amy', NOW() )", sCMPSchedule)
        ' fetchRegList trims the padded patient id before doubling its quote. With English set, it
        ' decrypts the English name column.
        Dim sList As String = cSQL.fetchRegList(" P'01 ", "2026/12/01")
        Assert.Contains(" CONVERT(AES_DECRYPT(p.pat_name_en ,'tcma'),char) AS pat_name, ", sList)
        Assert.EndsWith(" WHERE DATE(r.reg_start_time) = '2026/12/01'  AND p.pat_id = 'P''01'", sList)
    End Sub

    ''' <summary>
    ''' Uses Access with location 7. Access compares dates through FORMAT instead of DATE.
    ''' </summary>
    <Fact>
    Public Sub LocationFilterFallsBackTrimsAndRejectsText()
        Dim cSQL As clsSQL = NewSQL(0, "tc", "7")
        Assert.Equal("SELECT * FROM schedule WHERE FORMAT(create_dt,'yyyy/MM/dd') <= '2026/12/01' AND location_id = 7 ORDER BY schedule_id DESC", cSQL.fetchSche(#2026-12-01#, ""))
        Assert.Contains("location_id = 12 ", cSQL.fetchSche(#2026-12-01#, " 12 "))
        ' An empty location falls back to the configured one and a padded number is trimmed. Text
        ' that is not an integer raises FormatException, so it never reaches the query.
        Assert.Throws(Of FormatException)(Function() cSQL.fetchSche(#2026-12-01#, "1 OR 1=1"))
    End Sub

    ''' <summary>
    ''' Uses MySQL. Every text argument here that holds an apostrophe comes back with the quote
    ''' doubled, in both the values and the WHERE id.
    ''' </summary>
    <Fact>
    Public Sub RegistrationTextIsEscaped()
        Dim cSQL As clsSQL = NewSQL(1)
        Assert.Contains("VALUES ('R-01', 'P''1', '2-0001', 'O''Neil', '', '', 'M1', 'D''Arcy', ",
                        cSQL.insertNonScheduleReg("R-01", "P'1", "2-0001", "O'Neil", "", "", "M1", "D'Arcy", "", "", "2026/12/01 09:00"))
        Dim sUpdate As String = cSQL.updateReg("R'1", "", "O'Neil", "O'Neil", "O'Neil", "", "D'Arcy", "", "", "", "")
        Assert.Contains("reg_cmp_name_tc = 'O''Neil', ", sUpdate)
        Assert.EndsWith("update_by = 'D''Arcy', update_dt = NOW() WHERE reg_id = 'R''1'", sUpdate)
        ' updateRegStatus quotes the status number and the numeric flag. It appends _SelfDiag to
        ' the escaped user name inside the quotes.
        Assert.Equal("UPDATE registration SET  regStatus_id = '3', reg_status = '1', update_dt= NOW(), update_by = 'D''Arcy_SelfDiag'  WHERE reg_id = 'R''1'",
                     cSQL.updateRegStatus("3", 1, "R'1", "D'Arcy"))
    End Sub

    ''' <summary>
    ''' Row maps a DBNull value to a string column. Each off-shift time holding DBNull is written as
    ''' the bare NULL keyword, not as a quoted empty string.
    ''' </summary>
    <Fact>
    Public Sub ScheduleUpdateWritesNullForAnOffShift()
        Dim drSchedule As DataRow = Row("schedule_id", "4", "schedule_period", "P1", "schedule_am_start_time", "2026/12/01 09:00", "schedule_am_end_time", "2026/12/01 13:00", "schedule_am_duty", "1",
                                        "schedule_pm_start_time", DBNull.Value, "schedule_pm_end_time", DBNull.Value, "schedule_pm_duty", "0",
                                        "schedule_night_start_time", DBNull.Value, "schedule_night_end_time", DBNull.Value, "schedule_night_duty", "0")
        Assert.StartsWith("UPDATE schedule SET schedule_period = 'P1', schedule_am_start_time = '2026/12/01 09:00', schedule_am_end_time = '2026/12/01 13:00', schedule_am_duty = '1', " &
                          "schedule_pm_start_time = NULL, schedule_pm_end_time = NULL, schedule_pm_duty = '0', schedule_night_start_time = NULL, schedule_night_end_time = NULL, ",
                          NewSQL(1).updateSchedule(drSchedule, "amy"))
    End Sub

End Class
