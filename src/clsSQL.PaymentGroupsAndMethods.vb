Partial Public Class clsSQL
#Region "Payment Method"
    'for payment group bind select option Data model
    Public Function fetchPaymentGroup(Optional ByVal pbLog As Boolean = False) As String
        ' Builds the active payment-group list for the current location (sLocationID), in
        ' payGrp_order order, by overwriting and returning the class-level SQL string.
        SQL = "SELECT "
        SQL += "payGrp_id, "
        SQL += "payGrp_order, "
        SQL += "payGrp_item_name_tc AS payGrp_item_name_tc, "
        SQL += "payGrp_item_name_sc AS payGrp_item_name_sc, "
        SQL += "payGrp_item_name_en AS payGrp_item_name_en "
        ' When pbLog is True, the audit columns are added; the leading comma is needed because the
        ' previous column has no trailing comma. When False, nothing is added and the column list
        ' ends at payGrp_item_name_en.
        SQL += IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL += String.Format("FROM payment_group WHERE payGrp_status = true and location_id='{0}' ORDER BY payGrp_order", sLocationID)
        Return SQL
    End Function

    ''' <summary>
    ''' Similar to fetchPaymentGroup but without audit columns. It tests the status flag as 1 rather
    ''' than true.
    ''' </summary>
    Public Function fetchPayGrpForDM() As String
        Return String.Format("SELECT payGrp_id, payGrp_item_name_tc,payGrp_item_name_sc,payGrp_item_name_en FROM payment_group WHERE payGrp_status = 1 and location_id='{0}' ORDER by payGrp_order",
                             sLocationID)
    End Function

    Public Function fetchHerbCostSettingForDM() As String
        Return String.Format("SELECT hcs.* FROM herb_cost_setting hcs where location_id='{0}'",
                             sLocationID)
    End Function

    ''' <summary>
    ''' Lists the location's payment methods in payMethod_order order. There is no status filter, so
    ''' every method for that location is returned.
    ''' </summary>
    Public Function fetchPayMethod(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT payMethod_id, payMethod_order, payMethod_name_en, payMethod_name_tc, payMethod_name_sc "
        SQL += IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL += String.Format("FROM payment_method where location_id='{0}' ORDER BY payMethod_order", sLocationID)
        Return SQL
    End Function

    ''' <summary>
    ''' Builds the payment-item query for the current location, with two columns chosen by the
    ''' language code in msLang.
    ''' </summary>
    Public Function fetchPaymentItem(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT "
        SQL += "payGrp_id, "
        SQL += "payItem_id, "
        SQL += "payItem_order, "
        SQL += "payItem_name_tc AS payItem_name_tc, "
        SQL += "payItem_name_sc AS payItem_name_sc, "
        SQL += "payItem_name_en AS payItem_name_en, "
        ' The language-specific type and herb-cost columns are given the same aliases, so callers
        ' read payItem_type whatever the language. For example, msLang "sc" selects
        ' payItem_type_sc AS payItem_type. Any other code matches no case, and both columns are
        ' left out of the result.
        Select Case msLang
            Case "tc"
                SQL += "payItem_type_tc AS payItem_type, "
                SQL += "payItem_herb_cost_setting_tc AS payItem_herb_cost_setting, "
            Case "sc"
                SQL += "payItem_type_sc AS payItem_type, "
                SQL += "payItem_herb_cost_setting_sc AS payItem_herb_cost_setting, "
            Case "en"
                SQL += "payItem_type_en AS payItem_type, "
                SQL += "payItem_herb_cost_setting_en AS payItem_herb_cost_setting, "
        End Select
        SQL += "payItem_herb_day, "
        SQL += "payItem_cost, "
        SQL += "payItem_default, "
        SQL += "payItem_display, "
        SQL += "payItem_default_prepaid, "
        SQL += "payItem_prepaid_amt "
        SQL += IIf(pbLog = False, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL += String.Format("FROM payment_item where location_id='{0}' ORDER BY payItem_order", sLocationID)
        Return SQL
    End Function

    ''' <summary>
    ''' Joins each discount to its group so that the simplified-Chinese group name comes back with
    ''' the discount.
    ''' </summary>
    Public Function fetchPaymentDiscount(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT "
        SQL += "pd.payGrp_id, "
        SQL += "pg.payGrp_item_name_sc, "
        SQL += "pd.payDisct_id, "
        SQL += "pd.payDisct_order, "
        SQL += "pd.payDisct_name_tc AS payDisct_name_tc, "
        SQL += "pd.payDisct_name_sc AS payDisct_name_sc, "
        SQL += "pd.payDisct_name_en AS payDisct_name_en, "
        ' Adds a constant column named payDisct_forVal, so the result has that column even though
        ' no table supplies it.
        SQL += "'' AS payDisct_forVal, "
        SQL += "pd.payDisct_formula, "
        SQL += "pd.payDisct_val "
        SQL += IIf(pbLog = False, "", ", pd.location_id, pd.create_by, pd.create_dt, pd.update_by, pd.update_dt ")
        ' The LEFT JOIN keeps discounts whose payGrp_id has no matching group; for those rows,
        ' payGrp_item_name_sc is NULL.
        SQL += String.Format("FROM payment_discount pd LEFT JOIN payment_group pg on pd.payGrp_id=pg.payGrp_id where pd.location_id='{0}' ORDER BY payDisct_order",
                             sLocationID)

        Return SQL
    End Function

    Public Function fetchPaymentMethod() As String
        SQL = String.Format("SELECT * FROM payment_method where location_id='{0}' order by payMethod_order",
                            sLocationID)
        Return SQL
    End Function

    ''' <summary>
    ''' psID is placed into the WHERE clause without quotes, so it must already be numeric text such
    ''' as "3". The count tells how many patients still belong to that group.
    ''' </summary>
    Public Function countPaymentGroupPatient(ByVal psID As String) As String
        SQL = "SELECT COUNT(*) AS COUNTPAT "
        SQL += "FROM patient "
        SQL += "WHERE payGrp_id = " & psID & ""

        Return SQL
    End Function

    ''' <summary>
    ''' Moves every patient in group psID to group psTransID and sets their location_id to the
    ''' current location. Both ids are inserted unquoted.
    ''' </summary>
    Public Function updatePatient(ByVal psID As String, psTransID As String) As String
        SQL = "UPDATE patient SET "
        SQL += "payGrp_id = " & psTransID & ", "
        SQL += "location_id = '" & sLocationID & "' "
        SQL += "WHERE payGrp_id = " & psID

        Return SQL
    End Function

    ''' <summary>
    ''' Unlike insertPaymentMethod, the caller supplies payGrp_id. New groups are always inserted as
    ''' active (payGrp_status true).
    ''' </summary>
    Public Function insertPaymentGroup(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO payment_group ("
        SQL += "payGrp_id,"
        SQL += "payGrp_order, payGrp_item_name_tc, payGrp_item_name_sc, payGrp_item_name_en, payGrp_status, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) "
        SQL += "VALUES ("
        SQL += "'" & pdr("payGrp_id").ToString() & "', "
        SQL += "'" & pdr("payGrp_order").ToString() & "', "
        ' Single quotes in names are doubled to keep the string literal intact; for example,
        ' O'Neil becomes O''Neil.
        SQL += "'" & pdr("payGrp_item_name_tc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdr("payGrp_item_name_sc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdr("payGrp_item_name_en").ToString().Replace("'", "''") & "', "
        SQL += "true, "
        ' An empty psLocationID falls back to the current sLocationID.
        SQL += "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL += "'" & psStaff & "', "
        ' An empty psDt puts the database function NOW() into both timestamps. Otherwise psDt is
        ' quoted as a literal, so it must be in a date format the database accepts.
        SQL += IIf(psDt = "", "NOW()", "'" + psDt + "'") & ", "
        SQL += "'" & psStaff & "', "
        SQL += IIf(psDt = "", "NOW()", "'" + psDt + "'") & " "
        SQL += ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Rewrites the order, names, location and update audit fields of the group whose payGrp_id
    ''' matches the row. create_by and create_dt are left unchanged.
    ''' </summary>
    Public Function updatePaymentGroup(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE payment_group SET "
        SQL += "payGrp_order = '" & pdr("payGrp_order").ToString() & "', "
        SQL += "payGrp_item_name_tc = '" & pdr("payGrp_item_name_tc").ToString().Replace("'", "''") & "', "
        SQL += "payGrp_item_name_sc = '" & pdr("payGrp_item_name_sc").ToString().Replace("'", "''") & "', "
        SQL += "payGrp_item_name_en = '" & pdr("payGrp_item_name_en").ToString().Replace("'", "''") & "', "
        SQL += "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = " & IIf(psDt = "", "NOW()", "'" + psDt + "'") & " "
        SQL += "WHERE payGrp_id = " & pdr("payGrp_id").ToString()

        Return SQL
    End Function

    ''' <summary>
    ''' Deactivates the group instead of deleting it. Because fetchPaymentGroup and fetchPayGrpForDM
    ''' only read active groups, the group then drops out of both lists.
    ''' </summary>
    Public Function updatePaymentGroupStatus(ByVal psID As String) As String
        SQL = "UPDATE payment_group SET "
        SQL += "payGrp_status = false, "
        SQL += "location_id = '" & sLocationID & "' "
        SQL += "WHERE payGrp_id = " & psID

        Return SQL
    End Function

    ''' <summary>
    ''' Removes the group row only. Its items and discounts are removed by deletePaymentGroupItem
    ''' and deletePaymentGroupDiscount, which match on the same payGrp_id.
    ''' </summary>
    Public Function deletePaymentGroup(ByVal psID As String) As String
        SQL = "DELETE FROM payment_group WHERE payGrp_id = " & psID & ""

        Return SQL
    End Function

    Public Function deletePaymentGroupItem(ByVal psID As String) As String
        SQL = "DELETE FROM payment_item WHERE payGrp_id = " & psID & ""

        Return SQL
    End Function

    Public Function deletePaymentGroupDiscount(ByVal psID As String) As String
        SQL = "DELETE FROM payment_discount WHERE payGrp_id = " & psID & ""

        Return SQL
    End Function

    ''' <summary>
    ''' payMethod_id is not in the column list, so the new row's id is not set by this statement.
    ''' Location and timestamps follow the same defaulting as insertPaymentGroup.
    ''' </summary>
    Public Function insertPaymentMethod(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO payment_method ("
        SQL += "payMethod_order, payMethod_name_tc, payMethod_name_sc, payMethod_name_en,"
        SQL += "location_id, create_by, create_dt, update_by, update_dt) "
        SQL += "VALUES ("
        SQL += "'" & pdr("payMethod_order").ToString() & "', "
        SQL += "'" & pdr("payMethod_name_tc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdr("payMethod_name_sc").ToString().Replace("'", "''") & "', "
        SQL += "'" & pdr("payMethod_name_en").ToString().Replace("'", "''") & "', "
        SQL += "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL += "'" & psStaff & "', "
        SQL += IIf(psDt = "", "NOW()", "'" + psDt + "'") & ", "
        SQL += "'" & psStaff & "', "
        SQL += IIf(psDt = "", "NOW()", "'" + psDt + "'") & " "
        SQL += ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Matches the method by payMethod_id from the row. Only the order, names, location and update
    ''' audit fields change.
    ''' </summary>
    Public Function updatePaymentMethod(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE payment_method SET "
        SQL += "payMethod_order = '" & pdr("payMethod_order").ToString() & "', "
        SQL += "payMethod_name_tc = '" & pdr("payMethod_name_tc").ToString().Replace("'", "''") & "', "
        SQL += "payMethod_name_sc = '" & pdr("payMethod_name_sc").ToString().Replace("'", "''") & "', "
        SQL += "payMethod_name_en = '" & pdr("payMethod_name_en").ToString().Replace("'", "''") & "', "
        SQL += "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL += "update_by = '" & psStaff & "', "
        SQL += "update_dt = " & IIf(psDt = "", "NOW()", "'" + psDt + "'") & " "
        SQL += "WHERE payMethod_id = " & pdr("payMethod_id").ToString()

        Return SQL
    End Function

    Public Function deletePaymentMethod(ByVal psID As String) As String
        SQL = "DELETE FROM payment_method WHERE payMethod_id = " & psID & ""

        Return SQL
    End Function
#End Region
End Class
