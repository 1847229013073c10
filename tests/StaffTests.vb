' Job 2: staff, groups, access rights, login and password settings.
Public Class StaffTests

    ''' <summary>
    ''' Uses MySQL, traditional Chinese and location 3. Covers staff insert and update, groups,
    ''' access rights, login checks, password changes and the password-policy query.
    ''' </summary>
    <Fact>
    Public Sub StaffJob()
        Dim cSQL As clsSQL = NewSQL(1, "tc", "3")
        Dim drStaff As DataRow = Row("staffGrp_id", "3-002", "staff_name_tc", "陳醫師", "staff_name_sc", "陈医师", "staff_name_en", "Dr O'Chan",
                                     "branch_id", "B1", "room_id", "R2", "id_number", "A1234567", "id_type", "HKID", "duty_code", "D1", "duty_name", "Doctor",
                                     "duty_grade_code", "G1", "duty_grade_name", "Senior", "birthday", "1980/01/02", "staff_class", "C", "staff_education_level", "M",
                                     "staff_login_name", "chan", "staff_login_pw", "pw1", "staff_quest", "pet", "staff_answer", "cat",
                                     "staff_cmp_qualification", "Q", "staff_cmp_code", "M001", "staff_salary", "30000", "staff_status", "1")
        ' The new staff id is an argument. The login name, password, question and answer are
        ' wrapped in AES_ENCRYPT with the key, and the location '3' comes from the settings.
        Dim sInsert As String = cSQL.InsertStaff(drStaff, "3-0009", "amy", "k3y")
        Assert.StartsWith("INSERT INTO staff (staff_id, staffGrp_id, staff_name_tc, staff_name_sc, staff_name_en,", sInsert)
        Assert.Contains("VALUES ('3-0009', '3-002', '陳醫師', '陈医师', 'Dr O''Chan', 'B1', 'R2', ", sInsert)
        Assert.Contains("AES_ENCRYPT('chan','k3y'), AES_ENCRYPT('pw1','k3y'), AES_ENCRYPT('pet','k3y'), AES_ENCRYPT('cat','k3y'), 'Q', 'M001', '30000', '1', '3', 'amy', NOW()", sInsert)

        ' The row now lacks the password column and gains staff_id. UpdateStaff still builds,
        ' leaves the password out of the SET list, and uses the id in the WHERE clause.
        drStaff.Table.Columns.Remove("staff_login_pw")
        drStaff.Table.Columns.Add("staff_id")
        drStaff("staff_id") = "3-0009"
        Dim sUpdate As String = cSQL.UpdateStaff(drStaff, "bob", "k3y")
        Assert.StartsWith("UPDATE staff SET id_type = 'HKID', id_number = 'A1234567', ", sUpdate)
        Assert.Contains("staff_login_name = AES_ENCRYPT('chan','k3y'), ", sUpdate)
        Assert.Contains("staff_name_en = 'Dr O''Chan', ", sUpdate)
        Assert.DoesNotContain("staff_login_pw", sUpdate)
        Assert.EndsWith("location_id = '3', update_by = 'bob', update_dt = NOW() WHERE staff_id = '3-0009'", sUpdate)

        ' The two Boolean arguments are written as the literals True and False.
        Assert.Equal("INSERT INTO staff_group (staffGrp_id, staffGrp_name_tc, staffGrp_name_sc, staffGrp_name_en, staffGrp_cmp, staffGrp_status, location_id, create_by, create_dt, update_by, update_dt) VALUES ('3-003', '醫師', '医师', 'Doctor''s', True, False, '3', 'amy', NOW(), 'amy', NOW() )",
                     cSQL.insertStaffGroup("3-003", "醫師", "医师", "Doctor's", True, False, "amy"))
        Assert.Equal("INSERT INTO access_right (staffGrp_id, accessRight_item_id, accessRight_name, accessRight_status, location_id, create_by, create_dt, update_by, update_dt) VALUES ('3-003', 'A05', 'Billing', '1', '3', 'amy', NOW(), 'amy', NOW() )",
                     cSQL.insertAccessRight(Row("accessRight_item_id", "A05", "accessRight_name", "Billing", "accessRight_status", "1"), "3-003", "amy"))
        ' The MySQL login check compares the decrypted password with binary, which makes that
        ' comparison case-sensitive.
        Assert.Equal("SELECT IF(COUNT(*)=0,false,true) AS login_status FROM staff WHERE convert(AES_DECRYPT(staff_login_name,'k3y'),char) = 'chan' AND binary convert(AES_DECRYPT(staff_login_pw,'k3y'),char) = 'Pw1'",
                     cSQL.verifyLogin("chan", "Pw1", "k3y"))
        ' updatePSW trims the new password, then doubles its quote and encrypts it with the key.
        ' The configured location is stamped with the change.
        Assert.Equal("Update staff SET staff_login_pw = AES_ENCRYPT('new''2','k3y'), location_id = '3', update_by = 'amy', update_dt = NOW() WHERE staff_id = '3-0009'",
                     cSQL.updatePSW(Row("staff_login_pw", " new'2 ", "staff_id", "3-0009"), "amy", "k3y"))
        Assert.Equal("SELECT * FROM general_setting WHERE genSet_name LIKE '%set_%'", cSQL.fetchpwdSetting())
    End Sub

    ''' <summary>
    ''' Access compares the plain login and password columns. For the login name Admin, the MySQL
    ''' query drops binary before the password comparison.
    ''' </summary>
    <Fact>
    Public Sub VerifyLoginForAccessAndForTheAdminAccount()
        Assert.Equal("SELECT IIF(COUNT(*)=0,false,true) AS login_status FROM staff WHERE staff_login_name = 'chan' AND staff_login_pw = 'Pw1'",
                     NewSQL(0).verifyLogin("chan", "Pw1"))
        Dim sAdmin As String = NewSQL(1).verifyLogin("Admin", "NIMDA", "k3y")
        Assert.EndsWith("AND  convert(AES_DECRYPT(staff_login_pw,'k3y'),char) = 'NIMDA'", sAdmin)
        Assert.DoesNotContain("binary", sAdmin)
    End Sub

    ''' <summary>
    ''' These overloads take separate arguments instead of a row. MySQL doubles quotes and, in the
    ''' password, also the backslash. UpdateStaff and UpdateGroup wrap column names in backticks.
    ''' </summary>
    <Fact>
    Public Sub StaffAndGroupTextIsEscaped()
        Dim cSQL As clsSQL = NewSQL(1)
        Dim sInsert As String = cSQL.InsertStaff("1-0001", "1-002", "o'neil", "p'w\", "O'Neil", "M1", "q", "a", False, "a'my")
        Assert.Contains(" 'o''neil', 'p''w\\', 'O''Neil',", sInsert)
        Assert.EndsWith(" 'a''my', NOW() , 'a''my', NOW())", sInsert)
        Dim sUpdate As String = cSQL.UpdateStaff("1-0001", "1-002", "o'neil", "pw", "O'Neil", "M1", "q", "a", False, "amy", #2026-12-01#, "b'ob")
        Assert.Contains("`staff_login_name` = 'o''neil',", sUpdate)
        Assert.Contains("`staff_name_tc` = 'O''Neil',", sUpdate)
        Assert.Contains("`update_by` = 'b''ob'", sUpdate)
        Assert.Contains("VALUES ('1-003', 'Dr''s', 'Dr''s', 'Dr''s', '", cSQL.InsertGroup("1-003", "Dr's", "Dr's", "Dr's", True, "A", "amy", False))
        Assert.Contains("`staffGrp_name_tc` = 'Dr''s', `staffGrp_name_sc` = 'Dr''s', `staffGrp_name_en` = 'Dr''s',",
                        cSQL.UpdateGroup("1-003", "Dr's", "Dr's", "Dr's", True, "A", "amy", False, "amy", "2026/12/01"))
        Assert.StartsWith("UPDATE staff_group SET staffGrp_name_tc = 'Dr''s', staffGrp_name_sc = 'Dr''s', staffGrp_name_en = 'Dr''s', ",
                          cSQL.updateStaffGroup("1-003", "Dr's", "Dr's", "Dr's", True, True, "amy"))
    End Sub

    ''' <summary>
    ''' NamedRow gives each policy column its own name as its value. The update is limited to
    ''' general settings whose name matches '%set_%'.
    ''' </summary>
    <Fact>
    Public Sub PasswordPolicyUpdatesOnlyThePolicyRows()
        Dim drPolicy As DataRow = NamedRow("set_upper, set_lower, set_num, set_special, set_len, set_Len_Val, set_PwdAge, set_PwdAge_val")
        Assert.EndsWith("update_dt = NOW() WHERE genSet_name LIKE '%set_%'", NewSQL(1).PwdSetting(drPolicy, "amy"))
    End Sub

End Class
