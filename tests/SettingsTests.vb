' Job 1: settings and dialect.
Public Class SettingsTests

    ''' <summary>
    ''' Type 0 yields Access syntax: IIF, and a plain comparison on the login name. Type 1 yields
    ''' MySQL syntax: IF, with the login name decrypted using the key before it is compared.
    ''' </summary>
    <Fact>
    Public Sub TypePicksDialect()
        Dim sAccess As String = NewSQL(0).verifyLoginStatus("amy")
        Assert.Contains("SELECT IIF(staff_status=true,1,0) AS status FROM staff", sAccess)
        Assert.Contains("WHERE staff_login_name = 'amy'", sAccess)

        Dim sMySQL As String = NewSQL(1).verifyLoginStatus("amy", "k3y")
        Assert.Contains("SELECT IF(staff_status=true,1,0) AS status FROM staff", sMySQL)
        Assert.Contains("convert(AES_DECRYPT(staff_login_name,'k3y'),char) = 'amy'", sMySQL)
    End Sub

    ''' <summary>
    ''' Across unrelated query builders, MySQL table names appear in lower case, including the
    ''' function table.
    ''' </summary>
    <Fact>
    Public Sub MySQLTablesAreNamedInLowerCase()
        Dim cSQL As clsSQL = NewSQL(1)
        Assert.Contains(" FROM staff WHERE ", cSQL.fetchStaffQuestion("amy", "k3y"))
        Assert.Equal("Select * From room where location_id='1'", cSQL.fetchRoom())
        Assert.Contains(" LEFT JOIN prescription pres on ", cSQL.fetchDispInfo("C-01-D1", "1"))
        Assert.Contains(" stock_adjust sAdj WHERE ", cSQL.fetchStkVarience("ST-2", "ST-1", "2026/12/31", "2026/11/30", "lt", "1"))
        Assert.StartsWith("UPDATE consultation SET ", cSQL.updateAppointment("C-01", "R-02", ""))
        Assert.Contains("FROM function ORDER BY", cSQL.frmConcultation_GetFunctionInfo())
    End Sub

    ''' <summary>
    ''' Language sc selects the _sc staff name column. Both the staff id and group id arguments end
    ''' up in the WHERE clause.
    ''' </summary>
    <Fact>
    Public Sub LanguagePicksColumnSuffix()
        Dim sSQL As String = NewSQL(1, "sc").GetUserDetail("1-0007", "1-002")
        Assert.Contains("sl.staff_name_sc AS staff_name", sSQL)
        Assert.Contains("sl.staff_id = '1-0007'", sSQL)
        Assert.Contains("sl.staffGrp_id = '1-002'", sSQL)
    End Sub

    ''' <summary>
    ''' Location 7 limits staff groups to that location or to groups that have no location.
    ''' </summary>
    <Fact>
    Public Sub LocationIsUsed()
        Dim sSQL As String = NewSQL(1, "tc", "7").fetchStaffGroup()
        Assert.Contains("(location_id='7' OR location_id is NULL)", sSQL)
    End Sub

    ''' <summary>
    ''' Location is 3 and DispLocation is 8. The stock update and the consultation prescription
    ''' lookup filter on 8, while the purchase order insert keeps 3.
    ''' </summary>
    <Fact>
    Public Sub DispLocationSteersStockAndLocationTheRest()
        Dim cSQL As clsSQL = NewSQL(1, "tc", "3", "8")
        Assert.EndsWith("WHERE herb_id = 'H-1' AND location_id = 8", cSQL.updateStock("H-1", "5"))
        Assert.Contains(" and cs.location_id = 8 ORDER BY pd.presDtl_order", cSQL.frmConsultation_GetPresDetail("C-01"))
        Assert.Contains("'0', '3', 'amy', NOW()", cSQL.insertPO("PO-1", "3-0001", "amy", "陳", "陈", "Chan", "", "", "1"))
    End Sub

    ''' <summary>
    ''' Access shows the combo flag as Chinese labels through iif and leaves out the batch number.
    ''' MySQL with English uses English labels, reads the _lt name column and adds the batch number.
    ''' </summary>
    <Fact>
    Public Sub TypePicksDispenseDetailDialect()
        Dim sAccess As String = NewSQL(0).dispense_readDispDetail("D-01", "2", "lt")
        Assert.Contains("iif(dispenseDtl_combo = TRUE, '複', '單') as dispense_combo", sAccess)
        Assert.DoesNotContain("dispenseDtl_batch_no", sAccess)
        Assert.Contains("WHERE dispense_id = 'D-01' and dispense_no = 2", sAccess)

        Dim sMySQL As String = NewSQL(1, "en").dispense_readDispDetail("D-01", "2", "lt")
        Assert.Contains("if(dispenseDtl_combo = 1, 'Combo', 'Single') as dispense_combo", sMySQL)
        Assert.Contains("dispenseDtl_name_en_lt AS dispenseDtl_name", sMySQL)
        Assert.Contains(", dispenseDtl_batch_no", sMySQL)
    End Sub

End Class
