' Job 4: patients.
Public Class PatientTests

    <Fact>
    Public Sub PatientJob()
        Dim cSQL As clsSQL = NewSQL(1, "sc", "2")
        ' Names are encrypted with the key. The empty simplified name is filled from the
        ' traditional one unchanged, and the date of birth arrives pre-quoted and is written as
        ' is.
        Dim sInsert As String = cSQL.patinfo_insertPatient("P-0001", "陳大文", "", "Chan Tai Man", "", "o'chan@example.com", "男", "'1980/01/02'", "N/A", "", "",
                                                           "3", "91234567", "", "1 Main St", "O'K", "amy", "k3y", "Friend", "", True)
        Assert.StartsWith("INSERT INTO patient ( pat_id, pat_name_tc, pat_name_sc, pat_name_en, ", sInsert)
        ' The id document value "N/A" is stored as an encrypted empty string, while the area id 3
        ' is written bare.
        Assert.Contains("('P-0001',  AES_ENCRYPT('陳大文', 'k3y'),  AES_ENCRYPT('陳大文', 'k3y'),  AES_ENCRYPT('Chan Tai Man', 'k3y'),  'o''chan@example.com',  '男',  '1980/01/02',  AES_ENCRYPT('', 'k3y'),  3,  '91234567', ", sInsert)
        ' The location, 2, comes from the builder.
        Assert.Contains("'O''K', 0, 2,  'amy', ", sInsert)

        ' The traditional name is trimmed, and the empty simplified name takes the trimmed value.
        Dim sUpdate As String = cSQL.patInfo_updatePatient("P-0001", " 陳小文 ", "", "Chan Siu Man", "", "o'chan@x", "男", "NULL", "A1234567", "", "", "3", "", "", "", "", "bob", "k3y")
        Assert.Contains("pat_name_sc = AES_ENCRYPT('陳小文', 'k3y'), ", sUpdate)
        Assert.Contains("pat_hkid = AES_ENCRYPT('A1234567', 'k3y'), ", sUpdate)
        Assert.Contains("pat_email = 'o''chan@x', ", sUpdate)
        ' An update always sets status 1 and resets the location to the builder's.
        Assert.EndsWith("pat_status = 1, location_id = 2, update_by = 'bob', update_dt = NOW() WHERE pat_id = 'P-0001'", sUpdate)

        ' The filter is inserted as raw SQL, so callers must escape any values they embed in it.
        Dim sFilter As String = cSQL.patInfo_getPatByFilter("p.pat_tel_1 LIKE '9%'", "k3y")
        Assert.Contains("convert(AES_DECRYPT(p.pat_name_sc, 'k3y'), char) as pat_chi_name", sFilter)
        ' Only active patients at the builder's location are returned, newest first, capped at 50
        ' rows.
        Assert.Contains("WHERE p.pat_tel_1 LIKE '9%'  AND p.pat_status = 1  AND p.location_id='2' ORDER BY p.update_dt DESC LIMIT 50", sFilter)

        ' Only the first row view is written, with the herb trimmed and the location bare.
        Assert.Equal("INSERT INTO patient_allergy (pat_id, patAllergy_herb, location_id, create_by, create_dt, update_by, update_dt) VALUES  ('P-0001',  '附子',  2,  'amy',  NOW(),  'amy',  NOW())",
                     cSQL.insertAllergy("P-0001", View("patAllergy_herb", {" 附子 "}, {"半夏"})(0), "amy"))
        ' The extra condition is appended raw after the patient test.
        Dim sRecord As String = cSQL.fetchPatRcd("P-0001", "AND c.reg_id = 'R-1'")
        Assert.Contains("i.img_cmp_name_sc AS img_cmp_name, c.reg_id, DATE_FORMAT(consult_dt,'%Y/%m/%d %H:%i') AS reg_dt", sRecord)
        Assert.Contains(" WHERE c.pat_id = 'P-0001' AND c.reg_id = 'R-1' ", sRecord)
        Assert.Equal("INSERT INTO address_estate (addrEstate_id, addrArea_id, addrEstate_order, addrEstate_content, location_id, create_by, create_dt, update_by, update_dt) VALUES ('E-1', 'A-1', '4', 'King''s Court', '2', 'amy', NOW(), 'amy', NOW() )",
                     cSQL.insertAddressEstate(Row("addrEstate_id", "E-1", "addrArea_id", "A-1", "addrEstate_order", "4", "addrEstate_content", "King's Court"), "amy"))
    End Sub

    <Fact>
    Public Sub PatientForAccessAndEnglish()
        Dim cAccess As clsSQL = NewSQL(0)
        ' Access stores plain, unencrypted names, and the #…# date literal passes through
        ' unchanged.
        Dim sInsert As String = cAccess.patinfo_insertPatient("P-0001", "陳大文", "陳大文", "O'Chan", "CHAN", "", "M", "#1980/01/02#", "A1", "A1", "A1", "3", "", "", "", "", "amy")
        Assert.StartsWith("INSERT INTO patient (pat_id, pat_chi_name, pat_chi_name_upper, pat_eng_name, pat_eng_name_upper,", sInsert)
        Assert.Contains("('P-0001',  '陳大文',  '陳大文',  'O''Chan',  'CHAN',  '',  'M',  #1980/01/02#, ", sInsert)
        Assert.StartsWith("SELECT Top 50 pat_id, pat_chi_name, ", cAccess.patInfo_getPatByFilter("pat_id = 'P-1'"))
        Dim sRecord As String = cAccess.fetchPatRcd("P-0001")
        Assert.Contains("FORMAT(consult_dt,'yyyy/MM/dd HH:mm') AS reg_dt", sRecord)
        ' Access needs each join nested in parentheses.
        Assert.Contains(" FROM ((((((consultation c LEFT JOIN image i ON c.consult_id = i.consult_id)  LEFT JOIN prescription p on c.consult_id = p.consult_id) ", sRecord)
        Assert.Contains(" left JOIN payment pay on c.reg_id = pay.reg_id) LEFT JOIN payment_detail payDtl ", sRecord)
        ' Access grouping repeats the formatted date expression.
        Assert.Contains(" GROUP BY c.consult_dt, FORMAT(consult_dt,'yyyy/MM/dd HH:mm'), i.img_cmp_name_tc, c.reg_id ORDER BY", sRecord)

        ' True drops the active-status filter. The English builder decrypts the traditional name
        ' as pat_chi_name and maps 男 to M, with anything else becoming F.
        Dim sEnglish As String = NewSQL(1, "en").patInfo_getPatByFilter("TRUE", "k3y", True)
        Assert.Contains("AES_DECRYPT(p.pat_name_tc, 'k3y'), char) as pat_chi_name", sEnglish)
        Assert.Contains(" IF(p.pat_sex = '男', 'M', 'F') AS pat_sex, ", sEnglish)
        Assert.DoesNotContain("pat_status = 1", sEnglish)
    End Sub

    <Fact>
    Public Sub InsertContactStoresTraditionalAndSimplifiedName()
        Dim drvContact As DataRowView = View("patContact_pat_id, rel_name_tc, rel_name_sc, rel_name_en", {"P-0002", "父親", "父亲", "Father"})(0)
        ' The row's patient id is written first and the argument second. The name is trimmed, and
        ' its simplified form is derived by converting the traditional one.
        Dim sSQL As String = NewSQL(1).insertContact("P-0001", drvContact, " 陳大文 ", "Chan Tai Man", "91234567", "amy")
        Assert.StartsWith("INSERT INTO patient_contact (pat_id, patContact_pat_id, patContact_pat_name_tc, patContact_pat_name_sc, patContact_pat_name_en, patContact_pat_tel, ", sSQL)
        Assert.Contains("('P-0002',  'P-0001',  '陳大文',  '陈大文',  'Chan Tai Man',  '91234567',  '父親',  '父亲',  'Father',  1,  'amy'", sSQL)
    End Sub

    <Fact>
    Public Sub UpdateContactSetsTheColumnsInsertWrites()
        Dim drvContact As DataRowView = View("patContact_pat_id, patContact_pat_name_tc, patContact_pat_name_sc, patContact_pat_name_en, patContact_pat_tel, rel_name_tc, rel_name_sc, rel_name_en",
                                             {"P-0002", "陳大文", "陈大文", "Chan Tai Man", "91234567", "父親", "父亲", "Father"})(0)
        ' Here the argument is matched on pat_id and the row's id on patContact_pat_id.
        Dim sSQL As String = NewSQL(1).updateContact("P-0001", drvContact, "amy")
        Assert.Contains(" patContact_pat_name_tc = '陳大文',  patContact_pat_name_sc = '陈大文',  patContact_pat_name_en = 'Chan Tai Man', ", sSQL)
        Assert.Contains(" rel_name_tc = '父親',  rel_name_sc = '父亲',  rel_name_en = 'Father', ", sSQL)
        Assert.Contains(" update_by = 'amy', ", sSQL)
        Assert.EndsWith("WHERE pat_id = 'P-0001' and  patContact_pat_id = 'P-0002'", sSQL)
    End Sub

    <Fact>
    Public Sub PatientTextIsEscaped()
        ' Access text is escaped by doubling the quote, just as MySQL text is.
        Dim sUpdate As String = NewSQL(0).patInfo_updatePatient("P-1", "O'Neil", "", "", "", "", "M", "NULL", "", "", "", "3", "", "", "King's Rd", "", "D'Arcy")
        Assert.Contains("pat_chi_name = 'O''Neil', ", sUpdate)
        Assert.Contains("pat_addr = 'King''s Rd', ", sUpdate)
        Assert.Contains("update_by = 'D''Arcy', ", sUpdate)

        Dim cSQL As clsSQL = NewSQL(1)
        Assert.Contains("'King''s Court', 'D''Arcy', ", cSQL.patInfo_insertEstate(View("addrEstate_id, addrArea_id, addrEstate_order, addrEstate_content", {1, 2, 3, "King's Court"}), "D'Arcy"))
        Assert.Contains("'King''s Tower', 'amy', ", cSQL.patInfo_insertBuilding(View("addrBuilding_id, addrEstate_id, addrBuilding_order, addrBuilding_content", {1, 2, 3, "King's Tower"}), "amy"))
        Assert.EndsWith("WHERE pat_id = 'P''1' and patAllergy_herb = 'O''s'", cSQL.getPatAllergy("P'1", "O's"))
        Assert.Contains("WHERE p.pat_id = 'P''1' ", cSQL.patInfo_getPatID("P'1", "k3y"))
        Assert.Contains("WHERE pat_hkid = AES_ENCRYPT('A''1', 'k3y') and pat_id <> 'P''1' ", cSQL.patInfo_getHKID("A'1", "P'1", "k3y"))
        Assert.Contains("'IMG-1', 'C-1', 'D''Arcy', NOW()", CStr(cSQL.insertImage("IMG-1", "C-1", "D'Arcy")))
        ' Image paths double the backslash before the quote is doubled.
        Assert.Contains("'C-1', 'C:\\O''Neil.jpg', ", CStr(cSQL.insertImageDetail("IMG-1", "C-1", "C:\O'Neil.jpg", "amy")))
        Assert.Contains("imgDtl_path = 'C:\\O''Neil.jpg', ", CStr(cSQL.updateImageDetail("IMG-1", "C:\O'Neil.jpg", "amy")))
    End Sub

End Class
