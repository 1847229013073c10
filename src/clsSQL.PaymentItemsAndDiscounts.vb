Partial Public Class clsSQL

#Region "Payment Item"
    ''' <summary>
    ''' Builds the INSERT statement for one payment_item row from pdr. The item type and herb cost
    ''' setting in pdr may be given in any of three languages, so each is looked up in a reference
    ''' table (pdtItem, pdtMethod) to get all three forms before the SQL is assembled.
    ''' </summary>
    Public Function insertPaymentItem(ByVal pdr As DataRow, ByVal psStaff As String, ByVal pdtItem As DataTable, ByVal pdtMethod As DataTable, Optional ByVal psDt As String = "", _
                                      Optional ByVal psLocationID As String = "") As String
        ' These stay empty when no reference row matches, and the empty strings are then written
        ' into the language columns.
        Dim sPayType As String = ""
        Dim sPaySCType As String = ""
        Dim sPayEngType As String = ""
        Dim sPayCostSetting As String = ""
        Dim sPayCostSCSetting As String = ""
        Dim sPayCostEngSetting As String = ""
        ' The same pdr value is tested against the plain, sc and eng type columns, so input in any
        ' language finds its row. Quotes are doubled for DataTable.Select syntax, so an input of
        ' A'B becomes the literal 'A''B'. Trim runs after the doubling, so surrounding spaces are
        ' dropped from the search value.
        If pdtItem.Select("payItem_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "' " & _
                                 "OR payItem_sc_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "' " & _
                                 "OR payItem_eng_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "'").Length > 0 Then
            ' The filter is run again to read the row. Only the first match, index 0, is used, so
            ' if several rows match, whichever Select returns first supplies the translations.
            With pdtItem.Select("payItem_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "' " & _
                                    "OR payItem_sc_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "' " & _
                                    "OR payItem_eng_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "'")(0)
                sPayType = .Item("payItem_type").ToString
                sPaySCType = .Item("payItem_sc_type").ToString
                sPayEngType = .Item("payItem_eng_type").ToString
            End With
        End If
        ' Same three-column lookup for the herb cost setting, against pdtMethod instead of
        ' pdtItem.
        If pdtMethod.Select("payItem_herb_cost_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "' " & _
                            "OR payItem_herb_cost_sc_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "' " & _
                            "OR payItem_herb_cost_eng_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "'").Length > 0 Then
            With pdtMethod.Select("payItem_herb_cost_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "' " & _
                                  "OR payItem_herb_cost_sc_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "' " & _
                                  "OR payItem_herb_cost_eng_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "'")(0)
                sPayCostSetting = .Item("payItem_herb_cost_setting").ToString
                sPayCostSCSetting = .Item("payItem_herb_cost_sc_setting").ToString
                sPayCostEngSetting = .Item("payItem_herb_cost_eng_setting").ToString
            End With
        End If

        ' SQL is a class member, not a local, so each builder call overwrites the text from the
        ' previous one. The 23 column names here must stay in the same order as the 23 values
        ' appended below.
        SQL = "INSERT INTO payment_item ("
        SQL &= "payGrp_id, payItem_id, payItem_order, payItem_name_tc, payItem_name_sc, payItem_name_en, "
        SQL &= "payItem_type_tc, payItem_type_sc, payItem_type_en, "
        SQL &= "payItem_herb_cost_setting_tc, payItem_herb_cost_setting_sc, payItem_herb_cost_setting_en, "
        SQL &= "payItem_herb_day, payItem_cost, "
        SQL &= "payItem_default, payItem_display, "
        SQL &= "payItem_default_prepaid, payItem_prepaid_amt, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        ' The ids and the order are written inside quotes, whatever their type in pdr.
        SQL &= "'" & pdr("payGrp_id").ToString & "', "
        SQL &= "'" & pdr("payItem_id").ToString & "', "
        SQL &= "'" & pdr("payItem_order").ToString & "', "
        ' Only the free-text names have their single quotes doubled for the SQL literal.
        SQL &= "'" & pdr("payItem_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("payItem_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("payItem_name_en").ToString.Replace("'", "''") & "', "
        ' The translated type and setting strings are inserted as read from the reference tables.
        SQL &= "'" & sPayType & "',"
        SQL &= "'" & sPaySCType & "',"
        SQL &= "'" & sPayEngType & "',"
        SQL &= "'" & sPayCostSetting & "',"
        SQL &= "'" & sPayCostSCSetting & "',"
        SQL &= "'" & sPayCostEngSetting & "',"
        ' DBNull.ToString gives an empty string, so a missing herb day or cost is written as SQL
        ' NULL rather than an empty quoted string.
        SQL &= "" & IIf(pdr("payItem_herb_day").ToString = "", "NULL", "'" & pdr("payItem_herb_day").ToString & "'") & ", "
        SQL &= "" & IIf(pdr("payItem_cost").ToString = "", "NULL", "'" & pdr("payItem_cost").ToString & "'") & ", "
        ' These four values are placed without quotes. The row text must therefore already be
        ' something the database reads as a literal, such as a number.
        SQL &= "" & pdr("payItem_default").ToString & ", "
        SQL &= "" & pdr("payItem_display").ToString & ", "
        SQL &= "" & pdr("payItem_default_prepaid").ToString & ", "
        SQL &= "" & pdr("payItem_prepaid_amt").ToString & ", "
        ' An empty psLocationID falls back to the class-level sLocationID.
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & psStaff & "', "
        ' With no psDt the database clock (NOW()) is used. Otherwise psDt is quoted as given. The
        ' same expression fills both create_dt and update_dt.
        SQL &= IIf(psDt = "", "NOW()", "'" & psDt & "'") & ", "
        SQL &= "'" & psStaff & "', "
        SQL &= IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE for one payment_item, using the same language lookups as
    ''' insertPaymentItem. The row is found by the pair payItem_id and payGrp_id, which is never
    ''' itself changed. create_by and create_dt are left alone, so only the update audit columns
    ''' move.
    ''' </summary>
    Public Function updatePaymentItem(ByVal pdr As DataRow, ByVal psStaff As String, ByVal pdtItem As DataTable, ByVal pdtMethod As DataTable,
                                      Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String

        Dim sPayType As String = ""
        Dim sPaySCType As String = ""
        Dim sPayEngType As String = ""
        Dim sPayCostSetting As String = ""
        Dim sPayCostSCSetting As String = ""
        Dim sPayCostEngSetting As String = ""
        If pdtItem.Select("payItem_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "' " & _
                                 "OR payItem_sc_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "' " & _
                                 "OR payItem_eng_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "'").Length > 0 Then
            With pdtItem.Select("payItem_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "' " & _
                                    "OR payItem_sc_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "' " & _
                                    "OR payItem_eng_type = '" & pdr("payItem_type").ToString.Replace("'", "''").Trim & "'")(0)
                sPayType = .Item("payItem_type").ToString
                sPaySCType = .Item("payItem_sc_type").ToString
                sPayEngType = .Item("payItem_eng_type").ToString
            End With
        End If
        If pdtMethod.Select("payItem_herb_cost_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "' " & _
                            "OR payItem_herb_cost_sc_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "' " & _
                            "OR payItem_herb_cost_eng_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "'").Length > 0 Then
            With pdtMethod.Select("payItem_herb_cost_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "' " & _
                                  "OR payItem_herb_cost_sc_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "' " & _
                                  "OR payItem_herb_cost_eng_setting = '" & pdr("payItem_herb_cost_setting").ToString.Replace("'", "''").Trim & "'")(0)
                sPayCostSetting = .Item("payItem_herb_cost_setting").ToString
                sPayCostSCSetting = .Item("payItem_herb_cost_sc_setting").ToString
                sPayCostEngSetting = .Item("payItem_herb_cost_eng_setting").ToString
            End With
        End If

        ' Every non-key column is rewritten from pdr, so pdr must carry the full current row, not
        ' just the changed fields.
        SQL = "UPDATE payment_item SET "
        SQL &= "payItem_order = '" & pdr("payItem_order").ToString & "', "
        SQL &= "payItem_name_tc = '" & pdr("payItem_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "payItem_name_sc = '" & pdr("payItem_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "payItem_name_en = '" & pdr("payItem_name_en").ToString.Replace("'", "''") & "', "
        SQL &= "payItem_type_tc = '" & sPayType & "',"
        SQL &= "payItem_type_sc = '" & sPaySCType & "',"
        SQL &= "payItem_type_en = '" & sPayEngType & "',"
        SQL &= "payItem_herb_cost_setting_tc = '" & sPayCostSetting & "', "
        SQL &= "payItem_herb_cost_setting_sc = '" & sPayCostSCSetting & "', "
        SQL &= "payItem_herb_cost_setting_en = '" & sPayCostEngSetting & "', "
        ' An empty herb day or cost clears the column to NULL, as in the insert.
        SQL &= "payItem_herb_day = " & IIf(pdr("payItem_herb_day").ToString = "", "NULL", "'" & pdr("payItem_herb_day").ToString & "'") & ", "
        SQL &= "payItem_cost = " & IIf(pdr("payItem_cost").ToString = "", "NULL", "'" & pdr("payItem_cost").ToString & "'") & ", "
        SQL &= "payItem_default = " & pdr("payItem_default").ToString & ", "
        SQL &= "payItem_display = " & pdr("payItem_display").ToString & ", "
        SQL &= "payItem_default_prepaid = " & pdr("payItem_default_prepaid").ToString & ", "
        SQL &= "payItem_prepaid_amt = " & pdr("payItem_prepaid_amt").ToString & ", "
        SQL &= "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "update_by = '" & psStaff & "', "
        SQL &= "update_dt = " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        ' The key values are placed unquoted here, unlike in the insert, so both must be plain
        ' numeric text.
        SQL &= "WHERE payItem_id = " & pdr("payItem_id").ToString & " AND "
        SQL &= "payGrp_id = " & pdr("payGrp_id").ToString

        Return SQL
    End Function

    ''' <summary>
    ''' Removes a single payment item by the same two-part key used in updatePaymentItem. Both ids
    ''' are concatenated unquoted.
    ''' </summary>
    Public Function deletePaymentItem(ByVal psID As String, ByVal psPayGrpID As String) As String
        SQL = "DELETE FROM payment_item WHERE payItem_id = " & psID & " AND payGrp_id = " & psPayGrpID

        Return SQL
    End Function
#End Region

#Region "Payment Discount"
    ''' <summary>
    ''' Builds the INSERT for a payment_discount row. Its 13 columns and values follow the same
    ''' audit, location and timestamp rules as the payment item insert, but there is no language
    ''' lookup.
    ''' </summary>
    Public Function insertPaymentDiscount(ByVal pdr As DataRow, ByVal psStaff As String,
                                       Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "INSERT INTO payment_discount ("
        SQL &= "payGrp_id, payDisct_id, payDisct_order, payDisct_name_tc, payDisct_name_sc, payDisct_name_en, "
        SQL &= "payDisct_formula, payDisct_val, "
        SQL &= "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL &= "'" & pdr("payGrp_id").ToString & "', "
        SQL &= "'" & pdr("payDisct_id").ToString & "', "
        SQL &= "'" & pdr("payDisct_order").ToString & "', "
        SQL &= "'" & pdr("payDisct_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("payDisct_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "'" & pdr("payDisct_name_en").ToString.Replace("'", "''") & "', "
        ' Formula and value are quoted, but unlike the names their quotes are not doubled, so the
        ' text is expected to hold no single quote.
        SQL &= "'" & pdr("payDisct_formula").ToString & "', "
        SQL &= "'" & pdr("payDisct_val").ToString & "', "
        SQL &= "'" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "'" & psStaff & "', "
        SQL &= IIf(psDt = "", "NOW()", "'" & psDt & "'") & ", "
        SQL &= "'" & psStaff & "', "
        SQL &= IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= ")"

        Return SQL
    End Function

    ''' <summary>
    ''' Rewrites every non-key discount column for the row matching payDisct_id and payGrp_id,
    ''' leaving the create audit columns unchanged.
    ''' </summary>
    Public Function updatePaymentDiscount(ByVal pdr As DataRow, ByVal psStaff As String,
                                          Optional ByVal psDt As String = "", Optional ByVal psLocationID As String = "") As String
        SQL = "UPDATE payment_discount SET "
        SQL &= "payDisct_order = '" & pdr("payDisct_order").ToString & "', "
        SQL &= "payDisct_name_tc = '" & pdr("payDisct_name_tc").ToString.Replace("'", "''") & "', "
        SQL &= "payDisct_name_sc = '" & pdr("payDisct_name_sc").ToString.Replace("'", "''") & "', "
        SQL &= "payDisct_name_en = '" & pdr("payDisct_name_en").ToString.Replace("'", "''") & "', "
        SQL &= "payDisct_formula = '" & pdr("payDisct_formula").ToString & "', "
        SQL &= "payDisct_val = '" & pdr("payDisct_val").ToString & "', "
        SQL &= "location_id = '" & IIf(psLocationID = "", sLocationID, psLocationID) & "', "
        SQL &= "update_by = '" & psStaff & "', "
        SQL &= "update_dt = " & IIf(psDt = "", "NOW()", "'" & psDt & "'") & " "
        SQL &= "WHERE payDisct_id = " & pdr("payDisct_id").ToString & " AND "
        SQL &= "payGrp_id = " & pdr("payGrp_id").ToString

        Return SQL
    End Function

    ''' <summary>
    ''' Deletes one discount by its id within a payment group, with both ids placed unquoted.
    ''' </summary>
    Public Function deletePaymentDiscount(ByVal psID As String, ByVal psPayGrpID As String) As String
        SQL = "DELETE FROM payment_discount WHERE payDisct_id = " & psID & " AND payGrp_id = " & psPayGrpID

        Return SQL
    End Function
#End Region

#Region "Voucher Item"
    ''' <summary>
    ''' Builds the INSERT for a voucher_item. With no As clause the function returns Object, holding
    ''' the SQL string. The location written is the class-level sLocationID, and both timestamps
    ''' come from NOW().
    ''' </summary>
    Public Function insertVoucherItem(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "",
                                 Optional ByVal psLocationID As String = "")
        SQL = "INSERT INTO voucher_item ("
        SQL += " voucherItem_id, voucherItem_order, "
        SQL += " voucherItem_name_tc, voucherItem_name_sc, voucherItem_name_en, "
        SQL += " voucherItem_val, voucherItem_status, location_id, "
        SQL += " create_by, create_dt, update_by, update_dt) "
        SQL += " VALUES ("
        SQL += " '" & pdr("voucherItem_id").ToString & "', '" & pdr("voucherItem_order").ToString & "', "
        SQL += " '" & pdr("voucherItem_name_tc").ToString.Replace("'", "''") & "', '" & pdr("voucherItem_name_sc").ToString.Replace("'", "''") & "', '" & pdr("voucherItem_name_en").ToString.Replace("'", "''") & "', "
        ' Every new voucher gets status '1'. A different status is only ever set through
        ' updateVoucherItem, which copies it from pdr.
        SQL += " '" & pdr("voucherItem_val").ToString & "', '1', '" & sLocationID & "', "
        SQL += " '" & psStaff & "', NOW(), '" & psStaff & "', NOW())"

        Return SQL
    End Function

    ''' <summary>
    ''' Updates a voucher found by voucherItem_id alone (quoted here), taking order, names, value
    ''' and status from pdr. Location is always sLocationID and update_dt is always NOW().
    ''' </summary>
    Public Function updateVoucherItem(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psDt As String = "",
                                 Optional ByVal psLocationID As String = "")
        SQL = "UPDATE voucher_item SET "
        SQL += " voucherItem_order='" & pdr("voucherItem_order").ToString & "', "
        SQL += " voucherItem_name_tc='" & pdr("voucherItem_name_tc").ToString.Replace("'", "''") & "', "
        SQL += " voucherItem_name_sc='" & pdr("voucherItem_name_sc").ToString.Replace("'", "''") & "', "
        SQL += " voucherItem_name_en='" & pdr("voucherItem_name_en").ToString.Replace("'", "''") & "', "
        SQL += " voucherItem_val='" & pdr("voucherItem_val").ToString & "', "
        SQL += " voucherItem_status='" & pdr("voucherItem_status").ToString & "', "
        SQL += " location_id='" & sLocationID & "', "
        SQL += " update_by='" & psStaff & "', "
        SQL += " update_dt=NOW() "
        ' No payGrp_id is involved: vouchers are keyed by their own id only.
        SQL += " WHERE (voucherItem_id='" & pdr("voucherItem_id").ToString & "')"

        Return SQL
    End Function

    ''' <summary>
    ''' Reads only voucherItem_id from pdr and deletes that voucher row.
    ''' </summary>
    Public Function deleteVoucherItem(ByVal pdr As DataRow)
        SQL = "DELETE FROM voucher_item "
        SQL += " WHERE (voucherItem_id='" & pdr("voucherItem_id").ToString & "')"

        Return SQL
    End Function
#End Region

#Region "Package"
    ''' <summary>
    ''' Returns the SELECT for all packages in pack_order. With pbLog set, location and audit
    ''' columns are added to the result.
    ''' </summary>
    Public Function fetchPackage(Optional pbLog As Boolean = False) As String
        SQL = "SELECT "
        SQL &= "pack_id, "
        SQL &= "payGrp_id, "
        SQL &= "pack_order, "
        SQL &= "pack_name_tc, "
        SQL &= "pack_name_sc, "
        SQL &= "pack_name_en, "
        SQL &= "pack_amt, "
        SQL &= "pack_expiry_dt "
        ' The optional piece starts with a comma and ends with a space, so it joins after
        ' pack_expiry_dt. With pbLog False the text runs "pack_expiry_dt FROM package ORDER BY
        ' pack_order". With pbLog True it runs "pack_expiry_dt , location_id, … update_dt FROM …".
        SQL += IIf(Not pbLog, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        SQL &= "FROM package ORDER BY pack_order"

        Return SQL
    End Function

    ''' <summary>
    ''' Returns the SELECT for every package detail line, each tied to a package by pack_id and to a
    ''' payment item by payGrp_id and payItem_id. pbLog adds audit columns as in fetchPackage.
    ''' </summary>
    Public Function fetchPackageDetail(Optional pbLog As Boolean = False) As String
        SQL = "SELECT "
        SQL &= "pack_id, "
        SQL &= "packDtl_id, "
        SQL &= "payGrp_id, "
        SQL &= "payItem_id, "
        SQL &= "packDtl_order, "
        SQL &= "packDtl_name_tc, "
        SQL &= "packDtl_name_sc, "
        SQL &= "packDtl_name_en, "
        SQL &= "packDtl_total_amt "
        SQL += IIf(Not pbLog, "", ", location_id, create_by, create_dt, update_by, update_dt ")
        ' Ordering is by packDtl_order alone across all packages, not grouped by pack_id, so
        ' callers must filter by pack_id themselves.
        SQL &= "FROM package_detail ORDER BY packDtl_order"

        Return SQL
    End Function
#End Region

End Class
