Option Strict Off
Option Explicit On

Partial Public Class clsSQL


    ''' <summary>
    ''' pbLog True appends the location and audit columns to the select list. The base list ends
    ''' with a space and no comma, so the leading comma in the appended text keeps both forms valid.
    ''' </summary>
    Public Function fetchDictIllGrp(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT dictIllGrp_id, dictTab_id, dictIllGrp_order, dictIllGrp_content, dictCat1_id "
        SQL &= IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL &= "FROM dictionary_ill_group ORDER BY dictIllGrp_order"

        Return SQL

    End Function

    ''' <summary>
    ''' Rows whose dictTab_id is 5 or 6 are always excluded, whatever pbLog is.
    ''' </summary>
    Public Function fetchDict1(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT dictCat1_id, dictTab_id, dictCat1_order, dictCat1_content, "
        SQL &= "dictCat1_rel_txt, dictCat1_pinyin, dictCat1_stk_no "
        SQL &= IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL &= "FROM dictionary_catagory_1 WHERE dictTab_id NOT IN (5,6) ORDER BY dictCat1_order"

        Return SQL

    End Function

    ''' <summary>
    ''' Level-2 rows, ordered by their order column only. Unlike the level-1 query, no tab filter
    ''' applies.
    ''' </summary>
    Public Function fetchDict2(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT dictCat2_id, dictCat1_id, dictCat2_order, dictCat2_content, "
        SQL &= "dictCat2_rel_txt, dictCat2_pinyin, dictCat2_stk_no "
        SQL &= IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL &= "FROM dictionary_catagory_2 ORDER BY dictCat2_order"

        Return SQL

    End Function

    Public Function fetchDict3(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT dictCat3_id, dictCat2_id, dictCat3_order, dictCat3_content, "
        SQL &= "dictCat3_rel_txt, dictCat3_pinyin, dictCat3_stk_no "
        SQL &= IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL &= "FROM dictionary_catagory_3 ORDER BY dictCat3_order"

        Return SQL

    End Function

    ''' <summary>
    ''' Every value, id and order included, is written as quoted text. An empty psDt puts NOW() into
    ''' both create_dt and update_dt; otherwise psDt is used for both. An empty psLocationID falls
    ''' back to the shared sLocationID. psStaff fills both create_by and update_by.
    ''' </summary>
    Public Function insertDictSet(ByVal pdr As DataRow, ByVal psStaff As String, _
                                    Optional ByVal psDt As String = "", _
                                    Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO dictionary_set ("
        SQL &= "dictSet_id, dictSet_order, dictSet_content, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL &= "'" & pdr("dictSet_id").ToString & "', "
        SQL &= "'" & pdr("dictSet_order").ToString & "', "
        ' Only the content has its single quotes doubled; the other fields are inserted as they
        ' stand.
        SQL &= "'" & pdr("dictSet_content").ToString.Replace("'", "''") & "', "
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & psStaff & "', "
        SQL &= "" & IIf(psDt = "", "NOW()", "'" & psDt & "'") & ", "
        SQL &= "'" & psStaff & "', "
        SQL &= "" & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Rewrites order, content, location and the update audit pair; create_by and create_dt are
    ''' left alone. dictSet_id in the WHERE is unquoted, so it must be numeric text.
    ''' </summary>
    Public Function updateDictSet(ByVal pdr As DataRow, ByVal psStaff As String, _
                                    Optional ByVal psDt As String = "", _
                                    Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE dictionary_set SET "
        SQL &= "dictSet_order = '" & pdr("dictSet_order").ToString & "', "
        SQL &= "dictSet_content = '" & pdr("dictSet_content").ToString.Replace("'", "''") & "', "
        SQL &= "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "update_by = '" & psStaff & "', "
        SQL &= "update_dt = " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= "WHERE dictSet_id = " & pdr("dictSet_id").ToString

        Return SQL

    End Function

    ''' <summary>
    ''' Removes only the set row. Tabs that point to it through dictSet_id are not touched by this
    ''' statement.
    ''' </summary>
    Public Function deleteDictSet(ByVal psID As String) As String
        SQL = "DELETE FROM dictionary_set WHERE dictSet_id = " & psID & ""

        Return SQL

    End Function

    ''' <summary>
    ''' Same insert pattern as insertDictSet, with the parent dictSet_id and dictTab_rel_txt added.
    ''' The content and rel text have quotes doubled; the ids do not.
    ''' </summary>
    Public Function insertDictTab(ByVal pdr As DataRow, ByVal psStaff As String, _
                                    Optional ByVal psDt As String = "", _
                                    Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO dictionary_tab ("
        SQL &= "dictTab_id, dictSet_id, dictTab_order, dictTab_content, "
        SQL &= "dictTab_rel_txt, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL &= "'" & pdr("dictTab_id").ToString & "', "
        SQL &= "'" & pdr("dictSet_id").ToString & "', "
        SQL &= "'" & pdr("dictTab_order").ToString & "', "
        SQL &= "'" & pdr("dictTab_content").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("dictTab_rel_txt").ToString.Replace("'", "''") & "', "
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & psStaff & "', "
        SQL &= "" & IIf(psDt = "", "NOW()", "'" & psDt & "'") & ", "
        SQL &= "'" & psStaff & "', "
        SQL &= "" & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Because dictSet_id is rewritten from the row, changing it in the DataRow moves the tab to
    ''' another set.
    ''' </summary>
    Public Function updateDictTab(ByVal pdr As DataRow, ByVal psStaff As String, _
                                    Optional ByVal psDt As String = "", _
                                    Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE dictionary_tab SET "
        SQL &= "dictSet_id = '" & pdr("dictSet_id").ToString & "', "
        SQL &= "dictTab_order = '" & pdr("dictTab_order").ToString & "', "
        SQL &= "dictTab_content = '" & pdr("dictTab_content").ToString.Replace("'", "''") & "', "
        SQL &= "dictTab_rel_txt = '" & pdr("dictTab_rel_txt").ToString.Replace("'", "''") & "', "
        SQL &= "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "update_by = '" & psStaff & "', "
        SQL &= "update_dt = " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= "WHERE dictTab_id = " & pdr("dictTab_id").ToString

        Return SQL

    End Function

    ''' <summary>
    ''' psID is placed unquoted; only the tab row is deleted.
    ''' </summary>
    Public Function deleteDictTab(ByVal psID As String) As String
        SQL = "DELETE FROM dictionary_tab WHERE dictTab_id = " & psID & ""

        Return SQL

    End Function

    ''' <summary>
    ''' dictIllGrp_id is not in the column list, so the table itself must supply the new id.
    ''' dictTab_id and dictCat1_id are stored as quoted text.
    ''' </summary>
    Public Function insertDictIllGrp(ByVal pdr As DataRow, ByVal psStaff As String, _
                                    Optional ByVal psDt As String = "", _
                                    Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO dictionary_ill_group ("
        SQL &= "dictTab_id, dictIllGrp_order, dictIllGrp_content, dictCat1_id, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL &= "'" & pdr("dictTab_id").ToString & "', "
        SQL &= "'" & pdr("dictIllGrp_order").ToString & "', "
        SQL &= "'" & pdr("dictIllGrp_content").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("dictCat1_id").ToString & "', "
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & psStaff & "', "
        SQL &= "" & IIf(psDt = "", "NOW()", "'" & psDt & "'") & ", "
        SQL &= "'" & psStaff & "', "
        SQL &= "" & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Only order, content, location and update audit change. The group's dictTab_id and
    ''' dictCat1_id stay as inserted.
    ''' </summary>
    Public Function updateDictIllGrp(ByVal pdr As DataRow, ByVal psStaff As String, _
                                    Optional ByVal psDt As String = "", _
                                    Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE dictionary_ill_group SET "
        SQL &= "dictIllGrp_order = '" & pdr("dictIllGrp_order").ToString & "', "
        SQL &= "dictIllGrp_content = '" & pdr("dictIllGrp_content").ToString.Replace("'", "''") & "', "
        SQL &= "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "update_by = '" & psStaff & "', "
        SQL &= "update_dt = " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= "WHERE dictIllGrp_id = " & pdr("dictIllGrp_id").ToString

        Return SQL

    End Function

    ''' <summary>
    ''' Deletes a single illness-group row by its unquoted id.
    ''' </summary>
    Public Function deleteDictIllGrp(ByVal psID As String) As String
        SQL = "DELETE FROM dictionary_ill_group WHERE dictIllGrp_id = " & psID & ""

        Return SQL

    End Function

    ''' <summary>
    ''' Reads one tab's rel text. It can be paired with the updateDict*RelTxt builders to push that
    ''' text down to child rows.
    ''' </summary>
    Public Function DictTabRelTxt(ByVal psDictTabID As String) As String
        SQL = "SELECT dictTab_rel_txt FROM dictionary_tab WHERE dictTab_id = " & psDictTabID & ""

        Return SQL

    End Function

    ''' <summary>
    ''' Sets rel text on every level-1 row under tab psID, except rows whose rel text is exactly
    ''' 'default'. For example, a tab whose children have 'A' and 'default' has only the 'A' row
    ''' changed.
    ''' </summary>
    Public Function updateDict1RelTxt(ByVal psID As String, ByVal psRelTxt As String) As String
        SQL = "UPDATE dictionary_catagory_1 SET "
        SQL &= "dictCat1_rel_txt = '" & psRelTxt & "' "
        SQL &= "WHERE dictTab_id = " & psID & " AND dictCat1_rel_txt <> 'default'"

        Return SQL

    End Function

    ''' <summary>
    ''' Same rule one level down, matching level-2 rows by their parent dictCat1_id.
    ''' </summary>
    Public Function updateDict2RelTxt(ByVal psID As String, ByVal psRelTxt As String) As String
        SQL = "UPDATE dictionary_catagory_2 SET "
        SQL &= "dictCat2_rel_txt = '" & psRelTxt & "' "
        SQL &= "WHERE dictCat1_id = " & psID & " AND dictCat2_rel_txt <> 'default'"

        Return SQL

    End Function

    ''' <summary>
    ''' Same rule for level 3, matching rows by their parent dictCat2_id.
    ''' </summary>
    Public Function updateDict3RelTxt(ByVal psID As String, ByVal psRelTxt As String) As String
        SQL = "UPDATE dictionary_catagory_3 SET "
        SQL &= "dictCat3_rel_txt = '" & psRelTxt & "' "
        SQL &= "WHERE dictCat2_id = " & psID & " AND dictCat3_rel_txt <> 'default'"

        Return SQL

    End Function

    ''' <summary>
    ''' The rel text is taken from psRel rather than from the row. Most values pass through SqlText,
    ''' while the content is escaped only by doubling single quotes.
    ''' </summary>
    Public Function insertDict1(ByVal pdr As DataRow, ByVal psRel As String, ByVal psStaff As String, _
                                    Optional ByVal psDt As String = "", _
                                    Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO dictionary_catagory_1 ("
        SQL &= "dictCat1_id, dictTab_id, dictCat1_order, dictCat1_content, "
        SQL &= "dictCat1_rel_txt, dictCat1_pinyin, dictCat1_stk_no, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL &= "'" & SqlText(pdr("dictCat1_id").ToString) & "', "
        SQL &= "'" & SqlText(pdr("dictTab_id").ToString) & "', "
        SQL &= "'" & SqlText(pdr("dictCat1_order").ToString) & "', "
        SQL &= "'" & pdr("dictCat1_content").ToString.Replace("'", "''") & "', "
        SQL &= "'" & SqlText(psRel) & "', "
        SQL &= "'" & SqlText(pdr("dictCat1_pinyin").ToString) & "', "
        SQL &= "'" & SqlText(pdr("dictCat1_stk_no").ToString) & "', "
        ' The location value is not passed through SqlText, unlike its neighbours.
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & SqlText(psStaff) & "', "
        SQL &= "" & IIf(psDt = "", "NOW()", "'" & SqlText(psDt) & "'") & ", "
        SQL &= "'" & SqlText(psStaff) & "', "
        SQL &= "" & IIf(psDt = "", "NOW()", "'" & SqlText(psDt) & "'") & " "
        SQL &= ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Like insertDict1, but leaves the create audit pair untouched. Changing dictTab_id in the row
    ''' moves the entry to another tab.
    ''' </summary>
    Public Function updateDict1(ByVal pdr As DataRow, ByVal psRel As String, ByVal psStaff As String, _
                                    Optional ByVal psDt As String = "", _
                                    Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE dictionary_catagory_1 SET "
        SQL &= "dictTab_id = '" & SqlText(pdr("dictTab_id").ToString) & "', "
        SQL &= "dictCat1_order = '" & SqlText(pdr("dictCat1_order").ToString) & "', "
        SQL &= "dictCat1_content = '" & pdr("dictCat1_content").ToString.Replace("'", "''") & "', "
        SQL &= "dictCat1_rel_txt = '" & SqlText(psRel) & "', "
        SQL &= "dictCat1_pinyin = '" & SqlText(pdr("dictCat1_pinyin").ToString) & "', "
        SQL &= "dictCat1_stk_no = '" & SqlText(pdr("dictCat1_stk_no").ToString) & "', "
        SQL &= "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "update_by = '" & SqlText(psStaff) & "', "
        SQL &= "update_dt = " & IIf(psDt = "", "NOW()", "'" & SqlText(psDt) & "'") & " "
        ' The id in the WHERE is unquoted and not passed through SqlText, so it must be numeric
        ' text.
        SQL &= "WHERE dictCat1_id = " & pdr("dictCat1_id").ToString

        Return SQL

    End Function

    ''' <summary>
    ''' Deletes only the level-1 row. Its level-2 children need deleteDict1_child, which is a
    ''' separate statement.
    ''' </summary>
    Public Function deleteDict1(ByVal psID As String) As String
        SQL = "DELETE FROM dictionary_catagory_1 WHERE dictCat1_id = " & psID & ""

        Return SQL

    End Function

    ''' <summary>
    ''' Removes all level-2 rows under level-1 id psID. Level-3 rows under those level-2 rows are
    ''' not covered by this statement.
    ''' </summary>
    Public Function deleteDict1_child(ByVal psID As String) As String
        SQL = "DELETE FROM dictionary_catagory_2 WHERE dictCat1_id = " & psID & ""

        Return SQL

    End Function

End Class
