Partial Public Class clsSQL

    '20170201
    Public Function fetchCMP(Optional bGetCmpOrder As Boolean = False, Optional ByVal psLocationID As String = "") As String
        SQL = "SELECT "
        Select Case type
            Case 0
                SQL &= "* " '@2017.02.26
            Case 1
                SQL &= "s.staff_id, "

                ' The alias co exists only when the cmp_order join below is added, so this check
                ' and that join must use the same flag.
                If bGetCmpOrder = True Then
                    SQL &= "co.cmp_order, "
                End If

                SQL &= "staff_name_tc, "
                SQL &= "staff_name_sc, "
                SQL &= "staff_name_en, "
                SQL &= "staff_cmp_code "
        End Select
        SQL &= "FROM "
        ' The staff_group join supplies staffGrp_cmp and staffGrp_status, which the WHERE clause
        ' filters on.
        SQL &= "staff AS s LEFT JOIN staff_group AS sg ON s.staffGrp_id = sg.staffGrp_id "
        If bGetCmpOrder = True Then
            SQL &= "LEFT JOIN cmp_order AS co ON s.staff_id = co.staff_id "

            ' The location test sits in the ON clause, so it limits which cmp_order rows join
            ' rather than which staff are listed; the cmp_order >= 0 filter further down then
            ' decides which staff remain.
            If Not psLocationID = "" Then
                SQL &= " and co.location_id = '" & psLocationID & "' "
            End If

        End If
        ' Staff are kept only when they are active, sit in an active group flagged staffGrp_cmp =
        ' 1 other than '1-001', and have a non-empty staff_cmp_code.
        SQL &= "WHERE staffGrp_cmp = 1 AND " & _
               "staff_status = 1 AND " & _
               "sg.staffGrp_id <> '1-001' AND " & _
               "sg.staffGrp_status = 1 AND " & _
               "staff_cmp_code <> '' "

        ' Staff with no matching cmp_order row get a NULL cmp_order, and NULL fails this
        ' comparison, so those staff drop out.
        If bGetCmpOrder = True Then
            SQL &= "AND co.cmp_order >= 0 "
        End If
        '20170530
        SQL &= "GROUP BY "
        ' Grouping by staff_id returns each staff member once, even when several cmp_order rows
        ' match one staff_id.
        SQL &= "staff_id "

        SQL &= "ORDER BY "

        ' With the flag set, staff are listed by cmp_order and staff_id breaks ties. Without it,
        ' they are listed by staff_id alone.
        If bGetCmpOrder = True Then
            SQL &= "co.cmp_order, "
        End If

        SQL &= "s.staff_id"
        Return SQL
    End Function

    Public Function fetchRoom(ByVal psLocation As String) As String
        SQL = "SELECT room_id, room_name, location_id FROM room "
        ' psLocation is written unquoted, so it must hold a numeric literal.
        SQL &= "WHERE location_id = " & psLocation & " "
        SQL &= "ORDER BY room_id"
        Return SQL
    End Function

    '20170222
    Public Function countExist(ByVal psPatID As String, _
                               ByVal psStart As String, ByVal psEnd As String, _
                               Optional ByVal psLocationID As String = "", _
                               Optional ByVal psRoomID As String = "", _
                               Optional ByVal psRegID As String = "") As String
        SQL = "SELECT COUNT(*) AS COUNTExist FROM registration "

        ' There are three overlap tests: the new start falls inside an existing slot, the new end
        ' falls inside one, or an existing slot lies wholly within the new range. For an existing
        ' slot of 10:00–10:30, a new 10:15–10:45 matches the first test, 09:45–10:15 matches the
        ' second, and 09:00–11:00 matches the third. A back-to-back 10:30–11:00 matches none of
        ' them, because 10:30 < 10:30 is false.
        SQL &= "WHERE ((#" & psStart & "# >= reg_start_time AND #" & psStart & "# < reg_end_time) "
        SQL &= "OR (#" & psEnd & "# > reg_start_time AND #" & psEnd & "# < reg_end_time) "
        SQL &= "OR (reg_start_time >= #" & psStart & "# AND reg_end_time <= #" & psEnd & "#)) "

        '20170616
        SQL &= "AND pat_id = '" & psPatID & "' AND regStatus_id <> 10 AND reg_status = true AND "
        '20170223
        SQL &= "reg_location_id = " & IIf(psLocationID = "", sLocationID, psLocationID) & ""

        '20170411
        SQL &= IIf(psRegID = "", "", " AND reg_id <> '" & psRegID & "'")

        ' The type 0 branch keeps the #-delimited date literals and skips the room filter. The
        ' type 1 branch adds the room exclusion and then replaces every # in the whole statement
        ' with a single quote.
        Select Case type
            Case 0
            Case 1
                If psRoomID <> "" Then
                    ' psRoomID is written unquoted, so it must hold a numeric literal.
                    SQL &= " AND room_id <> " & psRoomID
                End If
                '20170307
                SQL = Replace(SQL, "#", "'")
        End Select
        Return SQL
    End Function

    '20170208
    Public Function insertReg(ByVal psRegID As String, ByVal psPatID As String, ByVal psStaffID As String, _
                              ByVal psCMP As String, ByVal psCMPSc As String, ByVal psCMPEn As String, ByVal psCMPCode As String, _
                              ByVal psRegStaff As String, ByVal psRegStaffSc As String, ByVal psRegStaffEn As String, _
                              ByVal psStart As String, ByVal psEnd As String, _
                              Optional ByVal psLocationID As String = "", _
                              Optional ByVal psRoomID As String = "") As String
        '@2017.10.06
        SQL = "INSERT INTO registration ("
        ' There are 22 columns here, and the VALUES list below must keep the same count and order.
        SQL &= "reg_id, pat_id, staff_id, reg_cmp_name_tc, reg_cmp_name_sc, reg_cmp_name_en, "
        SQL &= "reg_cmp_code, reg_staff_tc, reg_staff_sc, reg_staff_en, "
        SQL &= "reg_start_time, reg_end_time, reg_status, regStatus_id, "
        SQL &= "reg_prepaid, "
        SQL &= "room_id, reg_location_id, location_id, "
        SQL &= "create_by, create_dt, update_by, update_dt) VALUES ("
        SQL &= "'" & SqlText(psRegID) & "', "
        SQL &= "'" & SqlText(psPatID) & "', "
        SQL &= "'" & SqlText(psStaffID) & "', "
        SQL &= "'" & SqlText(psCMP) & "', "
        SQL &= "'" & SqlText(psCMPSc) & "', "
        SQL &= "'" & SqlText(psCMPEn) & "', "
        SQL &= "'" & SqlText(psCMPCode) & "', "
        SQL &= "'" & SqlText(psRegStaff) & "', "
        SQL &= "'" & SqlText(psRegStaffSc) & "', "
        SQL &= "'" & SqlText(psRegStaffEn) & "', "
        SQL &= "'" & SqlText(psStart) & "', "
        SQL &= "'" & SqlText(psEnd) & "', "
        ' reg_status and regStatus_id are both written as '1', and reg_prepaid is written as '0'.
        SQL &= "'" & 1 & "', "
        SQL &= "'" & 1 & "', "
        SQL &= "'" & 0 & "', "
        ' An empty room id stores NULL rather than an empty string.
        SQL &= IIf(psRoomID = "", "NULL, ", "'" & SqlText(psRoomID) & "', ")
        '20170201
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & sLocationID & "', "
        ' create_by and update_by both take psRegStaff, and both timestamps come from the
        ' database's NOW().
        SQL &= "'" & SqlText(psRegStaff) & "', "
        SQL &= "NOW(), "
        SQL &= "'" & SqlText(psRegStaff) & "', "
        SQL &= "NOW() "
        SQL &= ")"
        Return SQL
    End Function

    '20170915
    Public Function insertNonScheduleReg(ByVal psRegID As String, ByVal psPatID As String, ByVal psStaffID As String, _
                              ByVal psCMP As String, ByVal psCMPSc As String, ByVal psCMPEn As String, ByVal psCMPCode As String, _
                              ByVal psRegStaff As String, ByVal psRegStaffSc As String, ByVal psRegStaffEn As String, _
                              ByVal psStart As String, _
                              Optional ByVal psLocationID As String = "") As String
        ' Unlike insertReg, this statement has no room_id column and places reg_prepaid after the
        ' two location columns, so its VALUES follow this order instead.
        SQL = "INSERT INTO registration ("
        SQL &= "reg_id, pat_id, staff_id, reg_cmp_name_tc, reg_cmp_name_sc, reg_cmp_name_en, "
        SQL &= "reg_cmp_code, reg_staff_tc, reg_staff_sc, reg_staff_en, "
        SQL &= "reg_start_time, reg_end_time, reg_status, regStatus_id, "
        SQL &= "reg_location_id, location_id, "
        SQL &= "reg_prepaid, "
        SQL &= "create_by, create_dt, update_by, update_dt) VALUES ("
        SQL &= "'" & SqlText(psRegID) & "', "
        SQL &= "'" & SqlText(psPatID) & "', "
        SQL &= "'" & SqlText(psStaffID) & "', "
        SQL &= "'" & SqlText(psCMP) & "', "
        SQL &= "'" & SqlText(psCMPSc) & "', "
        SQL &= "'" & SqlText(psCMPEn) & "', "
        SQL &= "'" & SqlText(psCMPCode) & "', "
        SQL &= "'" & SqlText(psRegStaff) & "', "
        SQL &= "'" & SqlText(psRegStaffSc) & "', "
        SQL &= "'" & SqlText(psRegStaffEn) & "', "
        SQL &= "'" & SqlText(psStart) & "', "
        ' The end time stays NULL and regStatus_id is written as '3', where insertReg writes an
        ' end time and '1'.
        SQL &= "NULL, "
        SQL &= "'" & 1 & "', "
        SQL &= "'" & 3 & "', "
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & sLocationID & "', "
        '@2017.10.06
        SQL &= "0,"
        SQL &= "'" & SqlText(psRegStaff) & "', "
        SQL &= "NOW(), "
        SQL &= "'" & SqlText(psRegStaff) & "', "
        SQL &= "NOW() "
        SQL &= ")"
        Return SQL
    End Function

    Public Function updateReg(ByVal psRegID As String, ByVal psStaffID As String, _
                              ByVal psCMP As String, ByVal psCMPSc As String, ByVal psCMPEn As String, ByVal psCMPCode As String, _
                              ByVal psRegStaff As String, ByVal psStart As String, ByVal psEnd As String, _
                              ByVal psRegStatus As String, ByVal psStatus As String, _
                              Optional ByVal psLocationID As String = "", _
                              Optional ByVal psRoomID As String = "") As String
        ' When an argument is empty, its column is assigned to itself and keeps its stored value.
        ' Only non-empty arguments change a column, so psEnd = "" produces reg_end_time =
        ' reg_end_time.
        SQL = "UPDATE registration SET "
        SQL &= "staff_id = " & IIf(psStaffID = "", "staff_id", "'" & SqlText(psStaffID) & "'") & ", "
        SQL &= "reg_cmp_name_tc = " & IIf(psCMP = "", "reg_cmp_name_tc", "'" & SqlText(psCMP) & "'") & ", "
        ' The sc and en names are gated on psCMP rather than on their own arguments. They change
        ' together only when psCMP is given, and an empty psCMPSc then writes ''.
        SQL &= "reg_cmp_name_sc = " & IIf(psCMP = "", "reg_cmp_name_sc", "'" & SqlText(psCMPSc) & "'") & ", "
        SQL &= "reg_cmp_name_en = " & IIf(psCMP = "", "reg_cmp_name_en", "'" & SqlText(psCMPEn) & "'") & ", "
        SQL &= "reg_cmp_code = " & IIf(psCMPCode = "", "reg_cmp_code", "'" & SqlText(psCMPCode) & "'") & ", "
        SQL &= "reg_start_time = " & IIf(psStart = "", "reg_start_time", "'" & SqlText(psStart) & "'") & ", "
        SQL &= "reg_end_time = " & IIf(psEnd = "", "reg_end_time", "'" & SqlText(psEnd) & "'") & ", "
        ' reg_arrive_time, update_by and update_dt are set on every call, whatever the other
        ' arguments hold.
        SQL &= "reg_arrive_time = NOW(), "
        SQL &= "room_id = " & IIf(psRoomID = "", "room_id", "'" & SqlText(psRoomID) & "'") & ", "
        SQL &= "regStatus_id = " & IIf(psRegStatus = "", "regStatus_id", "'" & SqlText(psRegStatus) & "'") & ", "
        SQL &= "reg_status = " & IIf(psStatus = "", "reg_status", "'" & SqlText(psStatus) & "'") & ", "
        SQL &= "reg_location_id = " & IIf(psLocationID = "", "reg_location_id", "'" & SqlText(psLocationID) & "'") & ", "
        SQL &= "update_by = '" & SqlText(psRegStaff) & "', "
        SQL &= "update_dt = NOW() "
        SQL &= "WHERE reg_id = '" & SqlText(psRegID) & "'"
        Return SQL
    End Function

    '20170328
    Public Function updateGenSet(ByVal psGenSetName As String, ByVal psGenSetVal As String, Optional ByVal psStaffName As String = "") As String
        ' When no row has this genSet_name, the UPDATE matches nothing. InsertGenSet below writes
        ' the same columns for a new row.
        SQL = "UPDATE general_setting SET "
        SQL &= " genSet_val = '" & SqlText(psGenSetVal) & "',update_by =  '" & SqlText(psStaffName) & "',update_dt = NOW() "
        SQL &= " WHERE genSet_name = '" & SqlText(psGenSetName) & "'"
        Return SQL
    End Function

    '20170721
    Public Function InsertGenSet(ByVal psGenSetName As String, ByVal psGenSetVal As String, Optional ByVal psStaffName As String = "") As String
        SQL = "INSERT INTO general_setting "
        SQL &= " (genSet_name, genSet_val, update_by, update_dt) "
        SQL &= " VALUES "
        SQL &= " ('" & SqlText(psGenSetName) & "', '" & SqlText(psGenSetVal) & "', '" & SqlText(psStaffName) & "', NOW())"
        Return SQL
    End Function

    Public Function ucRegistration_updateOrder(ByVal psRegID As String, ByVal psColumn As String, ByVal piConsultOrder As Integer) As String
        SQL = "UPDATE registration SET "
        ' psColumn is inserted as the column name, and piConsultOrder is written as an unquoted
        ' integer.
        SQL &= psColumn & " = " & piConsultOrder & " "
        SQL &= " WHERE reg_id = '" & psRegID & "'"
        Return SQL
    End Function

    '20170626
    Public Function fetchIncomingReg(ByVal psPatId As String, ByVal psDate As String) As String
        ' psDate is compared as text against reg_start_time, so it must be in a date-time format
        ' the database reads. Registrations starting at or after it are returned.
        SQL = "SELECT * FROM registration WHERE pat_id = '" & psPatId & "' AND reg_start_time >= '" & psDate & "'"
        Return SQL
    End Function

    Public Function fetchSpecificCmpSchedule(ByVal psStaffId As String, ByVal psLocationId As String, ByVal psDate As String) As String
        ' A schedule matches when cmpSchedule_all = 1 or when its start–end range covers psDate.
        ' The newest create_dt comes first, and psLocationId is written unquoted.
        SQL = "SELECT * From cmp_schedule " & _
              "WHERE staff_id = '" & psStaffId & "'" & _
              " AND cmpSchedule_location_id = " & psLocationId & _
              " AND (cmpSchedule_all = 1 OR (cmpSchedule_all = 0 AND cmpSchedule_start_time <= '" & psDate & "' AND cmpSchedule_end_time >= '" & psDate & "')) ORDER BY create_dt DESC"
        Return SQL
    End Function

    '@20170724
    '========== BEGIN ==========
    Public Function report_fetchReportHeader() As String
        SQL = "Select * From report_setting"
        Return SQL
    End Function

    Public Function report_getPatLabelData(ByVal psPatID As String, ByVal encryptKey As String) As String

        SQL = "SELECT "
        SQL &= "p.pat_id, "
        ' pat_chi_name reads pat_name_tc when msLang is "en", the same fallback fetchReg uses, and
        ' each decrypted value is converted to text with encryptKey.
        SQL &= "convert(AES_DECRYPT(p.pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ", '" & encryptKey & "'), char) as pat_chi_name, "
        SQL &= "convert(AES_DECRYPT(p.pat_name_en, '" & encryptKey & "'), char) as pat_eng_name, "
        ' The birth date comes back as text such as 1980/01/05.
        SQL &= "date_format(p.pat_dob, '%Y/%m/%d') as pat_dob, "
        SQL &= "p.pat_sex, "
        SQL &= "convert(AES_DECRYPT(p.pat_hkid, '" & encryptKey & "'), char) as pat_hkid, "
        SQL &= "p.pat_tel_1, "
        SQL &= "p.pat_tel_2, "
        SQL &= "p.pat_addr, "
        SQL &= "p.pat_status , "
        SQL &= " g.payGrp_item_name_" & msLang & " AS payGrp_item_name "
        SQL &= "FROM "
        ' With this comma join, a patient whose payGrp_id has no payment_group row returns no row
        ' at all.
        SQL &= "patient p, payment_group g "
        SQL &= "WHERE p.pat_id = '" & psPatID & "' AND p.payGrp_id = g.payGrp_id "

        Return SQL
    End Function
    '==========  END  ==========

End Class
