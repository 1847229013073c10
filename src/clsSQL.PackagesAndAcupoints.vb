Partial Public Class clsSQL

    ''' <summary>
    ''' Builds, but does not run, an INSERT for one package row and stores the text in the class
    ''' field SQL before returning it, so each call overwrites the text left by any earlier builder
    ''' call. Every value is wrapped in single quotes, and only the three name columns have embedded
    ''' quotes doubled, so a name like O'Neil becomes 'O''Neil'.
    ''' </summary>
    Public Function insertPackage(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO package ("
        SQL &= "pack_id, payGrp_id, pack_order, pack_name_tc, pack_name_sc, pack_name_en, "
        SQL &= "pack_amt, pack_expiry_dt, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL &= "'" & pdr("pack_id").ToString & "', "
        SQL &= "'" & pdr("payGrp_id").ToString & "', "
        SQL &= "'" & pdr("pack_order").ToString & "', "
        SQL &= "'" & pdr("pack_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("pack_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("pack_name_en").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("pack_amt").ToString & "', "
        ' CDate turns the row value into a date and then formats it as yyyy/MM/dd, so 2025-03-07
        ' becomes '2025/03/07'. A DBNull or unparsable expiry value makes CDate throw, and no SQL
        ' is produced.
        SQL &= "'" & CDate(pdr("pack_expiry_dt")).ToString("yyyy/MM/dd") & "', "
        ' An empty psLocationID falls back to the class field sLocationID, so callers that omit
        ' the argument get the current location. The insert and update builders below all share
        ' this rule.
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        ' The create and update audit columns get the same staff and timestamp on insert. With
        ' psDt empty, NOW() is emitted unquoted so the database supplies the time. Otherwise psDt
        ' is quoted as a literal, for example '2025/03/07 10:00:00'.
        SQL &= "'" & psStaff & "', " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & ", "
        SQL &= "'" & psStaff & "', " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= ")"
        Return SQL
    End Function

    ''' <summary>
    ''' Rewrites the editable package columns: order, names, amount, expiry, location and update
    ''' audit. pack_id, payGrp_id and the create_* columns are left as they were. Date handling and
    ''' the location fallback are the same as in insertPackage.
    ''' </summary>
    Public Function updatePackage(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE package SET "
        SQL &= "pack_order = '" & pdr("pack_order").ToString & "', "
        SQL &= "pack_name_tc = '" & pdr("pack_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "pack_name_sc = '" & pdr("pack_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "pack_name_en = '" & pdr("pack_name_en").ToString.Replace("'", "''") & "', "
        SQL &= "pack_amt = '" & pdr("pack_amt").ToString & "', "
        SQL &= "pack_expiry_dt = '" & CDate(pdr("pack_expiry_dt")).ToString("yyyy/MM/dd") & "', "
        SQL &= "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "update_by = '" & psStaff & "', "
        SQL &= "update_dt = " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        ' pack_id is appended without quotes, unlike in the insert. The row value must therefore
        ' be plain numeric text, and an empty id leaves the WHERE clause incomplete.
        SQL &= "WHERE pack_id = " & pdr("pack_id").ToString

        Return SQL
    End Function

    ''' <summary>
    ''' Removes only the package row, keyed by the unquoted psID. Its detail rows are removed
    ''' separately through deletePackDetail.
    ''' </summary>
    Public Function deletePackage(ByVal psID As String) As String
        SQL = "DELETE FROM package WHERE pack_id = " & psID & ""
        Return SQL
    End Function

    ''' <summary>
    ''' Removes every package_detail row belonging to the package, whereas deletePackageDetail
    ''' removes a single detail row.
    ''' </summary>
    Public Function deletePackDetail(ByVal psID As String) As String
        SQL = "DELETE FROM package_detail WHERE pack_id = " & psID & ""
        Return SQL
    End Function

    ''' <summary>
    ''' Builds the INSERT for one detail line under a package. Both pack_id and packDtl_id come from
    ''' the row, and together they are the key that updatePackageDetail and deletePackageDetail
    ''' match on.
    ''' </summary>
    Public Function insertPackageDetail(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO package_detail ("
        SQL &= "pack_id, packDtl_id, payGrp_id, payItem_id, "
        SQL &= "packDtl_order, packDtl_name_tc, packDtl_name_sc, packDtl_name_en, packDtl_total_amt, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL &= "'" & pdr("pack_id").ToString & "', "
        SQL &= "'" & pdr("packDtl_id").ToString & "', "
        SQL &= "'" & pdr("payGrp_id").ToString & "', "
        SQL &= "'" & pdr("payItem_id").ToString & "', "
        SQL &= "'" & pdr("packDtl_order").ToString & "', "
        SQL &= "'" & pdr("packDtl_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("packDtl_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("packDtl_name_en").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("packDtl_total_amt").ToString & "', "
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & psStaff & "', " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & ", "
        SQL &= "'" & psStaff & "', " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= ")"
        Return SQL
    End Function

    ''' <summary>
    ''' Rewrites the order, names, total amount, location and update audit of one detail line. The
    ''' pack_id, packDtl_id, payGrp_id and payItem_id columns are not changed.
    ''' </summary>
    Public Function updatePackageDetail(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE package_detail SET "
        SQL &= "packDtl_order = '" & pdr("packDtl_order").ToString & "', "
        SQL &= "packDtl_name_tc = '" & pdr("packDtl_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "packDtl_name_sc = '" & pdr("packDtl_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "packDtl_name_en = '" & pdr("packDtl_name_en").ToString.Replace("'", "''") & "', "
        SQL &= "packDtl_total_amt = '" & pdr("packDtl_total_amt").ToString & "', "
        SQL &= "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "update_by = '" & psStaff & "', "
        SQL &= "update_dt = " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        ' Both key parts are appended unquoted, so the update touches only the detail whose
        ' pack_id and packDtl_id both match the row, for example pack_id = 3 AND packDtl_id = 2.
        SQL &= "WHERE pack_id = " & pdr("pack_id").ToString _
            & " AND packDtl_id = " & pdr("packDtl_id").ToString
        Return SQL
    End Function

    ''' <summary>
    ''' Both ids are unquoted here as well, matching the key used by updatePackageDetail.
    ''' </summary>
    Public Function deletePackageDetail(ByVal psPackID As String, ByVal psID As String) As String
        SQL = "DELETE FROM package_detail WHERE pack_id = " & psPackID & " AND packDtl_id = " & psID & ""
        Return SQL
    End Function

    ''' <summary>
    ''' Returns every acupoint row for one reg_id, which is compared as a quoted string.
    ''' </summary>
    Public Function fetchAcupoint(ByVal psreg_id As String) As String
        SQL = "SELECT * FROM acupoint where reg_id = '" & psreg_id & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' The LEFT JOIN keeps acupoints that have no detail rows, with their detail columns null. An
    ''' acupoint with several detail rows appears once per detail row. Because a.* and ad.* both
    ''' contain acup_id, the result carries that column name twice.
    ''' </summary>
    Public Function fetchAcupointDetail(ByVal psreg_id As String) As String
        SQL = "SELECT a.*, ad.* FROM acupoint a LEFT JOIN acupoint_detail ad ON a.acup_id = ad.acup_id WHERE a.reg_id = '" & psreg_id & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Lists acupoint groups in acupGrp_order. pbLog decides whether the audit columns are added to
    ''' the list.
    ''' </summary>
    Public Function fetchAcupointGroup(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT "
        SQL &= "acupGrp_id, "
        SQL &= "acupGrp_name_tc AS acupGrp_name_tc, "
        SQL &= "acupGrp_name_sc AS acupGrp_name_sc, "
        SQL &= "acupGrp_name_en AS acupGrp_name_en, "
        SQL &= "acupGrp_order "
        ' The audit list begins with a comma so that it follows acupGrp_order directly. With pbLog
        ' False the text reads "... acupGrp_order FROM acupoint_group ORDER BY acupGrp_order".
        SQL &= IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL &= "FROM acupoint_group ORDER BY acupGrp_order"
        Return SQL
    End Function

    ''' <summary>
    ''' Lists acupoints with their group id, pinyin and stock number, ordered by acupMain_order. The
    ''' optional audit columns are added exactly as in fetchAcupointGroup.
    ''' </summary>
    Public Function fetchAcupointMain(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT "
        SQL &= "acupMain_id, "
        SQL &= "acupGrp_id, "
        SQL &= "acupMain_name_tc AS acupMain_name_tc, "
        SQL &= "acupMain_name_sc AS acupMain_name_sc, "
        SQL &= "acupMain_name_en AS acupMain_name_en, "
        SQL &= "acupMain_pinyin, "
        SQL &= "acupMain_stk_no, "
        SQL &= "acupMain_order "
        SQL &= IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL &= "FROM acupoint_main ORDER BY acupMain_order"
        Return SQL
    End Function

    ''' <summary>
    ''' Same pattern as insertPackage, keyed by the group id. The optional arguments fall back to
    ''' NOW() and sLocationID.
    ''' </summary>
    Public Function insertAcupointGroup(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO acupoint_group ("
        SQL &= "acupGrp_id, acupGrp_name_tc, acupGrp_name_sc, acupGrp_name_en, acupGrp_order, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL &= "'" & pdr("acupGrp_id").ToString & "', "
        SQL &= "'" & pdr("acupGrp_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("acupGrp_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("acupGrp_name_en").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("acupGrp_order").ToString & "', "
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & psStaff & "', " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & ", "
        SQL &= "'" & psStaff & "', " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= ")"
        Return SQL
    End Function

    ''' <summary>
    ''' Rewrites the names, order, location and update audit of one group. The group id is only used
    ''' to find the row and is never changed.
    ''' </summary>
    Public Function updateAcupointGroup(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE acupoint_group SET "
        SQL &= "acupGrp_name_tc = '" & pdr("acupGrp_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "acupGrp_name_sc = '" & pdr("acupGrp_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "acupGrp_name_en = '" & pdr("acupGrp_name_en").ToString.Replace("'", "''") & "', "
        SQL &= "acupGrp_order = '" & pdr("acupGrp_order").ToString & "', "
        SQL &= "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "update_by = '" & psStaff & "', "
        SQL &= "update_dt = " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        ' Unlike the package keys, acupGrp_id is quoted, so the id is matched as text.
        SQL &= "WHERE acupGrp_id = '" & pdr("acupGrp_id").ToString & "'"
        Return SQL
    End Function

    Public Function deleteAcupointGroup(ByVal psID As String) As String
        SQL = "DELETE FROM acupoint_group WHERE acupGrp_id = '" & psID & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Removes every acupoint_main row filed under the group, whereas deleteAcupointGroup removes
    ''' only the group row itself.
    ''' </summary>
    Public Function deleteAcupointGroupMain(ByVal psID As String) As String
        SQL = "DELETE FROM acupoint_main WHERE acupGrp_id = '" & psID & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' The id, group, pinyin, stock number, order and audit values go through SqlText before
    ''' quoting. The three name columns still use the doubled-quote replace. The location id is
    ''' inserted as it is.
    ''' </summary>
    Public Function insertAcupointMain(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO acupoint_main ("
        SQL &= "acupMain_id, acupGrp_id, acupMain_name_tc, acupMain_name_sc, acupMain_name_en, acupMain_pinyin, acupMain_stk_no, acupMain_order, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL &= "'" & SqlText(pdr("acupMain_id").ToString) & "', "
        SQL &= "'" & SqlText(pdr("acupGrp_id").ToString) & "', "
        SQL &= "'" & pdr("acupMain_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("acupMain_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("acupMain_name_en").ToString.Replace("'", "''") & "', "
        SQL &= "'" & SqlText(pdr("acupMain_pinyin").ToString) & "', "
        SQL &= "'" & SqlText(pdr("acupMain_stk_no").ToString) & "', "
        SQL &= "'" & SqlText(pdr("acupMain_order").ToString) & "', "
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & SqlText(psStaff) & "', " & IIf(psDt = "", "NOW()", "'" & SqlText(psDt) & "'") & ", "
        SQL &= "'" & SqlText(psStaff) & "', " & IIf(psDt = "", "NOW()", "'" & SqlText(psDt) & "'") & " "
        SQL &= ")"
        Return SQL
    End Function

    ''' <summary>
    ''' Unlike updateAcupointGroup, this update can move an acupoint to another group, because
    ''' acupGrp_id is included in the SET list. The row is matched by acupMain_id.
    ''' </summary>
    Public Function updateAcupointMain(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE acupoint_main SET "
        SQL &= "acupGrp_id = '" & SqlText(pdr("acupGrp_id").ToString) & "', "
        SQL &= "acupMain_name_tc = '" & pdr("acupMain_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "acupMain_name_sc = '" & pdr("acupMain_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "acupMain_name_en = '" & pdr("acupMain_name_en").ToString.Replace("'", "''") & "', "
        SQL &= "acupMain_pinyin = '" & SqlText(pdr("acupMain_pinyin").ToString) & "', "
        SQL &= "acupMain_stk_no = '" & SqlText(pdr("acupMain_stk_no").ToString) & "', "
        SQL &= "acupMain_order = '" & SqlText(pdr("acupMain_order").ToString) & "', "
        SQL &= "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "update_by = '" & SqlText(psStaff) & "', "
        SQL &= "update_dt = " & IIf(psDt = "", "NOW()", "'" & SqlText(psDt) & "'") & " "
        SQL &= "WHERE acupMain_id = '" & SqlText(pdr("acupMain_id").ToString) & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Removes a single acupoint by its quoted id.
    ''' </summary>
    Public Function deleteAcupointMain(ByVal psID As String) As String
        SQL = "DELETE FROM acupoint_main WHERE acupMain_id = '" & psID & "'"
        Return SQL
    End Function

    ''' <summary>
    ''' Lists dictionary sets in dictSet_order. pbLog adds the audit columns in the same way as the
    ''' acupoint lists.
    ''' </summary>
    Public Function fetchDictSet(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT dictSet_id, dictSet_order, dictSet_content "
        SQL &= IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL &= "FROM dictionary_set ORDER BY dictSet_order"
        Return SQL
    End Function

    ''' <summary>
    ''' Lists dictionary tabs along with their parent dictSet_id and related text, ordered by
    ''' dictTab_order. pbLog controls the audit columns.
    ''' </summary>
    Public Function fetchDictTab(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT dictTab_id, dictSet_id, dictTab_order, dictTab_content, dictTab_rel_txt "
        SQL &= IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        ' The tabs with ids 5 and 6 are always left out of this list, whatever pbLog is.
        SQL &= "FROM dictionary_tab WHERE dictTab_id NOT IN (5,6) ORDER BY dictTab_order"
        Return SQL
    End Function


End Class
