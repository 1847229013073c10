Imports System.IO

Partial Public Class clsSQL
    ''' <summary>
    ''' Shared buffer for every builder below: each method overwrites it and returns it, so the
    ''' field only ever holds the most recently built statement.
    ''' </summary>
    Dim SQL As String = ""
    ''' <summary>
    ''' Stays -1 until the constructor runs. It becomes 0 when the config file is missing, has no
    ''' tables or has no Type row; otherwise it holds the parsed Type value.
    ''' </summary>
    Dim type as Integer = -1
    ''' <summary>
    ''' Location prefix used to filter and stamp rows. If the constructor exits early (no config
    ''' file or no tables), this stays "" rather than "1", because the "1" default is only applied
    ''' inside the With block.
    ''' </summary>
    Dim sLocationID As String = ""
    ''' <summary>
    ''' Default "1" applies only on early exit. When the config has a Location row but no
    ''' DispLocation row, this copies sLocationID instead.
    ''' </summary>
    Dim sDispLocationID As String = "1"
    ''' <summary>
    ''' Spliced into a column name in GetUserDetail, e.g. "tc" gives sl.staff_name_tc, so the value
    ''' must match an existing staff_name_ suffix.
    ''' </summary>
    Dim msLang As String = "tc"
    ''' <summary>
    ''' When True, the group insert/update builders drop staffGrp_name_en from both the column list
    ''' and the value list together, keeping the two lists aligned.
    ''' </summary>
    Dim mbSkipGroupNameEn As Boolean = False

''' <summary>
''' Reads the optional XML config that sets type, location, display location and language. The copy
''' under My Documents\.TCMA wins over the one beside the assembly.
''' </summary>
Public Sub New()
    ' 確認設定檔存在
    Dim ds As New DataSet()
    Dim dr() As DataRow
    Dim docConfigPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\.TCMA\Config"

    Dim dllPath As String = Replace(Reflection.Assembly.GetExecutingAssembly.Location, "Lib\", "")
    Dim filePath As String = ""

    If System.IO.File.Exists(docConfigPath) Then
        filePath = docConfigPath
    Else
        filePath = dllPath.Substring(0, dllPath.LastIndexOf("\")) & "\Config"
    End If


    ' On a missing file only type is set; the location and language fields keep their initial
    ' values.
    If Not (System.IO.File.Exists(filePath)) Then
        type = 0
        Exit Sub
    End If

    ' The file is loaded as a DataSet. The code below expects a table named "setting" holding
    ' name/value rows.
    ds.ReadXml(filePath)
    If ds.Tables.Count = 0 Then
        type = 0
        Exit Sub
    End If

    With ds.Tables("setting")
        dr = .Select("name = 'Type'")
        If dr.Length = 0 Then
            type = 0
        Else
            ' The value is trimmed and passed to CInt, so a non-numeric Type value throws here
            ' instead of falling back to 0.
            type = CInt(dr(0)("value").ToString.Trim)
        End If

        dr = .Select("name = 'Location'")
        If dr.Length = 0 Then
            sLocationID = "1"
        Else
            sLocationID = dr(0)("value").ToString.Trim
        End If

        ' This must run after the Location lookup, because the fallback copies the sLocationID
        ' just read.
        dr = .Select("name = 'DispLocation'")
        If dr.Length = 0 Then
            sDispLocationID = sLocationID
        Else
            sDispLocationID = dr(0)("value").ToString.Trim
        End If

        dr = .Select("name = 'Language'")
        If dr.Length = 0 Then
            msLang = "tc"
        Else
            msLang = dr(0)("value").ToString.Trim
        End If

    End With
End Sub

''' <summary>
''' Lists groups with all three language names, leaving out id '1-001', ordered by id.
''' </summary>
Public Function GetUserGroup() As String
    SQL = "SELECT "
    SQL += "staffGrp_id, "
    SQL += "staffGrp_name_tc, staffGrp_name_sc, staffGrp_name_en "
    SQL += "FROM staff_group "
    SQL += "WHERE staffGrp_id <> '1-001' "
    SQL += "ORDER BY staffGrp_id"
    Return SQL

End Function

''' <summary>
''' The id is placed between quotes exactly as given, with no SqlText call.
''' </summary>
Public Function GetpatientName(ByVal pat_id As String) As String
    SQL = "SELECT * FROM patient  where pat_id ='" & pat_id & "'"
    Return SQL
End Function

Public Function GetStaff(ByVal iGrpID As String) As String
    SQL = "SELECT * FROM staff where staffGrp_id ='" & iGrpID & "' order by staff_id"
    Return SQL
End Function

Public Function GetGroup() As String
    SQL = "SELECT * FROM staff_group where staffGrp_id <> '1-001' order by staffGrp_id"
    Return SQL
End Function

Public Function GetGrpCU(ByVal iGrpID As String) As String
    SQL = "SELECT create_by, create_dt FROM staff_group WHERE staffGrp_id = '" & iGrpID & "'"
    Return SQL
End Function

Public Function GetStaffCU(ByVal iStaffID As String) As String
    SQL = "SELECT create_by, create_dt FROM staff WHERE staff_id = '" & iStaffID & "'"
    Return SQL
End Function

Public Function GetGroupAuth(ByVal iGrpID As String) As String
    SQL = "SELECT "
    SQL += "staffGrp_name_tc, staffGrp_name_sc, staffGrp_name_en, "
    SQL += "staffGrp_auth, "
    SQL += "staffGrp_status "
    SQL += "FROM staff_group "
    SQL += "WHERE staffGrp_id = '" & iGrpID & "'"
    Return SQL

End Function

''' <summary>
''' Despite the alias maxID, this returns the row count of staff_group, not the largest id.
''' </summary>
Public Function GetMaxGrpID() As String
    SQL = "SELECT count(*) as maxID FROM staff_group"
    Return SQL
End Function

Public Function GetMaxStaffID() As String
    SQL = "SELECT max(staff_id) as max_staff_no FROM staff"
    Return SQL
End Function

''' <summary>
''' Builds the column list and the value list in parallel; both are guarded by mbSkipGroupNameEn.
''' chkCMP becomes '-1' or '0', and bNoUse inverts into status, so bNoUse=False gives status 1.
''' Creator and updater are both sStaffName, stamped with NOW().
''' </summary>
Public Function InsertGroup(ByVal iMaxGrpID As String, ByVal iGroupName_tc As String, ByVal iGroupName_sc As String, _
                            ByVal iGroupName_en As String, ByVal chkCMP As Boolean, ByVal sAcuth As String, _
                            ByVal sStaffName As String, ByVal bNoUse As Boolean) As String
    SQL = "INSERT INTO `staff_group` (`staffGrp_id`, `staffGrp_name_tc`, `staffGrp_name_sc`,"
    If Not mbSkipGroupNameEn Then
        SQL += " `staffGrp_name_en`,"
    End If


    SQL += " `staffGrp_cmp`, `staffGrp_auth`, `staffGrp_status`,"
    SQL += " `create_by`, `create_dt`, `update_by`, `update_dt`)"
    ' Each value segment ends by opening the next quote: after the sc name comes ", '", which
    ' either the en name or the cmp value then fills and closes.
    SQL += " VALUES ('" & SqlText(iMaxGrpID) & "', '" & SqlText(iGroupName_tc) & "', '" & SqlText(iGroupName_sc) & "', '"
    If Not mbSkipGroupNameEn Then
        SQL += SqlText(iGroupName_en) & "', '"
    End If
    SQL += IIf(chkCMP, -1, 0) & "', '" & SqlText(sAcuth) & "', " & IIf(bNoUse, 0, 1) & ", "
    SQL += " '" & SqlText(sStaffName) & "', NOW(), '" & SqlText(sStaffName) & "', NOW())"
    Return SQL

End Function

''' <summary>
''' Unlike updateStaffGroup, this also rewrites create_by and create_dt from the caller's values.
''' dtCreate is parsed with CDate and re-emitted as yyyy/MM/dd HH:mm:ss, so an unparseable string
''' throws here.
''' </summary>
Public Function UpdateGroup(ByVal iGrpID As String, ByVal iGroupName_tc As String, ByVal iGroupName_sc As String, _
                            ByVal iGroupName_en As String, ByVal chkCMP As Boolean, ByVal sAcuth As String, _
                            ByVal sStaffName As String, ByVal bNoUse As Boolean, ByVal sCreateBy As String, _
                            ByVal dtCreate As String) As String
    SQL = "UPDATE `staff_group` SET "
    SQL += " `staffGrp_name_tc` = '" & SqlText(iGroupName_tc) & "', `staffGrp_name_sc` = '" & SqlText(iGroupName_sc) & "',"

    If Not mbSkipGroupNameEn Then
        SQL += " `staffGrp_name_en` = '" & SqlText(iGroupName_en) & "',"
    End If

    ' The cmp flag is written quoted as '-1' or '0', while status is written unquoted as 0 or 1.
    SQL += " `staffGrp_auth` = '" & SqlText(sAcuth) & "', staffGrp_cmp = '" & IIf(chkCMP, -1, 0) & "', staffGrp_status =  " & IIf(bNoUse, 0, 1) & ", "
    SQL += " `create_by` = '" & SqlText(sCreateBy) & "', `create_dt` = '" & Format(CDate(dtCreate), "yyyy/MM/dd HH:mm:ss") & "', `update_by` = '" & SqlText(sStaffName) & "', `update_dt` = NOW() "
    SQL += " WHERE (`staffGrp_id` = '" & SqlText(iGrpID) & "')"
    Return SQL

End Function

''' <summary>
''' The values go in as given without SqlText. The location comes from psLocationID, not from the
''' configured sLocationID, and personal_val defaults to "0".
''' </summary>
Public Function InsertCMPPersonal(ByVal iStaffID As String, ByVal sType As String, ByVal psCreatBy As String, ByVal psLocationID As String, Optional ByVal sVal As String = "0") As String
    SQL = "INSERT INTO `personal_setting` "
    SQL += " (`staff_id`, "
    SQL += " `personal_type`, "
    SQL += " `personal_val`, "
    SQL += " `location_id`, "
    SQL += " `create_by`, `create_dt`, `update_by`, `update_dt`) "
    SQL += " VALUES "
    SQL += " ('" & iStaffID & "', "
    SQL += " '" & sType & "', "
    SQL += " '" & sVal & "', "
    SQL += " '" & psLocationID & "', "
    SQL += " '" & psCreatBy & "', NOW(), '" & psCreatBy & "', NOW())"

    Return SQL

End Function

''' <summary>
''' Joins staff to staff_group through the WHERE clause. The result is empty unless the staff id
''' belongs to the given group. The name column is chosen by msLang and aliased to staff_name.
''' </summary>
Public Function GetUserDetail(ByVal sStaffNum As String, ByVal iGroupNum As String) As String
    SQL = "SELECT "

    SQL += "sg.staffGrp_id, "
    SQL += "sl.staff_id, "
    SQL += "sl.staff_login_name, "
    SQL += "sl.staff_login_pw, "
    SQL += "sl.staff_name_" & msLang & " AS staff_name, "
    SQL += "sl.staff_cmp_code, "
    SQL += "sl.staff_quest, "
    SQL += "sl.staff_answer, "
    SQL += "sl.staff_status "

    SQL += " FROM staff sl,staff_group sg "
    SQL += " WHERE sl.staff_id = '" & sStaffNum & "' "
    SQL += " and sl.staffGrp_id = '" & iGroupNum & "' "
    SQL += " and sl.staffGrp_id =sg.staffGrp_id "
    Return SQL

End Function

''' <summary>
''' The display name is stored only in staff_name_tc. Status is 1 unless bNoUse is set.
''' </summary>
Public Function InsertStaff(ByVal psStaffID As String, ByVal iGrpID As String, ByVal sLoginName As String, ByVal sLoginPW As String, _
                            ByVal sStaffName As String, ByVal sCMPCode As String, ByVal sQuestion As String, ByVal sAnswer As String, _
                            ByVal bNoUse As Boolean, ByVal sCreateBy As String) As String
    SQL = "INSERT INTO `staff` (`staff_id`, `staffGrp_id`,"
    SQL += " `staff_login_name`, `staff_login_pw`, `staff_name_tc`,"
    SQL += " `staff_cmp_code`, `staff_quest`, `staff_answer`,"
    SQL += " `staff_status`,"
    SQL += " `create_by`, `create_dt`, `update_by`, `update_dt`)"
    SQL += " VALUES"
    SQL += " ('" & SqlText(psStaffID) & "', '" & SqlText(iGrpID) & "',"
    SQL += " '" & SqlText(sLoginName) & "', '" & SqlText(sLoginPW) & "', '" & SqlText(sStaffName) & "',"
    SQL += " '" & SqlText(sCMPCode) & "', '" & SqlText(sQuestion) & "', '" & SqlText(sAnswer) & "',"
    SQL += " " & IIf(bNoUse, 0, 1) & ","
    SQL += " '" & SqlText(sCreateBy) & "', NOW() , '" & SqlText(sCreateBy) & "', NOW())"
    Return SQL

End Function

''' <summary>
''' Overwrites every column, including the creation fields, which are rebuilt from dtCreateDate
''' formatted as yyyy/MM/dd HH:mm:ss.
''' </summary>
Public Function UpdateStaff(ByVal sStaffID As String, ByVal iGrpID As String, ByVal sLoginName As String, ByVal sLoginPW As String, _
                            ByVal sStaffName As String, ByVal sCMPCode As String, ByVal sQuestion As String, ByVal sAnswer As String, _
                            ByVal bNoUse As Boolean, ByVal sCreateBy As String, dtCreateDate As Date, ByVal sUpdateBy As String) As String
    SQL = "UPDATE `staff` SET"
    SQL += " `staffGrp_id` = '" & SqlText(iGrpID) & "', `staff_login_name` = '" & SqlText(sLoginName) & "',"
    SQL += " `staff_login_pw` = '" & SqlText(sLoginPW) & "', `staff_name_tc` = '" & SqlText(sStaffName) & "', `staff_cmp_code` = '" & SqlText(sCMPCode) & "',"
    SQL += " `staff_quest` = '" & SqlText(sQuestion) & "', `staff_answer` = '" & SqlText(sAnswer) & "', `staff_status` = " & IIf(bNoUse, 0, 1) & ","
    SQL += " `create_by` = '" & SqlText(sCreateBy) & "', `create_dt` = '" & Format(dtCreateDate, "yyyy/MM/dd HH:mm:ss") & "', `update_by` = '" & SqlText(sUpdateBy) & "', `update_dt` = NOW()"
    SQL += " WHERE (`staff_id` = '" & SqlText(sStaffID) & "')"

    Return SQL

End Function

''' <summary>
''' A soft delete: the row stays and only staff_status becomes 0.
''' </summary>
Public Function DeleteStaff(ByVal sStaffID As String) As String
    SQL = "UPDATE `staff` SET"
    SQL += " `staff_status` = 0"
    SQL += " WHERE (`staff_id` = '" & sStaffID & "')"

    Return SQL
End Function

''' <summary>
''' Marks only the group row. DeleteGroupDetail (next) sets status '0' on every staff row with that
''' group id; callers that want members deactivated too run both statements.
''' </summary>
Public Function DeleteGroup(ByVal sGrpID As String) As String
    SQL = "UPDATE `staff_group` SET"
    SQL += " `staffGrp_status` = '0'"
    SQL += " WHERE (`staffGrp_id` = '" & sGrpID & "')"

    Return SQL
End Function

Public Function DeleteGroupDetail(ByVal sGrpID As String) As String
    SQL = "UPDATE `staff` SET"
    SQL += " `staff_status` = '0'"
    SQL += " WHERE (`staffGrp_id` = '" & sGrpID & "')"

    Return SQL
End Function

Public Function ChkStaff() As String
    SQL = "SELECT * FROM staff"

    Return SQL
End Function

''' <summary>
''' Matches only the first character of staff_id against sLocationID. With location "2", the ids
''' 2-005 and 2-010 give 2-010. A location longer than one character never equals the one-character
''' MID, so MAX returns NULL.
''' </summary>
Public Function fetchMaxStaffID() As String
    SQL = "SELECT MAX(staff_id) AS max_id FROM staff "
    SQL += "WHERE MID(staff_id,1,1) = '" & sLocationID & "'"
    Return SQL
End Function

Public Function fetchMaxGrpID() As String
    SQL = "SELECT MAX(staffGrp_id) AS max_id FROM staff_group "
    SQL += "WHERE MID(staffGrp_id,1,1) = '" & sLocationID & "'"
    Return SQL
End Function

''' <summary>
''' Returns groups for the configured location plus those with no location, leaving out '1-001'.
''' </summary>
Public Function fetchStaffGroup() As String
    SQL = "SELECT * FROM staff_group "
    SQL += String.Format("WHERE staffGrp_id <> '1-001' AND (location_id='{0}' OR location_id is NULL) ", sLocationID)
    SQL += "ORDER BY staffGrp_id"
    Return SQL
End Function

Public Function fetchAccessRight() As String
    SQL = "SELECT * FROM access_right ORDER BY accessRight_item_id"
    Return SQL
End Function

''' <summary>
''' The two Boolean flags are concatenated directly, so VB writes them as the text True or False,
''' not as 0/1. location_id is stamped from the configured sLocationID.
''' </summary>
Public Function insertStaffGroup(ByVal psStaffGrpID As String, _
                                ByVal psStaffGrp_tc As String, _
                                ByVal psStaffGrp_sc As String, _
                                ByVal psStaffGrp_en As String, _
                                ByVal pbStaffGrpCMP As Boolean, _
                                ByVal pbStaffGrpStatus As Boolean, _
                                ByVal psStaff As String) As String

    SQL = "INSERT INTO staff_group ("

    SQL += "staffGrp_id, staffGrp_name_tc, staffGrp_name_sc, "
    If Not mbSkipGroupNameEn Then
        SQL += "staffGrp_name_en, "
    End If
    SQL += "staffGrp_cmp, staffGrp_status, "
    SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("

    SQL += "'" & SqlText(psStaffGrpID) & "', "
    SQL += "'" & SqlText(psStaffGrp_tc) & "', "
    SQL += "'" & SqlText(psStaffGrp_sc) & "', "
    If Not mbSkipGroupNameEn Then
        SQL += "'" & SqlText(psStaffGrp_en) & "', "
    End If
    SQL += pbStaffGrpCMP & ", "
    SQL += pbStaffGrpStatus & ", "
    SQL += "'" & sLocationID & "', "
    SQL += "'" & SqlText(psStaff) & "', "
    SQL += "NOW(), "
    SQL += "'" & SqlText(psStaff) & "', "
    SQL += "NOW() "

    SQL += ")"

    Return SQL
End Function

''' <summary>
''' Leaves create_by and create_dt untouched. The cmp flag is mapped to 0/1 through IIf, while
''' status is still written as True/False text.
''' </summary>
Public Function updateStaffGroup(ByVal psStaffGrpID As String, _
                                 ByVal psStaffGrp_tc As String, _
                                 ByVal psStaffGrp_sc As String, _
                                 ByVal psStaffGrp_en As String, _
                                 ByVal pbStaffGrpCMP As Boolean, _
                                 ByVal pbStaffGrpStatus As Boolean, _
                                 ByVal psStaff As String) As String
    SQL = "UPDATE staff_group SET "
    SQL += "staffGrp_name_tc = '" & SqlText(psStaffGrp_tc) & "', "
    SQL += "staffGrp_name_sc = '" & SqlText(psStaffGrp_sc) & "', "
    If Not mbSkipGroupNameEn Then
        SQL += "staffGrp_name_en = '" & SqlText(psStaffGrp_en) & "', "
    End If
    SQL += "staffGrp_cmp = " & IIf(pbStaffGrpCMP = False, 0, 1) & ", "
    SQL += "staffGrp_status = " & pbStaffGrpStatus & ", "
    SQL += "update_by = '" & SqlText(psStaff) & "', "
    SQL += "update_dt = NOW() "

    SQL += "WHERE staffGrp_id = '" & SqlText(psStaffGrpID) & "'"

    Return SQL
End Function

''' <summary>
''' Copies the item id, name and status from pdr (for example a row from fetchAccessRight), trimmed,
''' into a new row for psStaffGrpID. The group id and staff name go in without SqlText.
''' </summary>
Public Function insertAccessRight(ByVal pdr As DataRow, ByVal psStaffGrpID As String, ByVal psStaff As String) As String

    SQL = "INSERT INTO access_right ("
    SQL += "staffGrp_id, accessRight_item_id, accessRight_name, accessRight_status, "
    SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("

    SQL += "'" & psStaffGrpID & "', "
    SQL += "'" & pdr("accessRight_item_id").ToString.Trim & "', "
    SQL += "'" & pdr("accessRight_name").ToString.Trim & "', "
    SQL += "'" & pdr("accessRight_status").ToString.Trim & "', "
    SQL += "'" & sLocationID & "', "
    SQL += "'" & psStaff & "', "
    SQL += "NOW(), "
    SQL += "'" & psStaff & "', "
    SQL += "NOW() "

    SQL += ")"

    Return SQL
End Function

''' <summary>
''' Keyed on accessRight_id, which is written unquoted, so the row must hold a numeric id. The row's
''' location_id is also reset to the configured location.
''' </summary>
Public Function updateAccessRight(ByVal pdr As DataRow, ByVal psStaff As String) As String
    SQL = "UPDATE access_right SET "
    SQL += "accessRight_status = '" & pdr("accessRight_status").ToString.Trim & "', "
    SQL += "location_id = '" & sLocationID & "', "
    SQL += "update_by = '" & psStaff & "', "
    SQL += "update_dt = NOW() "
    SQL += "WHERE accessRight_id = " & pdr("accessRight_id").ToString.Trim

    Return SQL

End Function

''' <summary>
''' Decrypts the login name, password, question and answer with AES_DECRYPT using psEncryptKey and
''' converts each to char. The key is written into the statement as a quoted literal. Rows are
''' limited to the configured location, exclude '1-001', and are ordered by group and then staff.
''' </summary>
Public Function fetchStaff(ByVal psEncryptKey As String) As String

    SQL = "SELECT"

    SQL += " staff_id, staffGrp_id, staff_name_tc, staff_name_sc, staff_name_en,"
    SQL += " id_number,id_type,duty_code,duty_name,duty_grade_code,duty_grade_name,birthday,staff_class,staff_education_level,"
    SQL += " branch_id,room_id,"

    SQL += " convert(AES_DECRYPT(staff_login_name,'" & psEncryptKey & "'),char) AS staff_login_name,"
    SQL += " convert(AES_DECRYPT(staff_login_pw,'" & psEncryptKey & "'),char) AS staff_login_pw,"

    SQL += " convert(AES_DECRYPT(staff_quest,'" & psEncryptKey & "'),char) AS staff_quest,"
    SQL += " convert(AES_DECRYPT(staff_answer,'" & psEncryptKey & "'),char) AS staff_answer,"

    SQL += " staff_cmp_qualification, staff_cmp_code, staff_salary, staff_status"

    SQL += " FROM staff"

    SQL += String.Format(" WHERE staff_id <> '1-001' AND location_id='{0}'", sLocationID)
    SQL += " ORDER BY staffGrp_id, staff_id"

    Return SQL

End Function

End Class
