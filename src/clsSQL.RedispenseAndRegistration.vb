' Builds SQL text for redispensing herbal prescriptions, creating registrations and listing a
' day's registrations and schedules; no method runs a query, each one writes its text into the
' shared SQL field and returns it, so every call overwrites the previous text. The shared type
' value picks one of two SQL dialects: 0 uses IIF, MID, FORMAT and -1 as the true flag, while 1
' uses IF, SUBSTRING, DATE and 1. Language-specific columns are chosen by appending msLang to a
' column stem, for example herb_name_ plus msLang. String arguments are embedded as quoted
' literals with single quotes doubled, and a location ID passed in is reduced to an integer by
' LocationFilter before it is embedded.
Partial Public Class clsSQL

    ''' <summary>
    ''' Lists each distinct prescription unit in the current language, newest first by descending
    ''' text order, leaving out herbs whose traditional-Chinese unit is one of the two listed weight
    ''' units; the filter always tests the _tc column, whatever msLang is.
    ''' </summary>
    Public Function redispense_GetItemUnit() As String
        SQL = "SELECT "
        SQL &= "herb_pres_unit_" & msLang & " AS herb_pres_unit "
        SQL &= " FROM herb "
        SQL &= " WHERE herb_pres_unit_tc <> '錢' AND herb_pres_unit_tc <> '克' "
        SQL &= " GROUP BY herb_pres_unit "
        SQL &= " ORDER BY herb_pres_unit desc"

        Return SQL
    End Function

    ''' <summary>
    ''' iItemOrder picks the sort: 0 is frequency, 1 is combo flag, 2 is combo-first, 3 is stock
    ''' number and 4 is pinyin; any other value leaves strOrderBy empty, so the query has no ORDER
    ''' BY.
    ''' </summary>
    Public Function redispense_refreshItemDetail(ByVal iItemOrder As Integer, ByVal iSequence As Integer, ByVal sStaffNo As String) As String
        Dim strOrderBy As String = ""
        Dim SortingSeq As String = ""

        ' Cases 3 and 4 append SortingSeq while it is still empty, so those sorts use the
        ' database's default ascending order.
        Select Case iItemOrder
            Case 3
                strOrderBy = " ORDER BY  herb_stk_no " & SortingSeq & ", herb_chi_name "
            Case 4
                strOrderBy = " ORDER BY herb_pinyin " & SortingSeq & ", herb_chi_name "
            Case 0
                SortingSeq = "asc"
                strOrderBy = " ORDER BY cmpHerbFreq_count,  herb_chi_name,herb_stk_no " & SortingSeq
            Case 1
                SortingSeq = "asc"
                strOrderBy = " ORDER BY herb_combo " & SortingSeq & ", herb_chi_name, herb_stk_no"
            ' The combo flag is mapped to 2 for combos and 1 otherwise, then sorted descending;
            ' with type 0 this yields "ORDER BY iif(h.herb_combo = -1, 2, 1) desc, herb_chi_name,
            ' herb_stk_no", putting combination herbs first. If type is neither 0 nor 1, no ORDER
            ' BY is added.
            Case 2
                SortingSeq = "desc"
                Select Case type
                    Case 0
                        strOrderBy = " ORDER BY iif(h.herb_combo = -1, 2, 1) " & SortingSeq & ", herb_chi_name, herb_stk_no "
                    Case 1
                        strOrderBy = " ORDER BY if(h.herb_combo = 1, 2, 1) " & SortingSeq & ", herb_chi_name, herb_stk_no "
                End Select
        End Select

        SQL = "SELECT  h.herb_id, "

        'herb_brand data type change from interger into string
        Select Case type
            Case 0
                ' Only the first character of the brand in the current language is returned as
                ' herb_brand; the full text is returned later as herb_brand_long.
                SQL &= " mid(h.herb_brand_" & msLang & ",1,1) as herb_brand , "
            Case 1
                SQL &= " substring(h.herb_brand_" & msLang & ",1,1) as herb_brand , "
        End Select

        SQL &= "h.herb_brand_tc AS herb_brand_tc, "
        SQL &= "h.herb_brand_sc AS herb_brand_sc, "
        SQL &= "h.herb_brand_en AS herb_brand_en, "

        SQL &= " h.herb_name_" & msLang & " AS herb_chi_name, "
        SQL &= " h.herb_name_en_lt AS herb_eng_name, "

        SQL &= " h.herb_pinyin, "
        SQL &= " h.herb_stk_no,"
        SQL &= " h.herb_pres_unit_" & msLang & " AS herb_pres_unit, "
        SQL &= " h.herb_ratio, "
        SQL &= " cs.currentStk_herb_stk, "
        SQL &= " h.herb_def_val, "
        SQL &= " h.herb_safe_val, "
        SQL &= " h.herb_min_stk, "
        SQL &= " f.func_name_" & msLang & " AS func_name, "
        SQL &= " h.herb_type, "

        'change herb_combo column result show into 單 and 複
        Select Case type
            Case 0
                ' chk_herb_combo holds the same flag as a number, 2 for combo and 1 for single, so
                ' callers can sort or compare it without parsing the '複' and '單' labels.
                SQL &= " iif(h.herb_combo = True, '複', '單') as herb_combo , "
                SQL &= " iif(h.herb_combo = True, 2, 1) as chk_herb_combo , "
            Case 1
                SQL &= " if(h.herb_combo = True, '複', '單') as herb_combo , "
                SQL &= " if(h.herb_combo = True, 2, 1) as chk_herb_combo , "
        End Select


        SQL &= " h.herb_brand_" & msLang & " as herb_brand_long, "
        SQL &= " h.herb_remark, "
        SQL &= " h.herb_weight, "
        SQL &= " h.herb_disp_cost, "
        SQL &= " h.herb_exp_day_cost, "

        Select Case type
            Case 0
                ' The frequency row comes from a LEFT JOIN, so a herb this staff member has never
                ' used gets NULL here; the expression returns 0 in that case, which lets the
                ' frequency sort in case 0 place unused herbs first.
                SQL &= " iif(chf.cmpHerbFreq_count > 0  or  chf.cmpHerbFreq_count is not null , chf.cmpHerbFreq_count, 0) as cmpHerbFreq_count "
            Case 1
                SQL &= " if(chf.cmpHerbFreq_count > 0  or  chf.cmpHerbFreq_count is not null , chf.cmpHerbFreq_count, 0) as cmpHerbFreq_count "
        End Select

        ' The staff filter sits inside the subquery, not in the outer WHERE, so herbs with no
        ' frequency row for this staff member are still listed. The nested parentheses around each
        ' join are kept so that every dialect selected by type can parse the joins.
        SQL &= " FROM (((herb h LEFT JOIN  (SELECT * FROM cmp_herb_frequency WHERE staff_id =  '" & Replace(sStaffNo, "'", "''") & "') chf ON chf.herb_id = h.herb_id) "
        SQL &= " LEFT JOIN function f ON h.func_id = f.func_id) "
        ' Stock is limited to the dispensing location before the join; a herb with no stock row
        ' there still appears, with a NULL currentStk_herb_stk.
        SQL &= " LEFT JOIN (SELECT * FROM current_stock WHERE location_id = " & sDispLocationID & ") cs ON cs.herb_id = h.herb_id) "
        SQL &= " WHERE "

        ' The active-status value follows the dialect's true flag, -1 for type 0 and 1 otherwise.
        If type = 0 Then
            SQL &= " h.herb_status = -1 "
        Else
            SQL &= " h.herb_status = 1 "
        End If

        SQL &= strOrderBy
        Return SQL
    End Function

    Public Function redispense_GetPresList(ByVal psConsultNo As String) As String
        SQL = "SELECT p.pres_id, "
        SQL &= " p.consult_id, "
        SQL &= " p.pres_use,"
        SQL &= " p.pres_day,"
        SQL &= " p.pres_time,"
        SQL &= " p.pres_usage,"
        SQL &= " p.pres_caution,"
        SQL &= " p.pres_remark, "
        SQL &= " p.pres_dispense,"
        SQL &= " p.create_by, "
        SQL &= " p.create_dt, "
        SQL &= " p.update_by, "
        SQL &= " p.update_dt "
        SQL &= " FROM prescription p"
        SQL &= " WHERE p.consult_id = '" & Replace(psConsultNo, "'", "''") & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' Details are matched by prefix, so every prescription whose pres_id begins with the
    ''' consultation number is included; for example, consultation "C001" matches pres_id "C001-1"
    ''' and "C001-2".
    ''' </summary>
    Public Function redispense_GetPresDtl(ByVal psConsultNo As String) As String
        SQL = "SELECT pd.pres_id, "
        SQL &= " pd.herb_id,"
        SQL &= " pd.presDtl_name_" & msLang & " AS presDtl_name,"
        SQL &= " pd.presDtl_brand_" & msLang & " AS presDtl_brand, "

        Select Case type
            Case 0
                SQL &= " iif(pd.presDtl_combo=true,'複','單') as presDtl_combo,"
            Case 1
                SQL &= " if(pd.presDtl_combo=true,'複','單') as presDtl_combo,"
        End Select

        'tctcm-18
        SQL &= " pd.presDtl_qty, "
        SQL &= " pd.presDtl_unit_" & msLang & " AS presDtl_unit, "
        SQL &= " pd.presDtl_ratio, "
        SQL &= " pd.presDtl_weight, "
        SQL &= " pd.presDtl_disp_cost, "
        SQL &= " pd.presDtl_exp_day_cost, "
        SQL &= " cs.currentStk_herb_stk, "
        SQL &= " pd.presDtl_remark, "
        SQL &= " pd.presDtl_order, "
        SQL &= " pd.presDtl_dispense, "
        SQL &= " pd.allergy_id, "
        ' minstk is returned as an empty literal column, so the result has the same column set
        ' that callers expect even though no minimum-stock value is read here.
        SQL &= " '' as minstk, "
        SQL &= " pd.presDtl_name_en_lt AS presDtl_eng_name,"
        SQL &= " h.herb_safe_val as safestk "

        ' These are inner joins written with commas, so a detail line is dropped if its herb has
        ' no current_stock row at the dispensing location.
        SQL &= " FROM prescription_detail pd, herb h, current_stock cs"
        SQL &= " WHERE pd.pres_id like '" & Replace(psConsultNo, "'", "''") & "%' "
        SQL &= " AND pd.herb_id=h.herb_id and pd.herb_id=cs.herb_id "
        SQL &= " AND cs.location_id = " & sDispLocationID

        Return SQL
    End Function

    ''' <summary>
    ''' Builds an INSERT for a registration that opens at pdtCreateDt, with regStatus_id 3, nothing
    ''' prepaid and no end time; that single timestamp fills the start, create and update times, and
    ''' psCreateBy fills both create_by and update_by.
    ''' </summary>
    Public Function redispense_saveReg(ByVal psPatNo As String, _
                                       ByVal psRegNo As String, _
                                       ByVal psStaffID As String, _
                                       ByVal psStaffName As String, _
                                       ByVal psStaffNameSC As String, _
                                       ByVal psStaffNameEN As String, _
                                       ByVal psCreateBy As String, _
                                       ByVal pdtCreateDt As DateTime) As String
        SQL = "INSERT INTO registration (reg_id,pat_id, staff_id, reg_staff_tc, reg_staff_sc, reg_staff_en, reg_start_time, reg_end_time, reg_status, regStatus_id, reg_prepaid, reg_location_id,  location_id, create_by, create_dt, update_by, update_dt) VALUES "
        SQL &= "('" & Replace(psRegNo, "'", "''") & "', "
        SQL &= "'" & Replace(psPatNo, "'", "''") & "', "
        SQL &= "'" & Replace(psStaffID, "'", "''") & "', "
        SQL &= "'" & Replace(psStaffName, "'", "''") & "', "
        SQL &= "'" & Replace(psStaffNameSC, "'", "''") & "', "
        SQL &= "'" & Replace(psStaffNameEN, "'", "''") & "', "
        SQL &= "'" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "', "
        SQL &= " NULL, "
        SQL &= " true, "
        SQL &= " 3, "
        SQL &= " 0,"
        ' sLocationID is written unquoted into both reg_location_id and location_id, so it must
        ' already hold a numeric literal.
        SQL &= " " & sLocationID & ", "
        SQL &= " " & sLocationID & ", "
        SQL &= "'" & Replace(psCreateBy, "'", "''") & "', "
        SQL &= "'" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "', "
        SQL &= "'" & Replace(psCreateBy, "'", "''") & "', "
        SQL &= "'" & Format(pdtCreateDt, "yyyy/MM/dd HH:mm:ss") & "')"

        Return SQL
    End Function

    Public Function redispense_readPatConsultInfo(ByVal psPatID As String) As String
        SQL = "SELECT * FROM registration WHERE pat_id = '" & Replace(psPatID, "'", "''") & "'"

        Return SQL
    End Function

    Public Function redispense_searchPresInfo(ByVal psPatID As String, ByVal psConsultID As String) As String
        ' The r.pat_id test in WHERE removes prescriptions with no matching registration, so
        ' despite the LEFT JOIN only prescriptions for that patient's registrations are returned.
        SQL = "SELECT * FROM prescription as p LEFT JOIN registration as r ON p.reg_id = r.reg_id WHERE p.consult_id = '" & Replace(psConsultID, "'", "''") & "' AND r.pat_id = '" & Replace(psPatID, "'", "''") & "'"

        Return SQL
    End Function

    ''' <summary>
    ''' The IN list is made from the pres_id column of each row in the view, in view order, with
    ''' duplicates kept; for two rows "P1" and "P2" it reads "IN ( 'P1' , 'P2' )".
    ''' </summary>
    Public Function redispense_searchPresDetail(ByVal pdvPresInfo As DataView) As String
        SQL = "SELECT "
        SQL &= " pd.pres_id, "
        SQL &= " pd.herb_id, "
        SQL &= " pd.presDtl_name_" & msLang & " AS presDtl_name,"
        SQL &= " pd.presDtl_brand_" & msLang & " AS presDtl_brand, "

        ' The function name is chosen inline instead of with a Select Case: type 0 gives
        ' "IIF(pd.presDtl_combo = true, '複', '單')", and any other type gives IF.
        SQL &= " " & IIf(type = 0, "IIF", "IF") & "(pd.presDtl_combo = true, '複', '單') as presDtl_combo, "

        'tctcm-18
        SQL &= " pd.presDtl_qty, "
        SQL &= " pd.presDtl_unit_" & msLang & " AS presDtl_unit, "
        SQL &= " pd.presDtl_ratio, "
        SQL &= " pd.presDtl_weight, "
        SQL &= " pd.presDtl_disp_cost, "
        SQL &= " pd.presDtl_exp_day_cost, "
        SQL &= " pd.presDtl_remark, "
        SQL &= " pd.presDtl_order, "
        SQL &= " pd.presDtl_dispense, "
        SQL &= " pd.allergy_id "

        SQL &= " FROM prescription_detail as pd WHERE pres_id IN ( "
        For intCount As Integer = 0 To pdvPresInfo.Count - 1
            If intCount = 0 Then
                SQL += "'" & Replace(Convert.ToString(pdvPresInfo(intCount)("pres_id")), "'", "''") & "' "
            Else
                SQL += ", '" & Replace(Convert.ToString(pdvPresInfo(intCount)("pres_id")), "'", "''") & "' "
            End If
        Next
        SQL &= " ) "

        ' Ordering by pres_id and then presDtl_order keeps each prescription's lines together and
        ' in their saved order.
        SQL &= "ORDER BY pres_id, presDtl_order"

        Return SQL
    End Function
    Public Function fetchVisitedCount(ByVal psPatID As String) As String

        ' Counts only registrations with reg_status 1 and regStatus_id of at least 5.
        SQL = "SELECT count(pat_id) AS visited_count" & " FROM registration where pat_id = '" & Replace(psPatID, "'", "''") & "' AND regStatus_id >= 5 AND reg_status = 1"

        Return SQL
    End Function
    Public Function fetchPayGrp(ByVal psPatID As String) As String
        SQL = "select * from patient p, payment_group pg where pat_id = '" & Replace(psPatID, "'", "''") & "' and p.payGrp_id = pg.payGrp_id"
        Return SQL
    End Function

    Public Function getPatientRegStatus(ByVal psRegID As String) As String
        SQL = "SELECT * FROM registration WHERE reg_id = '" & Replace(psRegID, "'", "''") & "'"

        Return SQL
    End Function
    ''' <summary>
    ''' bQueue picks the row source: true drives the query from registration_queue for the day and
    ''' sorts by queue number, while false drives it from registration by the day of reg_start_time
    ''' and sorts only by status order. Both branches return the same patient and registration
    ''' columns, and the queue branch adds regQueue_no.
    ''' </summary>
    Public Function fetchReg(ByVal pdtReg As Date, ByVal psEncryptKey As String, Optional ByVal psLocationID As String = "", Optional ByVal bQueue As Boolean = False) As String
        If bQueue = True Then
            SQL = " SELECT"
            SQL &= " pat.pat_id,"
            SQL &= " pat_dob,"
            SQL &= " pat_sex,"
            SQL &= " pat_tel_1,"
            SQL &= " pat_tel_2,"
            ' The encrypted name, name and HKID columns are decrypted with psEncryptKey and
            ' converted to text; when msLang is "en", the traditional-Chinese name column is used
            ' for pat_chi_name because the English name is already returned as pat_eng_name.
            SQL &= "convert(AES_DECRYPT(pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ",'" & Replace(psEncryptKey, "'", "''") & "'),char) AS pat_chi_name, "
            SQL &= "convert(AES_DECRYPT(pat_name_en,'" & Replace(psEncryptKey, "'", "''") & "'),char) AS pat_eng_name, "
            SQL &= "convert(AES_DECRYPT(pat_hkid,'" & Replace(psEncryptKey, "'", "''") & "'),char) AS pat_hkid, "
            SQL &= " reg.reg_id,"
            SQL &= " reg.pat_id,"
            SQL &= " reg.regStatus_id,"
            SQL &= " reg.reg_status,"
            SQL &= " reg.reg_start_time,"
            SQL &= " reg.reg_end_time,"
            SQL &= " reg.room_id,"
            SQL &= " reg.staff_id,"
            SQL &= " reg.reg_prepaid,"
            SQL &= " regStatus.regStatus_name_" & msLang & " AS regStatus_name, "
            SQL &= " q.regQueue_no"

            SQL &= " FROM"
            SQL &= " registration_queue AS q"
            SQL &= " LEFT JOIN registration reg ON reg.reg_id = q.reg_id"
            SQL &= " LEFT JOIN reg_status AS regStatus ON reg.regStatus_id = regStatus.regStatus_id"
            SQL &= " LEFT JOIN patient AS pat ON reg.pat_id = pat.pat_id"

            SQL &= " WHERE"
            ' Only the date part of the queue time is compared, so every queue entry on that
            ' calendar day matches, whatever its time.
            SQL &= " DATE(q.regQueue_dt) = '" & pdtReg.ToString("yyyy/MM/dd") & "'"
            SQL &= " AND reg.reg_status = 1"
            SQL &= " AND reg.reg_start_time IS NOT NULL"
            SQL &= " AND reg.reg_end_time IS NOT NULL"
            SQL &= " AND reg.reg_location_id = " & LocationFilter(psLocationID) & " "
            SQL &= " AND pat_status = 1"
            SQL &= " ORDER BY"
            SQL &= " regQueue_no,"
            SQL &= " regStatus_order"
            Return SQL
        Else
            SQL = " SELECT"
            SQL &= " pat.pat_id,"
            SQL &= " pat_dob,"
            SQL &= " pat_sex,"
            SQL &= " pat_tel_1,"
            SQL &= " pat_tel_2,"
            SQL &= "convert(AES_DECRYPT(pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ",'" & Replace(psEncryptKey, "'", "''") & "'),char) AS pat_chi_name, "
            SQL &= "convert(AES_DECRYPT(pat_name_en,'" & Replace(psEncryptKey, "'", "''") & "'),char) AS pat_eng_name, "
            SQL &= "convert(AES_DECRYPT(pat_hkid,'" & Replace(psEncryptKey, "'", "''") & "'),char) AS pat_hkid, "
            SQL &= " reg.reg_id,"
            SQL &= " reg.pat_id,"
            SQL &= " reg.regStatus_id,"
            SQL &= " reg.reg_status,"
            SQL &= " reg.reg_start_time,"
            SQL &= " reg.reg_end_time,"
            SQL &= " reg.room_id,"
            SQL &= " reg.staff_id,"
            SQL &= " reg.reg_prepaid,"
            SQL &= "regStatus.regStatus_name_" & msLang & " AS regStatus_name "

            SQL &= " FROM"
            SQL &= " registration reg "
            SQL &= " LEFT JOIN reg_status AS regStatus ON reg.regStatus_id = regStatus.regStatus_id"
            SQL &= " LEFT JOIN patient AS pat ON reg.pat_id = pat.pat_id"

            SQL &= " WHERE"
            SQL &= " DATE(reg.reg_start_time) = '" & pdtReg.ToString("yyyy/MM/dd") & "'"
            SQL &= " AND reg.reg_status = 1"
            SQL &= " AND reg.reg_start_time IS NOT NULL"
            SQL &= " AND reg.reg_end_time IS NOT NULL"
            SQL &= " AND reg.reg_location_id = " & LocationFilter(psLocationID) & " "
            SQL &= " AND pat_status = 1"
            SQL &= " ORDER BY"
            SQL &= " regStatus_order"
            Return SQL
        End If
    End Function

    ''' <summary>
    ''' Returns every schedule created on or before pdtReg at the chosen location, highest
    ''' schedule_id first, so the first row is the newest schedule in force on that date.
    ''' </summary>
    Public Function fetchSche(ByVal pdtReg As Date, Optional ByVal psLocationID As String = "") As String


        SQL = "SELECT * FROM schedule "

        Select Case type
            Case 0
                ' Type 0 compares the dates as "yyyy/MM/dd" text; the zero-padded year-month-day
                ' order makes text order match date order.
                SQL &= "WHERE FORMAT(create_dt,'yyyy/MM/dd') <= '" & pdtReg.ToString("yyyy/MM/dd") & "' AND "
            Case 1
                SQL &= "WHERE DATE(create_dt) <= '" & pdtReg.ToString("yyyy/MM/dd") & "' AND "
        End Select

        SQL &= "location_id = " & LocationFilter(psLocationID) & " "
        SQL &= "ORDER BY schedule_id DESC"

        Return SQL
    End Function

    ''' <summary>
    ''' An empty psLocationID, or Nothing since VB treats it as equal to "", falls back to
    ''' sLocationID. Any other value must parse as a 64-bit integer, so " 12 " becomes "12", while
    ''' non-numeric or out-of-range input throws from Long.Parse instead of reaching the SQL text.
    ''' </summary>
    Private Function LocationFilter(ByVal psLocationID As String) As String
        If psLocationID = "" Then Return sLocationID
        Return Long.Parse(psLocationID.Trim(), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function


End Class
