Partial Public Class clsSQL

    ''' <summary>
    ''' Returns an INSERT for a new patient, and the class's type value decides which columns it
    ''' writes. Type 0 writes the plain and upper-case name and HKID columns. Type 1 writes
    ''' AES-encrypted names and HKID plus the referral fields. ps_dob and ps_paygrp are spliced in
    ''' without quotes, so the caller must pass ready SQL literals, such as a quoted date literal or
    ''' NULL for the date and 3 for the group.
    ''' </summary>
    Public Function patinfo_insertPatient(ByVal psPat_no As String, ByVal ps_chi_name As String, ByVal ps_chi_name_upper As String, ByVal ps_eng_name As String, _
                                          ByVal ps_eng_name_upper As String, ByVal ps_email As String, ByVal ps_sex As String, ByVal ps_dob As String, ByVal ps_hkid As String, _
                                          ByVal ps_hkid_upper As String, ByVal ps_hkid_upper2 As String, ByVal ps_paygrp As String, _
                                          ByVal ps_tel1 As String, ByVal ps_tel2 As String, _
                                          ByVal ps_address As String, ByVal ps_remark As String, ByVal ps_staff_name As String, _
                                          Optional ByVal psEncryptKey As String = "", Optional ByVal psRef As String = "", Optional ByVal psRefOther As String = "", _
                                          Optional ByVal pbDisable As Boolean = False) As String

        ' Only 0 and 1 are handled. Any other type value leaves the shared SQL field holding the
        ' last statement built, and that statement is returned.
        Select Case type
            Case 0
                SQL = "INSERT INTO patient (pat_id, pat_chi_name, pat_chi_name_upper, pat_eng_name, pat_eng_name_upper,pat_email ,pat_sex, pat_dob, pat_hkid, pat_hkid_upper, " & _
                    "pat_hkid_upper_2, payGrp_id, pat_tel_1, pat_tel_2, pat_addr,pat_remark, " & _
                    "pat_status, location_id, create_by, create_dt, update_by, update_dt,pat_g6pd ,pat_pg ,pat_pg_time) VALUES "
                SQL += " ('" & SqlText(psPat_no) & "', "
                SQL += " '" & SqlText(ps_chi_name) & "', "
                SQL += " '" & SqlText(ps_chi_name_upper) & "', "
                SQL += " '" & SqlText(ps_eng_name) & "', "
                SQL += " '" & SqlText(ps_eng_name_upper) & "', "
                SQL += " '" & SqlText(ps_email) & "', "
                SQL += " '" & SqlText(ps_sex) & "', "
                SQL += " " & ps_dob & ", "
                SQL += " '" & SqlText(ps_hkid) & "', "
                SQL += " '" & SqlText(ps_hkid_upper) & "', "
                SQL += " '" & SqlText(ps_hkid_upper2) & "', "
                SQL += " " & ps_paygrp & ", "
                SQL += " '" & SqlText(ps_tel1) & "', "
                SQL += " '" & SqlText(ps_tel2) & "', "
                SQL += " '" & SqlText(ps_address) & "', "
                SQL += " '" & SqlText(ps_remark) & "', "
                ' Patients inserted by this branch always start active with pat_status 1.
                ' patInfo_delPatient later sets this value to 0.
                SQL += " 1, "
                SQL += " " & sLocationID & ", "
                SQL += " '" & SqlText(ps_staff_name) & "', "
                SQL += " NOW(), "
                SQL += " '" & SqlText(ps_staff_name) & "', "
                SQL += " NOW(), "
                ' pat_g6pd, pat_pg and pat_pg_time all start at 0.
                SQL += " 0,"
                SQL += " 0,"
                SQL += " 0)"
            Case 1
                SQL = "INSERT INTO patient ( "
                SQL += "pat_id, "
                SQL += "pat_name_tc, "
                SQL += "pat_name_sc, "
                SQL += "pat_name_en, "
                SQL += "pat_email, "
                SQL += "pat_sex, "
                SQL += "pat_dob, "
                SQL += "pat_hkid, "
                SQL += "payGrp_id, "
                SQL += "pat_tel_1, "
                SQL += "pat_tel_2, "
                SQL += "pat_addr, "
                SQL += "pat_referal, "
                SQL += "pat_referal_other, "
                SQL += "pat_remark, "
                SQL += "pat_status, "
                SQL += "location_id, "
                SQL += "create_by, "
                SQL += "create_dt, "
                SQL += "update_by, "
                SQL += "update_dt, "
                SQL += "pat_g6pd, "
                SQL += "pat_pg, "
                SQL += "pat_pg_time "
                SQL += ") VALUES "
                SQL += " ('" & SqlText(psPat_no) & "', "
                ' The same Chinese name is encrypted into both pat_name_tc and pat_name_sc, with
                ' no simplified conversion done here. Every encrypted value uses psEncryptKey, and
                ' reading it back needs the same key, as the AES_DECRYPT calls in
                ' patInfo_PatientLabel show.
                SQL += " AES_ENCRYPT('" & ps_chi_name.ToString.Replace("'", "''") & "', '" & psEncryptKey & "'), "
                SQL += " AES_ENCRYPT('" & ps_chi_name.ToString.Replace("'", "''") & "', '" & psEncryptKey & "'), "
                SQL += " AES_ENCRYPT('" & ps_eng_name.ToString.Replace("'", "''") & "', '" & psEncryptKey & "'), "
                SQL += " '" & SqlText(ps_email) & "', "
                SQL += " '" & SqlText(ps_sex) & "', "
                SQL += " " & ps_dob & ", "
                ' An HKID of exactly "N/A" is stored as an encrypted empty string, so 'N/A' never
                ' reaches the column. Any other value is stored with its quotes doubled.
                SQL += " AES_ENCRYPT('" & IIf(ps_hkid = "N/A", "", ps_hkid.ToString.Replace("'", "''")) & "', '" & psEncryptKey & "'), "
                SQL += " " & ps_paygrp & ", "
                SQL += " '" & ps_tel1.ToString.Replace("'", "''") & "', "
                SQL += " '" & ps_tel2.ToString.Replace("'", "''") & "', "
                SQL += " '" & ps_address.ToString.Replace("'", "''") & "', "
                SQL += " '" & psRef.ToString.Replace("'", "''") & "', "
                SQL += " '" & psRefOther.ToString.Replace("'", "''") & "', "
                SQL += " '" & ps_remark.ToString.Replace("'", "''") & "', "
                ' pbDisable True gives pat_status 0 (inactive), and False gives 1.
                SQL += IIf(pbDisable, 0, 1) & ", "
                SQL += "" & sLocationID & ", "
                SQL += " '" & SqlText(ps_staff_name) & "', "
                SQL += " NOW(), "
                SQL += " '" & SqlText(ps_staff_name) & "', "
                SQL += " NOW(),"
                SQL += " 0,"
                SQL += " 0,"
                SQL += " 0)"
        End Select

        Return SQL
    End Function


    ''' <summary>
    ''' Returns the UPDATE counterpart of patinfo_insertPatient for the row whose pat_id is psPatID.
    ''' It uses the same type 0/1 column split and the same unquoted ps_dob and ps_paygrp values.
    ''' pat_id, create_by and create_dt are never changed. location_id is overwritten with the
    ''' current sLocationID.
    ''' </summary>
    Public Function patInfo_updatePatient(ByVal psPat_no As String, ByVal ps_chi_name As String, ByVal ps_chi_name_upper As String, ByVal ps_eng_name As String, _
                                    ByVal ps_eng_name_upper As String, ByVal ps_email As String, ByVal ps_sex As String, ByVal ps_dob As String, ByVal ps_hkid As String, _
                                  ByVal ps_hkid_upper As String, ByVal ps_hkid_upper2 As String, ByVal ps_paygrp As String, _
                                  ByVal ps_tel1 As String, ByVal ps_tel2 As String, _
                                  ByVal ps_address As String, ByVal ps_remark As String, ByVal ps_staff_name As String, _
                                  Optional ByVal psEncryptKey As String = "", Optional ByVal psRef As String = "", Optional ByVal psRefOther As String = "", _
                                  Optional ByVal pbDisable As Boolean = False) As String
        Select Case type
            Case 0
                SQL = "UPDATE patient SET "
                SQL += "pat_chi_name = '" & SqlText(ps_chi_name) & "', "
                SQL += "pat_chi_name_upper = '" & SqlText(ps_chi_name_upper) & "', "
                SQL += "pat_eng_name = '" & SqlText(ps_eng_name) & "', "
                SQL += "pat_eng_name_upper = '" & SqlText(ps_eng_name_upper) & "', "
                SQL += "pat_email = '" & SqlText(ps_email) & "', "
                SQL += "pat_sex = '" & SqlText(ps_sex) & "', "
                SQL += "pat_dob = " & ps_dob & ", "
                SQL += "pat_hkid = '" & SqlText(ps_hkid) & "', "
                SQL += "pat_hkid_upper = '" & SqlText(ps_hkid_upper) & "', "
                SQL += "pat_hkid_upper_2 = '" & SqlText(ps_hkid_upper2) & "', "
                SQL += "payGrp_id = " & ps_paygrp & ", "
                SQL += "pat_tel_1 = '" & SqlText(ps_tel1) & "', "
                SQL += "pat_tel_2 = '" & SqlText(ps_tel2) & "', "
                SQL += "pat_addr = '" & SqlText(ps_address) & "', "
                SQL += "pat_remark = '" & SqlText(ps_remark) & "', "
                SQL += "location_id = " & sLocationID & ", "
                SQL += "update_by = '" & SqlText(ps_staff_name) & "', "
                SQL += "update_dt = NOW() "
                SQL += "WHERE pat_id = '" & SqlText(psPat_no) & "'"
            Case 1
                SQL = "UPDATE patient SET "
                ' Unlike the insert, names and HKID are trimmed before encryption, so ' Chan ' is
                ' stored as 'Chan'. Both Chinese name columns again receive the same text.
                SQL += "pat_name_tc = AES_ENCRYPT('" & ps_chi_name.ToString.Trim.Replace("'", "''") & "', '" & psEncryptKey & "'), "
                SQL += "pat_name_sc = AES_ENCRYPT('" & ps_chi_name.ToString.Trim.Replace("'", "''") & "', '" & psEncryptKey & "'), "
                SQL += "pat_name_en = AES_ENCRYPT('" & ps_eng_name.ToString.Trim.Replace("'", "''") & "', '" & psEncryptKey & "'), "
                SQL += "pat_email = '" & SqlText(ps_email) & "', "
                SQL += "pat_sex = '" & SqlText(ps_sex) & "', "
                SQL += "pat_dob = " & ps_dob & ", "
                ' The "N/A" test runs on the untrimmed value. A match becomes an encrypted empty
                ' string.
                SQL += "pat_hkid = AES_ENCRYPT('" & IIf(ps_hkid = "N/A", "", ps_hkid.ToString.Trim.Replace("'", "''")) & "', '" & psEncryptKey & "'), "
                SQL += "payGrp_id = " & ps_paygrp & ", "
                SQL += "pat_tel_1 = '" & ps_tel1.ToString.Replace("'", "''") & "', "
                SQL += "pat_tel_2 = '" & ps_tel2.ToString.Replace("'", "''") & "', "
                SQL += "pat_addr = '" & ps_address.ToString.Replace("'", "''") & "', "
                SQL += "pat_referal = '" & psRef.ToString.Replace("'", "''") & "', "
                SQL += "pat_referal_other = '" & psRefOther.ToString.Replace("'", "''") & "', "
                SQL += "pat_remark = '" & ps_remark.ToString.Replace("'", "''") & "', "
                ' Case 0 leaves pat_status untouched, but this case rewrites it from pbDisable.
                ' Because the default is False, an update that omits pbDisable sets a status-0
                ' patient back to 1.
                SQL += "pat_status = " & IIf(pbDisable, 0, 1) & ", "
                SQL += "location_id = " & sLocationID & ", "
                SQL += "update_by = '" & SqlText(ps_staff_name) & "', "
                SQL += "update_dt = NOW() "
                SQL += "WHERE pat_id = '" & SqlText(psPat_no) & "'"
        End Select

        Return SQL
    End Function


    ''' <summary>
    ''' Marks a patient inactive by setting pat_status to 0 rather than deleting the row. The
    ''' statement only touches rows whose location_id equals the current sLocationID, so a patient
    ''' stored under another location_id is not changed.
    ''' </summary>
    Public Function patInfo_delPatient(ByVal psPatID As String)
        SQL = "UPDATE patient SET pat_status = 0 "
        SQL += " WHERE pat_id = '" & psPatID & "' AND "
        SQL += " location_id = " & sLocationID
        Return SQL
    End Function

    ''' <summary>
    ''' Returns one label row for the patient joined to its payment group. Names and HKID are
    ''' decrypted with encryptKey, and the date of birth is formatted as yyyy/mm/dd. The join is
    ''' inner, so a patient whose payGrp_id has no payment_group row returns nothing.
    ''' </summary>
    Public Function patInfo_PatientLabel(ByVal psPatID As String, ByVal encryptKey As String) As String
        SQL = "SELECT "
        SQL += "p.pat_id, "
        ' The Chinese name column follows msLang, except that "en" falls back to tc. So msLang
        ' "sc" reads pat_name_sc and "en" reads pat_name_tc, and either result is aliased
        ' pat_chi_name.
        SQL += "convert(AES_DECRYPT(p.pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ", '" & encryptKey & "'), char) as pat_chi_name, "
        SQL += "convert(AES_DECRYPT(p.pat_name_en, '" & encryptKey & "'), char) as pat_eng_name, "
        SQL += "date_format(p.pat_dob, '%Y/%m/%d') as pat_dob, "
        SQL += "p.pat_sex, "
        SQL += "convert(AES_DECRYPT(p.pat_hkid, '" & encryptKey & "'), char) as pat_hkid, "
        SQL += "p.pat_tel_1, "
        SQL += "p.pat_tel_2, "
        SQL += "p.pat_addr, "
        SQL += "p.pat_status , "
        ' The group name column is chosen by msLang with no fallback, so "en" reads
        ' payGrp_item_name_en.
        SQL += "g.payGrp_item_name_" & msLang & " AS payGrp_item_name "
        SQL += "FROM patient p, payment_group g "
        ' psPatID goes in without quotes, so the caller supplies it as a ready SQL literal.
        SQL += "WHERE p.payGrp_id = g.payGrp_id and p.pat_id = " & psPatID

        Return SQL
    End Function

    Public Function patInfo_getArea() As String

        ' These three lookups return the address hierarchy. Estates are sorted by area and then by
        ' their own order, and buildings by estate and then order, so each parent's children come
        ' out next to each other.
        SQL = "SELECT * FROM  address_area ORDER BY addrArea_id"
        Return SQL
    End Function

    Public Function patInfo_getEstate() As String

        SQL = "SELECT * FROM address_estate ORDER BY addrArea_id, addrEstate_order"
        Return SQL
    End Function

    Public Function patInfo_getBuilding() As String

        SQL = "SELECT * FROM address_building ORDER BY addrEstate_id, addrBuilding_order"
        Return SQL
    End Function

    ''' <summary>
    ''' Builds the INSERT from the first row of pdvEstate only. The view's current sort and filter
    ''' therefore decide which row is used, and an empty view fails on the index. The id, area and
    ''' order values are spliced unquoted as numbers, and only the text content passes through
    ''' SqlText.
    ''' </summary>
    Public Function patInfo_insertEstate(ByVal pdvEstate As DataView, ByVal psStaff_name As String) As String
        SQL = "INSERT INTO address_estate (addrEstate_id, addrArea_id, addrEstate_order, addrEstate_content, create_by, create_dt, update_by, update_dt) VALUES "
        SQL += "(" & pdvEstate(0)("addrEstate_id") & ", "
        SQL += pdvEstate(0)("addrArea_id") & ", "
        SQL += pdvEstate(0)("addrEstate_order") & ", "
        SQL += "'" & SqlText(pdvEstate(0)("addrEstate_content")) & "', "
        SQL += "'" & SqlText(psStaff_name) & "', "
        SQL += " NOW(), "
        SQL += "'" & SqlText(psStaff_name) & "', "
        SQL += " NOW())"

        Return SQL
    End Function

    ''' <summary>
    ''' Follows the same pattern as patInfo_insertEstate for address_building. It uses the first
    ''' view row only, leaves numeric ids unquoted and passes the content through SqlText. The staff
    ''' name is stored as both creator and updater.
    ''' </summary>
    Public Function patInfo_insertBuilding(ByVal pdvBuilding As DataView, ByVal psStaff_name As String) As String
        SQL = "INSERT INTO address_building (addrBuilding_id, addrEstate_id, addrBuilding_order, addrBuilding_content, create_by, create_dt, update_by, update_dt) VALUES "
        SQL += "(" & pdvBuilding(0)("addrBuilding_id") & ", "
        SQL += pdvBuilding(0)("addrEstate_id") & ", "
        SQL += pdvBuilding(0)("addrBuilding_order") & ", "
        SQL += "'" & SqlText(pdvBuilding(0)("addrBuilding_content")) & "', "
        SQL += "'" & SqlText(psStaff_name) & "', "
        SQL += " NOW(), "
        SQL += "'" & SqlText(psStaff_name) & "', "
        SQL += " NOW())"

        Return SQL
    End Function


    ''' <summary>
    ''' Chooses the query by which arguments are filled. With no psPatID it returns every contact
    ''' row. The value "empty" asks for pat_id 'empty_table', which gives the table's columns with
    ''' only rows stored under that id. psPatID alone returns that patient's contacts, and both
    ''' arguments return the one pair. A psContactPatID given without psPatID is ignored because the
    ''' first branch wins.
    ''' </summary>
    Public Function getPatContact(Optional ByVal psPatID As String = "", Optional ByVal psContactPatID As String = "") As String
        If psPatID = "" Then
            SQL = "SELECT * FROM patient_contact"
        ElseIf psPatID = "empty" Then
            SQL = "SELECT * FROM patient_contact WHERE pat_id = 'empty_table'"
        ElseIf psPatID <> "" And psContactPatID = "" Then
            SQL = "SELECT * FROM patient_contact WHERE pat_id = '" & psPatID & "'"
        Else
            SQL = "SELECT * FROM patient_contact WHERE pat_id = '" & psPatID & "' and patContact_pat_id = '" & psContactPatID & "'"
        End If
        Return SQL
    End Function

    ''' <summary>
    ''' Inserts one patient_contact row linking psPatID to the contact described in pdrContact,
    ''' tagged with sLocationID and with ps_staff_name as creator and updater. The contact's names
    ''' and phone are trimmed and have their quotes doubled. The contact id, the three relation
    ''' names and the staff name are inserted as they are. The six-argument insertContact overload
    ''' writes the reverse link.
    ''' </summary>
    Public Function insertContact(ByVal psPatID As String, ByVal pdrContact As System.Data.DataRowView, _
                                  ByVal ps_staff_name As String) As String
        SQL = "INSERT INTO patient_contact (pat_id, patContact_pat_id, patContact_pat_name_tc, patContact_pat_name_sc, patContact_pat_name_en, patContact_pat_tel, rel_name_tc, rel_name_sc, rel_name_en, location_id, create_by, create_dt, update_by, update_dt) VALUES "
        SQL += " ('" & psPatID & "', "
        SQL += " '" & pdrContact("patContact_pat_id") & "', "
        SQL += " '" & pdrContact("patContact_pat_name_tc").ToString.Trim.Replace("'", "''") & "', "
        SQL += " '" & pdrContact("patContact_pat_name_sc").ToString.Trim.Replace("'", "''") & "', "
        SQL += " '" & pdrContact("patContact_pat_name_en").ToString.Trim.Replace("'", "''") & "', "
        SQL += " '" & pdrContact("patContact_pat_tel").ToString.Trim.Replace("'", "''") & "', "
        SQL += " '" & pdrContact("rel_name_tc") & "', "
        SQL += " '" & pdrContact("rel_name_sc") & "', "
        SQL += " '" & pdrContact("rel_name_en") & "', "
        SQL += " " & sLocationID & ", "
        SQL += " '" & ps_staff_name & "', "
        SQL += " NOW(), "
        SQL += " '" & ps_staff_name & "', "
        SQL += " NOW())"

        Return SQL
    End Function

End Class
