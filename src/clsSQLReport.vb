Imports System.Data.SqlClient
Partial Public Class clsSQL


    ''' <summary>
    ''' Builds one MySQL query string for the detail rows of a daily income cross-tab, covering
    ''' registrations that started on one date. Five SELECTs are joined by UNION ALL and return
    ''' ordinary payment lines, prepaid lines, a subtotal per payment, a voucher deduction per
    ''' payment and a total per payment. Each part repeats the same joins and the same filters on
    ''' date, payment id, patient id, location, staff, void state and payment method, so a filter
    ''' changed in one part must be changed in all of them or the rows will disagree. The text is
    ''' built in the SQL field and returned, not executed here.
    ''' </summary>
    Public Function report_fetchDialyIncomeDetailDataCrossTab(ByVal psCMPCode As String, ByVal psLocationID As String, ByVal pbShowVoid As Boolean, ByVal psDate As String, ByVal psEncryptKey As String, Optional ByVal psPayMethod As String = "", Optional ByVal psPayId As String = "", Optional ByVal psPatId As String = "", Optional ByVal psCustomize As String = "") As String

        ' Escaping has to happen before these values are spliced into the quoted literals below. A
        ' Nothing argument stays Nothing. psCMPCode must not be Nothing, because its Length is
        ' read in every part.
        psCMPCode = EscapeSqlLiteral(psCMPCode)
        psLocationID = EscapeSqlLiteral(psLocationID)
        psDate = EscapeSqlLiteral(psDate)
        psPayMethod = EscapeSqlLiteral(psPayMethod)
        psPayId = EscapeSqlLiteral(psPayId)
        psPatId = EscapeSqlLiteral(psPatId)


        ' The first part returns one row per payment_detail line other than vouchers. Its column
        ' aliases name the columns of the whole UNION ALL, so every later SELECT must list the
        ' same columns in the same order.
        SQL = "SELECT"
        SQL &= " pay.pat_id,"
        SQL &= " c.consult_cmp_code,"
        SQL &= " c.consult_cmp_name,"
        SQL &= " c.consult_id,"
        SQL &= " reg.reg_id,"
        ' Decrypts the patient name with psEncryptKey, trying the msLang column first and then the
        ' tc, sc and en columns. COALESCE keeps the first non-NULL result, so a NULL column, or
        ' one AES_DECRYPT cannot decrypt, falls through to the next.
        SQL &= " COALESCE(convert(AES_DECRYPT(pat.pat_name_" & msLang & ", '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_tc, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_sc, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_en, '" & psEncryptKey & "'), char)) AS pat_chi_name,"
        SQL &= " pg.payGrp_id,"
        SQL &= " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,"

        ' When voided payments are shown, their pay_id is marked with a '＊' prefix. When they are
        ' not shown, they are filtered out further down.
        If pbShowVoid Then
            SQL &= " if(pay.pay_void_status = 1, CONCAT('＊', pd.pay_id), pd.pay_id) as pay_id,"
        Else
            SQL &= " pd.pay_id,"
        End If

        SQL &= " pay.pay_method_" & msLang & " AS pay_chi_method,"
        SQL &= " pd.payDtl_id,"
        SQL &= " pd.payDtl_order,"
        SQL &= " pd.payDtl_type,"

        SQL &= " pd.payDtl_class,"

        Select Case msLang
            Case "tc"
                SQL &= " pd.payDtl_name_tc "
            Case "sc"
                SQL &= " pd.payDtl_name_sc "
            Case "en"
                SQL &= " pd.payDtl_name_en "
            Case Else
                SQL &= " pd.payDtl_name_tc "
        End Select

        SQL &= " AS payDtl_name,"
        SQL &= " pd.payDtl_name_en AS payDtl_eng_name,"
        SQL &= " pd.payDtl_amt,"
        SQL &= " pd.payDtl_formula,"
        SQL &= " pd.payDtl_val,"

        ' Voided payments keep their rows but contribute 0, so they appear without changing any
        ' sum.
        If pbShowVoid Then
            SQL &= " IF(pay.pay_void_status = 1, 0, pd.payDtl_subTotal) as payDtl_subTotal,"
        Else
            SQL &= " pd.payDtl_subTotal,"
        End If

        SQL &= " pd.location_id,"
        SQL &= " l.location_name"
        ' Every part uses these LEFT JOINs, but the WHERE clause tests reg and pay columns. Detail
        ' rows with no matching payment or registration therefore never reach the result.
        SQL &= " FROM ((((((payment_detail pd LEFT JOIN payment pay on pd.pay_id = pay.pay_id)"
        SQL &= " LEFT JOIN patient pat on pat.pat_id = pay.pat_id)"
        SQL &= " LEFT JOIN location l on pd.location_id = l.location_id)"

        SQL &= " LEFT JOIN registration reg on reg.reg_id = pay.reg_id)"

        SQL &= " LEFT JOIN payment_group pg on pat.payGrp_id = pg.payGrp_id)"

        SQL &= " LEFT JOIN consultation c on c.reg_id = reg.reg_id) "

        ' psDate must be a four-digit year, two-digit month and two-digit day separated by
        ' slashes, to match DATE_FORMAT's '%Y/%m/%d'; any other layout matches no row. The date
        ' tested is the registration start time, not the payment time.
        SQL &= " where DATE_Format(reg.reg_start_time, '%Y/%m/%d') = '" & psDate & "'"
        ' IsNullOrEmpty lets Nothing or "" skip the payment filter and the patient filter.
        SQL &= IIf(String.IsNullOrEmpty(psPayId) = False, " AND pay.pay_id = '" & psPayId & "' ", "")
        SQL &= IIf(String.IsNullOrEmpty(psPatId) = False, " AND pat.pat_id = '" & psPatId & "' ", "")
        ' A location of "0" means every location.
        If (psLocationID <> "0") Then
            SQL &= " AND pay.location_id ='" & psLocationID & "'"
        End If

        SQL &= " AND pay.pay_status in (1,2,3)"

        ' A non-empty psCMPCode limits rows to registrations whose staff_id equals it.
        If psCMPCode.Length > 0 Then
            SQL &= " AND reg.staff_id = '" & psCMPCode & "'"
        End If

        If Not pbShowVoid Then
            SQL &= " AND pay.pay_void_status = 0"
        End If

        ' "全部", "All" or an empty value turns off the method filter; in VB, Nothing compares equal
        ' to "". Any other value must match the pay_method column in the current msLang language.
        If psPayMethod <> "全部" And psPayMethod <> "All" And psPayMethod <> "" Then
            SQL &= " AND pay.pay_method_" & msLang & " = '" & psPayMethod & "'"
        End If

        ' Voucher detail lines are left out here because the fourth part reports vouchers from the
        ' voucher table.
        SQL &= " AND pd.payDtl_class <> 'VOUCHER'"

        ' The second part adds an extra PREPAID row for each detail line flagged payDtl_prepaid =
        ' 1. Its amount and subtotal are payDtl_prepaid_amt, with formula '*' and value 1. It
        ' keeps the payDtl_id of its source line, so payDtl_class is what tells the two rows
        ' apart.
        SQL &= " UNION ALL "
        SQL &= " SELECT "
        SQL &= " pay.pat_id,"
        SQL &= " c.consult_cmp_code,"
        SQL &= " c.consult_cmp_name,"
        SQL &= " c.consult_id,"
        SQL &= " reg.reg_id,"
        SQL &= " COALESCE(convert(AES_DECRYPT(pat.pat_name_" & msLang & ", '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_tc, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_sc, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_en, '" & psEncryptKey & "'), char)) AS pat_chi_name,"

        SQL &= " pg.payGrp_id,"
        SQL &= " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,"

        If pbShowVoid Then
            SQL &= " if(pay.pay_void_status = 1, CONCAT('＊', pd.pay_id), pd.pay_id) as pay_id,"
        Else
            SQL &= " pd.pay_id,"
        End If

        SQL &= " pay.pay_method_" & msLang & " AS pay_chi_method,"
        SQL &= " pd.payDtl_id,"
        SQL &= " pd.payDtl_order,"

        Select Case msLang
            Case "tc"
                SQL &= " '預繳' AS payDtl_type,"
            Case "sc"
                SQL &= " '预缴' AS payDtl_type,"
            Case "en"
                SQL &= " 'Prepaid' AS payDtl_type,"
            Case Else
                SQL &= " '預繳' AS payDtl_type,"
        End Select

        SQL &= " 'PREPAID' AS payDtl_class,"

        Select Case msLang
            Case "tc"
                SQL &= " '預繳' AS payDtl_name,"
            Case "sc"
                SQL &= " '预缴' AS payDtl_name,"
            Case "en"
                SQL &= " 'Prepaid' AS payDtl_name,"
            Case Else
                SQL &= " '預繳' AS payDtl_name,"
        End Select

        SQL &= " pd.payDtl_name_en AS payDtl_eng_name,"
        SQL &= " pd.payDtl_prepaid_amt as payDtl_amt,"
        SQL &= " '*' as payDtl_formula,"
        SQL &= " 1 as payDtl_val,"

        If pbShowVoid Then
            SQL &= " IF(pay.pay_void_status = 1, 0, pd.payDtl_prepaid_amt) as payDtl_subTotal,"
        Else
            SQL &= " pd.payDtl_prepaid_amt as payDtl_subTotal,"
        End If

        SQL &= " pd.location_id,"
        SQL &= " l.location_name"
        SQL &= " FROM ((((((payment_detail pd LEFT JOIN payment pay on pd.pay_id = pay.pay_id)"
        SQL &= " LEFT JOIN patient pat on pat.pat_id = pay.pat_id)"
        SQL &= " LEFT JOIN location l on pd.location_id = l.location_id)"

        SQL &= " LEFT JOIN registration reg on reg.reg_id = pay.reg_id)"

        SQL &= " LEFT JOIN payment_group pg on pat.payGrp_id = pg.payGrp_id)"

        SQL &= " LEFT JOIN consultation c on c.reg_id = reg.reg_id)"

        SQL &= " where DATE_Format(reg.reg_start_time, '%Y/%m/%d') = '" & psDate & "'"
        SQL &= IIf(String.IsNullOrEmpty(psPayId) = False, " AND pay.pay_id = '" & psPayId & "' ", "")
        SQL &= IIf(String.IsNullOrEmpty(psPatId) = False, " AND pat.pat_id = '" & psPatId & "' ", "")
        If (psLocationID <> "0") Then
            SQL &= " AND pay.location_id ='" & psLocationID & "'"
        End If

        SQL &= " AND pay.pay_status in (1,2,3)"

        If psCMPCode.Length > 0 Then
            SQL &= " AND reg.staff_id = '" & psCMPCode & "'"
        End If

        If Not pbShowVoid Then
            SQL &= " AND pay.pay_void_status = 0"
        End If

        If psPayMethod <> "全部" And psPayMethod <> "All" And psPayMethod <> "" Then
            SQL &= " AND pay.pay_method_" & msLang & " = '" & psPayMethod & "'"
        End If

        SQL &= " AND pd.payDtl_class <> 'VOUCHER'"
        SQL &= " AND pd.payDtl_prepaid = 1 "

        ' The third part returns one SUBTOTAL row per patient, registration and payment. DISCOUNT
        ' and VOUCHER lines are excluded, so a discount changes the total row but not the
        ' subtotal.
        SQL &= " UNION ALL"
        SQL &= " SELECT"

        SQL &= " pay.pat_id,"
        SQL &= " c.consult_cmp_code,"
        SQL &= " c.consult_cmp_name,"
        SQL &= " c.consult_id,"
        SQL &= " reg.reg_id,"
        SQL &= " COALESCE(convert(AES_DECRYPT(pat.pat_name_" & msLang & ", '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_tc, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_sc, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_en, '" & psEncryptKey & "'), char)) AS pat_chi_name,"
        SQL &= " pg.payGrp_id,"
        SQL &= " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,"

        If pbShowVoid Then
            SQL &= " if (pay.pay_void_status = 1, CONCAT('＊',pd.pay_id), pd.pay_id) as pay_id,"
        Else
            SQL &= " pd.pay_id,"
        End If

        SQL &= " pay.pay_method_" & msLang & " AS pay_chi_method,"
        SQL &= " pd.payDtl_id,"
        SQL &= " pd.payDtl_order,"

        Select Case msLang
            Case "tc"
                SQL &= " '小計' as payDtl_type,"
            Case "sc"
                SQL &= " '小计' as payDtl_type,"
            Case "en"
                SQL &= " 'Sub-total' as payDtl_type,"
        End Select

        SQL &= " 'SUBTOTAL' as payDtl_class,"

        Select Case msLang
            Case "tc"
                SQL &= " '小計' as payDtl_name,"
            Case "sc"
                SQL &= " '小计' as payDtl_name,"
            Case "en"
                SQL &= " 'Sub-total' as payDtl_name,"
        End Select

        SQL &= " 'Sub Total' AS payDtl_eng_name,"
        ' payDtl_amt, payDtl_id and payDtl_formula are neither grouped nor summed, so MySQL takes
        ' them from one row of the group.
        SQL &= " (pd.payDtl_prepaid_amt + pd.payDtl_amt) AS payDtl_amt,"
        SQL &= " pd.payDtl_formula,"
        SQL &= " 1 as payDtl_val,"

        If pbShowVoid Then
            ' Adds the prepaid amount and the line subtotal for each line. For example, lines of
            ' (prepaid 0, subtotal 300) and (prepaid 50, subtotal 200) give 550.
            SQL &= " IF(pay.pay_void_status = 1, 0, sum(pd.payDtl_prepaid_amt + pd.payDtl_subTotal)) as payDtl_subTotal,"
        Else
            SQL &= " sum(pd.payDtl_prepaid_amt + pd.payDtl_subTotal) as payDtl_subTotal,"
        End If

        SQL &= " pd.location_id,"
        SQL &= " l.location_name"
        SQL &= " FROM ((((((payment_detail pd LEFT JOIN payment pay on pd.pay_id = pay.pay_id)"
        SQL &= " LEFT JOIN patient pat on pat.pat_id = pay.pat_id)"
        SQL &= " LEFT JOIN location l on pd.location_id = l.location_id)"

        SQL &= " LEFT JOIN registration reg on reg.reg_id = pay.reg_id)"

        SQL &= " LEFT JOIN payment_group pg on pat.payGrp_id = pg.payGrp_id)"

        SQL &= " LEFT JOIN consultation c on c.reg_id = reg.reg_id)"

        SQL &= " where DATE_Format(reg.reg_start_time, '%Y/%m/%d') = '" & psDate & "'"
        SQL &= IIf(String.IsNullOrEmpty(psPayId) = False, " AND pay.pay_id = '" & psPayId & "' ", "")
        SQL &= IIf(String.IsNullOrEmpty(psPatId) = False, " AND pat.pat_id = '" & psPatId & "' ", "")
        If (psLocationID <> "0") Then
            SQL &= " AND pay.location_id ='" & psLocationID & "'"
        End If

        SQL &= " AND pay.pay_status in (1,2,3)"

        SQL &= " AND pd.payDtl_class <> 'DISCOUNT'"
        SQL &= " AND pd.payDtl_class <> 'VOUCHER'"

        If psCMPCode.Length > 0 Then
            SQL &= " AND reg.staff_id = '" & psCMPCode & "'"
        End If

        If Not pbShowVoid Then
            SQL &= " AND pay.pay_void_status = 0"
        End If

        If psPayMethod <> "全部" And psPayMethod <> "All" And psPayMethod <> "" Then
            SQL &= " AND pay.pay_method_" & msLang & " = '" & psPayMethod & "'"
        End If
        ' Grouping by pd.pay_id gives one subtotal row per payment, even when a registration has
        ' several payments.
        SQL &= " GROUP BY pay.pat_id, reg.reg_id, pd.pay_id"

        ' The fourth part returns one VOUCHER row per payment, read from the voucher table rather
        ' than payment_detail, with payDtl_id and payDtl_order fixed at 0.
        SQL &= " UNION ALL"
        SQL &= " SELECT"
        SQL &= " pay.pat_id,"
        SQL &= " c.consult_cmp_code,"
        SQL &= " c.consult_cmp_name,"
        SQL &= " c.consult_id,"
        SQL &= " reg.reg_id,"
        SQL &= " COALESCE(convert(AES_DECRYPT(pat.pat_name_" & msLang & ", '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_tc, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_sc, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_en, '" & psEncryptKey & "'), char)) AS pat_chi_name,"
        SQL &= " pg.payGrp_id,"
        SQL &= " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,"

        If pbShowVoid Then
            SQL &= " IF(pay.pay_void_status = 1, CONCAT('＊', pd.pay_id), pd.pay_id) as pay_id,"
        Else
            SQL &= " pd.pay_id,"
        End If

        SQL &= " pay.pay_method_" & msLang & " AS pay_chi_method,"
        SQL &= " 0 as payDtl_id,"
        SQL &= " 0 as payDtl_order,"

        Select Case msLang
            Case "tc"
                SQL &= " '醫療券' as payDtl_type,"
            Case "sc"
                SQL &= " '医疗券' as payDtl_type,"
            Case "en"
                SQL &= " 'Voucher' as payDtl_type,"
        End Select

        SQL &= " 'VOUCHER' as payDtl_class,"

        Select Case msLang
            Case "tc"
                SQL &= " '醫療券' as payDtl_name,"
            Case "sc"
                SQL &= " '医疗券' as payDtl_name,"
            Case "en"
                SQL &= " 'Voucher' as payDtl_name,"
        End Select

        SQL &= " 'Health Care Voucher' as payDtl_eng_name,"
        ' The voucher sum is negated because vouchers are deducted. For example, vouchers of 50 ×
        ' 2 and 50 × 1 give -150.
        SQL &= " SUM(voucher_each_amt * voucher_qty)*-1 as payDtl_amt,"
        SQL &= " '*' as payDtl_formula,"
        SQL &= " 1 as payDtl_val,"

        If pbShowVoid Then
            SQL &= " if (pay.pay_void_status = 1, 0, SUM(voucher_each_amt * voucher_qty)*-1 ) as payDtl_subTotal,"
        Else
            SQL &= " SUM(voucher_each_amt * voucher_qty)*-1  as payDtl_subTotal,"
        End If

        SQL &= " pd.location_id,"
        SQL &= " l.location_name"
        ' The voucher table is aliased pd so the shared select columns and filters, such as
        ' pd.pay_id and pd.location_id, apply to it unchanged.
        SQL &= " FROM ((((((voucher pd LEFT JOIN payment pay on pd.pay_id = pay.pay_id)"
        SQL &= " LEFT JOIN patient pat on pat.pat_id = pay.pat_id)"
        SQL &= " LEFT JOIN location l on pd.location_id = l.location_id)"

        SQL &= " LEFT JOIN registration reg on reg.reg_id = pay.reg_id) "

        SQL &= " LEFT JOIN payment_group pg on pat.payGrp_id = pg.payGrp_id) "

        SQL &= " LEFT JOIN consultation c on c.reg_id = reg.reg_id)"

        SQL &= " where DATE_Format(reg.reg_start_time, '%Y/%m/%d') = '" & psDate & "'"
        SQL &= IIf(String.IsNullOrEmpty(psPayId) = False, " AND pay.pay_id = '" & psPayId & "' ", "")
        SQL &= IIf(String.IsNullOrEmpty(psPatId) = False, " AND pat.pat_id = '" & psPatId & "' ", "")

        If (psLocationID <> "0") Then
            SQL &= " AND pay.location_id = '" & psLocationID & "'"
        End If

        SQL &= " AND pay.pay_status in (1,2,3)"

        If psCMPCode.Length > 0 Then
            SQL &= " AND reg.staff_id = '" & psCMPCode & "'"
        End If

        If Not pbShowVoid Then
            SQL &= " AND pay.pay_void_status = 0"
        End If

        If psPayMethod <> "全部" And psPayMethod <> "All" And psPayMethod <> "" Then
            SQL &= " AND pay.pay_method_" & msLang & " = '" & psPayMethod & "'"
        End If

        ' Uses the same grouping as the subtotal part, so each payment gets at most one voucher
        ' row, and a payment with no voucher rows gets none.
        SQL &= " GROUP BY pay.pat_id, reg.reg_id, pd.pay_id"

        ' The fifth part returns one TOTAL row per payment. The inner query tempA sums the way the
        ' subtotal does but keeps DISCOUNT and VOUCHER detail lines, and tempB adds voucher
        ' deductions found in the voucher table.
        SQL &= " UNION ALL"
        SQL &= " SELECT "
        SQL &= " pat_id,"
        SQL &= " consult_cmp_code,"
        SQL &= " consult_cmp_name,"
        SQL &= " consult_id,"
        SQL &= " reg_id,"
        SQL &= " pat_chi_name,"
        SQL &= " payGrp_id,"
        SQL &= " payGrp_item_name,"
        SQL &= " pay_id,"
        SQL &= " pay_chi_method,"
        SQL &= " payDtl_id,"
        SQL &= " payDtl_order,"
        SQL &= " payDtl_type,"
        SQL &= " payDtl_class,"
        SQL &= " payDtl_name,"
        SQL &= " payDtl_eng_name,"
        SQL &= " payDtl_amt,"
        SQL &= " payDtl_formula,"
        SQL &= " payDtl_val,"
        ' tempB has no row for payments without such vouchers, so the LEFT JOIN gives NULL, which
        ' is replaced by 0. For example, tempA 500 with tempB -200 gives 300, and tempA 500 with
        ' no tempB row stays 500.
        SQL &= " payDtl_subTotal + IF (payDtl_subTotal_b IS NULL, 0,payDtl_subTotal_b) AS payDtl_subTotal,"
        SQL &= " location_id,"
        SQL &= " location_name"
        SQL &= " FROM"
        SQL &= "( "
        SQL &= " SELECT * FROM "
        SQL &= "("
        SQL &= " SELECT"
        SQL &= " pay.pat_id,"
        SQL &= " c.consult_cmp_code,"
        SQL &= " c.consult_cmp_name,"
        SQL &= " c.consult_id,"
        SQL &= " reg.reg_id,"
        SQL &= " COALESCE(convert(AES_DECRYPT(pat.pat_name_" & msLang & ", '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_tc, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_sc, '" & psEncryptKey & "'), char), convert(AES_DECRYPT(pat.pat_name_en, '" & psEncryptKey & "'), char)) AS pat_chi_name,"

        SQL &= " pg.payGrp_id,"
        SQL &= " pg.payGrp_item_name_" & msLang & " AS payGrp_item_name,"

        If pbShowVoid Then
            SQL &= " IF(pay.pay_void_status = 1, CONCAT('＊', pd.pay_id), pd.pay_id) as pay_id,"
        Else
            SQL &= " pd.pay_id,"
        End If

        SQL &= " pay.pay_method_" & msLang & " AS pay_chi_method,"
        SQL &= " pd.payDtl_id,"
        SQL &= " pd.payDtl_order,"

        Select Case msLang
            Case "tc"
                SQL &= " '總計' as payDtl_type,"
                SQL &= " 'TOTAL' as payDtl_class,"
                SQL &= " '總計' as payDtl_name,"
            Case "sc"
                SQL &= " '总计' as payDtl_type,"
                SQL &= " 'TOTAL' as payDtl_class,"
                SQL &= " '总计' as payDtl_name,"
            Case "en"
                SQL &= " 'Total' as payDtl_type,"
                SQL &= " 'TOTAL' as payDtl_class,"
                SQL &= " 'Total' as payDtl_name,"
        End Select

        SQL &= " 'Total' as payDtl_eng_name,"
        ' Uses the same prepaid-plus-line sum as the subtotal part, but over discount lines too.
        ' If a DISCOUNT line had subtotal -50, lines of 300 and 200 would total 450 here against
        ' 500 in the subtotal.
        SQL &= " (pd.payDtl_amt + pd.payDtl_prepaid_amt) as payDtl_amt,"
        SQL &= " pd.payDtl_formula,"
        SQL &= " pd.payDtl_val,"

        If pbShowVoid Then
            SQL &= " IF(pay.pay_void_status = 1, 0, sum(pd.payDtl_prepaid_amt + pd.payDtl_subTotal)) as payDtl_subTotal,"
        Else
            SQL &= " sum(pd.payDtl_prepaid_amt + pd.payDtl_subTotal) as payDtl_subTotal,"
        End If

        SQL &= " pd.location_id,"
        SQL &= " l.location_name"
        SQL &= " FROM ((((((payment_detail pd LEFT JOIN payment pay on pd.pay_id = pay.pay_id)"
        SQL &= " LEFT JOIN patient pat on pat.pat_id = pay.pat_id)"
        SQL &= " LEFT JOIN location l on pd.location_id = l.location_id)"

        SQL &= " LEFT JOIN registration reg on reg.reg_id = pay.reg_id)"

        SQL &= " LEFT JOIN payment_group pg on pat.payGrp_id = pg.payGrp_id)"

        SQL &= " LEFT JOIN consultation c on c.reg_id = reg.reg_id )"

        SQL &= " where DATE_Format(reg.reg_start_time, '%Y/%m/%d') = '" & psDate & "'"
        SQL &= IIf(String.IsNullOrEmpty(psPayId) = False, " AND pay.pay_id = '" & psPayId & "' ", "")
        SQL &= IIf(String.IsNullOrEmpty(psPatId) = False, " AND pat.pat_id = '" & psPatId & "' ", "")
        If (psLocationID <> "0") Then
            SQL &= " AND pay.location_id ='" & psLocationID & "'"
        End If

        SQL &= " AND pay.pay_status in (1,2,3)"

        If psCMPCode.Length > 0 Then
            SQL &= " AND reg.staff_id = '" & psCMPCode & "'"
        End If

        If Not pbShowVoid Then
            SQL &= " AND pay.pay_void_status = 0"
        End If

        If psPayMethod <> "全部" And psPayMethod <> "All" And psPayMethod <> "" Then
            SQL &= " AND pay.pay_method_" & msLang & " = '" & psPayMethod & "'"
        End If

        ' tempA groups the same way as the subtotal, so each TOTAL row pairs with at most one
        ' SUBTOTAL row for the same payment.
        SQL &= " GROUP BY pay.pat_id, reg.reg_id, pd.pay_id"
        SQL &= " ) AS tempA "

        ' tempB gives, per payment, the negated sum of voucher_qty × voucher_each_amt, or 0 for a
        ' voided payment. Here the voucher row is joined to registration through its own reg_id,
        ' not through the payment.
        SQL &= " LEFT JOIN ("
        SQL &= " SELECT"
        SQL &= " pay.pay_id as pay_id_b,"
        SQL &= " SUM("
        SQL &= " IF (pay.pay_void_status = 1,0,	- v.voucher_qty * voucher_each_amt)) AS payDtl_subTotal_b"
        SQL &= " FROM"
        SQL &= " voucher v"
        SQL &= " LEFT JOIN payment pay ON v.pay_id = pay.pay_id"
        SQL &= " LEFT JOIN registration reg ON v.reg_id = reg.reg_id"
        SQL &= " WHERE"
        ' Payments that already have a payment_detail line of type '醫療劵' under the same date and
        ' filters are left out of tempB, so their total gets no extra deduction from the voucher
        ' table.
        SQL &= " pay.pay_id NOT IN ("
        SQL &= " Select DISTINCT"
        SQL &= " pd.pay_id"
        SQL &= " FROM"
        SQL &= " payment_detail AS pd"
        SQL &= " LEFT JOIN payment AS pay ON pd.pay_id = pay.pay_id"
        SQL &= " LEFT JOIN registration AS reg ON pay.reg_id = reg.reg_id"
        SQL &= " WHERE"
        SQL &= " pd.payDtl_type = '醫療劵'"
        SQL &= " AND pay.pay_status in (1,2,3)"
        SQL &= " AND DATE_Format(reg.reg_start_time,'%Y/%m/%d') = '" & psDate & "'"
        If (psLocationID <> "0") Then
            SQL &= " AND pay.location_id ='" & psLocationID & "'"
        End If
        If Not pbShowVoid Then
            SQL &= " AND pay.pay_void_status = 0"
        End If
        If psCMPCode.Length > 0 Then
            SQL &= " AND reg.staff_id = '" & psCMPCode & "'"
        End If

        If psPayMethod <> "全部" And psPayMethod <> "All" And psPayMethod <> "" Then
            SQL &= " AND pay.pay_method_" & msLang & " = '" & psPayMethod & "'"
        End If
        SQL &= "		)"

        ' These conditions belong to tempB's outer WHERE, after the NOT IN list closes. They
        ' repeat the report filters on the voucher's payment and registration.
        If (psLocationID <> "0") Then
            SQL &= " AND pay.location_id ='" & psLocationID & "'"
        End If
        If psCMPCode.Length > 0 Then
            SQL &= " AND reg.staff_id = '" & psCMPCode & "'"
        End If

        If Not pbShowVoid Then
            SQL &= " AND pay.pay_void_status = 0"
        End If

        If psPayMethod <> "全部" And psPayMethod <> "All" And psPayMethod <> "" Then
            SQL &= " AND pay.pay_method_" & msLang & " = '" & psPayMethod & "'"
        End If
        SQL &= " AND pay.pay_status in (1,2,3) "
        SQL &= " AND DATE_Format(reg.reg_start_time,'%Y/%m/%d') = '" & psDate & "'"
        SQL &= " GROUP BY pay.pay_id "
        ' When voided payments are shown, tempA's pay_id carries the '＊' prefix and matches no
        ' pay_id_b, so those totals get no voucher deduction; tempB would give them 0 anyway.
        SQL &= " ) AS tempB ON tempA.pay_id = tempB.pay_id_b"
        SQL &= " ) AS total"

        ' The same text also stays in the SQL field after the call.
        Return SQL

    End Function

    ''' <summary>
    ''' Prepares a value for a single-quoted MySQL string literal by doubling each backslash and
    ''' each single quote, so O'Brien\ becomes O''Brien\\. Nothing is returned as Nothing.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal psValue As String) As String
        If psValue Is Nothing Then
            Return Nothing
        End If
        Return psValue.Replace("\", "\\").Replace("'", "''")
    End Function

End Class
