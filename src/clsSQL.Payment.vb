Partial Public Class clsSQL

    ''' <summary>
    ''' Prepares text for a single-quoted SQL literal. Single quotes are always doubled. When type
    ''' is 1, backslashes are doubled as well. For example, O'Neil becomes O''Neil, and with type 1
    ''' a\b becomes a\\b. Nothing is returned unchanged, and VB's &amp; treats Nothing as an empty
    ''' string, so the caller's quotes still enclose an empty literal.
    ''' </summary>
    Private Function EscapeText(ByVal s As String) As String
        If s Is Nothing Then Return s
        If type = 1 Then s = s.Replace("\", "\\")
        Return s.Replace("'", "''")
    End Function

#Region "Payment"

    ''' <summary>
    ''' Builds one query that lists packages and ordinary payment items together. The first SELECT
    ''' maps package rows onto the column shape of payment_item. The UNION appends the payment_item
    ''' rows, and ORDER BY payItem_order sorts the combined result. Both halves are limited to the
    ''' rows of sLocationID.
    ''' </summary>
    Public Function GetPayment() As String
        SQL = "SELECT p.payGrp_id, "
        SQL &= " p.pack_id as payItem_id,  "
        SQL &= " p.pack_name_tc as payItem_name_tc, "
        SQL &= " p.pack_name_sc as payItem_name_sc, "
        SQL &= " p.pack_name_en as payItem_name_en, "
        SQL &= " 0 as payItem_default, "
        ' Adding 999 pushes packages after the items: pack_order 1 gives 1000. That sorts behind
        ' any payment item whose payItem_order is below 1000.
        SQL &= " 999+pack_order as payItem_order,"
        SQL &= " true as payItem_display, "
        ' Each package row gets the same fixed type label in the three language columns, whatever
        ' the package is.
        SQL &= " '套票' as payItem_type_tc, "
        SQL &= " '套票' as payItem_type_sc, "
        SQL &= " 'Package' as payItem_type_en, "
        ' The type field picks the SQL syntax. Branch 0 emits empty-string placeholders and branch
        ' 1 emits NULL for the herb columns that packages lack. These placeholders keep the column
        ' count and order equal to the payment_item half, which UNION requires.
        Select Case type
            Case 0
                SQL &= " '' as payItem_herb_cost_setting_tc, "
                SQL &= " '' as payItem_herb_cost_setting_sc, "
                SQL &= " '' as payItem_herb_cost_setting_en, "
                SQL &= " '' as payItem_herb_day, "
            Case 1
                SQL &= " NULL as payItem_herb_cost_setting_tc, "
                SQL &= " NULL as payItem_herb_cost_setting_sc, "
                SQL &= " NULL as payItem_herb_cost_setting_en, "
                SQL &= " NULL as payItem_herb_day, "
        End Select
        SQL &= " p.pack_amt as payItem_cost, "
        SQL &= " p.pack_expiry_dt, "
        SQL &= " 0 as payItem_default_prepaid, "
        SQL &= " 0 as payItem_prepaid_amt "
        SQL &= " FROM package p"
        ' Both branches keep only packages that have not yet expired. Branch 0 uses DATEDIFF with
        ' an interval argument, which gives today minus expiry in days, so an expiry 3 days ahead
        ' gives -3 and passes <= 0. Branch 1 uses two-argument DATEDIFF, which gives expiry minus
        ' today, so the same package gives +3 and passes >= 0. An expiry equal to today passes in
        ' both.
        Select Case type
            Case 0
                ' The current date comes from the client clock as formatted text, not from the
                ' database server.
                SQL &= " WHERE datediff('d',p.pack_expiry_dt,'" & Format(Now, "yyyy/MM/dd") & "') <= 0 "
            Case 1
                SQL &= " WHERE datediff(p.pack_expiry_dt,'" & Format(Now, "yyyy/MM/dd") & "') >= 0 "
        End Select
        ' sLocationID is wrapped in quotes here and in the second WHERE below.
        SQL &= String.Format(" AND p.location_id='{0}'", sLocationID)

        ' UNION rather than UNION ALL, so rows that are identical in every column appear only
        ' once.
        SQL &= " UNION "
        SQL &= " SELECT pi.payGrp_id, "
        SQL &= " pi.payItem_id, "
        SQL &= " pi.payItem_name_tc AS payItem_name_tc, "
        SQL &= " pi.payItem_name_sc AS payItem_name_sc, "
        SQL &= " pi.payItem_name_en AS payItem_name_en, "
        SQL &= " pi.payItem_default, "
        SQL &= " pi.payItem_order, "
        SQL &= " pi.payItem_display, "
        SQL &= " pi.payItem_type_tc AS payItem_type_tc, "
        SQL &= " pi.payItem_type_sc AS payItem_type_sc, "
        SQL &= " pi.payItem_type_en AS payItem_type_en, "
        SQL &= " pi.payItem_herb_cost_setting_tc AS payItem_herb_cost_setting_tc, "
        SQL &= " pi.payItem_herb_cost_setting_sc AS payItem_herb_cost_setting_sc, "
        SQL &= " pi.payItem_herb_cost_setting_en AS payItem_herb_cost_setting_en, "
        SQL &= " pi.payItem_herb_day, "
        SQL &= " pi.payItem_cost, "
        ' This placeholder fills the 17th of the 19 columns, lining up with the package half's
        ' real pack_expiry_dt. The column names of the result come from the first SELECT.
        Select Case type
            Case 0
                SQL &= " '' as pack_expiry_dt, "
            Case 1
                SQL &= " NULL as pack_expiry_dt, "
        End Select
        SQL &= " payItem_default_prepaid, "
        SQL &= " payItem_prepaid_amt "
        SQL &= " FROM payment_item pi "
        SQL &= String.Format(" WHERE pi.location_id='{0}'", sLocationID)
        ' An ORDER BY after the second SELECT sorts the whole union, using the alias defined in
        ' the first SELECT.
        SQL &= " ORDER BY payItem_order "

        Return SQL
    End Function

    ''' <summary>
    ''' Lists the discount definitions of the current location. Formula and value are returned raw,
    ''' with no display formatting.
    ''' </summary>
    Public Function GetDiscount() As String
        SQL = "SELECT pd.payGrp_id, "
        SQL &= " pd.payDisct_id, "
        SQL &= " pd.payDisct_name_tc AS payDisct_name_tc, "
        SQL &= " pd.payDisct_name_sc AS payDisct_name_sc, "
        SQL &= " pd.payDisct_name_en AS payDisct_name_en, "
        SQL &= " pd.payDisct_formula, "
        SQL &= " pd.payDisct_val "
        SQL &= String.Format(" FROM payment_discount pd WHERE pd.location_id='{0}'", sLocationID)
        Return SQL
    End Function
#End Region
#Region "Patient Package"
    Public Function GetPackageDtl() As String
        SQL = "SELECT pd.pack_id, "
        SQL &= " pd.packDtl_id, "
        SQL &= " pd.packDtl_order, "
        SQL &= " pd.packDtl_name_tc AS packDtl_name_tc, "
        SQL &= " pd.packDtl_name_sc AS packDtl_name_sc, "
        SQL &= " pd.packDtl_name_en AS packDtl_name_en, "
        SQL &= " pd.packDtl_total_amt "
        SQL &= " FROM package_detail pd"
        Return SQL
    End Function

    ''' <summary>
    ''' Lists one patient's packages, latest expiry first.
    ''' </summary>
    Public Function GetPatientPack(ByVal sPatNo As String) As String

        SQL = "SELECT pp.pat_id, "
        SQL &= " pp.pay_id, "
        SQL &= " pp.patpack_id, "
        SQL &= " pp.payDtl_id, "
        SQL &= " pp.patpack_pack_name_tc AS patpack_pack_name_tc, "
        SQL &= " pp.patpack_pack_name_sc AS patpack_pack_name_sc, "
        SQL &= " pp.patpack_pack_name_en AS patpack_pack_name_en, "
        SQL &= " pp.patpack_packDtl_name_tc AS patpack_packDtl_name_tc, "
        SQL &= " pp.patpack_packDtl_name_sc AS patpack_packDtl_name_sc, "
        SQL &= " pp.patpack_packDtl_name_en AS patpack_packDtl_name_en, "
        SQL &= " pp.patpack_packDtl_amt, "
        ' The column named patpack_used here actually carries the remaining count, total minus
        ' used. A package with total 10 and 3 used comes back with patpack_used 7 and
        ' patpack_total 10. InsertPatientPack and UpdatePatientPack work with that remaining value
        ' when writing rows back.
        SQL &= " (pp.patpack_total - pp.patpack_used) AS patpack_used, "
        SQL &= " pp.patpack_total, "
        SQL &= " pp.patpack_expiry_dt "
        SQL &= " FROM patient_package pp "

        SQL &= " WHERE pp.pat_id = '" & EscapeText(sPatNo) & "'"
        SQL &= " ORDER BY pp.patpack_expiry_dt desc"
        Return SQL
    End Function
#End Region
#Region "Payment Detail"
    ''' <summary>
    ''' Returns the ordinary lines of every payment of a registration: payment joined to
    ''' payment_detail by pay_id, leaving out the DISCOUNT and Tax classes. GetTaxDtl and
    ''' GetDiscountDtl return exactly those two classes, so the three queries split the same join by
    ''' payDtl_class.
    ''' </summary>
    Public Function GetPaymentDtl(ByVal sRegNo As String, ByVal pbPrePaymentMode As Boolean) As String
        SQL = "SELECT p.pay_id, "
        SQL &= " pd.payDtl_id, "
        SQL &= " pd.payDtl_order, "
        SQL &= " pd.payDtl_type, "
        SQL &= " pd.payDtl_class, "
        SQL &= " pd.payGrp_id, "
        SQL &= " pd.payItem_id, "
        SQL &= " pd.payDtl_name_tc AS payDtl_name_tc, "
        SQL &= " pd.payDtl_name_sc AS payDtl_name_sc, "
        SQL &= " pd.payDtl_name_en AS payDtl_name_en, "
        SQL &= " pd.payDtl_amt, "
        ' This is a constant text placeholder so the result has the column; it is not computed
        ' from the data.
        SQL &= " '0.0' as payDtl_discounted_amt,"
        SQL &= " pd.patpack_used, "
        SQL &= " pd.payDtl_formula, "
        SQL &= " pd.payDtl_val, "
        ' payDtl_combined turns formula and value into display text. Formula '*' means a rate: val
        ' 0.15 gives Round(15), shown as '15.0%'. Any other formula is prefixed to the value with
        ' '.00' appended, so formula '-' with val 20 gives '-20.00'. Branch 0 concatenates with &
        ' inside IIF; branch 1 uses IF and CONCAT and converts the result to char.
        Select Case type
            Case 0
                SQL &= " (iif(pd.payDtl_formula = '*', Round(pd.payDtl_val*100) & '.0%' , pd.payDtl_formula & pd.payDtl_val & '.00')) as payDtl_combined, "
            Case 1
                SQL &= " convert(if(pd.payDtl_formula = '*', CONCAT(Round(pd.payDtl_val*100), '.0%') , CONCAT(pd.payDtl_formula, pd.payDtl_val, '.00')),char) as payDtl_combined, "
        End Select
        SQL &= " pd.payDtl_subtotal, "
        SQL &= " payDtl_prepaid_amt,"
        SQL &= " pd.payDtl_staff_tc AS payDtl_staff_tc, "
        SQL &= " pd.payDtl_staff_sc AS payDtl_staff_sc, "
        SQL &= " pd.payDtl_staff_en AS payDtl_staff_en, "
        SQL &= " payDtl_prepaid, "
        SQL &= " patPack_id "
        ' The comma list plus the pay_id condition below form an inner join, so a payment with no
        ' detail rows contributes no rows.
        SQL &= " FROM payment p, payment_detail pd "
        SQL &= " WHERE p.reg_id = '" & EscapeText(sRegNo) & "' " 'add filter
        SQL &= " AND p.pay_id = pd.pay_id "
        SQL &= " AND pd.payDtl_class  <> 'DISCOUNT' "
        SQL &= " AND pd.payDtl_class  <> 'Tax' "
        Return SQL
    End Function
#End Region

#Region "Tax - Related sql"
    ''' <summary>
    ''' Same columns as GetPaymentDtl in a slightly different order, restricted to payDtl_class
    ''' 'Tax'. payDtl_discounted_amt is again a constant '0.0'.
    ''' </summary>
    Public Function GetTaxDtl(ByVal sRegNo As String) As String
        SQL = "SELECT p.pay_id, "
        SQL &= " pd.payDtl_id, "
        SQL &= " pd.payDtl_order, "
        SQL &= " pd.payDtl_type, "
        SQL &= " pd.payDtl_class, "
        SQL &= " pd.payGrp_id, "
        SQL &= " pd.payItem_id, "
        SQL &= " pd.payDtl_name_tc AS payDtl_name_tc, "
        SQL &= " pd.payDtl_name_sc AS payDtl_name_sc, "
        SQL &= " pd.payDtl_name_en AS payDtl_name_en, "
        SQL &= " pd.payDtl_amt, "
        SQL &= " pd.patpack_used, "
        SQL &= " pd.payDtl_formula, "
        SQL &= " pd.payDtl_val, "
        Select Case type
            Case 0
                SQL &= " (iif(pd.payDtl_formula = '*', Round(pd.payDtl_val*100) & '.0%' , pd.payDtl_formula & pd.payDtl_val & '.00')) as payDtl_combined, "
            Case 1
                SQL &= " convert(if(pd.payDtl_formula = '*', CONCAT(Round(pd.payDtl_val*100), '.0%') , CONCAT(pd.payDtl_formula, pd.payDtl_val, '.00')),char) as payDtl_combined, "
        End Select
        SQL &= " pd.payDtl_subtotal, "
        SQL &= " pd.payDtl_staff_tc AS payDtl_staff_tc, "
        SQL &= " pd.payDtl_staff_sc AS payDtl_staff_sc, "
        SQL &= " pd.payDtl_staff_en AS payDtl_staff_en, "
        SQL &= " payDtl_prepaid_amt,"
        SQL &= " '0.0' AS payDtl_discounted_amt,"
        SQL &= " payDtl_prepaid, "
        SQL &= " patPack_id "
        SQL &= " FROM payment p, payment_detail pd "
        SQL &= " WHERE p.reg_id = '" & EscapeText(sRegNo) & "' " 'add filter
        SQL &= " AND p.pay_id = pd.pay_id "
        SQL &= " AND pd.payDtl_class  = 'Tax' "
        Return SQL
    End Function
#End Region

#Region "Consult with prescription"

    ''' <summary>
    ''' Fetches one payment_item row by group and item id. Both arguments are Integers concatenated
    ''' without quotes, so the comparison is numeric.
    ''' </summary>
    Public Function GetConsultWithPresDay(ByVal piPayGrpID As Integer, ByVal piPayDtlID As Integer) As String
        SQL = "SELECT * FROM payment_item WHERE payGrp_id = " & piPayGrpID & " AND payItem_id = " & piPayDtlID

        Return SQL
    End Function

#End Region

#Region "Discount"
    ''' <summary>
    ''' Returns the discount lines of a registration. Unlike the other detail queries,
    ''' payDtl_combined here is simply the formula followed by the value, with no '%' or '.00', so
    ''' '*' and 0.1 give '*0.1'. Subtotal and prepaid amount are the constant '0.0'.
    ''' </summary>
    Public Function GetDiscountDtl(ByVal sRegNo As String) As String
        SQL = "SELECT p.pay_id, "
        SQL &= " p.reg_id, "
        SQL &= " pd.payDtl_id, "
        SQL &= " pd.payDtl_order, "
        SQL &= " pd.payDtl_type, "
        SQL &= " pd.payDtl_class, "
        SQL &= " pd.payGrp_id, "
        SQL &= " pd.payItem_id, "
        SQL &= " pd.payDtl_name_tc AS payDtl_name_tc, "
        SQL &= " pd.payDtl_name_sc AS payDtl_name_sc, "
        SQL &= " pd.payDtl_name_en AS payDtl_name_en, "
        SQL &= " pd.payDtl_amt, "
        SQL &= " '0.0' as payDtl_discounted_amt,"
        SQL &= " pd.patpack_used, "
        SQL &= " pd.payDtl_formula, "
        SQL &= " pd.payDtl_val, "
        Select Case type
            Case 0
                SQL &= " (pd.payDtl_formula & pd.payDtl_val) as payDtl_combined, "
            Case 1
                SQL &= " convert(CONCAT(pd.payDtl_formula,'',pd.payDtl_val),char) as payDtl_combined, "
        End Select
        SQL &= " '0.0' as payDtl_subtotal, "
        SQL &= " '0.0' AS payDtl_prepaid_amt,"
        SQL &= " pd.payDtl_staff_tc AS payDtl_staff_tc, "
        SQL &= " pd.payDtl_staff_sc AS payDtl_staff_sc, "
        SQL &= " pd.payDtl_staff_en AS payDtl_staff_en, "
        SQL &= " payDtl_prepaid, "
        SQL &= " patPack_id "
        SQL &= " FROM payment p, payment_detail pd "
        SQL &= " WHERE p.reg_id = '" & EscapeText(sRegNo) & "' " 'add filter
        SQL &= " AND p.pay_id = pd.pay_id "
        SQL &= " AND pd.payDtl_class = 'DISCOUNT'"
        Return SQL
    End Function
#End Region

#Region "Payment header"
    ''' <summary>
    ''' LIKE with a trailing % matches every payment whose pay_id begins with sSavePayNo, so it can
    ''' return several rows. A % or _ inside the argument also acts as a wildcard, because
    ''' EscapeText only touches quotes and backslashes.
    ''' </summary>
    Public Function GetPaymentCU(ByVal sSavePayNo As String) As String
        SQL = "SELECT create_by, create_dt FROM payment WHERE pay_id like '" & EscapeText(sSavePayNo) & "%'"
        Return SQL
    End Function

    ''' <summary>
    ''' DeletePayList, DeletePayDetail and DeleteVoucher each delete by the same pay_id, from the
    ''' header, the detail lines and the vouchers. They only return text, so the order of execution
    ''' and any transaction are up to the code that runs them.
    ''' </summary>
    Public Function DeletePayList(ByVal sPayNo As String) As String
        SQL = "DELETE FROM payment WHERE pay_id = '" & EscapeText(sPayNo) & "'"
        Return SQL
    End Function

    Public Function DeletePayDetail(ByVal sPayNo As String) As String
        SQL = "DELETE FROM payment_detail WHERE pay_id = '" & EscapeText(sPayNo) & "'"
        Return SQL
    End Function
    Public Function DeleteVoucher(ByVal sPayNo As String) As String
        SQL = "DELETE FROM voucher WHERE pay_id = '" & EscapeText(sPayNo) & "'"
        Return SQL
    End Function
#End Region

#Region " Void Payment "
    ''' <summary>
    ''' Marks a payment as void instead of deleting it. It sets the flag to 1 and records the staff
    ''' names, the reason and the server time of the void. update_by is stamped with the _tc staff
    ''' name.
    ''' </summary>
    Public Function voidPayment(ByVal psPayID As String, _
                                ByVal psStaff_name_tc As String, _
                                ByVal psStaff_name_sc As String, _
                                ByVal psStaff_name_en As String, _
                                ByVal psReason As String) As String

        SQL = "UPDATE payment SET "
        SQL &= " pay_void_status = 1,"
        SQL &= " pay_void_staff_tc = '" & EscapeText(psStaff_name_tc) & "', "
        SQL &= " pay_void_staff_sc = '" & EscapeText(psStaff_name_sc) & "', "
        SQL &= " pay_void_staff_en = '" & EscapeText(psStaff_name_en) & "', "
        SQL &= " pay_void_dt = NOW(), "
        SQL &= " pay_void_reason = '" & EscapeText(psReason) & "', "
        SQL &= " update_by = '" & EscapeText(psStaff_name_tc) & "', "
        SQL &= " update_dt = NOW() "
        SQL &= " WHERE pay_id = '" & EscapeText(psPayID) & "'"

        Return SQL
    End Function
    ''' <summary>
    ''' Gives usage back to a package by lowering patPack_used by psUsedCount: 5 used minus 2 leaves
    ''' 3, and a negative count would raise it. psPatPackID is trimmed, parsed as a Long with the
    ''' invariant culture, and placed unquoted. Text that is not an integer throws FormatException
    ''' before any SQL is returned.
    ''' </summary>
    Public Function updatePatpack(ByVal psPatID As String, ByVal psPatPackID As String, ByVal psStaff As String, ByVal psUsedCount As Integer) As String

        SQL = "UPDATE patient_package SET "
        SQL &= " patPack_used = patPack_used - " & psUsedCount & ", "
        SQL &= " update_by = '" & EscapeText(psStaff) & "', "
        SQL &= " update_dt = NOW() "
        SQL &= " WHERE pat_id = '" & EscapeText(psPatID) & "' AND patpack_id = " & Long.Parse(psPatPackID.Trim(), System.Globalization.CultureInfo.InvariantCulture)

        Return SQL
    End Function

    ''' <summary>
    ''' Parses the package id as a Long, the same way updatePatpack does, and removes that single
    ''' package of the patient.
    ''' </summary>
    Public Function deletePatPack(ByVal psPatID As String, ByVal psPatPackID As String) As String

        SQL = " DELETE FROM patient_package WHERE "
        SQL &= " pat_id = '" & EscapeText(psPatID) & "' AND "
        SQL &= " patpack_id = " & Long.Parse(psPatPackID.Trim(), System.Globalization.CultureInfo.InvariantCulture)

        Return SQL
    End Function

    ''' <summary>
    ''' Zeroes voucher_each_amt on every voucher of the registration and leaves the rows in place.
    ''' </summary>
    Public Function VoidVoucher(ByVal psRegNo As String) As String
        SQL = "UPDATE voucher SET voucher_each_amt = 0 WHERE reg_id = '" & EscapeText(psRegNo) & "'"
        Return SQL
    End Function

#End Region

#Region "new Payment - 20130924"
    ''' <summary>
    ''' Builds the payment header insert from the explicit arguments plus the pay_remark and
    ''' pay_status of row iRow in pdvPaymentList.
    ''' </summary>
    Public Function InsertPaymentList(ByVal psPayNo As String, ByVal psPatNo As String, ByVal psRegNo As String,
                                  ByVal psStaffNo As String, ByVal psStaffName As String, ByVal psCMPCode As String,
                                                 ByVal pdvPaymentList As DataView, ByVal psCreateBy As String, _
                                                 ByVal pdtCreateDt As DateTime, ByVal iRow As Integer, ByVal sPayGrpName As String,
                                                  Optional ByVal iPaystatus As Integer = 0, Optional dTotAmt As Double = 0, Optional dProcAmt As Double = 0)
        Dim drPay As DataRowView = pdvPaymentList.Item(iRow)
        SQL = "INSERT INTO payment ( pay_id, reg_id, pat_id, staff_id, pay_staff_name, "
        SQL &= " pay_grp_name, pay_total_amt, pay_prc_amt, "
        SQL &= " pay_remark, pay_status, location_id, "
        SQL &= " create_by, create_dt, update_by, update_dt)"
        SQL &= " VALUES"
        SQL &= " ('" & EscapeText(psPayNo) & "' , '" & EscapeText(psRegNo) & "','" & EscapeText(psPatNo) & "', '" & EscapeText(psStaffNo) & "', "
        SQL &= " '" & EscapeText(psStaffName) & "', '" & EscapeText(sPayGrpName) & "', '" & dTotAmt & "', '" & dProcAmt & "', "
        ' Status rule: a non-zero iPaystatus wins; otherwise the row's pay_status is used, with an
        ' empty value turned into 0. iPaystatus 3 gives 3, and 0 with row status 2 gives 2. IIf
        ' evaluates all of its arguments, so the row must have a pay_status column even when
        ' iPaystatus is set.
        SQL += " '" & EscapeText(drPay.Item("pay_remark").ToString.Trim) & "', " & IIf(iPaystatus = 0, IIf(drPay.Item("pay_status").ToString = "", 0, drPay.Item("pay_status")), iPaystatus) & " ,"
        ' sLocationID goes in without quotes here, so it must be numeric text.
        SQL &= sLocationID & ", "
        ' create_dt is the caller's time formatted as text, while update_dt is the database's
        ' NOW().
        SQL &= " '" & EscapeText(psCreateBy) & "','" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "','" & EscapeText(psStaffName) & "', NOW())"

        ' Setting the local to Nothing only drops this reference; the row in the DataView is
        ' untouched.
        drPay = Nothing

        Return SQL
    End Function


#End Region

End Class
