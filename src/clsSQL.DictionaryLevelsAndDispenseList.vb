Partial Public Class clsSQL

#Region "Consultation "

#Region "Dictionary"

#Region "Level 2"

    ''' <summary>
    ''' Level-2 insert in the same shape as insertDict1, but only the content has quotes doubled.
    ''' psRel, pinyin, stk_no, ids and staff are inserted as they stand.
    ''' </summary>
    Public Function insertDict2(ByVal pdr As DataRow, _
                             ByVal psRel As String, _
                             ByVal psStaff As String, _
                             Optional ByVal psDt As String = "", _
                             Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO dictionary_catagory_2 ("
        SQL += "dictCat2_id, dictCat1_id, dictCat2_order, dictCat2_content, "
        SQL += "dictCat2_rel_txt, dictCat2_pinyin, dictCat2_stk_no, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("

        SQL += "'" & pdr("dictCat2_id").ToString & "', "
        SQL += "'" & pdr("dictCat1_id").ToString & "', "
        SQL += "'" & pdr("dictCat2_order").ToString & "', "
        SQL += "'" & pdr("dictCat2_content").ToString.Replace("'", "''") & "', "
        SQL += "'" & psRel & "', "
        SQL += "'" & pdr("dictCat2_pinyin").ToString & "', "
        SQL += "'" & pdr("dictCat2_stk_no").ToString & "', "

        SQL += "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "

        SQL += "'" & psStaff & "', "
        ' An empty psDt gives NOW() for both timestamps. A non-empty psDt is quoted as given, so
        ' it must already be date text the database accepts.
        SQL += IIf(psDt = "", "NOW()", "'" & psDt & "'") & ", "
        SQL += "'" & psStaff & "', "
        SQL += IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL += ")"


        Return SQL
    End Function

    ''' <summary>
    ''' Rewrites every editable field and the update audit pair. Changing dictCat1_id in the row
    ''' moves the entry under another level-1 parent.
    ''' </summary>
    Public Function updateDict2(ByVal pdr As DataRow, _
                                ByVal psRel As String, _
                                ByVal psStaff As String, _
                                Optional ByVal psDt As String = "", _
                                Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE dictionary_catagory_2 SET "
        SQL += "dictCat1_id = '" & pdr("dictCat1_id").ToString & "', "
        SQL += "dictCat2_order = '" & pdr("dictCat2_order").ToString & "', "
        SQL += "dictCat2_content = '" & pdr("dictCat2_content").ToString.Replace("'", "''") & "', "
        SQL += "dictCat2_rel_txt = '" & psRel & "', "
        SQL += "dictCat2_pinyin = '" & pdr("dictCat2_pinyin").ToString & "', "
        SQL += "dictCat2_stk_no = '" & pdr("dictCat2_stk_no").ToString & "', "
        SQL += "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL += "WHERE dictCat2_id = " & pdr("dictCat2_id").ToString

        Return SQL
    End Function

    ''' <summary>
    ''' Deletes one level-2 row by its unquoted id. Its level-3 children are not touched.
    ''' </summary>
    Public Function deleteDict2(ByVal psID As String) As String
        SQL = "DELETE FROM dictionary_catagory_2 WHERE dictCat2_id = " & psID & ""

        Return SQL
    End Function

#End Region

#Region "Level 3"

    ''' <summary>
    ''' Level-3 counterpart of insertDict2, linked to its parent through dictCat2_id. Only the
    ''' content has quotes doubled.
    ''' </summary>
    Public Function insertDict3(ByVal pdr As DataRow, _
                                ByVal psRel As String, _
                                ByVal psStaff As String, _
                                Optional ByVal psDt As String = "", _
                                Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO dictionary_catagory_3 ("
        SQL += "dictCat3_id, dictCat2_id, dictCat3_order, dictCat3_content, "
        SQL += "dictCat3_rel_txt, dictCat3_pinyin, dictCat3_stk_no, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("

        SQL += "'" & pdr("dictCat3_id").ToString & "', "
        SQL += "'" & pdr("dictCat2_id").ToString & "', "
        SQL += "'" & pdr("dictCat3_order").ToString & "', "
        SQL += "'" & pdr("dictCat3_content").ToString.Replace("'", "''") & "', "
        SQL += "'" & psRel & "', "
        SQL += "'" & pdr("dictCat3_pinyin").ToString & "', "
        SQL += "'" & pdr("dictCat3_stk_no").ToString & "', "

        SQL += "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "

        SQL += "'" & psStaff & "', "
        SQL += IIf(psDt = "", "NOW()", "'" & psDt & "'") & ", "
        SQL += "'" & psStaff & "', "
        SQL += IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL += ")"


        Return SQL
    End Function

    ''' <summary>
    ''' Like updateDict2, one level down. Changing dictCat2_id reparents the level-3 entry.
    ''' </summary>
    Public Function updateDict3(ByVal pdr As DataRow, _
                                ByVal psRel As String, _
                                ByVal psStaff As String, _
                                Optional ByVal psDt As String = "", _
                                Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE dictionary_catagory_3 SET "
        SQL += "dictCat2_id = '" & pdr("dictCat2_id").ToString & "', "
        SQL += "dictCat3_order = '" & pdr("dictCat3_order").ToString & "', "
        SQL += "dictCat3_content = '" & pdr("dictCat3_content").ToString.Replace("'", "''") & "', "
        SQL += "dictCat3_rel_txt = '" & psRel & "', "
        SQL += "dictCat3_pinyin = '" & pdr("dictCat3_pinyin").ToString & "', "
        SQL += "dictCat3_stk_no = '" & pdr("dictCat3_stk_no").ToString & "', "
        SQL += "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL += "WHERE dictCat3_id = " & pdr("dictCat3_id").ToString

        Return SQL
    End Function

    ''' <summary>
    ''' Deletes one level-3 row by its unquoted id.
    ''' </summary>
    Public Function deleteDict3(ByVal psID As String) As String
        SQL = "DELETE FROM dictionary_catagory_3 WHERE dictCat3_id = " & psID & ""

        Return SQL
    End Function

#End Region

    ''' <summary>
    ''' Table, column and filter are placed as raw SQL text. An empty psFilter gives no WHERE
    ''' clause. For example, ("dictionary_set", "dictSet_id", "") yields "SELECT MAX(dictSet_id) AS
    ''' ID FROM dictionary_set ". psFilter must be a complete condition without the WHERE keyword.
    ''' </summary>
    Public Function fetchMaxID(ByVal psTableName As String, _
                               ByVal psIDColName As String, _
                               ByVal psFilter As String) As String
        SQL = "SELECT MAX(" & psIDColName & ") AS ID FROM " & psTableName & " "
        SQL += IIf(psFilter = "", "", "WHERE " & psFilter)
        Return SQL
    End Function


    ''' <summary>
    ''' Returns every dictionary set with all columns, in display order.
    ''' </summary>
    Public Function frmConcultation_RefreshDictInfo() As String
        SQL = "SELECT * FROM dictionary_set ORDER BY dictSet_order"
        Return SQL
    End Function


    ''' <summary>
    ''' The set id is inserted unquoted, so sDict_1_no must be numeric text.
    ''' </summary>
    Public Function frmConcultation_GetDictInfo(ByVal sDict_1_no As String) As String
        SQL = "SELECT * FROM dictionary_tab WHERE dictSet_id = " & sDict_1_no & " ORDER BY dictTab_order"

        Return SQL
    End Function

    ''' <summary>
    ''' type 0 emits IIF and type 1 emits IF; both wrap the same count. The joins walk tab to level
    ''' 1 to level 2, and the IS NOT NULL test keeps only paths that reach a level-2 row. A count
    ''' above 0 therefore means the tab has at least one level-2 entry below it.
    ''' </summary>
    Public Function getDictLevel(ByVal psDict_2_no As String) As String
        SQL = "SELECT " & IIf(type = 0, "IIF", "IF") & "(COUNT(*) IS NULL,0,COUNT(*)) AS count_no "
        SQL += "FROM ((dictionary_tab AS d2 LEFT JOIN dictionary_catagory_1 AS d3 ON d2.dictTab_id = d3.dictTab_id) "
        SQL += "LEFT JOIN dictionary_catagory_2 AS d4 ON d3.dictCat1_id = d4.dictCat1_id) "
        SQL += "WHERE d2.dictTab_id = " & psDict_2_no & " AND d4.dictCat1_id IS NOT NULL"

        Return SQL
    End Function


    ''' <summary>
    ''' Same text as fetchDictLevel with level 1.
    ''' </summary>
    Public Function fetchDictCat1(ByVal psDict_2_no As String) As String
        SQL = "SELECT * FROM dictionary_catagory_1 WHERE dictTab_id = " & psDict_2_no & " ORDER BY dictCat1_order, dictCat1_stk_no"
        Return SQL
    End Function

    ''' <summary>
    ''' Level 1 returns the tab's level-1 rows. Level 2 returns level-1 rows joined to their level-2
    ''' children, dropping level-1 rows that have none. Any other piLevel leaves the shared SQL
    ''' field unchanged, so the text from the previous builder call is returned.
    ''' </summary>
    Public Function fetchDictLevel(ByVal piLevel As Int32, ByVal psDict_no As String) As String

        Select Case piLevel
            Case 1
                SQL = "SELECT * FROM dictionary_catagory_1 WHERE dictTab_id = " & psDict_no & " ORDER BY dictCat1_order, dictCat1_stk_no"
            Case 2
                SQL = "SELECT * FROM dictionary_catagory_1 AS d3 LEFT JOIN dictionary_catagory_2 AS d4 ON d3.dictCat1_id = d4.dictCat1_id "
                SQL += "WHERE d3.dictTab_id = " & psDict_no & " AND d4.dictCat2_id IS NOT NULL ORDER BY dictCat2_order, dictCat2_stk_no"
        End Select

        Return SQL
    End Function

    ''' <summary>
    ''' Counts rows under tab piTabID whose rel text equals the given type. "證型" counts level-2 rows
    ''' and "治則治法" counts level-3 rows. Any other type returns the SQL from the previous builder
    ''' call. piTabID is a String and is inserted unquoted.
    ''' </summary>
    Public Function GetSubCategory(ByVal psCategoryType As String, ByVal piTabID As String) As String

        Select Case psCategoryType
            Case "證型"
                SQL = "SELECT count(*) as counter " & _
                        "FROM dictionary_catagory_2 d2, dictionary_catagory_1 d1 " & _
                        "where d2.dictCat1_id = d1.dictCat1_id " & _
                        "and d2.dictCat2_rel_txt = '證型' " & _
                        "and d1.dictTab_id = " & piTabID
            Case "治則治法"
                SQL = "SELECT count(*) as counter " & _
                        "FROM dictionary_catagory_3 d3, dictionary_catagory_2 d2, dictionary_catagory_1 d1 " & _
                        "where d3.dictCat2_id = d2.dictCat2_id " & _
                        "and d2.dictCat1_id = d1.dictCat1_id " & _
                        "and d3.dictCat3_rel_txt = '治則治法' " & _
                        "and d1.dictTab_id = " & piTabID
        End Select
        Return SQL
    End Function


    ''' <summary>
    ''' Both columns are decrypted with the literal text 'ENCRYPTION_KEY' written into the query,
    ''' not with an argument. CONVERT to CHAR turns the decrypted bytes into text.
    ''' </summary>
    Public Function reportHL_fetchConsultInfo(ByVal regId As String) As String
        SQL = "SELECT CONVERT(AES_DECRYPT(consult_ill_type, 'ENCRYPTION_KEY'), CHAR) AS ill_type, " & _
              "CONVERT(AES_DECRYPT(consult_treatment, 'ENCRYPTION_KEY'), CHAR) AS treatment " & _
              "FROM consultation " & _
              "WHERE reg_id = '" & regId & "'"
        Return SQL
    End Function
    ''' <summary>
    ''' Reads the report settings rows of type 'report_clinic_banner'.
    ''' </summary>
    Public Function reportHL_fetchRptHeaderSetting() As String
        SQL = "SELECT * FROM report_setting WHERE rptSet_type = 'report_clinic_banner'"
        Return SQL
    End Function

    ''' <summary>
    ''' Returns one fee row per payment with this reg_id, not a sum.
    ''' </summary>
    Public Function reportHL_fetchTotalFee(ByVal reg_id As String) As String
        SQL = "SELECT pay_total_amt AS fee FROM payment WHERE reg_id = '" & reg_id & "'"
        Return SQL
    End Function
#End Region
#End Region

#Region "Dispense"
    ''' <summary>
    ''' type 0 joins dispense to its lookups with LEFT JOINs and filters on formatted date text.
    ''' type 1 first narrows registrations by status and day in a subquery, then inner-joins. With
    ''' inner joins, a registration missing a patient, consultation, dispense, status or location
    ''' row drops out. Both variants read the location from the shared sLocationID.
    ''' </summary>
    Public Function fetchDispList(ByVal pbShowComplete As Boolean, ByVal pdtSelectedDate As Date, Optional ByVal psEncryptKey As String = "", Optional ByVal piPayDisp As Integer = 0) As String
        Select Case type
            Case 0
                SQL = "SELECT rs.regStatus_name, r.reg_id, p.pat_id, d.pres_id, p.pat_chi_name, p.pat_eng_name, c.consult_cmp_name, c.consult_id, d.dispense_id, d.dispense_no FROM "
                SQL += "(((((dispense d LEFT JOIN registration as r ON d.reg_id = r.reg_id) "
                SQL += " LEFT JOIN patient as p ON d.pat_id = p.pat_id) "
                SQL += " LEFT JOIN consultation as c ON d.consult_id = c.consult_id) "
                SQL += " LEFT JOIN reg_status as rs ON rs.regStatus_id = d.regStatus_id) "
                SQL += " LEFT JOIN location as l ON d.dispense_location_id = l.location_id) "
                ' Without pbShowComplete, every status from 7 up is shown; with it, only 7 and 8.
                If Not pbShowComplete Then
                    SQL += " WHERE r.regStatus_id >= 7"
                Else
                    SQL += " WHERE r.regStatus_id IN (7, 8)"
                End If
                ' The day is matched by comparing Format output with the same yyyy/MM/dd text.
                SQL += " AND Format(r.reg_start_time, 'yyyy/MM/dd') = '" & pdtSelectedDate.ToString("yyyy/MM/dd") & "' "
                SQL += " AND r.reg_location_id = " & sLocationID
                SQL += " ORDER BY rs.regStatus_order, r.reg_id, d.pres_id ASC"
            Case 1
                SQL = "SELECT "
                SQL += "r.reg_disp_order, "
                SQL += "rs.regStatus_name_" & msLang & " AS regStatus_name, "
                SQL += "r.reg_id, "
                SQL += "p.pat_id, "
                SQL += "d.pres_id, "
                ' The Chinese name is the decrypted sc name, falling back to the en name when sc
                ' decrypts to empty. The English name falls back to tc in the same way. For
                ' example, sc "" and en "Chan" give pat_chi_name "Chan".
                SQL += "if(convert(AES_DECRYPT(p.pat_name_sc, '" & psEncryptKey & "'), char)  = '', convert(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(p.pat_name_sc, '" & psEncryptKey & "'), char) ) as pat_chi_name, "
                SQL += "if(convert(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), char)  = '', convert(AES_DECRYPT(p.pat_name_tc, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), char) ) as pat_eng_name, "
                SQL += "c.consult_cmp_name, "
                SQL += "c.consult_id, "
                SQL += "d.dispense_id, "
                SQL += "d.dispense_no, "
                SQL += "l.location_name "
                SQL += "FROM "
                ' piPayDisp 0 admits registrations in statuses 7 to 12, while any other value also
                ' admits 5 and 6.
                SQL += "(SELECT * FROM registration WHERE regStatus_id IN ("
                SQL += IIf(piPayDisp = 0, "7,8,9,10,11,12", "5,6,7,8,9,10,11,12")                                                                      '3002 added regStatus_id 5, 6
                SQL += ") AND DATE(reg_start_time) = '" & pdtSelectedDate.ToString("yyyy/MM/dd") & "') r "
                SQL += "JOIN patient p ON r.pat_id = p.pat_id "
                SQL += "JOIN consultation c ON r.reg_id = c.reg_id "
                SQL += "JOIN dispense d ON r.reg_id = d.reg_id "
                SQL += "JOIN reg_status rs ON d.regStatus_id = rs.regStatus_id "
                SQL += "JOIN location l ON d.dispense_location_id = l.location_id "
                ' pbShowComplete requires both the registration and the dispense row to be in
                ' status 7 or 8. Otherwise only the dispense status is filtered, and status 13 is
                ' accepted as well.
                If pbShowComplete Then
                    SQL += "WHERE r.regStatus_id IN (7, 8) and d.regStatus_id IN (7, 8) "
                Else
                    SQL += "WHERE d.regStatus_id IN (" & IIf(piPayDisp = 0, "7,8,9,10,11,12,13", "5,6,7,8,9,10,11,12,13") & ") "                        '3002 added regStatus_id 5, 6
                End If
                ' Only dispense rows dispensed on site at the current location are listed.
                SQL += "AND d.disp_at_site = 1 "
                SQL += "AND d.dispense_location_id = " & sLocationID & " "
                If piPayDisp = 0 Then
                    ' FIELD returns each regStatus_order's position in the list, so 7 sorts first
                    ' and 13 last. With piPayDisp non-zero, 5 and 6 sort after 7 and 8. A value
                    ' not in the list gets 0 and sorts before all of them.
                    SQL += "ORDER BY FIELD(regStatus_order,7,8,9,10,11,12,13), reg_disp_order, reg_id, pres_id ASC"
                Else
                    '3002 added regStatus_order 5, 6
                    SQL += "ORDER BY FIELD(regStatus_order,7,8,5,6,9,10,11,12,13), reg_disp_order, reg_id, pres_id ASC"
                End If
        End Select
        Return SQL
    End Function


    ''' <summary>
    ''' Writes piCurrentStatus as the new status and stamps update_by and update_dt. reg_id is
    ''' matched as quoted text.
    ''' </summary>
    Public Function updateStatus(ByVal psRegID As String, _
                                 ByVal piCurrentStatus As Integer, _
                                 ByVal psStaffName As String) As String
        SQL = "UPDATE registration SET "
        SQL += " regStatus_id=" & piCurrentStatus & ", "
        SQL += "update_by = '" & psStaffName & "', "
        SQL += " update_dt = now() "
        SQL += " WHERE (`reg_id`='" & psRegID & "')"
        Return SQL
    End Function

    ''' <summary>
    ''' Always writes status 8, whatever status is passed.
    ''' </summary>
    Public Function updateDispStatus(ByVal psRegID As String, _
                                     ByVal piCurrentStatus As Integer, _
                                     ByVal psStaffName As String) As String
        SQL = "UPDATE registration SET "
        SQL += " regStatus_id='8', "
        SQL += " update_by = '" & psStaffName & "', "
        SQL += " update_dt = now() "
        SQL += " WHERE (`reg_id`='" & psRegID & "')"
        Return SQL
    End Function


    ''' <summary>
    ''' tempStatus_id is not supplied, so the table provides it. readTmpStatus depends on later
    ''' inserts getting larger ids.
    ''' </summary>
    Public Function insertTmpStatus(ByVal psRegID As String, _
                                    ByVal piCurrentStatus As Integer) As String
        SQL = "INSERT INTO temp_status (reg_id, regStatus_id) VALUES"
        SQL += " ('" & psRegID & "', " & piCurrentStatus & ") "
        Return SQL
    End Function


    ''' <summary>
    ''' Picks the newest entry for the registration by the largest tempStatus_id, ignoring id 0.
    ''' With no entries, the subquery is NULL and no row comes back.
    ''' </summary>
    Public Function readTmpStatus(ByVal psRegID As String) As String
        SQL = "SELECT  tempStatus_id, reg_id, regStatus_id  FROM temp_status WHERE tempStatus_id = (SELECT MAX(tempStatus_id) FROM temp_status WHERE reg_id = '" & psRegID & "' AND tempStatus_id <> 0)  "
        Return SQL
    End Function

#End Region



#Region "Dispensing"

    ''' <summary>
    ''' Looks up settings rows by exact name.
    ''' </summary>
    Public Function dispense_readGeneralSetting(ByVal psGSName As String) As String
        SQL = "SELECT * FROM general_setting WHERE genSet_name = '" & psGSName & "'"
        Return SQL
    End Function


    ''' <summary>
    ''' Returns the prescription row with this pres_id, matched as quoted text.
    ''' </summary>
    Public Function dispense_readPrescription(ByVal psPres_id As String) As String
        SQL = "SELECT * FROM prescription WHERE pres_id = '" & psPres_id & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' type 0 returns every patient column. type 1 returns only the id and the decrypted sc and en
    ''' names. Unlike fetchDispList, it has no fallback when a decrypted name is empty.
    ''' </summary>
    Public Function dispense_readPatInfo(ByVal psPatID As String, Optional ByVal psEncryptKey As String = "") As String
        If type = 0 Then
            SQL = "SELECT * FROM patient WHERE pat_id = '" & psPatID & "'"
        Else
            SQL = "SELECT pat_id, "
            SQL += "convert(AES_DECRYPT(pat_name_sc, '" & psEncryptKey & "'), char) as pat_chi_name, "
            SQL += "convert(AES_DECRYPT(pat_name_en, '" & psEncryptKey & "'), char) as pat_eng_name "
            SQL += "FROM patient WHERE pat_id = '" & psPatID & "'"
        End If
        Return SQL
    End Function

    ''' <summary>
    ''' Returns every dispense row for the registration.
    ''' </summary>
    Public Function dispense_readDispense(ByVal psRegID As String) As String
        SQL = "SELECT * FROM dispense WHERE reg_id = '" & psRegID & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' This overload narrows to one dispense. dispense_no is unquoted, so it must be numeric text.
    ''' </summary>
    Public Function dispense_readDispense(ByVal psDispID As String, _
                                          ByVal psDispNo As String) As String
        SQL = "SELECT * FROM dispense WHERE dispense_id = '" & psDispID & "' and dispense_no = " & psDispNo
        Return SQL
    End Function


#End Region

End Class
