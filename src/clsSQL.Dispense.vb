Imports System.Data.SqlClient 'add for use SQLClient
Partial Public Class clsSQL

    'READ: to get dispense detail
    Public Function dispense_readDispDetail(ByVal psDispID As String, ByVal psDispNo As String, ByVal psItemEngName As String) As String
        ' The text is built in the shared SQL field and returned, and nothing is run here. `type`
        ' picks the dialect: 0 uses iif with TRUE, and 1 uses if with 1 and also adds batch,
        ' expiry and remark columns. For any other `type`, no dispense_combo column is emitted.
        SQL = "SELECT "
        Select Case type
            Case 0
                ' With type 0 the combo label is always the Traditional Chinese pair, whatever
                ' msLang holds.
                SQL += " iif(dispenseDtl_combo = TRUE, '複', '單') as dispense_combo, "
            Case 1
                Select Case (msLang)
                    Case ("tc")
                        SQL += " if(dispenseDtl_combo = 1, '複', '單') as dispense_combo, "
                    Case ("sc")
                        SQL += " if(dispenseDtl_combo = 1, '复', '单') as dispense_combo, "
                    Case ("en")
                        SQL += " if(dispenseDtl_combo = 1, 'Combo', 'Single') as dispense_combo, "
                    Case Else
                        ' Any language code other than tc, sc or en gets the same Traditional
                        ' Chinese labels as tc.
                        SQL += " if(dispenseDtl_combo = 1, '複', '單') as dispense_combo, "
                End Select
        End Select
        ' Emits an empty-string column named dispHist_barcode, so the result carries that column
        ' even though the table is not read for it.
        SQL += "'' as dispHist_barcode, "
        ' Language-suffixed columns are aliased to one fixed name. With msLang "sc",
        ' dispenseDtl_status_sc is returned as dispenseDtl_status.
        SQL += "dispenseDtl_status_" & msLang & " AS dispenseDtl_status, "
        SQL += "herb_id, "
        ' For English the name column takes a second suffix. For example, msLang "en" with
        ' psItemEngName "py" selects dispenseDtl_name_en_py AS dispenseDtl_name.
        If msLang = "en" Then
            SQL += "dispenseDtl_name_" & msLang & "_" & psItemEngName & " AS dispenseDtl_name, "
        Else
            SQL += "dispenseDtl_name_" & msLang & " AS dispenseDtl_name, "
        End If
        SQL += "dispenseDtl_combo, "
        SQL += "dispenseDtl_brand_" & msLang & " AS dispenseDtl_brand, "
        SQL += "dispenseDtl_pres_qty, "
        SQL += "dispense_id, "
        SQL += "dispense_no, "
        SQL += "dispenseDtl_dispense_qty, "
        SQL += "dispenseDtl_barcode, "
        ' The unit column carries no trailing comma, which is why each optional type 1 column
        ' below starts with its own comma.
        SQL += "dispenseDtl_unit_" & msLang & " AS dispenseDtl_unit "
        If type = 1 Then
            SQL += " , dispenseDtl_batch_no "
            SQL += " , dispenseDtl_expiry_dt "
            SQL += " , dispenseDtl_remark "
        End If
        SQL += " FROM dispense_detail "
        ' psDispID is quoted but psDispNo is inserted bare, so psDispNo must be numeric text. Rows
        ' come back ordered by herb_id.
        SQL += " WHERE dispense_id = '" & psDispID & "' and dispense_no = " & psDispNo & " ORDER BY herb_id"
        Return SQL
    End Function

    'READ: to get hand dispense detail
    Public Function dispense_readHandDispDetail(ByVal psDispID As String, ByVal psDispNo As String, ByVal psItemEngName As String) As String
        ' Produces the same text as dispense_readDispDetail except for one extra constant column,
        ' dispenseDtl_each_pres_qty.
        SQL = "SELECT "
        Select Case type
            Case 0
                SQL += " iif(dispenseDtl_combo = TRUE, '複', '單') as dispense_combo, "
            Case 1
                Select Case (msLang)
                    Case ("tc")
                        SQL += " if(dispenseDtl_combo = 1, '複', '單') as dispense_combo, "
                    Case ("sc")
                        SQL += " if(dispenseDtl_combo = 1, '复', '单') as dispense_combo, "
                    Case ("en")
                        SQL += " if(dispenseDtl_combo = 1, 'Combo', 'Single') as dispense_combo, "
                    Case Else
                        SQL += " if(dispenseDtl_combo = 1, '複', '單') as dispense_combo, "
                End Select
        End Select
        SQL += "'' as dispHist_barcode, "
        SQL += "dispenseDtl_status_" & msLang & " AS dispenseDtl_status, "
        SQL += "herb_id, "
        If msLang = "en" Then
            SQL += "dispenseDtl_name_" & msLang & "_" & psItemEngName & " AS dispenseDtl_name, "
        Else
            SQL += "dispenseDtl_name_" & msLang & " AS dispenseDtl_name, "
        End If
        SQL += "dispenseDtl_combo, "
        SQL += "dispenseDtl_brand_" & msLang & " AS dispenseDtl_brand, "
        ' The constant 0.0 gives every row a numeric dispenseDtl_each_pres_qty field without
        ' reading the table.
        SQL += "0.0 as dispenseDtl_each_pres_qty, "
        SQL += "dispenseDtl_pres_qty, "
        SQL += "dispense_id, "
        SQL += "dispense_no, "
        SQL += "dispenseDtl_dispense_qty, "
        SQL += "dispenseDtl_barcode, "
        SQL += "dispenseDtl_unit_" & msLang & " AS dispenseDtl_unit "
        If type = 1 Then
            SQL += " , dispenseDtl_batch_no "
            SQL += " , dispenseDtl_expiry_dt "
            SQL += " , dispenseDtl_remark "
        End If
        SQL += " FROM dispense_detail "
        SQL += " WHERE dispense_id = '" & psDispID & "' and dispense_no = " & psDispNo & " ORDER BY herb_id"
        Return SQL
    End Function

    'READ: barcode with the related herb
    Public Function dispense_readHerb(ByVal psCode As String, ByVal pbIsBarCode As Boolean) As String
        ' In barcode mode the code is matched against both herb_barcode and herb_id, so a scanned
        ' id also finds its herb. If one herb's barcode equals another herb's id, both rows are
        ' returned.
        If pbIsBarCode Then
            SQL = "SELECT * FROM herb WHERE herb_barcode = '" & SqlText(psCode) & "' or herb_id = '" & SqlText(psCode) & "'"
        Else
            SQL = "SELECT * FROM herb WHERE herb_id = '" & SqlText(psCode) & "'"
        End If
        Return SQL
    End Function

    'UPDATE: herb dispensed in mach 1 or mach 2
    Public Function dispense_updateHerbDB(ByVal pdrvDispDetail As Data.DataRowView, ByVal psStaff As String) As String
        ' Copies quantity, barcode, batch, expiry and status from the row view back into the
        ' single dispense_detail row keyed by dispense_id, dispense_no and herb_id.
        SQL = "UPDATE dispense_detail SET "
        SQL += " dispenseDtl_dispense_qty = " & pdrvDispDetail("dispenseDtl_dispense_qty") & ", "
        ' A DBNull barcode is written as SQL null; any other value is quoted after passing through
        ' SqlText.
        SQL += " dispenseDtl_barcode = " & If(IsDBNull(pdrvDispDetail("dispenseDtl_barcode")), "null", "'" & SqlText(pdrvDispDetail("dispenseDtl_barcode")) & "'") & ", "
        SQL += " dispenseDtl_batch_no = " & If(IsDBNull(pdrvDispDetail("dispenseDtl_batch_no")), "null", "'" & SqlText(pdrvDispDetail("dispenseDtl_batch_no")) & "'") & ", "
        ' A DBNull expiry turns into empty text here, so a blank or null expiry leaves the stored
        ' column unchanged. A value that is set is written as yyyy/MM/dd.
        If Not String.IsNullOrEmpty(pdrvDispDetail("dispenseDtl_expiry_dt").ToString().Trim()) Then
            SQL += " dispenseDtl_expiry_dt = " & If(IsDBNull(pdrvDispDetail("dispenseDtl_expiry_dt")), "null", "'" & Format(pdrvDispDetail("dispenseDtl_expiry_dt"), "yyyy/MM/dd") & "'") & " , "
        End If
        ' The status arrives in whatever language the row was read in. Any of its three spellings
        ' rewrites all three language columns. For example, "Dispensing" sets 調配中, 调配中 and
        ' Dispensing. A status that matches no case adds nothing, so the stored status stays as it
        ' was.
        Select Case pdrvDispDetail("dispenseDtl_status")
            Case "未調配", "未调配", "Pending"
                SQL += " dispenseDtl_status_tc = '未調配', "
                SQL += " dispenseDtl_status_sc = '未调配', "
                SQL += " dispenseDtl_status_en = 'Pending', "
            Case "調配中", "调配中", "Dispensing"
                SQL += " dispenseDtl_status_tc = '調配中', "
                SQL += " dispenseDtl_status_sc = '调配中', "
                SQL += " dispenseDtl_status_en = 'Dispensing', "
            Case "已調配", "已调配", "Completed"
                SQL += " dispenseDtl_status_tc = '已調配', "
                SQL += " dispenseDtl_status_sc = '已调配', "
                SQL += " dispenseDtl_status_en = 'Completed', "
            Case "調配完成", "调配完成", "All Completed"
                SQL += " dispenseDtl_status_tc = '調配完成', "
                SQL += " dispenseDtl_status_sc = '调配完成', "
                SQL += " dispenseDtl_status_en = 'All Completed', "
            Case "沒有此藥", "没有此药", "Invalid Item"
                SQL += " dispenseDtl_status_tc = '沒有此藥', "
                SQL += " dispenseDtl_status_sc = '没有此药', "
                SQL += " dispenseDtl_status_en = 'Invalid Item', "
        End Select
        ' The audit columns close the SET list, so every optional piece above must end with a
        ' comma.
        SQL += " update_by = '" & psStaff & "' , update_dt = Now() "
        SQL += " WHERE dispense_id = '" & pdrvDispDetail("dispense_id") & "' and dispense_no = " & pdrvDispDetail("dispense_no") & " and herb_id = '" & pdrvDispDetail("herb_id") & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Marks every detail row of the dispense as voided in all three language columns. Because
    ''' herb_id is not in the WHERE clause, all herbs of the dispense change together.
    ''' </summary>
    Public Function dispense_updateHerbDBStaus(ByVal psDispID As String, ByVal psDispNo As String, ByVal psStaff As String)

        SQL = "UPDATE dispense_detail SET "
        SQL += " dispenseDtl_status_tc = '已取消', "
        SQL += " dispenseDtl_status_sc = '已取消', "
        SQL += " dispenseDtl_status_en = 'Voided', "
        SQL += " update_by = '" & psStaff & "' , update_dt = Now() "
        SQL += " WHERE dispense_id = '" & psDispID & "' and dispense_no = " & psDispNo

        Return SQL
    End Function

    'UPDATE: set the dispense detail.
    Public Function dispense_voidDispDetail(ByVal psDispID As String, ByVal psDispNo As String, ByVal psStaff As String) As String
        ' Builds exactly the same statement as dispense_updateHerbDBStaus.
        SQL = "UPDATE dispense_detail SET "
        SQL += " dispenseDtl_status_tc = '已取消', "
        SQL += " dispenseDtl_status_sc = '已取消', "
        SQL += " dispenseDtl_status_en = 'Voided', "
        SQL += " update_by = '" & psStaff & "' , update_dt = Now() "
        SQL += " WHERE dispense_id = '" & psDispID & "' and dispense_no = " & psDispNo
        Return SQL
    End Function

    'UPDATE: reset the herb dispensed.
    Public Function dispense_resetHerbDB(ByVal pdrvDispDetail As Data.DataRowView, ByVal psStaff As String) As String
        ' Returns one herb row to quantity 0 and Pending. Later stock methods treat a quantity of
        ' "0" as "use the prescribed quantity", so after a reset the prescription amount is what
        ' they act on.
        SQL = "UPDATE dispense_detail SET "
        SQL += " dispenseDtl_dispense_qty = 0, "
        SQL += " dispenseDtl_status_tc = '未調配', "
        SQL += " dispenseDtl_status_sc = '未调配', "
        SQL += " dispenseDtl_status_en = 'Pending', "
        SQL = SQL & " update_by = '" & psStaff & "' , update_dt = Now() "
        SQL = SQL & " WHERE dispense_id = '" & pdrvDispDetail("dispense_id") & "' and dispense_no = " & pdrvDispDetail("dispense_no") & " and herb_id = '" & pdrvDispDetail("herb_id") & "'"
        Return SQL
    End Function

    'UPDATE: update dispense after mach 2.
    Public Function dispense_updateDispenseList(ByVal psStaff As String, ByVal psStaffID As String, ByVal psStaffTC As String, ByVal psStaffSC As String, ByVal psStaffEN As String, ByVal psDispID As String, ByVal psDispNo As String, ByVal piStatus As String) As String
        ' piStatus is a String but is inserted unquoted, so it must hold numeric text. Staff names
        ' are written to each language column as given.
        SQL = "UPDATE dispense SET "
        SQL += "dispense_staff_id = '" & psStaffID & "', "
        SQL += "dispense_staff_tc = '" & psStaffTC & "', "
        SQL += "dispense_staff_sc = '" & psStaffSC & "', "
        SQL += "dispense_staff_en = '" & psStaffEN & "', "
        SQL += "regStatus_id = " & piStatus & ","
        SQL += " update_by = '" & psStaff & "',"
        SQL += " update_dt = NOW() "
        SQL += "WHERE dispense_id = '" & psDispID & "' and dispense_no = " & psDispNo
        Return SQL
    End Function

    'UPDATE: update dispense after mach 2.
    Public Function dispense_updateDispenseListForGetMed(ByVal psStaff As String, ByVal psDispID As String, ByVal psDispNo As String, ByVal piStatus As String) As String
        ' Changes only the status and audit columns of one dispense, keyed by id and number.
        SQL = "UPDATE dispense SET regStatus_id = " & piStatus & ", "
        SQL += " update_by = '" & psStaff & "', "
        SQL += " update_dt = NOW() "
        SQL += " WHERE dispense_id = '" & psDispID & "' and dispense_no = " & psDispNo
        Return SQL
    End Function

    'UPDATE: update dispense after mach 2.
    Public Function dispense_updateDispenseByRegID(ByVal psRegID As String, ByVal piStatus As String, ByVal psStaff As String) As String
        ' Keyed by reg_id, so every dispense row of the registration receives the same status.
        SQL = "UPDATE dispense SET regStatus_id = " & piStatus & ", "
        SQL += " update_by = '" & psStaff & "', "
        SQL += " update_dt = NOW() "
        SQL += " WHERE reg_id = '" & psRegID & "'"
        Return SQL
    End Function

    'Update: void the medicine by dispense_id and dispense_no
    Public Function dispense_voidDispList(ByVal psRegID As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String, ByVal pistatus As Integer, ByVal psReason As String) As String
        ' Every text value passes through SqlText. The tc staff name doubles as update_by, and
        ' dispense_void_status is always set to 1 for every dispense row of the registration.
        SQL = "update dispense SET "
        SQL += "dispense_void_staff_tc = '" & SqlText(psStaff_tc) & "', "
        SQL += "dispense_void_staff_sc = '" & SqlText(psStaff_sc) & "', "
        SQL += "dispense_void_staff_en = '" & SqlText(psStaff_en) & "', "
        SQL += "dispense_void_reason = '" & SqlText(psReason) & "', "
        SQL += "dispense_void_dt = NOW(), "
        SQL += "regStatus_id = " & pistatus & ", "
        SQL += "dispense_void_status = 1,"
        SQL += "update_by = '" & SqlText(psStaff_tc) & "', "
        SQL += "update_dt = NOW() "
        SQL += " WHERE reg_id = '" & SqlText(psRegID) & "'"
        Return SQL
    End Function

    'UPDATE: update dispense after mach 2.
    Public Function dispense_resetDispenseList(ByVal psStaff As String, ByVal psDispID As String, ByVal psDispNo As String) As String
        ' Writes the fixed status 7, the same value dispense_resetRegStatus writes to
        ' registration, and clears dispense_staff. update_by and update_dt are not touched.
        SQL = "UPDATE dispense SET dispense_staff = '', "
        SQL += " regStatus_id = 7 "
        SQL += " WHERE dispense_id = '" & psDispID & "' and dispense_no = " & psDispNo
        Return SQL
    End Function

    'Check the stk in the locaiton is enought or not to dispense
    Public Function dispense_chkHerbStk(ByVal pdrvDispDetail As Data.DataRowView) As String
        ' The test is on the text form, so only a value whose text is exactly "0" falls back to
        ' the prescribed quantity.
        Dim sDispenseQty As String
        If pdrvDispDetail("dispenseDtl_dispense_qty").ToString() = "0" Then
            sDispenseQty = pdrvDispDetail("dispenseDtl_pres_qty")
        Else
            sDispenseQty = pdrvDispDetail("dispenseDtl_dispense_qty")
        End If
        ' Returns stock minus quantity, rounded to one decimal. For example, stock 10.0 and
        ' quantity 3.2 gives 6.8. A negative result means the location holds less than the
        ' quantity. No unit conversion is applied here, unlike dispense_updateHerbStk.
        SQL = "SELECT round(currentStk_herb_stk - " & sDispenseQty & ",1) as result FROM current_stock "
        SQL += " WHERE herb_id = '" & pdrvDispDetail("herb_id") & "' AND "
        SQL += " location_id = " & sDispLocationID & " "
        Return SQL
    End Function

End Class
