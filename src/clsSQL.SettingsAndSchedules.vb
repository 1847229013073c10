Option Strict Off
Option Explicit On

Partial Public Class clsSQL
    ''' <summary>
    ''' Returns a query listing patient packages that still have uses left, with expiry date,
    ''' patient, phone, location and package names. With pbMode True it is a report across patients,
    ''' filtered by location, package name and an expiry cutoff, and limited to packages not yet
    ''' expired. With pbMode False it lists the packages of psPat_id only, ignoring psYear, psMonth
    ''' and psType and applying no expiry check.
    ''' </summary>
    Public Function fetchPackage(ByVal psYear As String, ByVal psMonth As String, ByVal psType As String, ByVal pbMode As Boolean, ByVal psLocationId As String, Optional ByVal psPat_id As String = "") As String
        If pbMode Then
            SQL = "SELECT"
            SQL += " DATE_Format(pp.patpack_expiry_dt, '%Y/%m/%d') as patpack_expiry_dt,"
            SQL += " pp.pat_id,"
            ' msLang picks the language suffix of the preferred name column. COALESCE falls back
            ' to the tc, sc and en columns in that order when the preferred one decrypts to NULL.
            SQL += " COALESCE(convert(AES_DECRYPT(pat.pat_name_" & msLang & ", 'YOUR_AES_KEY'), char), convert(AES_DECRYPT(pat.pat_name_tc, 'YOUR_AES_KEY'), char), convert(AES_DECRYPT(pat.pat_name_sc, 'YOUR_AES_KEY'), char), convert(AES_DECRYPT(pat.pat_name_en, 'YOUR_AES_KEY'), char)) as pat_name,"
            SQL += " COALESCE(pat.pat_tel_1, pat.pat_tel_2, 'N.A.') AS pat_tel,"
            SQL += " l.location_name, "

            SQL += " pp.patpack_pack_name_" & msLang & " AS patpack_pack_name,"
            SQL += " pp.patpack_packDtl_name_" & msLang & " AS patpack_packDtl_name,"
            SQL += " (pp.patpack_total - pp.patpack_used) AS patpack_remain"
            ' Comma joins, with the link conditions in WHERE, act as inner joins, so a package
            ' without a matching patient, payment or location row is left out.
            SQL += " FROM patient_package pp, patient pat, payment pay, location l"
            SQL += " WHERE pat.pat_id = pp.pat_id"
            SQL += " AND pay.pay_id = pp.pay_id"
            ' Only payments that are not voided and have status 1, 2 or 3 count.
            SQL += " AND pay.pay_void_status = 0"

            SQL += " AND pp.location_id = l.location_id"
            ' A location id of "0" means every location, so the filter is skipped.
            If psLocationId <> "0" Then
                SQL += " AND pp.location_id = '" & EscapeLiteral(psLocationId) & "'"
            End If
            SQL += " AND pay.pay_status in (1,2,3) "
            SQL += " AND pp.patpack_total - pp.patpack_used > 0"
            ' Either spelling, 全部 or All, skips the package-name filter; any other value must
            ' equal the package name in the msLang column exactly.
            If psType <> "全部" And psType <> "All" Then
                SQL += " AND pp.patpack_pack_name_" & msLang & " = '" & EscapeLiteral(psType) & "'"
            End If
            If psMonth <> "全部" And psMonth <> "All" Then
                ' Single-digit months get a leading zero so the year/month text compares correctly
                ' as a string: psMonth "3" gives psYear/03, whereas an unpadded "3" would sort
                ' after "12". Everything expiring up to and including that month passes, not only
                ' that month.
                SQL += " AND DATE_Format(pp.patpack_expiry_dt, '%Y/%m') <= " & "'" & EscapeLiteral(psYear & "/" & IIf(psMonth.Length = 1, "0" & psMonth, psMonth)) & "'"
            Else
                ' When all months are chosen, the cutoff is the whole of psYear.
                SQL += " AND DATE_Format(pp.patpack_expiry_dt, '%Y') <= '" & EscapeLiteral(psYear) & "'"
            End If
            ' The lower bound is today, so packages that have already expired drop out of the
            ' report.
            SQL += " AND DATE_Format(pp.patpack_expiry_dt, '%Y/%m/%d') >= DATE_Format(NOW(),'%Y/%m/%d')"
            SQL += " ORDER BY pp.patpack_expiry_dt " & ", pp.pat_id"
        Else
            SQL = "SELECT"
            SQL += " DATE_Format(pp.patpack_expiry_dt, '%Y/%m/%d') as patpack_expiry_dt,"
            SQL += " pp.pat_id,"
            SQL += " COALESCE(CONVERT(AES_DECRYPT(pat.pat_name_" & msLang & ", 'YOUR_AES_KEY'), char), CONVERT(AES_DECRYPT(pat.pat_name_tc, 'YOUR_AES_KEY'), char), CONVERT(AES_DECRYPT(pat.pat_name_sc, 'YOUR_AES_KEY'), char), CONVERT(AES_DECRYPT(pat.pat_name_en, 'YOUR_AES_KEY'), char)) AS pat_name,"
            SQL += " l.location_name, "
            SQL += " COALESCE(pat.pat_tel_1, pat.pat_tel_2, 'N.A.') AS pat_tel,"
            SQL += " pp.patpack_pack_name_" & msLang & " AS patpack_pack_name,"
            SQL += " pp.patpack_packDtl_name_" & msLang & " AS patpack_packDtl_name,"
            SQL += " (pp.patpack_total - pp.patpack_used) AS patpack_remain"
            SQL += " FROM patient_package pp, patient pat, payment pay, location l"
            SQL += " WHERE pat.pat_id = pp.pat_id"
            SQL += " AND pay.pay_id = pp.pay_id"
            SQL += " AND pay.pay_void_status = 0"

            SQL += " AND pp.location_id = l.location_id"
            If psLocationId <> "0" Then
                SQL += " AND pp.location_id = '" & EscapeLiteral(psLocationId) & "'"
            End If
            SQL += " AND pay.pay_status in (1,2,3) "
            SQL += " AND pp.patpack_total - pp.patpack_used > 0"
            ' The per-patient listing has no date condition, so expired packages with uses left
            ' still appear.
            SQL += " AND pp.pat_id = '" & EscapeLiteral(psPat_id) & "'"
            SQL += " ORDER BY pp.patpack_expiry_dt" & ", pp.pat_id"
        End If
        Return SQL
    End Function

    ''' <summary>
    ''' UPDATE for the single key_setting row identified by the row's key_id. Header, date format,
    ''' zero and next number come from the row, location comes from the class-level sLocationID, and
    ''' update_by comes from psStaffName.
    ''' </summary>
    Public Function UpdateKeys(ByVal pdrKeyUpdate As DataRow, ByVal psStaffName As String) As String

        With pdrKeyUpdate
            SQL = "UPDATE key_setting SET "
            SQL += " key_header='" & EscapeLiteral(.Item("key_header").ToString) & "', "
            SQL += " key_dt_format='" & EscapeLiteral(.Item("key_dt_format").ToString) & "', "
            SQL += " key_zero='" & EscapeLiteral(.Item("key_zero").ToString) & "', "
            SQL += " key_next_no='" & EscapeLiteral(.Item("key_next_no").ToString) & "', "
            SQL += " location_id='" & EscapeLiteral(sLocationID) & "', "
            SQL += " update_by='" & EscapeLiteral(psStaffName) & "', "
            SQL += " update_dt=NOW() "
            SQL += " WHERE (key_id='" & EscapeLiteral(.Item("key_id").ToString) & "')"
        End With

        Return SQL

    End Function


    Public Function GetScheduleUse() As String
        ' Reads the general_setting row named sche_use_timetable, the same row that
        ' UpdateScheduleUse writes.
        SQL = "SELECT * FROM general_setting WHERE genSet_name = 'sche_use_timetable'"
        Return SQL
    End Function

    Public Function GetConsultList() As String
        ' Reads the consult_show_all_pat setting, the same row that UpdateConsultList writes.
        SQL = "SELECT * FROM general_setting WHERE genSet_name = 'consult_show_all_pat'"
        Return SQL
    End Function

    Public Function GetMaxSchedule() As String
        SQL = "SELECT MAX(schedule_id) as max_schedule_id FROM schedule "
        ' sLocationID is concatenated without quotes, so it is compared exactly as written.
        ' GetSchedule looks up a schedule by such an id.
        SQL += "WHERE location_id = " & sLocationID
        Return SQL
    End Function

    Public Function GetSchedule(ByVal iMaxID As Integer) As String
        SQL = "SELECT schedule_id, schedule_status, schedule_period, "
        SQL += " schedule_am_start_time, schedule_night_end_time "
        SQL += " FROM schedule "
        SQL += " WHERE schedule_id = " & iMaxID
        Return SQL
    End Function

    Public Function UpdateConsultList(ByVal iUse As Integer) As String
        ' iUse is stored as text in genSet_val, so 1 is written as '1'.
        SQL = "UPDATE general_setting SET genSet_val = '" & iUse & "' WHERE genSet_name = 'consult_show_all_pat'"
        Return SQL
    End Function

    Public Function UpdateScheduleUse(ByVal iUse As Integer) As String
        SQL = "UPDATE general_setting SET genSet_val = '" & iUse & "' WHERE genSet_name = 'sche_use_timetable'"
        Return SQL
    End Function

    Public Function UpdateScheStatus() As String
        ' Switches every active schedule to NO, across all locations, since there is no location
        ' filter. Running it before InsertSche leaves the new row as the only one marked YES.
        SQL = "UPDATE schedule SET schedule_status = NO WHERE schedule_status = YES"
        Return SQL
    End Function

    Public Function InsertSche(ByVal sStart As String, ByVal sEnd As String, ByVal iPeriod As Integer, ByVal sStaffName As String) As String
        SQL = "INSERT INTO schedule ( schedule_status, schedule_period, "
        SQL += " schedule_am_start_time, schedule_night_end_time, location_id, "
        SQL += " create_by, create_dt, update_by, update_dt) "
        SQL += " VALUES (YES, '" & iPeriod & "', "
        ' CDate parses sStart and sEnd with the current culture and throws on text it cannot read.
        ' Format then writes them in the fixed yyyy/MM/dd HH:mm:ss layout, whatever the input
        ' looked like.
        SQL += " '" & Format(CDate(sStart), "yyyy/MM/dd HH:mm:ss") & "', '" & Format(CDate(sEnd), "yyyy/MM/dd HH:mm:ss") & "', " & sLocationID & ", "
        SQL += " '" & EscapeLiteral(sStaffName) & "', NOW(), '" & EscapeLiteral(sStaffName) & "', NOW())"
        Return SQL
    End Function
    Public Function GetSetting(ByVal sSetting As String) As String
        SQL = "SELECT * FROM general_setting WHERE genSet_name = '" & EscapeLiteral(sSetting) & "'"
        Return SQL
    End Function
    Public Function UpdateSetting(ByVal sVal As String, ByVal sName As String, Optional ByVal psStaff As String = "") As String
        ' Matches by setting name. psStaff defaults to "", in which case update_by is written as
        ' an empty string.
        SQL = "UPDATE general_setting SET genSet_val = '" & EscapeLiteral(sVal) & "', update_by = '" & EscapeLiteral(psStaff) & "', update_dt = NOW() WHERE genSet_name = '" & EscapeLiteral(sName) & "'"
        Return SQL
    End Function

    Public Function GetKey(ByVal sKeyName As String) As String
        ' Selects a key_setting row by key_name; UpdateKeys later matches on key_id instead.
        SQL = "SELECT * FROM key_setting WHERE key_name = '" & EscapeLiteral(sKeyName) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Escapes text for a single-quoted MySQL literal. Backslashes are doubled before quotes get a
    ''' backslash, because the reverse order would double the backslash added to each quote and
    ''' leave the quote unescaped. a\b' becomes a\\b\', and Nothing becomes "".
    ''' </summary>
    Private Shared Function EscapeLiteral(ByVal psValue As String) As String
        If psValue Is Nothing Then Return ""
        Return psValue.Replace("\", "\\").Replace("'", "\'")
    End Function
    Public Function GetReportHeader() As String
        SQL = "SELECT * FROM report_setting"
        Return SQL
    End Function
    Public Function GetLogReportHeader() As String
        ' Same query, run against report_setting in the tcma_log schema.
        SQL = "SELECT * FROM tcma_log.report_setting"
        Return SQL
    End Function
    Public Function setHerbRecovery() As String

        ' Turns every inactive herb active again in one statement.
        SQL = "UPDATE herb SET herb_status = true WHERE herb_status = false"
        Return SQL
    End Function
    ''' <summary>
    ''' Lists herbs with their current stock and prescription unit. With pbMode True it returns
    ''' every herb whose herb_status is false; otherwise psHerbID is a comma-separated list of ids.
    ''' </summary>
    Public Function fetchHerbRecovery(ByVal psHerbID As String, ByVal pbMode As Boolean, ByVal psItemEngName As String) As String

        SQL = "SELECT "
        SQL += "h.herb_id AS o_herb_id, "
        Select Case msLang
            Case "en"
                ' For English the name column takes an extra suffix from psItemEngName; other
                ' languages use herb_name_ plus msLang.
                SQL += "herb_name_" & msLang & "_" & psItemEngName & " AS o_herb_chi_name, "
            Case Else
                SQL += "herb_name_" & msLang & " AS o_herb_chi_name, "
        End Select
        SQL += "currentStk_herb_stk AS o_currentStk_herb_stk, "
        SQL += "herb_pres_unit_" & msLang & " AS o_herb_pres_unit  "
        ' The LEFT JOIN keeps herbs that have no current_stock row, with their stock returned as
        ' NULL.
        SQL += "FROM herb AS h LEFT JOIN current_stock AS c ON h.herb_id = c.herb_id "
        ' If() evaluates only the branch it picks, so psHerbID is not read when pbMode is True. In
        ' the other branch, each id is trimmed of spaces and surrounding single quotes before
        ' SqlText, so "12, '34'" yields the items 12 and 34 in the IN list.
        SQL += If(pbMode, "WHERE herb_status = false", "WHERE h.herb_id IN ('" & String.Join("','", psHerbID.Split(","c).Select(Function(s) SqlText(s.Trim().Trim("'"c)))) & "')")


        Return SQL
    End Function
    Public Function fetchAllSetting() As String
        SQL = "SELECT * FROM general_setting"
        Return SQL
    End Function
    ''' <summary>
    ''' Inserts a general_setting row from the DataRow's id, name and value, with location_id NULL
    ''' and both audit names set to AUTO.
    ''' </summary>
    Public Function InsertSetting(ByVal pdr As DataRow, Optional ByVal psStaff As String = "") As String

        With pdr
            SQL = " INSERT INTO general_setting (genSet_id, genSet_name, genSet_val, location_id, create_by, create_dt, update_by, update_dt) VALUES "

            SQL += " ('" & EscapeLiteral(.Item("genSet_id").ToString) & "', "
            SQL += " '" & EscapeLiteral(.Item("genSet_name").ToString) & "', "
            SQL += " '" & EscapeLiteral(.Item("genSet_val").ToString) & "', "

            SQL += " NULL, "
            SQL += " '" & "AUTO" & "', NOW(), '" & "AUTO" & "', NOW())"
        End With

        Return SQL

    End Function

    ''' <summary>
    ''' Overload that matches by genSet_id from the row rather than by name, changing only the value
    ''' and the update audit columns.
    ''' </summary>
    Public Function UpdateSetting(ByVal pdr As DataRow, Optional ByVal psStaff As String = "") As String

        With pdr
            SQL = " UPDATE general_setting "
            SQL += " SET genSet_val = '" & EscapeLiteral(.Item("genSet_val").ToString) & "', "

            SQL += " update_by = '" & EscapeLiteral(psStaff) & "', "
            SQL += " update_dt = NOW() "

            SQL += " WHERE genSet_id = '" & EscapeLiteral(.Item("genSet_id").ToString) & "'"
        End With
        Return SQL
    End Function
    Public Function fetchCMPList() As String
        SQL = "SELECT "
        ' type, a member not set here, chooses the column list: 0 takes every column of the join,
        ' and 1 takes id, localized name, code and salary discount.
        Select Case type
            Case 0
                SQL += "* "
            Case 1
                SQL += "staff_id, "
                SQL += "staff_name_" & msLang & " AS staff_name, "
                SQL += "staff_cmp_code, "
                SQL += "staff_salary_discount "
        End Select

        SQL += "FROM "
        SQL += "staff AS s LEFT JOIN staff_group AS sg ON s.staffGrp_id = sg.staffGrp_id "
        ' Keeps active staff with staff_salary 1 in an active group other than '1-001';
        ' fetchCMPSalary repeats this same filter.
        SQL += "WHERE staff_status = 1 AND sg.staffGrp_id <> '1-001' AND sg.staffGrp_status = 1 AND s.staff_salary = 1 "
        SQL += "ORDER BY staff_id"

        Return SQL
    End Function

    Public Function fetchCMPSalary() As String
        ' Returns every salary row with the staff name attached. The LEFT JOIN keeps salary rows
        ' whose staff fail the filter, with staff_name NULL, and salary_formula is always an empty
        ' string.
        SQL = "SELECT s.*,"
        SQL += " '' as salary_formula,"
        SQL += " sf.staff_name"
        SQL += " FROM salary s LEFT JOIN"
        SQL += " (SELECT"
        SQL += " staff_id,"
        SQL += " staff_name_" & msLang & " AS staff_name"
        SQL += " FROM"
        SQL += " staff AS s LEFT JOIN staff_group AS sg ON s.staffGrp_id = sg.staffGrp_id"
        SQL += " WHERE staff_status = 1 AND sg.staffGrp_id <> '1-001' AND sg.staffGrp_status = 1 AND s.staff_salary = 1"
        SQL += " ORDER BY staff_id)"
        SQL += " sf ON s.staff_id = sf.staff_id "
        Return SQL
    End Function

    Public Function fetchGroupByPayItem() As String
        ' Unions three row sets under the same columns. They are payment items (payItem_package
        ' 0), packages (payItem_package 1, type 套票 or Package, empty herb cost setting), and a
        ' fixed Base Salary row with ids 0. UNION drops duplicate rows, and the final ORDER BY
        ' sorts the combined result by payGrp_id.
        SQL = "SELECT"
        SQL += " pg.payGrp_id,"
        SQL += " pi.payItem_id,"
        SQL += " 0 as payItem_package, "
        SQL += " pg.payGrp_item_name_tc, pg.payGrp_item_name_sc, pg.payGrp_item_name_en,"
        SQL += " pi.payItem_name_tc, pi.payItem_name_sc, pi.payItem_name_en,"
        SQL += " concat(pg.payGrp_item_name_tc, ' - ', pi.payItem_name_tc) as payGrpItem_name_tc,"
        SQL += " concat(pg.payGrp_item_name_sc, ' - ', pi.payItem_name_sc) as payGrpItem_name_sc,"
        SQL += " concat(pg.payGrp_item_name_en, ' - ', pi.payItem_name_en) as payGrpItem_name_en,"
        SQL += " pi.payItem_type_tc, pi.payItem_type_sc, pi.payItem_type_en,"
        SQL += " pi.payItem_herb_cost_setting_tc, pi.payItem_herb_cost_setting_sc, pi.payItem_herb_cost_setting_en"
        SQL += " FROM payment_item pi, payment_group pg"
        SQL += " WHERE pg.payGrp_id = pi.payGrp_id"
        SQL += " AND pg.payGrp_status = 1"
        ' Only items of active groups are included, and rows sharing the grouped name, type and
        ' herb cost values collapse into one.
        SQL += " GROUP BY payGrpItem_name_tc, payItem_name_tc, payItem_type_tc, payItem_herb_cost_setting_tc"

        SQL += " UNION "
        SQL += " SELECT "
        SQL += " pg.payGrp_id, "
        SQL += " pi.pack_id as payItem_id, "
        SQL += " 1 as payItem_package, "
        SQL += " pg.payGrp_item_name_tc, "
        SQL += " pg.payGrp_item_name_sc, "
        SQL += " pg.payGrp_item_name_en, "
        SQL += " pi.pack_name_tc as payItem_name_tc, "
        SQL += " pi.pack_name_sc as payItem_name_sc, "
        SQL += " pi.pack_name_en as payItem_name_en, "
        SQL += " concat(pg.payGrp_item_name_tc, ' - ', pi.pack_name_tc) as payGrpItem_name_tc, "
        SQL += " concat(pg.payGrp_item_name_sc, ' - ', pi.pack_name_sc) as payGrpItem_name_sc, "
        SQL += " concat(pg.payGrp_item_name_en, ' - ', pi.pack_name_en) as payGrpItem_name_en, "
        SQL += " '套票' AS payItem_type_tc, "
        SQL += " '套票' AS payItem_type_sc, "
        SQL += " 'Package' AS payItem_type_en, "
        SQL += " '' AS payItem_herb_cost_setting_tc, "
        SQL += " '' AS payItem_herb_cost_setting_sc, "
        SQL += " '' AS payItem_herb_cost_setting_en "
        SQL += " FROM package pi, payment_group pg "
        SQL += " WHERE pg.payGrp_id = pi.payGrp_id"
        SQL += " AND pg.payGrp_status = 1 "
        SQL += " GROUP BY payGrpItem_name_tc, payItem_name_tc, payItem_type_tc, payItem_herb_cost_setting_tc "

        SQL += " UNION"
        ' Every column here is a constant, so all rows of this part are identical and UNION
        ' reduces them to one. It appears only when some active group has a payment item, because
        ' it still reads the joined tables.
        SQL += " SELECT 0 AS payGrp_id, 0 AS payItem_id,"
        SQL += " 0 as payItem_package, "
        SQL += " '底薪' AS payGrp_item_name_tc, '底薪' AS payGrp_item_name_sc, 'Base Salary' AS payGrp_item_name_en,"
        SQL += " '底薪' AS payItem_name_tc, '底薪' AS payItem_name_sc, 'Base Salary' AS payItem_name_en,"
        SQL += " '底薪' AS payGrpItem_name_tc, '底薪' AS payGrpItem_name_sc, 'Base Salary' AS payGrpItem_name_en,"
        SQL += " '底薪' AS payItem_type_tc, '底薪' AS payItem_type_sc, 'Base Salary' AS payItem_type_en,"
        SQL += " '底薪' AS payItem_herb_cost_setting_tc, '底薪' AS payItem_herb_cost_setting_sc, 'Base Salary' AS payItem_herb_cost_setting_en"
        SQL += " FROM payment_item pi, payment_group pg"
        SQL += " WHERE(pg.payGrp_id = pi.payGrp_id)"
        SQL += " AND pg.payGrp_status = 1"
        SQL += " GROUP BY payItem_name_tc, payItem_type_tc, payItem_herb_cost_setting_tc"
        SQL += " ORDER BY payGrp_id"

        Return SQL
    End Function

End Class
