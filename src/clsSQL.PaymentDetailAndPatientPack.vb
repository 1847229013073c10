Partial Public Class clsSQL

    ''' <summary>
    ''' Builds the full payment header insert. Row iRow of pdvPaymentList supplies the remark, the
    ''' status and possibly the staff names, and the arguments supply the rest. pdrPaymentMethod,
    ''' when given, supplies the method names. Values match the column list by position, so dTotAmt,
    ''' dDisAmt, dProcAmt, dReturn and dExcludedTax land in pay_total_amt, pay_pat_pay, pay_prc_amt,
    ''' pay_return_amt and pay_excluded_tax, in that order.
    ''' </summary>
    Function InsertPaymentList_Full(ByVal psPayNo As String _
                                , ByVal psPatNo As String _
                                , ByVal psRegNo As String _
                                , ByVal psStaffNo As String _
                                , ByVal psStaffName_tc As String _
                                , ByVal psStaffName_sc As String _
                                , ByVal psStaffName_en As String _
                                , ByVal psCMPCode As String _
                                , ByVal pdvPaymentList As System.Data.DataView _
                                , ByVal psCreateBy As String _
                                , ByVal pdtCreateDt As DateTime _
                                , ByVal iRow As Integer _
                                , sPayGrpName_tc As String _
                                , sPayGrpName_sc As String _
                                , sPayGrpName_en As String _
                                , iPayFull As Boolean _
                                , Optional ByVal iPaystatus As Integer = 0 _
                                , Optional dTotAmt As Double = 0 _
                                , Optional dDisAmt As Double = 0 _
                                , Optional dProcAmt As Double = 0 _
                                , Optional dReturn As Double = 0 _
                                , Optional dExcludedTax As Double = 0 _
                                , Optional pbCleanPayment As Boolean = False _
                                , Optional pdrPaymentMethod As DataRow = Nothing _
                                 , Optional pSaveinPayment As Boolean = False)

        Dim pdr As DataRowView = pdvPaymentList(iRow)
        Dim strPay_Staff_Name_tc As String = "", strPay_Staff_Name_sc As String = "", strPay_Staff_Name_en As String = ""


        ' Staff name choice: with pSaveinPayment the passed names always win. Otherwise the row's
        ' three names are kept when its _tc name is non-empty, and the passed names are used when
        ' it is empty. Only the _tc length is tested, so a row with a _tc name but blank _sc or
        ' _en names keeps those blanks.
        If pSaveinPayment Then
            strPay_Staff_Name_tc = psStaffName_tc
            strPay_Staff_Name_sc = psStaffName_sc
            strPay_Staff_Name_en = psStaffName_en
        Else
            If pdvPaymentList(iRow)("pay_staff_name_tc").ToString.Length > 0 Then
                strPay_Staff_Name_tc = pdvPaymentList(iRow)("pay_staff_name_tc").ToString
                strPay_Staff_Name_sc = pdvPaymentList(iRow)("pay_staff_name_sc").ToString
                strPay_Staff_Name_en = pdvPaymentList(iRow)("pay_staff_name_en").ToString
            Else
                strPay_Staff_Name_tc = psStaffName_tc
                strPay_Staff_Name_sc = psStaffName_sc
                strPay_Staff_Name_en = psStaffName_en
            End If
        End If


        SQL = "INSERT INTO payment ( pay_id, reg_id, pat_id, staff_id, pay_staff_name_tc, pay_staff_name_sc, pay_staff_name_en, "
        SQL += " pay_grp_name_tc, pay_grp_name_sc, pay_grp_name_en, pay_total_amt, pay_pat_pay, pay_prc_amt, "
        SQL += " pay_return_amt, pay_excluded_tax, pay_remark, "
        SQL += " pay_method_tc, pay_method_sc,pay_method_en, "
        SQL += " pay_full, "
        SQL += " pay_status, location_id, "
        SQL += " create_by, create_dt, update_by, update_dt)"
        SQL += " VALUES"
        SQL += " ('" & SqlText(psPayNo) & "' , '" & SqlText(psRegNo) & "','" & SqlText(psPatNo) & "','" & SqlText(psStaffNo) & "', '" & SqlText(strPay_Staff_Name_tc) & "', '" & SqlText(strPay_Staff_Name_sc) & "', '" & SqlText(strPay_Staff_Name_en) & "',"
        SQL += " '" & SqlText(sPayGrpName_tc) & "', '" & SqlText(sPayGrpName_sc) & "', '" & SqlText(sPayGrpName_en) & "', '" & dTotAmt & "', '" & dDisAmt & "', '" & dProcAmt & "', '" & dReturn & "',"
        ' The remark is trimmed and its single quotes doubled inline.
        SQL += " '" & dExcludedTax & "', '" & pdr("pay_remark").ToString.Trim.Replace("'", "''") & "', "
        ' Without a payment method row, the three method columns receive empty strings.
        If Not (pdrPaymentMethod Is Nothing) Then
            SQL += " '" & pdrPaymentMethod("payMethod_name_tc").ToString.Replace("'", "''") & "', '" & pdrPaymentMethod("payMethod_name_sc").ToString.Replace("'", "''") & "', '" & pdrPaymentMethod("payMethod_name_en").ToString.Replace("'", "''") & "', "
        Else
            SQL += " '', '', '', "
        End If
        ' The Boolean is stored as 1 or 0.
        If iPayFull Then
            SQL += " 1, "
        Else
            SQL += " 0, "
        End If
        ' pbCleanPayment forces status 0. Otherwise the rule of InsertPaymentList applies: a
        ' non-zero iPaystatus, else the row's pay_status with empty as 0. IIf evaluates every
        ' branch, so pdr("pay_status") is read even when pbCleanPayment is set.
        SQL += IIf(pbCleanPayment, 0, IIf(iPaystatus = 0, IIf(pdr("pay_status").ToString = "", 0, pdr("pay_status")), iPaystatus)) & " ,"
        ' sLocationID is unquoted here, so it must be numeric text.
        SQL += sLocationID & ", "
        ' update_by takes the psStaffName_tc argument, not the chosen strPay_Staff_Name_tc.
        SQL += " '" & SqlText(psCreateBy) & "','" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "','" & SqlText(psStaffName_tc) & "', NOW())"
        pdr = Nothing
        Return SQL

    End Function

    ''' <summary>
    ''' Sets one column of one payment. colName is placed in the statement as given, so it must name
    ''' an existing column of payment. Only the value and the pay id go through SqlText, and the
    ''' value is always written as a quoted literal.
    ''' </summary>
    Function UpdatePaymentColValue(ByVal psPayNo As String, ByVal colName As String, ByVal colNameValue As String)
        Return String.Format("update payment set {0}='{1}' where pay_id='{2}'", colName, SqlText(colNameValue), SqlText(psPayNo))
    End Function

    ''' <summary>
    ''' Inserts one payment_detail row from row iRow of pdvPaymentDtl under psPayNo. Every value,
    ''' numeric ones included, is written as a quoted literal.
    ''' </summary>
    Function InsertPaymentDtl(ByVal psPayNo As String _
                                    , ByVal psPatNo As String _
                                    , ByVal psRegNo As String _
                                    , ByVal psStaffName As String _
                                    , ByVal psCMPCode As String _
                                    , ByVal pdvPaymentDtl As System.Data.DataView _
                                    , ByVal psCreateBy As String _
                                    , ByVal pdtCreateDt As DateTime _
                                    , ByVal iRow As Integer _
                                    , ByVal pbPrePaymentMode As Boolean _
                                    )

        Dim pdr As DataRowView = pdvPaymentDtl(iRow)

        SQL = "INSERT INTO payment_detail (pay_id, payDtl_id, payDtl_order, "
        SQL += " payDtl_type, payDtl_class, "
        SQL += " payGrp_id, payItem_id, patpack_id, "
        SQL += " payDtl_name_tc, payDtl_name_sc, payDtl_name_en, "
        SQL += " payDtl_amt,patpack_used,"
        SQL += " payDtl_formula, payDtl_val, payDtl_subtotal, "
        SQL += " payDtl_prepaid_amt,  "
        SQL += " payDtl_staff_tc, payDtl_staff_sc, payDtl_staff_en, location_id, "
        SQL += " payDtl_prepaid,"
        SQL += " create_by, create_dt, update_by, update_dt)"
        SQL += " VALUES"
        SQL += " ('" & SqlText(psPayNo) & "' , '" & SqlText(pdr("payDtl_id")) & "', '" & SqlText(pdr("payDtl_order")) & "',"
        SQL += " '" & pdr("payDtl_type").ToString.Replace("'", "''") & "','" & SqlText(pdr("payDtl_class")) & "',"
        SQL += " '" & SqlText(pdr("payGrp_id")) & "','" & SqlText(pdr("payItem_id")) & "','" & SqlText(pdr("patpack_id")) & "',"
        SQL += " '" & pdr("payDtl_name_tc").ToString.Replace("'", "''") & "', '" & pdr("payDtl_name_sc").ToString.Replace("'", "''") & "','" & pdr("payDtl_name_en").ToString.Replace("'", "''") & "',"
        ' An empty patpack_used becomes 0. payDtl_amt, payDtl_val, payDtl_subtotal and
        ' payDtl_prepaid_amt are added through implicit string conversion.
        SQL += " '" & pdr("payDtl_amt") & "','" & IIf(pdr("patpack_used").ToString = "", 0, pdr("patpack_used")) & "', "
        SQL += " '" & SqlText(pdr("payDtl_formula")) & "','" & pdr("payDtl_val") & "','" & pdr("payDtl_subtotal") & "',"
        SQL += " '" & pdr("payDtl_prepaid_amt") & "',"
        SQL += " '" & pdr("payDtl_staff_tc").ToString.Replace("'", "''") & "', '" & pdr("payDtl_staff_sc").ToString.Replace("'", "''") & "', '" & pdr("payDtl_staff_en").ToString.Replace("'", "''") & "',"
        ' sLocationID has the same numeric-text requirement here.
        SQL += sLocationID & ", "
        SQL += " '" & SqlText(pdr("payDtl_prepaid")) & "', "
        SQL += " '" & SqlText(psCreateBy) & "','" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "','" & SqlText(psStaffName) & "', NOW())"
        pdr = Nothing
        Return SQL

    End Function

    ''' <summary>
    ''' Inserts a patient_package row from row iRow of pdvPatientPack. The row must hold pat_id, the
    ''' name columns, the amount, total, used and an expiry that CDate can convert; a DBNull expiry
    ''' makes CDate throw.
    ''' </summary>
    Function InsertPatientPack(ByVal psPayNo As String _
                                    , ByVal psPatNo As String _
                                    , ByVal psRegNo As String _
                                    , ByVal psStaffName As String _
                                    , ByVal psCMPCode As String _
                                    , ByVal pdvPatientPack As System.Data.DataView _
                                    , ByVal psCreateBy As String _
                                    , ByVal pdtCreateDt As DateTime _
                                    , ByVal iRow As Integer _
                                    )

        Dim pdr As DataRowView = pdvPatientPack(iRow)

        ' A row without a pay_id gets psPayNo written into it through the DataRowView, so the
        ' caller's row keeps that pay id after this call.
        If pdr("pay_id").ToString.Length = 0 Then
            pdr("pay_id") = psPayNo
        End If
        SQL = "INSERT INTO patient_package (pat_id, pay_id, "
        SQL += " patpack_id, payDtl_id, "
        SQL += " patpack_pack_name_tc, patpack_pack_name_sc, patpack_pack_name_en, "
        SQL += " patpack_packDtl_name_tc,patpack_packDtl_name_sc,patpack_packDtl_name_en, "
        SQL += " patpack_packDtl_amt, "
        SQL += " patpack_used, patpack_total, "
        SQL += " patpack_expiry_dt, location_id, "
        SQL += " create_by, create_dt, update_by, update_dt)"
        SQL += " VALUES"
        SQL += " ('" & SqlText(pdr("pat_id")) & "','" & SqlText(pdr("pay_id")) & "',"
        SQL += " '" & SqlText(pdr("patpack_id")) & "','" & SqlText(pdr("payDtl_id")) & "',"
        SQL += " '" & pdr("patpack_pack_name_tc").ToString.Replace("'", "''") & "','" & pdr("patpack_pack_name_sc").ToString.Replace("'", "''") & "','" & pdr("patpack_pack_name_en").ToString.Replace("'", "''") & "','" & pdr("patpack_packDtl_name_tc").ToString.Replace("'", "''") & "','" & pdr("patpack_packDtl_name_sc").ToString.Replace("'", "''") & "','" & pdr("patpack_packDtl_name_en").ToString.Replace("'", "''") & "', "
        SQL += " '" & pdr("patpack_packDtl_amt") & "',"
        ' When the row came from GetPatientPack, its patpack_used holds the remaining count. The
        ' stored used count is therefore total minus that value: total 10 with 7 remaining stores
        ' '3'. VB evaluates the subtraction before &, so the numeric difference is what gets
        ' concatenated.
        SQL += " '" & pdr("patpack_total") - pdr("patpack_used") & "','" & pdr("patpack_total") & "',"
        ' Only the date part of the expiry is kept, formatted yyyy/MM/dd.
        SQL += " '" & CDate(pdr("patpack_expiry_dt")).ToString("yyyy/MM/dd") & "', "
        SQL += sLocationID & ", "
        SQL += " '" & SqlText(psCreateBy) & "','" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "','" & SqlText(psStaffName) & "', NOW())"
        pdr = Nothing
        Return SQL

    End Function

    ''' <summary>
    ''' Builds the same insert as the DataView overload but takes the DataRow directly. The same
    ''' pay_id fill-in and total-minus-used conversion apply.
    ''' </summary>
    Function InsertPatientPack(ByVal psPayNo As String _
                                    , ByVal psPatNo As String _
                                    , ByVal psRegNo As String _
                                    , ByVal psStaffName As String _
                                    , ByVal psCMPCode As String _
                                    , ByVal pdr As DataRow _
                                    , ByVal psCreateBy As String _
                                    , ByVal pdtCreateDt As DateTime _
                                    )

        If pdr("pay_id").ToString.Length = 0 Then
            pdr("pay_id") = psPayNo
        End If
        SQL = "INSERT INTO patient_package (pat_id, pay_id, "
        SQL += " patpack_id, payDtl_id, "
        SQL += " patpack_pack_name_tc, patpack_pack_name_sc, patpack_pack_name_en, "
        SQL += " patpack_packDtl_name_tc,patpack_packDtl_name_sc,patpack_packDtl_name_en, "
        SQL += " patpack_packDtl_amt, "
        SQL += " patpack_used, patpack_total, "
        SQL += " patpack_expiry_dt, location_id, "
        SQL += " create_by, create_dt, update_by, update_dt)"
        SQL += " VALUES"
        SQL += " ('" & SqlText(pdr("pat_id")) & "','" & SqlText(pdr("pay_id")) & "',"
        SQL += " '" & SqlText(pdr("patpack_id")) & "','" & SqlText(pdr("payDtl_id")) & "',"
        SQL += " '" & pdr("patpack_pack_name_tc").ToString.Replace("'", "''") & "','" & pdr("patpack_pack_name_sc").ToString.Replace("'", "''") & "','" & pdr("patpack_pack_name_en").ToString.Replace("'", "''") & "','" & pdr("patpack_packDtl_name_tc").ToString.Replace("'", "''") & "','" & pdr("patpack_packDtl_name_sc").ToString.Replace("'", "''") & "','" & pdr("patpack_packDtl_name_en").ToString.Replace("'", "''") & "', "
        SQL += " '" & pdr("patpack_packDtl_amt") & "',"
        SQL += " '" & pdr("patpack_total") - pdr("patpack_used") & "','" & pdr("patpack_total") & "',"
        SQL += " '" & CDate(pdr("patpack_expiry_dt")).ToString("yyyy/MM/dd") & "', "
        SQL += sLocationID & ", "
        SQL += " '" & SqlText(psCreateBy) & "','" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "','" & SqlText(psStaffName) & "', NOW())"
        pdr = Nothing
        Return SQL

    End Function


    ''' <summary>
    ''' Applies a package change as a delta rather than an absolute value. iPre is the row's current
    ''' patpack_used. RejectChanges then reverts the row to its original version, discarding the
    ''' caller's edits, so pdr("patpack_used") becomes the loaded value. The delta, original minus
    ''' current, is added to the stored used count. With GetPatientPack's remaining-count
    ''' convention, a loaded 7 edited to 5 adds 2 to used, and one edited to 9 adds -2, giving
    ''' "patpack_used + -2".
    ''' </summary>
    Function UpdatePatientPack(ByVal psPayNo As String _
                               , ByVal psPatNo As String _
                               , ByVal psRegNo As String _
                               , ByVal psStaffName As String _
                               , ByVal psCMPCode As String _
                               , ByVal pdr As DataRow _
                               , ByVal psCreateBy As String _
                               , ByVal pdtCreateDt As DateTime _
                               )

        Dim iPre As Integer = pdr("patpack_used")
        pdr.RejectChanges()
        SQL = "UPDATE patient_package "
        SQL += " SET patpack_used = patpack_used + " & pdr("patpack_used") - iPre & ", "
        SQL += " update_by = '" & SqlText(psStaffName) & "',"
        SQL += " update_dt = NOW(), "
        ' The update also moves the package to the current location.
        SQL += " location_id = " & sLocationID & " "
        ' The key values are read after RejectChanges, so they are the original values, not any
        ' edited ones.
        SQL += " WHERE pat_id = '" & SqlText(pdr("pat_id")) & "' "
        SQL += " AND pay_id = '" & SqlText(pdr("pay_id")) & "' "
        SQL += " AND patpack_id = '" & SqlText(pdr("patpack_id")) & "' "
        SQL += " AND payDtl_id = '" & SqlText(pdr("payDtl_id")) & "' "
        pdr = Nothing
        Return SQL

    End Function

    ''' <summary>
    ''' RejectChanges first restores a row that was marked deleted, because ADO.NET throws when
    ''' reading the current values of a Deleted row. After that, patpack_id and payDtl_id can be
    ''' read. The patient and pay ids come from the arguments, not from the row.
    ''' </summary>
    Function DeletePatientPack(ByVal psPayNo As String _
                               , ByVal psPatNo As String _
                               , ByVal psRegNo As String _
                               , ByVal psStaffName As String _
                               , ByVal psCMPCode As String _
                               , ByVal pdr As DataRow _
                               , ByVal psCreateBy As String _
                               , ByVal pdtCreateDt As DateTime _
                               )

        pdr.RejectChanges()
        SQL = "DELETE FROM patient_package "
        SQL += " WHERE pat_id = '" & psPatNo & "' "
        SQL += " AND pay_id = '" & psPayNo & "' "
        SQL += " AND patpack_id = '" & pdr("patpack_id") & "' "
        SQL += " AND payDtl_id = '" & pdr("payDtl_id") & "' "
        pdr = Nothing
        Return SQL

    End Function

End Class
