' Job 13: printed records.
Public Class PrintedRecordTests

    ''' <summary>
    ''' Uses MySQL with simplified Chinese. The report queries decrypt the patient name with the
    ''' given key and read the _sc name and staff columns, while the alias stays pat_chi_name.
    ''' </summary>
    <Fact>
    Public Sub PrintedRecordJob()
        Dim cSQL As clsSQL = NewSQL(1, "sc")
        Dim sLabel As String = cSQL.report_getPatLabelData("P-01", "k3y")
        Assert.Contains("convert(AES_DECRYPT(p.pat_name_sc, 'k3y'), char) as pat_chi_name, ", sLabel)
        ' The label query joins the patient to its payment group and reads the group name in the
        ' configured language.
        Assert.EndsWith(" g.payGrp_item_name_sc AS payGrp_item_name FROM patient p, payment_group g WHERE p.pat_id = 'P-01' AND p.payGrp_id = g.payGrp_id ", sLabel)

        Dim sInfo As String = cSQL.report_fetchPatInfo("P-01", "R-01", "k3y")
        Assert.Contains(" convert(AES_DECRYPT(p.pat_name_sc, 'k3y'), char) as pat_chi_name,", sInfo)
        Assert.Contains(" sf.staff_name_sc AS staff_name,", sInfo)
        Assert.EndsWith("WHERE p.pat_id = 'P-01' and c.reg_id = 'R-01' and c.staff_id = sf.staff_id and p.pat_id = c.pat_id", sInfo)
        ' An optional fourth argument of 2 switches both the patient name and the staff name to
        ' the English columns. The alias stays pat_chi_name.
        Dim sEnglishPrint As String = cSQL.report_fetchPatInfo("P-01", "R-01", "k3y", 2)
        Assert.Contains("AES_DECRYPT(p.pat_name_en, 'k3y'), char) as pat_chi_name,", sEnglishPrint)
        Assert.Contains(" sf.staff_name_en AS staff_name,", sEnglishPrint)

        ' The second argument picks the ordering. A value of 0 orders by prescription line order
        ' and 1 orders by herb id.
        Assert.EndsWith("WHERE pd.herb_id = h.herb_id AND pres_id = 'C-01-1' ORDER BY pd.presDtl_order ", cSQL.report_fetchPresDetail("C-01-1", 0))
        Assert.EndsWith("ORDER BY pd.herb_id ", cSQL.report_fetchPresDetail("C-01-1", 1))
        ' The dispense number is passed as text but written unquoted, as a number comparison.
        Assert.Equal("SELECT * FROM dispense_detail WHERE dispense_id = 'C-01-D1' AND dispense_no = 2", cSQL.report_fetchDispDetail("C-01-D1", "2"))
        ' The combined subtotal adds the prepaid amount. Rows are sorted by class descending, then
        ' by line order.
        Assert.Equal("SELECT *, (payDtl_subTotal + payDtl_prepaid_amt) as payDtl_Combine_subTotal FROM payment_detail WHERE pay_id = 'PAY-1' order by payDtl_class DESC, payDtl_order ASC",
                     cSQL.report_fetchPayDetail("PAY-1"))

        ' report_fetchPGInfo follows the configured simplified language by default. Passing 0 as
        ' the fourth argument selects the traditional-Chinese staff name.
        Dim sPG As String = cSQL.report_fetchPGInfo("P-01", "R-01", "k3y")
        Assert.Contains(" sf.staff_name_sc AS staff_name,", sPG)
        Assert.Contains(" convert(AES_DECRYPT(p.pat_name_sc, 'k3y'), char) as pat_chi_name,", sPG)
        Assert.Contains(" sf.staff_name_tc AS staff_name,", cSQL.report_fetchPGInfo("P-01", "R-01", "k3y", 0))
    End Sub

    ''' <summary>
    ''' With Access (type 0), the report queries take no key and compare plain columns with no
    ''' decryption. fetchPresDetail orders by line order even for flag 1.
    ''' </summary>
    <Fact>
    Public Sub PrintedRecordsForAccess()
        Dim cAccess As clsSQL = NewSQL(0)
        Assert.Equal("Select * From patient p, consultation c, staff sf WHERE p.pat_id = 'P-01' and  c.reg_id = 'R-01' and  sf.staff_id = c.staff_id and  p.pat_id = c.pat_id",
                     cAccess.report_fetchPatInfo("P-01", "R-01"))
        Assert.Equal("SELECT pd.*, h.* FROM prescription_detail pd, herb h WHERE pd.herb_id = h.herb_id AND pres_id = 'C-01-1' ORDER by pd.presDtl_order", cAccess.report_fetchPresDetail("C-01-1", 1))
        ' On Access only the quote in the id is doubled and the backslash is kept. The MySQL
        ' assertion that follows shows the backslash doubled as well.
        Assert.Equal("SELECT * FROM patient p, consultation c, staff sf WHERE p.pat_id = 'P''0\1' and c.reg_id = 'R-01' and p.pat_id = c.pat_id and sf.staff_id = c.staff_id",
                     cAccess.report_fetchPGInfo("P'0\1", "R-01"))
        Assert.Contains("WHERE p.pat_id = 'P''0\\1'", NewSQL(1).report_fetchPGInfo("P'0\1", "R-01", "k3y"))
    End Sub

End Class
