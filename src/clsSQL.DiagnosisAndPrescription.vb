Partial Public Class clsSQL


    ''' <summary>
    ''' Builds one INSERT into consultation. When the view has rows, the full clinical column set
    ''' comes from its first row. When it is empty, a short insert stores only psReDiagnosis as the
    ''' diagnosis and uses psReDispStaffNo as staff_id. The text is left in the shared SQL field and
    ''' returned.
    ''' </summary>
    Public Function frmConsultation_InsertDiagnosis(ByVal psConsultNo As String, _
                                psPatNo As String, _
                                psRegNo As String, _
                                psStaffNo As String, _
                                sStaffName As String, _
                                sCMPCode As String, _
                                pdvConsult As DataView, _
                                pdtConsultDt As Date, _
                                psCreateBy As String, _
                                pdtCreateDt As DateTime, Optional psencrypt_key As String = "", Optional psReDiagnosis As String = "", Optional psReDispStaffNo As String = "")
        ' Only row 0 of the view is read. Any further rows are ignored.
        If pdvConsult.Count > 0 Then
            With pdvConsult(0)

                SQL = "INSERT INTO `consultation` "
                SQL = SQL & " (`consult_id`, `reg_id`, `pat_id`, `staff_id`, `consult_dt`, "
                SQL = SQL & " `consult_cmp_name`, `consult_cmp_code`, "
                SQL = SQL & " `consult_diagnosis`,`consult_diagnosis_state`, `consult_pulse`, `consult_tongue`, `consult_ill_name`,"
                SQL = SQL & " `consult_ill_type`, `consult_treatment`,  `consult_remark`, `consult_sick_leave_start`, "
                SQL = SQL & " `consult_sick_leave_end`, `consult_sick_leave_days`, "

                SQL = SQL & " location_id, "

                SQL = SQL & " `create_by`, `create_dt`, `update_by`, `update_dt`) "
                SQL = SQL & " VALUES "

                ' type picks the value layout. Case 0 writes every clinical field as plain quoted
                ' text. Case 1 wraps diagnosis, pulse, tongue, illness name and type, treatment
                ' and remark in AES_ENCRYPT with psencrypt_key, but leaves consult_diagnosis_state
                ' as plain text. Only the values 0 and 1 append a row of values.
                Select Case type
                    Case 0
                        ' Both date columns are written as yyyy/MM/dd HH:mm:ss text, so
                        ' pdtConsultDt and pdtCreateDt keep their time of day.
                        SQL = SQL & " ('" & EscapeSqlString(psConsultNo) & "', '" & EscapeSqlString(psRegNo) & "', '" & EscapeSqlString(psPatNo) & "', '" & EscapeSqlString(psStaffNo) & "', '" & Format(pdtConsultDt, "yyyy/MM/dd HH:mm:ss") & "' , "
                        SQL = SQL & " '" & EscapeSqlString(sStaffName) & "', '" & EscapeSqlString(sCMPCode) & "',"
                        SQL = SQL & " '" & EscapeSqlString(.Item("consult_diagnosis")) & "', '" & EscapeSqlString(.Item("consult_diagnosis_state")) & "', '" & EscapeSqlString(.Item("consult_pulse")) & "', "
                        SQL = SQL & " '" & EscapeSqlString(.Item("consult_tongue")) & "', "
                        SQL = SQL & " '" & EscapeSqlString(.Item("consult_ill_name")) & "', '" & EscapeSqlString(.Item("consult_ill_type")) & "',"
                        SQL = SQL & " '" & EscapeSqlString(.Item("consult_treatment")) & "', '" & EscapeSqlString(.Item("consult_remark")) & "',"
                        ' A DBNull start date becomes the SQL keyword NULL. Any other value must
                        ' cast to Date, or the CType throws.
                        If Not .Item("consult_sick_leave_start") Is DBNull.Value Then
                            SQL = SQL & " '" & CType(.Item("consult_sick_leave_start"), Date).ToString("yyyy/MM/dd HH:mm:ss") & "', "
                        Else
                            SQL = SQL & "NULL, "
                        End If
                        If Not .Item("consult_sick_leave_end") Is DBNull.Value Then
                            SQL = SQL & " '" & CType(.Item("consult_sick_leave_end"), Date).ToString("yyyy/MM/dd HH:mm:ss") & "', "
                        Else
                            SQL = SQL & "NULL, "
                        End If

                        ' DBNull.ToString is empty, so both DBNull and an empty value become 0.
                        ' For example, "" gives 0 and "3" gives 3. Non-empty text is inserted
                        ' unquoted and must therefore be numeric.
                        SQL += " " & IIf(.Item("consult_sick_leave_days").ToString.Length = 0, 0, .Item("consult_sick_leave_days").ToString) & ", "

                        ' location_id comes from the shared sLocationID field, not from a
                        ' parameter, and is written unquoted.
                        SQL = SQL & " " & sLocationID & ", "

                        ' create_dt takes the passed pdtCreateDt, while update_dt uses the
                        ' database's NOW(). update_by is the staff name rather than psCreateBy.
                        SQL = SQL & " '" & EscapeSqlString(psCreateBy) & "', '" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "','" & EscapeSqlString(sStaffName) & "', NOW())"
                    Case 1
                        SQL = SQL & " ('" & EscapeSqlString(psConsultNo) & "', '" & EscapeSqlString(psRegNo) & "', '" & EscapeSqlString(psPatNo) & "', '" & EscapeSqlString(psStaffNo) & "', '" & Format(pdtConsultDt, "yyyy/MM/dd HH:mm:ss") & "' , "
                        SQL = SQL & " '" & EscapeSqlString(sStaffName) & "', '" & EscapeSqlString(sCMPCode) & "',"
                        ' Each encrypted column is encrypted with the same psencrypt_key, and
                        ' reading it back needs that same key.
                        SQL = SQL & " AES_ENCRYPT('" & EscapeSqlString(.Item("consult_diagnosis")) & "','" & EscapeSqlString(psencrypt_key) & "'), "
                        SQL = SQL & " '" & EscapeSqlString(.Item("consult_diagnosis_state")) & "', "
                        SQL = SQL & " AES_ENCRYPT('" & EscapeSqlString(.Item("consult_pulse")) & "','" & EscapeSqlString(psencrypt_key) & "'),  "
                        SQL = SQL & " AES_ENCRYPT('" & EscapeSqlString(.Item("consult_tongue")) & "','" & EscapeSqlString(psencrypt_key) & "'),  "
                        SQL = SQL & " AES_ENCRYPT('" & EscapeSqlString(.Item("consult_ill_name")) & "','" & EscapeSqlString(psencrypt_key) & "'),  "
                        SQL = SQL & " AES_ENCRYPT('" & EscapeSqlString(.Item("consult_ill_type")) & "','" & EscapeSqlString(psencrypt_key) & "'),  "
                        SQL = SQL & " AES_ENCRYPT('" & EscapeSqlString(.Item("consult_treatment")) & "','" & EscapeSqlString(psencrypt_key) & "'),  "
                        SQL = SQL & " AES_ENCRYPT('" & EscapeSqlString(.Item("consult_remark")) & "','" & EscapeSqlString(psencrypt_key) & "'), "


                        If Not .Item("consult_sick_leave_start") Is DBNull.Value Then
                            SQL = SQL & " '" & CType(.Item("consult_sick_leave_start"), Date).ToString("yyyy/MM/dd HH:mm:ss") & "', "
                        Else
                            SQL = SQL & "NULL, "
                        End If
                        If Not .Item("consult_sick_leave_end") Is DBNull.Value Then
                            SQL = SQL & " '" & CType(.Item("consult_sick_leave_end"), Date).ToString("yyyy/MM/dd HH:mm:ss") & "', "
                        Else
                            SQL = SQL & "NULL, "
                        End If

                        ' Unlike case 0, only DBNull maps to 0 (the Double 0R, which prints as
                        ' "0"). Any other value, including an empty string, is concatenated as it
                        ' stands.
                        SQL += " " & IIf(Not .Item("consult_sick_leave_days") Is DBNull.Value, .Item("consult_sick_leave_days"), 0R) & ", "

                        SQL = SQL & " " & sLocationID & ", "

                        SQL = SQL & " '" & EscapeSqlString(psCreateBy) & "', '" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "','" & EscapeSqlString(sStaffName) & "', NOW())"
                End Select

            End With
        Else
            ' This path has no clinical detail. Pulse, tongue, treatment, sick-leave and similar
            ' columns are omitted and take the table's defaults.
            SQL = "INSERT INTO consultation "
            SQL = SQL & " (consult_id, reg_id, pat_id, staff_id, consult_dt, "
            SQL = SQL & " consult_cmp_name, consult_cmp_code, "
            SQL = SQL & " consult_diagnosis, "
            SQL = SQL & " location_id, "
            SQL = SQL & " create_by, create_dt, update_by, update_dt) "
            SQL = SQL & " VALUES "
            SQL = SQL & " ('" & EscapeSqlString(psConsultNo) & "', '" & EscapeSqlString(psRegNo) & "', '" & EscapeSqlString(psPatNo) & "','" & EscapeSqlString(psReDispStaffNo) & "', '" & Format(pdtConsultDt, "yyyy/MM/dd HH:mm:ss") & "' , "
            ' IIf builds both strings, then chooses the AES_ENCRYPT form when type = 1 and the
            ' plain quoted form otherwise.
            SQL = SQL & " '" & EscapeSqlString(sStaffName) & "', '" & EscapeSqlString(sCMPCode) & "'," & IIf(type = 1, "AES_ENCRYPT('" & EscapeSqlString(psReDiagnosis) & "','" & EscapeSqlString(psencrypt_key) & "')", "'" & EscapeSqlString(psReDiagnosis) & "'") & ", "
            SQL = SQL & " " & sLocationID & ", "
            SQL = SQL & " '" & EscapeSqlString(psCreateBy) & "', '" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "','" & EscapeSqlString(sStaffName) & "', NOW())"
        End If

        Return SQL

    End Function


    ''' <summary>
    ''' Builds an INSERT for row iRow of pdvPrescription. As a side effect, it rewrites a temporary
    ''' pres_id in that row, so callers that read the view afterwards see the final id.
    ''' </summary>
    Public Function frmConsultation_InsertPrescription(ByVal psConsultNo As String, _
                                psPatNo As String, _
                                psRegNo As String, _
                                sCMPName_tc As String, _
                                sCMPName_sc As String, _
                                sCMPName_en As String, _
                                sCMPCode As String, _
                                pdvPrescription As DataView, _
                                iRow As Integer, _
                                psCreateBy As String, _
                                pdtCreateDt As DateTime, _
                                Optional staff_name As String = "", Optional iDispAtSite As Boolean = True, Optional iFromReDispense As Boolean = False) As String

        With pdvPrescription(iRow)
            ' A pres_id containing "TEMP-" loses the text "TEMP" and gets psConsultNo in front.
            ' For example, consult "C100" with "TEMP-2" becomes "C100-2". The new value is written
            ' back into the DataView row before the VALUES clause reads it.
            If .Item("pres_id").ToString.IndexOf("TEMP-") > -1 Then
                .Item("pres_id") = (psConsultNo & Replace(.Item("pres_id").ToString, "TEMP", ""))

            End If

            SQL = "INSERT INTO prescription (pres_id, reg_id, consult_id, "
            SQL = SQL & "pres_cmp_name_tc, "
            SQL = SQL & "pres_cmp_name_sc, "
            SQL = SQL & "pres_cmp_name_en, "
            SQL = SQL & "pres_cmp_code, "
            SQL = SQL & " pres_show, "
            SQL = SQL & " pres_use, pres_day, pres_time, pres_pack, pres_pack_unit_tc,pres_pack_unit_sc,pres_pack_unit_en, "
            SQL = SQL & " pres_usage, pres_caution, pres_remark, "

            ' type 1 adds five columns here. The block further down must add exactly five values
            ' in the same order, or the column and value counts differ.
            If type = 1 Then
                SQL = SQL & " pres_redispense, pres_redispense_expiry_date, "
                SQL = SQL & " pres_redispense_times, pres_redispense_total_times, "
                SQL = SQL & " disp_at_site, "
            End If

            SQL = SQL & " location_id, "

            SQL = SQL & " create_by, create_dt, update_by, update_dt)"
            SQL = SQL & " VALUES"
            SQL = SQL & " ('" & EscapeSqlString(.Item("pres_id")) & "' , '" & EscapeSqlString(psRegNo) & "', '" & EscapeSqlString(psConsultNo) & "', "
            SQL = SQL & " '" & EscapeSqlString(sCMPName_tc) & "','" & EscapeSqlString(sCMPName_sc) & "','" & EscapeSqlString(sCMPName_en) & "', '" & EscapeSqlString(sCMPCode) & "', "


            ' pres_show is always 1 for type 0. For type 1 an empty or DBNull value falls back to
            ' 1; otherwise the stored value is used unquoted.
            If type = 0 Then
                SQL = SQL & " 1, "
            Else
                SQL += " " & IIf(.Item("pres_show").ToString = "", 1, .Item("pres_show")) & ", "
            End If

            ' type 0 expects a Boolean-like value whose text is "True". type 1 compares
            ' numerically with 1. Anything else becomes 0 in both cases.
            If type = 0 Then
                SQL += " " & IIf(.Item("pres_use").ToString = "True", 1, 0) & ", "
            Else
                SQL += " " & IIf(.Item("pres_use") = 1, 1, 0) & ", "
            End If

            ' pres_day, pres_time and pres_pack are inserted unquoted, so the row must hold
            ' numeric values in them.
            SQL += " " & .Item("pres_day") & ", " & .Item("pres_time") & ",  " & .Item("pres_pack") & ",'" & EscapeSqlString(.Item("pres_pack_unit_tc")) & "','" & EscapeSqlString(.Item("pres_pack_unit_sc")) & "','" & EscapeSqlString(.Item("pres_pack_unit_en")) & "', "
            SQL = SQL & " '" & EscapeSqlString(.Item("pres_usage")) & "', '" & EscapeSqlString(.Item("pres_caution")) & "', '" & EscapeSqlString(.Item("pres_remark")) & "', "

            If type = 1 Then
                ' Rows created from a re-dispense always start with pres_redispense 0 and NULL
                ' expiry, times and total times, whatever the row holds.
                If iFromReDispense Then
                    SQL = SQL & " 0, "
                    SQL = SQL & " NULL, "
                    SQL = SQL & " NULL, "
                    SQL = SQL & " NULL, "
                Else
                    If Object.Equals(.Item("pres_redispense"), DBNull.Value) Then
                        SQL = SQL & " 0, "
                    Else
                        ' The stored value is concatenated without quotes and must be numeric.
                        SQL += .Item("pres_redispense") & ", "
                    End If

                    If Object.Equals(.Item("pres_redispense_expiry_date"), DBNull.Value) Then
                        SQL = SQL & " NULL, "
                    Else
                        ' Only the date part is kept (yyyy/MM/dd); any time of day on the expiry
                        ' date is dropped.
                        SQL = SQL & " '" & Format(CType(.Item("pres_redispense_expiry_date"), Date), "yyyy/MM/dd") & "', "
                    End If

                    ' A DBNull count becomes the literal NULL. Otherwise the value is written
                    ' unquoted.
                    SQL += " " & IIf(Object.Equals(.Item("pres_redispense_times"), DBNull.Value), "NULL", .Item("pres_redispense_times")) & ", "
                    SQL += " " & IIf(Object.Equals(.Item("pres_redispense_total_times"), DBNull.Value), "NULL", .Item("pres_redispense_total_times")) & ", "
                End If

                ' disp_at_site defaults to 1 when the row has DBNull. This value is written for
                ' type 1 in both the re-dispense and normal branches.
                SQL += " " & IIf(Object.Equals(.Item("disp_at_site"), DBNull.Value), "1", .Item("disp_at_site")) & ", "
            End If

            SQL = SQL & " " & sLocationID & ", "

            ' update_by falls back to sCMPName_tc when no staff_name is given.
            SQL += " '" & EscapeSqlString(psCreateBy) & "','" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "','" & EscapeSqlString(IIf(staff_name = "", sCMPName_tc, staff_name)) & "', NOW())"
        End With

        Return SQL

    End Function


    ''' <summary>
    ''' Takes Object so DataRow items can be passed straight in; all escaping is done by SqlText.
    ''' </summary>
    Private Function EscapeSqlString(ByVal value As Object) As String
        Return SqlText(value)
    End Function


End Class
