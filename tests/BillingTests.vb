' Job 10: billing.
Public Class BillingTests

    ''' <summary>
    ''' Dialect 1 in traditional Chinese with location 2. That 2 appears as the location in every
    ''' statement built below.
    ''' </summary>
    <Fact>
    Public Sub BillingJob()
        Dim cSQL As clsSQL = NewSQL(1, "tc", "2")
        ' The first row is blank and the second is filled. The expected text takes staff names,
        ' remark (trimmed) and status only from the filled row.
        Dim dvPayment As DataView = View("pay_staff_name_tc, pay_staff_name_sc, pay_staff_name_en, pay_remark, pay_status",
                                         {"", "", "", "", ""}, {"陳", "陈", "O'Chan", " O'K ", "2"})
        Dim drMethod As DataRow = Row("payMethod_name_tc", "現金", "payMethod_name_sc", "现金", "payMethod_name_en", "Cash")
        ' The amounts are emitted as quoted strings. The method names come from the drMethod row.
        Dim sPayment As String = cSQL.InsertPaymentList_Full("PAY-1", "P-01", "R-01", "2-0001", "李", "李", "Lee", "M001", dvPayment, "amy", #2026-12-01 10:00#, 1,
                                                             "長者", "长者", "Elder's", True, 0, 150.5, 20, 130.5, 0, 0, False, drMethod)
        ' The three integers after the method names follow the True flag (1), the row's pay_status
        ' (2) and the location (2). The date is formatted as yyyy/MM/dd HH:mm:ss.
        Assert.Contains(" VALUES ('PAY-1' , 'R-01','P-01','2-0001', '陳', '陈', 'O''Chan', '長者', '长者', 'Elder''s', '150.5', '20', '130.5', '0', '0', 'O''K',  '現金', '现金', 'Cash',  1, 2 ,2,  'amy','2026/12/01 10:00:00','李', NOW())", sPayment)

        ' Row D2 is a discount line: formula '*', value 0.8 and a negative subtotal of -20. The
        ' test checks that signed and fractional numbers survive as quoted text.
        Dim dvDetail As DataView = View("payDtl_id, payDtl_order, payDtl_type, payDtl_class, payGrp_id, payItem_id, patpack_id, payDtl_name_tc, payDtl_name_sc, payDtl_name_en, payDtl_amt, patpack_used, payDtl_formula, payDtl_val, payDtl_subtotal, payDtl_prepaid_amt, payDtl_staff_tc, payDtl_staff_sc, payDtl_staff_en, payDtl_prepaid",
                                        {"D1", 1, "診金", "PAYMENT", "G1", "I1", "", "診金", "诊金", "Consult", 100, "", "+", 0.0, 100, 0, "陳", "陈", "Chan", 0},
                                        {"D2", 2, "優惠", "DISCOUNT", "G1", "I9", "", "長者", "长者", "Elder's", 0, "", "*", 0.8, -20, 0, "陳", "陈", "Chan", 0})
        ' The '2' after the English staff name is the location. The escaped name argument lands
        ' just before the closing NOW().
        Assert.Contains(" VALUES ('PAY-1' , 'D2', '2', '優惠','DISCOUNT', 'G1','I9','', '長者', '长者','Elder''s', '0','0',  '*','0.8','-20', '0', '陳', '陈', 'Chan',2,  '0',  'amy','2026/12/01 10:00:00','O''Lee', NOW())",
                        cSQL.InsertPaymentDtl("PAY-1", "P-01", "R-01", "O'Lee", "M001", dvDetail, "amy", #2026-12-01 10:00#, 1, False))

        ' Dialect 1 doubles the backslash in the registration id, so 'R\01' becomes 'R\\01'.
        Assert.Contains(" WHERE p.reg_id = 'R\\01' ", cSQL.GetPaymentDtl("R\01", False))
        ' The tax query joins payment to detail through pay_id and keeps only lines whose class is
        ' 'Tax'.
        Assert.EndsWith(" WHERE p.reg_id = 'R-01'  AND p.pay_id = pd.pay_id  AND pd.payDtl_class  = 'Tax' ", cSQL.GetTaxDtl("R-01"))

        ' voucher_no is trimmed (" EV-9 " becomes 'EV-9'). Quantity and amount are quoted, and
        ' both timestamps use yyyy/MM/dd HH:mm:ss.
        Dim drVoucher As DataRow = Row("pay_id", "PAY-1", "pat_id", "P-01", "reg_id", "R-01", "voucherItem_id", "V1", "voucher_qty", 2, "voucher_each_amt", 50,
                                       "voucher_no", " EV-9 ", "location_id", "2", "create_by", "amy", "create_dt", #2026-12-01 10:00#, "update_by", "amy", "update_dt", #2026-12-01 10:05#)
        Assert.EndsWith("VALUES ( 'PAY-1',  'P-01',  'R-01',  'V1',  '2',  '50',  'EV-9',  '2',  'amy',  '2026/12/01 10:00:00',  'amy',  '2026/12/01 10:05:00')", cSQL.InsertVoucher(drVoucher))

        ' Two package rows: K1 already belongs to PAY-0, while K2 has an empty pay_id.
        Dim dvPack As DataView = View("pat_id, pay_id, patpack_id, payDtl_id, patpack_pack_name_tc, patpack_pack_name_sc, patpack_pack_name_en, patpack_packDtl_name_tc, patpack_packDtl_name_sc, patpack_packDtl_name_en, patpack_packDtl_amt, patpack_total, patpack_used, patpack_expiry_dt",
                                      {"P-01", "PAY-0", "K1", "D3", "十次針灸", "十次针灸", "10 Acupuncture", "針灸", "针灸", "Acupuncture", 150, 10, 0, #2027-06-30#},
                                      {"P-01", "", "K2", "D4", "五次推拿", "五次推拿", "5 Massage", "推拿", "推拿", "Massage", 200, 5, 1, #2027-03-31#})
        ' K2 is stamped with the new payment id PAY-1. The count before the total is total minus
        ' used, 5 - 1 = 4. The expiry is written as yyyy/MM/dd.
        Assert.Contains(" VALUES ('P-01','PAY-1', 'K2','D4', '五次推拿','五次推拿','5 Massage','推拿','推拿','Massage',  '200', '4','5', '2027/03/31', 2,  'amy','2026/12/01 10:00:00','李', NOW())",
                        cSQL.InsertPatientPack("PAY-1", "P-01", "R-01", "李", "M001", dvPack, "amy", #2026-12-01 10:00#, 1))

        ' AcceptChanges fixes the current values as the row's Original version, so
        ' UpdatePatientPack has something to compare the edited patpack_used against.
        Dim drPack As DataRow = dvPack.Table.Rows(0)
        dvPack.Table.AcceptChanges()
        drPack("patpack_used") = 3
        ' The increment is original minus current, 0 - 3 = -3, emitted literally as "+ -3". The
        ' WHERE clause matches on all four keys of the package row.
        Assert.Equal("UPDATE patient_package  SET patpack_used = patpack_used + -3,  update_by = 'O''Lee', update_dt = NOW(),  location_id = 2  WHERE pat_id = 'P-01'  AND pay_id = 'PAY-0'  AND patpack_id = 'K1'  AND payDtl_id = 'D3' ",
                     CStr(cSQL.UpdatePatientPack("PAY-1", "P-01", "R-01", "O'Lee", "M001", drPack, "amy", #2026-12-01 10:00#)))
        ' The traditional-Chinese staff name doubles as update_by. The void reason has its quote
        ' doubled.
        Assert.Equal("UPDATE payment SET  pay_void_status = 1, pay_void_staff_tc = '陳',  pay_void_staff_sc = '陈',  pay_void_staff_en = 'Chan',  pay_void_dt = NOW(),  pay_void_reason = 'Patient''s request',  update_by = '陳',  update_dt = NOW()  WHERE pay_id = 'PAY-1'",
                     cSQL.voidPayment("PAY-1", "陳", "陈", "Chan", "Patient's request"))
    End Sub

    <Fact>
    Public Sub PaymentStaffMethodAndStatusFallbacks()
        ' The only payment row is blank: no staff names, remark or status.
        Dim dvPayment As DataView = View("pay_staff_name_tc, pay_staff_name_sc, pay_staff_name_en, pay_remark, pay_status", {"", "", "", "", ""})
        Dim sSQL As String = NewSQL(1).InsertPaymentList_Full("PAY-1", "P-01", "R-01", "2-0001", "李", "李", "Lee", "M001", dvPayment, "amy", #2026-12-01 10:00#, 0,
                                                             "", "", "", False)
        ' Blank staff names fall back to the patient-name arguments.
        Assert.Contains("'李', '李', 'Lee',", sSQL)
        ' With no method row, the three method names are empty. The status falls back to 0 and the
        ' location defaults to 1 when NewSQL is given none.
        Assert.Contains("  '', '', '',  0, 0 ,1, ", sSQL)
        dvPayment(0)("pay_staff_name_tc") = "陳"
        ' Even with pSaveinPayment set and a staff name filled in, the output still contains the
        ' patient-name triple.
        Assert.Contains("'李', '李', 'Lee',", NewSQL(1).InsertPaymentList_Full("PAY-1", "P-01", "R-01", "2-0001", "李", "李", "Lee", "M001", dvPayment, "amy", #2026-12-01 10:00#, 0,
                                                                                "", "", "", False, 3, pSaveinPayment:=True))
        ' With pbCleanPayment set, the 3 passed positionally does not reach the flag, status and
        ' location triple.
        Assert.Contains(" 0, 0 ,1, ", NewSQL(1).InsertPaymentList_Full("PAY-1", "P-01", "R-01", "2-0001", "李", "李", "Lee", "M001", dvPayment, "amy", #2026-12-01 10:00#, 0,
                                                                       "", "", "", False, 3, pbCleanPayment:=True))
    End Sub

    <Fact>
    Public Sub VoucherEscapesQuoteAndBackslashByDialect()
        Dim drVoucher As DataRow = Row("pay_id", "P'1\", "pat_id", "", "reg_id", "", "voucherItem_id", "", "voucher_qty", 1, "voucher_each_amt", 50,
                                       "voucher_no", "", "location_id", "1", "create_by", "", "create_dt", Now, "update_by", "", "update_dt", Now)
        ' Dialect 1 doubles both the quote and the trailing backslash.
        Assert.Contains("VALUES ( 'P''1\\', ", NewSQL(1).InsertVoucher(drVoucher))
        ' Dialect 0 doubles only the quote and leaves the backslash alone.
        Assert.Contains("VALUES ( 'P''1\', ", NewSQL(0).InsertVoucher(drVoucher))
    End Sub

    <Fact>
    Public Sub CombinedColumnJoinsTextWithConcatForMySQL()
        ' Two worked cases: formula '*' with value 0.8 renders as Round(80) plus '.0%', giving
        ' 80.0%; formula '+' with value 100 renders as +100.00.
        Dim sConcat As String = "convert(if(pd.payDtl_formula = '*', CONCAT(Round(pd.payDtl_val*100), '.0%') , CONCAT(pd.payDtl_formula, pd.payDtl_val, '.00')),char) as payDtl_combined"
        Dim cSQL As clsSQL = NewSQL(1)
        Assert.Contains(sConcat, cSQL.GetPaymentDtl("R-01", False))
        Assert.Contains(sConcat, cSQL.GetTaxDtl("R-01"))
    End Sub

    <Fact>
    Public Sub BillingTextIsEscaped()
        Dim cSQL As clsSQL = NewSQL(1)
        ' The value and the key are both escaped. The column name is inserted as given.
        Assert.Equal("update payment set pay_remark='it''s' where pay_id='PAY''1'", CStr(cSQL.UpdatePaymentColValue("PAY'1", "pay_remark", "it's")))
        Dim drPack As DataRow = Row("pat_id", "P-01", "pay_id", "PAY-1", "patpack_id", "K1", "payDtl_id", "D3", "patpack_pack_name_tc", "", "patpack_pack_name_sc", "", "patpack_pack_name_en", "",
                                    "patpack_packDtl_name_tc", "", "patpack_packDtl_name_sc", "", "patpack_packDtl_name_en", "", "patpack_packDtl_amt", 150, "patpack_total", 10, "patpack_used", 0, "patpack_expiry_dt", #2027-06-30#)
        ' This overload takes a single DataRow instead of a view. Both the creator and the updater
        ' are escaped.
        Assert.EndsWith(" 'a''my','2026/12/01 10:00:00','O''Neil', NOW())", CStr(cSQL.InsertPatientPack("PAY-1", "P-01", "R-01", "O'Neil", "M001", drPack, "a'my", #2026-12-01 10:00#)))
    End Sub

End Class
