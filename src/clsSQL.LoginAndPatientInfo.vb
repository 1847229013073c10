Option Strict Off
Option Explicit On

Partial Public Class clsSQL

#Region "Variables"

#End Region

#Region "Maintenance - Licence"
    ''' <summary>
    ''' Builds an UPDATE for the licence row whose licence_GUID matches psGUID. Like every builder
    ''' here, it writes the shared SQL field and returns it, so each call replaces the text from the
    ''' previous one. location_id comes from the class field sLocationID, not from a parameter.
    ''' </summary>
    Public Function updateLicenceStatus(ByVal psGUID As String, ByVal psMac As String, ByVal psPCName As String, ByVal pbStatus As Boolean, _
                                        ByVal psStaffNo As String, ByVal psStaffName_tc As String, ByVal psStaffName_sc As String, ByVal psStaffName_en As String) As String

        SQL = "UPDATE licence SET "
        SQL += "licence_mac_addr = '" & quoteText(psMac) & "',"
        SQL += "licence_pc_name = '" & quoteText(psPCName) & "',"
        ' Concatenating a Boolean writes the text True or False, which the database reads as a
        ' boolean literal.
        SQL += "licence_login_status = " & pbStatus & ", "
        SQL += "location_id = '" & sLocationID & "', "
        SQL += "staff_id = '" & quoteText(psStaffNo) & "', "
        SQL += "staff_name_tc = '" & quoteText(psStaffName_tc) & "', "
        SQL += "staff_name_sc = '" & quoteText(psStaffName_sc) & "', "
        SQL += "staff_name_en = '" & quoteText(psStaffName_en) & "' "
        SQL += "WHERE licence_GUID = '" & quoteText(psGUID) & "'"

        Return SQL

    End Function


    ''' <summary>
    ''' licence_id is written without quotes, so psLicenceID must be numeric text.
    ''' </summary>
    Public Function deleteLicence(ByVal psLicenceID As String) As String

        SQL = "DELETE FROM licence WHERE licence_id = " & psLicenceID & ""

        Return SQL

    End Function
#End Region

#Region "Login"
    ''' <summary>
    ''' Escapes a value for use inside a single-quoted literal. Quotes are doubled on every engine,
    ''' so O'Brien becomes O''Brien. Backslashes are doubled only when type is 1, the MySQL branch,
    ''' so a\b becomes a\\b. Nothing is returned as is, and concatenating Nothing in Visual Basic
    ''' adds an empty string.
    ''' </summary>
    Private Function quoteText(ByVal psValue As String) As String
        If psValue Is Nothing Then Return psValue
        If type = 1 Then psValue = psValue.Replace("\", "\\")
        Return psValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns one column, status, as 1 or 0 from staff_status for the given login name. type must
    ''' be 0 or 1. With any other value, SQL is left as the previous builder set it and that text is
    ''' returned.
    ''' </summary>
    Public Function verifyLoginStatus(ByVal psName As String, Optional ByVal psEncryptKey As String = "") As String
        Select Case type
            Case 0  'access

                SQL = "SELECT IIF(staff_status=true,1,0) AS status FROM staff "
                SQL += "WHERE staff_login_name = '" & quoteText(psName) & "'"

            Case 1  'mysql

                SQL = "SELECT IF(staff_status=true,1,0) AS status FROM staff "
                ' On MySQL the login name is stored encrypted. It is decrypted with psEncryptKey
                ' and converted to char before it is compared with the plain name.
                SQL += "WHERE convert(AES_DECRYPT(staff_login_name,'" & psEncryptKey & "'),char) = '" & quoteText(psName) & "'"

        End Select
        Return SQL
    End Function
    ''' <summary>
    ''' Gives exactly one row: login_status is false when no staff row matches both name and
    ''' password, and true otherwise. The aggregate needs no GROUP BY.
    ''' </summary>
    Public Function verifyLogin(ByVal psName As String, ByVal psPWD As String, Optional ByVal psEncryptKey As String = "") As String

        ' The conditional function is IIF on Access (type 0) and IF on MySQL.
        SQL = "SELECT " & IIf(type = 0, "IIF", "IF") & "(COUNT(*)=0,false,true) AS login_status FROM staff "

        Select Case type
            Case 0  'access

                SQL += "WHERE staff_login_name = '" & quoteText(psName) & "' AND "
                SQL += "staff_login_pw = '" & quoteText(psPWD) & "'"

            Case 1  'mysql

                SQL += "WHERE convert(AES_DECRYPT(staff_login_name,'" & psEncryptKey & "'),char) = '" & quoteText(psName) & "' AND "

                ' psName and psPWD must not be Nothing, since ToLower is called on them. For this
                ' one name and password pair, in any letter case, the binary keyword is left out,
                ' so the comparison follows the column collation. Every other pair is compared
                ' byte for byte, which is case-sensitive. For example, "ADMIN" with "NIMDA" takes
                ' the non-binary branch.
                If psName.ToLower = "admin" AndAlso psPWD.ToLower = "nimda" Then  'For admin, no need case sensitive
                    SQL += " convert(AES_DECRYPT(staff_login_pw,'" & psEncryptKey & "'),char) = '" & quoteText(psPWD) & "'"
                Else
                    SQL += "binary convert(AES_DECRYPT(staff_login_pw,'" & psEncryptKey & "'),char) = '" & quoteText(psPWD) & "'"
                End If

        End Select

        Return SQL

    End Function
    ''' <summary>
    ''' Sets staff_status to false for the given login name. verifyLoginStatus later reads this
    ''' value as 0. The name match is the same one used by the other login builders.
    ''' </summary>
    Public Function updateStaffStatus(ByVal psName As String, Optional ByVal psEncryptKey As String = "") As String
        SQL = "UPDATE staff SET "
        SQL += "staff_status = false "
        Select Case type
            Case 0  'access

                SQL += "WHERE staff_login_name = '" & quoteText(psName) & "'"
            Case 1  'mysql

                SQL += "WHERE convert(AES_DECRYPT(staff_login_name,'" & psEncryptKey & "'),char) = '" & quoteText(psName) & "'"

        End Select
        Return SQL
    End Function

    ''' <summary>
    ''' Returns the question, answer and password columns for a login name. On MySQL each is
    ''' decrypted with the same key and aliased back to its plain column name, so callers read the
    ''' same names on both engines.
    ''' </summary>
    Public Function fetchStaffQuestion(ByVal psName As String, Optional ByVal psEncryptKey As String = "") As String
        Select Case type
            Case 0  'access

                SQL = "SELECT staff_quest, staff_answer, staff_login_pw FROM Staff "
                SQL += "WHERE staff_login_name = '" & quoteText(psName) & "'"

            Case 1  'mysql

                SQL = "SELECT "
                SQL += "convert(AES_DECRYPT(staff_quest,'" & psEncryptKey & "'),char) AS staff_quest, "
                SQL += "convert(AES_DECRYPT(staff_answer,'" & psEncryptKey & "'),char) AS staff_answer, "
                SQL += "convert(AES_DECRYPT(staff_login_pw,'" & psEncryptKey & "'),char) AS staff_login_pw FROM staff "
                SQL += "WHERE convert(AES_DECRYPT(staff_login_name,'" & psEncryptKey & "'),char) = '" & quoteText(psName) & "'"

        End Select

        Return SQL

    End Function

    ''' <summary>
    ''' Uses the same name and password match as verifyLogin, but returns the staff profile. The
    ''' LEFT JOIN keeps staff with no group, and for them staffGrp_auth is NULL. s.staffGrp_id is
    ''' qualified because both tables have that column.
    ''' </summary>
    Public Function fetchStaff(ByVal psName As String, ByVal psPWD As String, Optional ByVal psEncryptKey As String = "") As String
        SQL = "SELECT staff_id, s.staffGrp_id, staff_name_tc, staff_name_sc, staff_name_en, staff_cmp_code, staffGrp_auth "
        SQL += "FROM staff AS s LEFT JOIN staff_group AS sg ON s.staffGrp_id = sg.staffGrp_id "

        Select Case type
            Case 0  'access

                SQL += "WHERE staff_login_name = '" & quoteText(psName) & "' AND "
                SQL += "staff_login_pw = '" & quoteText(psPWD) & "'"

            Case 1  'mysql

                SQL += "WHERE convert(AES_DECRYPT(staff_login_name,'" & psEncryptKey & "'),char) = '" & quoteText(psName) & "' AND "
                If psName.ToLower = "admin" AndAlso psPWD.ToLower = "nimda" Then  'For admin, no need case sensitive
                    SQL += " convert(AES_DECRYPT(staff_login_pw,'" & psEncryptKey & "'),char) = '" & quoteText(psPWD) & "'"
                Else
                    SQL += "binary convert(AES_DECRYPT(staff_login_pw,'" & psEncryptKey & "'),char) = '" & quoteText(psPWD) & "'"
                End If

        End Select

        Return SQL

    End Function

    Public Function fetchPersonalSetting(ByVal psStaffID As String) As String

        ' Returns every personal_setting row for the staff id, in no set order.
        SQL = "SELECT * FROM personal_setting WHERE staff_id = '" & quoteText(psStaffID) & "'"

        Return SQL

    End Function
#End Region
#Region "Medical Images"
    Public Function fetchMaxImgID(ByVal psConsultID As String)

        ' Image ids begin with the consultation id, so LIKE 'id%' gathers them. MAX compares them
        ' as text, so for ids "C1_01" and "C1_02" it returns "C1_02".
        SQL = "SELECT MAX(img_id) AS MAXID FROM image_detail WHERE img_id LIKE '" & psConsultID & "%'"

        Return SQL
    End Function
    ''' <summary>
    ''' Returns one row whose COUNTRcd holds the number of image rows for the consultation.
    ''' </summary>
    Public Function countImage(ByVal psConsultID As String)

        Select Case type
            Case 0  'access

                SQL = "SELECT IIF(COUNT(*) IS NULL,'0',COUNT(*)) AS COUNTRcd FROM image WHERE consult_id = '" & psConsultID & "'"

            Case 1  'mysql

                SQL = "SELECT IF(COUNT(*) IS NULL,'0',COUNT(*)) AS COUNTRcd FROM image WHERE consult_id = '" & psConsultID & "'"

        End Select

        Return SQL
    End Function

    ''' <summary>
    ''' A new row gets the same staff name and NOW() in both its create and update stamps.
    ''' </summary>
    Public Function insertImage(ByVal psImgID As String, ByVal psConsultID As String, ByVal psStaffName As String)

        SQL = "INSERT INTO image ("
        SQL += "img_id, consult_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & quoteText(psImgID) & "', '" & quoteText(psConsultID) & "', '" & quoteText(psStaffName) & "', NOW(), '" & quoteText(psStaffName) & "', NOW())"

        Return SQL
    End Function
    ''' <summary>
    ''' Same stamping as insertImage, plus the file path for the detail row.
    ''' </summary>
    Public Function insertImageDetail(ByVal psImgID As String, ByVal psConsultID As String, ByVal psImgPath As String, ByVal psStaffName As String)

        SQL = "INSERT INTO image_detail ("
        SQL += "img_id, consult_id, imgDtl_path, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" & quoteText(psImgID) & "', '" & quoteText(psConsultID) & "', '" & quoteText(psImgPath) & "', '" & quoteText(psStaffName) & "', NOW(), '" & quoteText(psStaffName) & "', NOW())"

        Return SQL
    End Function
    ''' <summary>
    ''' Matches on img_id and writes the same img_id back, so the id does not change. Only the path
    ''' and update stamps change, on every detail row with that id.
    ''' </summary>
    Public Function updateImageDetail(ByVal psImgID As String, ByVal psImgPath As String, ByVal psStaffName As String)

        SQL = "UPDATE image_detail SET "
        SQL += "img_id = '" & quoteText(psImgID) & "', "
        SQL += "imgDtl_path = '" & quoteText(psImgPath) & "', "
        SQL += "update_by = '" & quoteText(psStaffName) & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE img_id = '" & quoteText(psImgID) & "'"

        Return SQL
    End Function
#End Region
#Region "Patient Information"
    Public Function patInfo_getPayGrp() As String

        ' Only payment groups whose status is true are returned.
        SQL = "SELECT * FROM payment_group WHERE payGrp_status = true"

        Return SQL

    End Function

    Public Function patInfo_getRel() As String

        SQL = "Select * FROM relation ORDER BY rel_id"

        Return SQL

    End Function

    ''' <summary>
    ''' GROUP BY yields each distinct referral text once. Empty strings are dropped, and NULLs are
    ''' dropped too because NULL &lt;&gt; '' is not true.
    ''' </summary>
    Public Function patInfo_getRef() As String

        SQL = "SELECT pat_referal_other FROM patient WHERE pat_referal_other <> '' GROUP BY pat_referal_other"

        Return SQL

    End Function

    ''' <summary>
    ''' Fetches a patient by id. The Access branch selects all columns plus empty pat_hkid_d,
    ''' pat_tel_1_d and pat_tel_2_d placeholders, so both engines return those names. pbShowAll is
    ''' read only on MySQL; Access always keeps pat_status = 1.
    ''' </summary>
    Public Function patInfo_getPatID(ByVal psPatID As String, Optional ByVal psEncryptKey As String = "", Optional ByVal pbShowAll As Boolean = False) As String

        Select Case type

            Case 0  'Access

                SQL = "SELECT *, '' as pat_hkid_d, '' as pat_tel_1_d, '' as pat_tel_2_d FROM patient WHERE pat_id = '" & quoteText(psPatID) & "' AND pat_status = 1"

            Case 1  'MySql/MariaDB

                SQL = "SELECT p.pat_id, p.pat_email,"
                ' Picks the Chinese name column from msLang. "en" reads pat_name_tc, and any other
                ' value reads its own suffix, so "sc" reads pat_name_sc.
                SQL += " convert(AES_DECRYPT(p.pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ", '" & psEncryptKey & "'), char) as pat_chi_name, "
                SQL += " convert(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), char) as pat_eng_name, "
                Select Case msLang
                    Case "en"
                        ' In English, the stored '男' becomes M, and every other value, NULL
                        ' included, becomes F.
                        SQL += " IF(p.pat_sex = '男', 'M', 'F') AS pat_sex, "
                    Case Else
                        SQL += " p.pat_sex, "
                End Select
                SQL += " convert(AES_DECRYPT(p.pat_hkid, '" & psEncryptKey & "'), char) as pat_hkid, "
                SQL += " '' as pat_hkid_d, p.pat_tel_1, '' as pat_tel_1_d, p.pat_tel_2, '' as pat_tel_2_d, p.payGrp_id, p.pat_dob, p.pat_addr,p.pat_referal, p.pat_remark, p.pat_referal_other, p.pat_status FROM patient p WHERE p.pat_id = '" & quoteText(psPatID) & "' "
                If pbShowAll = False Then
                    SQL += " AND p.pat_status = 1 "
                End If
                SQL += " ORDER BY p.update_dt DESC "

        End Select

        Return SQL

    End Function

    ''' <summary>
    ''' Finds patients sharing an HKID. On MySQL the given HKID is encrypted with the same key and
    ''' compared with the stored bytes. This matches because AES_ENCRYPT gives the same bytes for
    ''' the same text and key. MySQL leaves out psPatID and does not filter on status. Access keeps
    ''' only active patients and does not use psPatID.
    ''' </summary>
    Public Function patInfo_getHKID(ByVal psHKID As String, ByVal psPatID As String, Optional ByVal psEncryptKey As String = "") As String

        Select Case type

            Case 0  'Access

                SQL = "SELECT * FROM patient WHERE pat_hkid = '" & quoteText(psHKID) & "' AND pat_status = 1"

            Case 1  'MySql/MariaDB

                SQL = "SELECT pat_id, "
                SQL += " convert(AES_DECRYPT(pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ", '" & psEncryptKey & "'), char) as pat_chi_name, "
                SQL += " convert(AES_DECRYPT(pat_name_en, '" & psEncryptKey & "'), char) as pat_eng_name, "
                Select Case msLang
                    Case "en"
                        SQL += " IF(pat_sex = '男', 'M', 'F') AS pat_sex, "
                    Case Else
                        SQL += " pat_sex, "
                End Select
                SQL += " convert(AES_DECRYPT(pat_hkid, '" & psEncryptKey & "'), char) as pat_hkid, "
                SQL += " '' as pat_hkid_d, pat_tel_1, '' as pat_tel_1_d, pat_tel_2, '' as pat_tel_2_d FROM patient WHERE pat_hkid = AES_ENCRYPT('" & quoteText(psHKID) & "', '" & psEncryptKey & "') and pat_id <> '" & quoteText(psPatID) & "' ORDER BY update_dt DESC"

        End Select

        Return SQL

    End Function

    ''' <summary>
    ''' Returns the 50 most recently updated patients: TOP 50 on Access, LIMIT 50 on MySQL. Only
    ''' MySQL restricts to sLocationID and adds location_name.
    ''' </summary>
    Public Function patInfo_getPatData(Optional ByVal psEncryptKey As String = "", Optional ByVal pbShowAll As Boolean = False) As String

        Select Case type

            Case 0  'Access

                SQL = "SELECT Top 50 pat_id, pat_chi_name, pat_eng_name, pat_sex, pat_hkid, '' as pat_hkid_d, pat_tel_1, '' as pat_tel_1_d, pat_tel_2, '' as pat_tel_2_d,pat_referal_other FROM patient WHERE pat_status = true ORDER BY update_dt DESC"

            Case 1  'MySql/MariaDB

                SQL = "SELECT p.pat_id, p.pat_email,"
                SQL += " convert(AES_DECRYPT(p.pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ", '" & psEncryptKey & "'), char) as pat_chi_name, "
                SQL += " convert(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), char) as pat_eng_name, "
                Select Case msLang
                    Case "en"
                        SQL += " IF(p.pat_sex = '男', 'M', 'F') AS pat_sex, "
                    Case Else
                        SQL += " p.pat_sex, "
                End Select
                SQL += " convert(AES_DECRYPT(p.pat_hkid, '" & psEncryptKey & "'), char) as pat_hkid, "
                SQL += " '' as pat_hkid_d, p.pat_tel_1, '' as pat_tel_1_d, p.pat_tel_2, '' as pat_tel_2_d, p.pat_status,l.location_name FROM patient p"
                SQL += " LEFT JOIN location l on p.location_id=l.location_id"
                ' 1=1 lets the optional conditions below each start with AND.
                SQL += " where 1=1 "
                If pbShowAll = False Then
                    SQL += " AND p.pat_status = 1 "
                End If
                SQL += String.Format(" AND p.location_id='{0}'", Me.sLocationID)
                SQL += " ORDER BY p.update_dt DESC LIMIT 50"

        End Select

        Return SQL

    End Function

    ''' <summary>
    ''' psFilter is inserted as raw SQL and must be a complete condition that uses this engine's
    ''' column names, with the p alias on MySQL. The fixed conditions are joined after it with AND.
    ''' AND binds tighter than OR, so a filter containing OR should be wrapped in parentheses. On
    ''' Access, sLocationID is unquoted and must be numeric.
    ''' </summary>
    Public Function patInfo_getPatByFilter(ByVal psFilter As String, Optional ByVal psEncryptKey As String = "", Optional ByVal pbShowAll As Boolean = False) As String

        Select Case type

            Case 0  'Access

                SQL = "SELECT Top 50 pat_id, pat_chi_name, pat_eng_name, pat_sex, pat_hkid, '' as pat_hkid_d, pat_tel_1, '' as pat_tel_1_d, pat_tel_2, '' as pat_tel_2_d,pat_referal_other FROM patient WHERE " & psFilter & " and pat_status = true AND location_id = " & sLocationID & " ORDER BY update_dt DESC"

            Case 1  'MySql/MariaDB

                SQL = "SELECT p.pat_id, p.pat_email,"
                SQL += " convert(AES_DECRYPT(p.pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ", '" & psEncryptKey & "'), char) as pat_chi_name, "
                SQL += " convert(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), char) as pat_eng_name, "
                Select Case msLang
                    Case "en"
                        SQL += " IF(p.pat_sex = '男', 'M', 'F') AS pat_sex, "
                    Case Else
                        SQL += " p.pat_sex, "
                End Select
                SQL += " convert(AES_DECRYPT(p.pat_hkid, '" & psEncryptKey & "'), char) as pat_hkid, "
                SQL += " '' as pat_hkid_d, p.pat_tel_1, '' as pat_tel_1_d, p.pat_tel_2, '' as pat_tel_2_d, p.pat_status,l.location_name FROM patient p"
                SQL += " LEFT JOIN location l on p.location_id=l.location_id WHERE " & psFilter & " "
                If pbShowAll = False Then
                    SQL += " AND p.pat_status = 1 "
                End If
                SQL += String.Format(" AND p.location_id='{0}'", Me.sLocationID)
                SQL += " ORDER BY p.update_dt DESC LIMIT 50"

        End Select

        Return SQL

    End Function

    ''' <summary>
    ''' When pbShowBooking is False, returns all consultation rows for the patient. When it is True,
    ''' returns that patient's registrations from today onward, earliest first.
    ''' </summary>
    Public Function patInfo_getRegRecord(ByVal psPatID As String, Optional ByVal pbShowBooking As Boolean = False, Optional ByVal psEncryptKey As String = "") As String

        If pbShowBooking = False Then

            'Consultation Record
            SQL = "SELECT * FROM consultation AS c WHERE c.pat_id = '" & psPatID & "'"

        Else

            'Registration record
            SQL = "SELECT "

            ' Access keeps names in plain columns, while MySQL decrypts them with the language
            ' rule used in patInfo_getPatID.
            Select Case type

                Case 0  'Access

                    SQL += " p.pat_chi_name as pat_chi_name, "
                    SQL += " p.pat_eng_name as pat_eng_name, "

                Case 1  'MySql/MariaDB

                    SQL += " convert(AES_DECRYPT(p.pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ", '" & psEncryptKey & "'), char) as pat_chi_name, "
                    SQL += " convert(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), char) as pat_eng_name, "

            End Select

            SQL += " convert(AES_DECRYPT(p.pat_hkid, '" & psEncryptKey & "'), char) as pat_hkid, "
            SQL += " p.pat_id as pat_id, "
            SQL += " r.reg_start_time as reg_start_time, "
            SQL += " r.reg_end_time as reg_end_time, "
            SQL += " p.pat_dob as pat_dob, "
            SQL += " p.pat_sex as pat_sex, "
            SQL += " p.pat_tel_1 as pat_tel_1, "
            SQL += " p.pat_tel_2 as pat_tel_2"

            ' The two tables are listed with commas, and the p.pat_id = r.pat_id condition in
            ' WHERE joins them.
            SQL += " FROM patient p, registration r "

            Select Case type

                Case 0  'Access

                    ' The dates are compared as zero-padded yyyy/MM/dd text, and that text sorts
                    ' in date order. Only regStatus_id 1 is kept.
                    SQL += " WHERE FORMAT(reg_start_time, 'yyyy/MM/dd') >= FORMAT(Now(), 'yyyy/MM/dd') AND r.regStatus_id = 1 AND p.pat_id = r.pat_id AND p.pat_id = '" & psPatID & "' "

                Case 1  'MySql/MariaDB

                    ' DATEDIFF counts whole days and ignores the time. A booking at 08:00 today
                    ' still gives 0 at 09:00, so it is kept. Here regStatus_id 1 and 2 are both
                    ' kept.
                    SQL += " WHERE datediff(reg_start_time,Now()) >=0 AND (r.regStatus_id = 1 or r.regStatus_id = 2) AND p.pat_id = r.pat_id AND p.pat_id = '" & psPatID & "' "

            End Select

            ' Earliest start first, so the next booking comes first.
            SQL += " ORDER BY reg_start_time ASC"

        End If

        Return SQL

    End Function
#End Region

End Class
