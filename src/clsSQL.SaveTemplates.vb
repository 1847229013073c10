Partial Public Class clsSQL

#Region "CMPAcupGrp"

    ''' <summary>
    ''' Builds one SQL statement for the cmp_acupoint_group table and returns it without running it.
    ''' piAction 0 inserts, 1 updates and 2 deletes. Insert and update take their values from
    ''' pdrCMPAcupGrp, while delete reads only psID. Any other piAction skips every branch and
    ''' returns whatever SQL already held, because SQL is not declared in this method and is not
    ''' reset first.
    ''' </summary>
    Public Function SaveCMPAcupGrp(piAction As Integer, psLocationID As String, Optional ByVal sMaxID As String = "", Optional ByVal pdrCMPAcupGrp As DataRow = Nothing _
                                    , Optional ByVal psID As String = "") As String

        Dim drCMPAcupGrp As DataRow = pdrCMPAcupGrp
        Select Case piAction
            ' Insert
            Case 0
                ' The new id is the location, a dash, then the numeric tail of sMaxID plus the
                ' row's cmpAcupGrp_id, padded to nine digits, so the row's id acts as an offset
                ' above the current max. With psLocationID "3", sMaxID "3-000000012" and row id
                ' "2", the tail is 12, the sum is 14 and the result is "3-000000014". The row id
                ' is converted to a number for the +, so a non-numeric row id, or an sMaxID whose
                ' tail after the last dash is not digits (including the default ""), throws here.
                sMaxID = psLocationID + "-" + Convert.ToString(CInt(sMaxID.Substring(sMaxID.LastIndexOf("-") + 1)) + drCMPAcupGrp("cmpAcupGrp_id").ToString()).PadLeft(9, "0")

                ' The column list and the VALUES list follow the same order. The id is the one
                ' just built and location_id comes from psLocationID, not from the row; staff,
                ' name, order and audit names come from the row.
                SQL = " INSERT INTO `cmp_acupoint_group` "
                SQL += " (`cmpAcupGrp_id`,"
                SQL += " `location_id`,"
                SQL += " `staff_id`, "
                SQL += " `cmpAcupGrp_name`, "
                SQL += " `cmpAcupGrp_order`, "
                SQL += " `create_by`, `create_dt`, `update_by`, `update_dt`) "
                SQL += " VALUES "
                SQL += " ('" + SqlText(sMaxID) + "', "
                SQL += " '" + SqlText(psLocationID) + "', "
                SQL += " '" + SqlText(drCMPAcupGrp("staff_id").ToString()) + "', "
                SQL += " '" + SqlText(drCMPAcupGrp("cmpAcupGrp_name").ToString) + "', "
                SQL += " '" + SqlText(drCMPAcupGrp("cmpAcupGrp_order").ToString()) + "', "
                ' create_dt and update_dt both come from the database's NOW(), not from a client
                ' clock, so a new row starts with equal timestamps.
                SQL += " '" + SqlText(drCMPAcupGrp("create_by").ToString()) + "', NOW(), '" + SqlText(drCMPAcupGrp("update_by").ToString) + "', NOW())"

                ' Update
            Case 1
                ' The update matches on both cmpAcupGrp_id and staff_id as stored in the row, so
                ' the row must already hold the full dashed id. If the stored staff_id differs,
                ' nothing changes. The location is overwritten with psLocationID.
                SQL = " UPDATE `cmp_acupoint_group` SET "
                SQL += " `cmpAcupGrp_name`='" + SqlText(drCMPAcupGrp("cmpAcupGrp_name").ToString) + "', "
                SQL += " `cmpAcupGrp_order`='" + SqlText(drCMPAcupGrp("cmpAcupGrp_order").ToString) + "', "
                SQL += " `location_id`='" + SqlText(psLocationID) + "', "
                SQL += " `update_by`='" + SqlText(drCMPAcupGrp("update_by").ToString) + "', "
                SQL += " `update_dt`= NOW() "
                SQL += " WHERE (`cmpAcupGrp_id`='" + SqlText(drCMPAcupGrp("cmpAcupGrp_id").ToString()) + "') "
                SQL += " AND (`staff_id`='" + SqlText(drCMPAcupGrp("staff_id").ToString) + "')"

                ' Delete
            Case 2
                ' The delete matches on id alone, without staff_id, and touches only this table;
                ' acupoints that point at the group are not removed by this statement.
                SQL = " DELETE FROM `cmp_acupoint_group` "
                SQL += " WHERE (`cmpAcupGrp_id`='" + SqlText(psID) + "') "

        End Select
        ' Only the local reference is cleared; the caller's DataRow is unaffected.
        drCMPAcupGrp = Nothing

        Return SQL

    End Function

#End Region

#Region "CMPAcupMain"

    ''' <summary>
    ''' Same three-action pattern as SaveCMPAcupGrp, here for cmp_acupoint, but with two max values:
    ''' sMaxMainID numbers the new acupoint and sGrpMaxID resolves the group it belongs to.
    ''' </summary>
    Public Function SaveCMPAcupMain(piAction As Integer, psLocationID As String, Optional ByVal sGrpMaxID As String = "" _
                                    , Optional ByVal sMaxMainID As String = "", Optional ByVal pdrCMPAcupMain As DataRow = Nothing, Optional ByVal psID As String = "") As String

        Dim drCMPAcupMain As DataRow = pdrCMPAcupMain

        Select Case piAction
            ' Insert
            Case 0
                ' Uses the same offset formula as the group insert: sMaxMainID "3-000000040" with
                ' row cmpAcup_id "5" gives "3-000000045".
                sMaxMainID = psLocationID + "-" + Convert.ToString(CInt(sMaxMainID.Substring(sMaxMainID.LastIndexOf("-") + 1)) + drCMPAcupMain("cmpAcup_id").ToString()).PadLeft(9, "0")
                ' A group id containing a dash is treated as final and copied as is. A dashless id
                ' is a temporary offset and becomes the id that SaveCMPAcupGrp gives a group with
                ' that row id, as long as both calls receive the same max group id; otherwise the
                ' acupoint points at a different group id.
                If drCMPAcupMain("cmpAcupGrp_id").ToString().IndexOf("-") > -1 Then
                    sGrpMaxID = drCMPAcupMain("cmpAcupGrp_id").ToString()
                Else
                    sGrpMaxID = psLocationID + "-" + Convert.ToString(CInt(sGrpMaxID.Substring(sGrpMaxID.LastIndexOf("-") + 1)) + drCMPAcupMain("cmpAcupGrp_id").ToString()).PadLeft(9, "0")
                End If
                ' The column and value lists follow the same order, and the acupoint and group ids
                ' written here are the ones resolved above, not the raw row values.
                SQL = " INSERT INTO `cmp_acupoint` "
                SQL += " (`cmpAcup_id`,"
                SQL += " `location_id`, "
                SQL += " `cmpAcupGrp_id`, "
                SQL += " `cmpAcup_name`, "
                SQL += " `cmpAcup_stk_no`, "
                SQL += " `cmpAcup_pinyin`, "
                SQL += " `cmpAcup_remark`, "
                SQL += " `cmpAcup_order`, "
                SQL += " `create_by`, `create_dt`, `update_by`, `update_dt`) "
                SQL += " VALUES "
                SQL += " ('" + sMaxMainID + "', "
                SQL += " '" + psLocationID + "', "
                SQL += " '" + sGrpMaxID + "', "
                ' Doubling each single quote keeps the text inside the quoted literal, so a value
                ' such as it's is sent as it''s.
                SQL += " '" + drCMPAcupMain("cmpAcup_name").ToString.Replace("'", "''") + "', "
                SQL += " '" + SqlText(drCMPAcupMain("cmpAcup_stk_no").ToString()) + "', "
                SQL += " '" + drCMPAcupMain("cmpAcup_pinyin").ToString().Replace("'", "''") + "', "
                SQL += " '" + drCMPAcupMain("cmpAcup_remark").ToString().Replace("'", "''") + "', "
                SQL += " '" + drCMPAcupMain("cmpAcup_order").ToString + "', "
                SQL += " '" + drCMPAcupMain("create_by").ToString().Replace("'", "''") + "', NOW() , '" + drCMPAcupMain("update_by").ToString().Replace("'", "''") + "', NOW())"

            Case 1
                ' The update keys on the row's cmpAcup_id and cmpAcupGrp_id exactly as stored,
                ' with no offset translation, so the row must hold the final dashed ids. Because
                ' the group is part of the match, this statement cannot move an acupoint to
                ' another group.
                SQL = " UPDATE `cmp_acupoint` SET "
                SQL += " `cmpAcup_name`='" + drCMPAcupMain("cmpAcup_name").ToString.Replace("'", "''") + "', "
                SQL += " `cmpAcup_stk_no`='" + SqlText(drCMPAcupMain("cmpAcup_stk_no").ToString) + "', "
                SQL += " `cmpAcup_pinyin`='" + drCMPAcupMain("cmpAcup_pinyin").ToString.Replace("'", "''") + "', "
                SQL += " `cmpAcup_remark`='" + drCMPAcupMain("cmpAcup_remark").ToString.Replace("'", "''") + "', "
                SQL += " `cmpAcup_order`='" + drCMPAcupMain("cmpAcup_order").ToString + "', "
                SQL += " `location_id`='" + psLocationID + "', "
                SQL += " `update_by`='" + drCMPAcupMain("update_by").ToString().Replace("'", "''") + "', "
                SQL += " `update_dt`= NOW() "
                SQL += " WHERE (`cmpAcup_id`='" + drCMPAcupMain("cmpAcup_id").ToString() + "') "
                SQL += " AND (`cmpAcupGrp_id`='" + drCMPAcupMain("cmpAcupGrp_id").ToString() + "')"

                ' Delete
            Case 2
                ' Removes one acupoint by id only; its rows in cmp_acupoint_detail are not touched
                ' here.
                SQL = " DELETE FROM `cmp_acupoint` "
                SQL += " WHERE (`cmpAcup_id`='" + psID + "') "

        End Select
        drCMPAcupMain = Nothing

        Return SQL

    End Function

#End Region

#Region "CMPAcupDetail"

    ''' <summary>
    ''' Builds the statement for cmp_acupoint_detail. The detail's own id is never computed: insert
    ''' leaves cmpAcupDtl_id out of the column list, update matches on it, and delete matches on the
    ''' parent cmpAcup_id instead.
    ''' </summary>
    Public Function SaveCMPAcupDetail(piAction As Integer, psLocationID As String, Optional ByVal sMaxID As String = "" _
                                    , Optional ByVal pdrCMPAcupDetail As DataRow = Nothing, Optional ByVal psID As String = "") As String

        Dim drCMPAcupDtl As DataRow = pdrCMPAcupDetail
        Select Case piAction
            ' Insert
            Case 0
                ' Resolves the parent acupoint id with the same dash test as the acupoint insert,
                ' where sMaxID plays the role of sMaxMainID in SaveCMPAcupMain. Row cmpAcup_id "5"
                ' with sMaxID "3-000000040" gives "3-000000045", while "3-000000007" is used
                ' unchanged.
                If drCMPAcupDtl("cmpAcup_id").ToString().IndexOf("-") > -1 Then
                    sMaxID = drCMPAcupDtl("cmpAcup_id").ToString()

                Else
                    sMaxID = psLocationID + "-" + Convert.ToString(CInt(sMaxID.Substring(sMaxID.LastIndexOf("-") + 1)) + drCMPAcupDtl("cmpAcup_id").ToString()).PadLeft(9, "0")
                End If
                SQL = " INSERT INTO `cmp_acupoint_detail` "
                SQL += " (`location_id`, "
                SQL += " `cmpAcup_id`, "
                SQL += " `cmpAcupDtl_grp_id`, "
                SQL += " `cmpAcupDtl_main_id`, "
                SQL += " `cmpAcupDtl_grp_tc`, "
                SQL += " `cmpAcupDtl_grp_sc`, "
                SQL += " `cmpAcupDtl_grp_en`, "
                SQL += " `cmpAcupDtl_main_tc`, "
                SQL += " `cmpAcupDtl_main_sc`, "
                SQL += " `cmpAcupDtl_main_en`, "
                SQL += " `cmpAcupDtl_order`, "
                SQL += " `create_by`, `create_dt`, `update_by`, `update_dt`) "
                SQL += " VALUES "
                SQL += " ('" + psLocationID + "', "
                SQL += " '" + sMaxID + "', "
                ' The group and main ids are copied from the row as they are, with no dash test or
                ' offset applied.
                SQL += " '" + drCMPAcupDtl("cmpAcupDtl_grp_id").ToString() + "', "
                SQL += " '" + drCMPAcupDtl("cmpAcupDtl_main_id").ToString() + "', "
                SQL += " '" + drCMPAcupDtl("cmpAcupDtl_grp_tc").ToString.Replace("'", "''") + "', "
                SQL += " '" + drCMPAcupDtl("cmpAcupDtl_grp_sc").ToString.Replace("'", "''") + "', "
                SQL += " '" + drCMPAcupDtl("cmpAcupDtl_grp_en").ToString.Replace("'", "''") + "', "
                SQL += " '" + drCMPAcupDtl("cmpAcupDtl_main_tc").ToString.Replace("'", "''") + "', "
                SQL += " '" + drCMPAcupDtl("cmpAcupDtl_main_sc").ToString.Replace("'", "''") + "', "
                SQL += " '" + drCMPAcupDtl("cmpAcupDtl_main_en").ToString.Replace("'", "''") + "', "
                SQL += " '" + drCMPAcupDtl("cmpAcupDtl_order").ToString() + "', "
                SQL += " '" + drCMPAcupDtl("create_by").ToString().Replace("'", "''") + "', NOW() , '" + drCMPAcupDtl("update_by").ToString.Replace("'", "''") + "', NOW())"

            Case 1
                ' Matching on both cmpAcupDtl_id and cmpAcup_id means the row must carry its
                ' stored detail id and its final parent id; the parent cannot be changed by an
                ' update.
                SQL = " UPDATE `cmp_acupoint_detail` SET "
                SQL += " `cmpAcupDtl_grp_id`='" + drCMPAcupDtl("cmpAcupDtl_grp_id").ToString() + "', "
                SQL += " `cmpAcupDtl_main_id`='" + drCMPAcupDtl("cmpAcupDtl_main_id").ToString() + "', "
                SQL += " `cmpAcupDtl_grp_tc`='" + drCMPAcupDtl("cmpAcupDtl_grp_tc").ToString.Replace("'", "''") + "', "
                SQL += " `cmpAcupDtl_grp_sc`='" + drCMPAcupDtl("cmpAcupDtl_grp_sc").ToString.Replace("'", "''") + "', "
                SQL += " `cmpAcupDtl_grp_en`='" + drCMPAcupDtl("cmpAcupDtl_grp_en").ToString.Replace("'", "''") + "', "
                SQL += " `cmpAcupDtl_main_tc`='" + drCMPAcupDtl("cmpAcupDtl_main_tc").ToString.Replace("'", "''") + "', "
                SQL += " `cmpAcupDtl_main_sc`='" + drCMPAcupDtl("cmpAcupDtl_main_sc").ToString.Replace("'", "''") + "', "
                SQL += " `cmpAcupDtl_main_en`='" + drCMPAcupDtl("cmpAcupDtl_main_en").ToString.Replace("'", "''") + "', "
                SQL += " `cmpAcupDtl_order`='" + drCMPAcupDtl("cmpAcupDtl_order").ToString + "', "
                SQL += " `location_id`='" + psLocationID + "', "
                SQL += " `update_by`='" + drCMPAcupDtl("update_by").ToString.Replace("'", "''") + "', `update_dt`= NOW() "
                SQL += " WHERE (`cmpAcupDtl_id`='" + drCMPAcupDtl("cmpAcupDtl_id").ToString() + "')"
                SQL += " AND (`cmpAcup_id`='" + drCMPAcupDtl("cmpAcup_id").ToString() + "')"

                ' Delete
            Case 2
                ' psID is an acupoint id here, not a detail id, so every detail of that acupoint
                ' is removed at once.
                SQL = " DELETE FROM `cmp_acupoint_detail` "
                SQL += " WHERE (`cmpAcup_id`='" + psID + "')"


        End Select
        drCMPAcupDtl = Nothing

        Return SQL

    End Function

#End Region

#Region "Formula Group"

    ''' <summary>
    ''' Formula-group counterpart of SaveCMPAcupGrp. It writes cmp_formula_group with the same
    ''' actions and the same id rule, though its row parameter keeps the acupoint name.
    ''' </summary>
    Public Function SaveCMPFormulaGrp(piAction As Integer, psLocationID As String, Optional ByVal sMaxID As String = "", Optional ByVal pdrCMPAcupGrp As DataRow = Nothing _
                                    , Optional ByVal psID As String = "") As String

        Dim drCMPFormulaGrp As DataRow = pdrCMPAcupGrp
        Select Case piAction
            ' Insert
            Case 0
                ' With psLocationID "2", sMaxID "2-000000100" and row cmpFormulaGrp_id "1", the
                ' new id is "2-000000101".
                sMaxID = psLocationID + "-" + Convert.ToString(CInt(sMaxID.Substring(sMaxID.LastIndexOf("-") + 1)) + drCMPFormulaGrp("cmpFormulaGrp_id").ToString()).PadLeft(9, "0")
                SQL = " INSERT INTO `cmp_formula_group` "
                SQL += " (`cmpFormulaGrp_id`, "
                SQL += " `staff_id`, "
                SQL += " `cmpFormulaGrp_name`, "
                SQL += " `cmpFormulaGrp_order`, "
                SQL += " `location_id`, "
                SQL += " `create_by`, `create_dt`, `update_by`, `update_dt`) "
                SQL += " VALUES "
                SQL += " ('" + sMaxID + "', "
                SQL += " '" + drCMPFormulaGrp("staff_id").ToString() + "', "
                SQL += " '" + drCMPFormulaGrp("cmpFormulaGrp_name").ToString.Replace("'", "''") + "', "
                SQL += " '" + drCMPFormulaGrp("cmpFormulaGrp_order").ToString() + "', "
                SQL += " '" + psLocationID + "', "
                SQL += " '" + drCMPFormulaGrp("create_by").ToString().Replace("'", "''") + "', NOW(), '" + drCMPFormulaGrp("update_by").ToString.Replace("'", "''") + "', NOW())"

            Case 1
                ' Matches on the group id plus the row's staff_id, as the acupoint group update
                ' does, whereas the delete below matches on the id alone.
                SQL = " UPDATE `cmp_formula_group` SET "
                SQL += " `cmpFormulaGrp_name`='" + drCMPFormulaGrp("cmpFormulaGrp_name").ToString.Replace("'", "''") + "', "
                SQL += " `cmpFormulaGrp_order`='" + drCMPFormulaGrp("cmpFormulaGrp_order").ToString + "', "
                SQL += " `location_id` = '" + psLocationID + "', "
                SQL += " `update_by`='" + drCMPFormulaGrp("update_by").ToString.Replace("'", "''") + "', `update_dt`=NOW() "
                SQL += " WHERE (`cmpFormulaGrp_id`='" + drCMPFormulaGrp("cmpFormulaGrp_id").ToString() + "') "
                SQL += " AND (`staff_id`='" + drCMPFormulaGrp("staff_id").ToString() + "')"

                ' Delete
            Case 2
                SQL = " DELETE FROM `cmp_formula_group` "
                SQL += " WHERE (`cmpFormulaGrp_id`='" + psID + "') "

        End Select
        drCMPFormulaGrp = Nothing

        Return SQL

    End Function

#End Region

#Region "Formula"

    ''' <summary>
    ''' Formula counterpart of SaveCMPAcupMain for cmp_formula: sMaxMainID numbers the new formula
    ''' and sGrpMaxID resolves its group the way SaveCMPFormulaGrp numbers groups.
    ''' </summary>
    Public Function SaveCMPFormulaMain(piAction As Integer, psLocationID As String, Optional ByVal sGrpMaxID As String = "" _
                                    , Optional ByVal sMaxMainID As String = "", Optional ByVal pdrCMPAcupMain As DataRow = Nothing, Optional ByVal psID As String = "") As String

        Dim drCMPFormulaMain As DataRow = pdrCMPAcupMain

        Select Case piAction
            ' Insert
            Case 0
                sMaxMainID = psLocationID + "-" + Convert.ToString(CInt(sMaxMainID.Substring(sMaxMainID.LastIndexOf("-") + 1)) + drCMPFormulaMain("cmpFormula_id").ToString()).PadLeft(9, "0")
                ' Dashed group ids are final and copied. Dashless ones are offsets added to
                ' sGrpMaxID's numeric tail, so "2-000000100" with offset "1" gives "2-000000101",
                ' the id a group inserted with that same max and row id receives.
                If drCMPFormulaMain("cmpFormulaGrp_id").ToString().IndexOf("-") > -1 Then
                    sGrpMaxID = drCMPFormulaMain("cmpFormulaGrp_id").ToString()
                Else
                    sGrpMaxID = psLocationID + "-" + Convert.ToString(CInt(sGrpMaxID.Substring(sGrpMaxID.LastIndexOf("-") + 1)) + drCMPFormulaMain("cmpFormulaGrp_id").ToString()).PadLeft(9, "0")
                End If
                SQL = " INSERT INTO `cmp_formula` "
                SQL += " (`cmpFormula_id`, "
                SQL += " `cmpFormulaGrp_id`, "
                SQL += " `cmpFormula_name`, "
                SQL += " `cmpFormula_remark`, "
                SQL += " `cmpFormula_order`, "
                SQL += " `cmpFormula_pinyin`, "
                SQL += " `cmpFormula_stk_no`, "
                SQL += " `location_id`, "
                SQL += " `create_by`, `create_dt`, `update_by`, `update_dt`) "
                SQL += " VALUES "
                SQL += " ('" + sMaxMainID + "', "
                SQL += " '" + sGrpMaxID + "', "
                SQL += " '" + drCMPFormulaMain("cmpFormula_name").ToString.Replace("'", "''") + "', "
                SQL += " '" + drCMPFormulaMain("cmpFormula_remark").ToString.Replace("'", "''") + "', "
                SQL += " '" + drCMPFormulaMain("cmpFormula_order").ToString() + "', "
                SQL += " '" + drCMPFormulaMain("cmpFormula_pinyin").ToString.Replace("'", "''") + "', "
                SQL += " '" + drCMPFormulaMain("cmpFormula_stk_no").ToString.Replace("'", "''") + "', "
                SQL += " '" + psLocationID + "', "
                SQL += " '" + drCMPFormulaMain("create_by").ToString().Replace("'", "''") + "', NOW() , '" + drCMPFormulaMain("update_by").ToString.Replace("'", "''") + "', NOW())"


            Case 1
                ' The row must hold the final formula and group ids, since both are matched
                ' unchanged and the group itself is never updated.
                SQL = " UPDATE `cmp_formula` SET "
                SQL += " `cmpFormula_name`='" + drCMPFormulaMain("cmpFormula_name").ToString.Replace("'", "''") + "', "
                SQL += " `cmpFormula_remark`='" + drCMPFormulaMain("cmpFormula_remark").ToString.Replace("'", "''") + "', "
                SQL += " `cmpFormula_order`='" + drCMPFormulaMain("cmpFormula_order").ToString + "', "
                SQL += " `cmpFormula_pinyin`='" + drCMPFormulaMain("cmpFormula_pinyin").ToString.Replace("'", "''") + "', "
                SQL += " `cmpFormula_stk_no`='" + drCMPFormulaMain("cmpFormula_stk_no").ToString.Replace("'", "''") + "', "
                SQL += " `location_id`='" + psLocationID + "', "
                SQL += " `update_by`='" + drCMPFormulaMain("update_by").ToString.Replace("'", "''") + "', `update_dt`=NOW() "
                SQL += " WHERE (`cmpFormula_id`='" + drCMPFormulaMain("cmpFormula_id").ToString() + "') "
                SQL += " AND (`cmpFormulaGrp_id`='" + drCMPFormulaMain("cmpFormulaGrp_id").ToString() + "')"

                ' Delete
            Case 2
                ' Only the formula row is deleted; nothing here removes rows from other tables.
                SQL = " DELETE FROM `cmp_formula` "
                SQL += " WHERE (`cmpFormula_id`='" + psID + "') "

        End Select
        drCMPFormulaMain = Nothing

        Return SQL

    End Function

#End Region

End Class
