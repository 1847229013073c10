Partial Public Class clsSQL

    ''' <summary>
    ''' Builds one INSERT statement for the herb table from a DataRow and returns it as text;
    ''' nothing is run here. The column list and the VALUES list are in the same order, so a new
    ''' column must be added at the same position in both. Each builder assigns the SQL field from
    ''' scratch, so that field only holds the most recently built statement.
    ''' </summary>
    Function insertHerb(ByVal pdr As DataRow, ByVal psStaff As String) As String

        SQL = "INSERT INTO herb ("
        SQL += "herb_id, herb_name_tc, herb_name_sc, herb_name_en_lt, herb_name_en_py, herb_pinyin, herb_stk_no, herb_type, "
        SQL += "herb_brand_tc, herb_brand_sc, herb_brand_en, herb_barcode, func_id, herb_combo, herb_ratio, "
        SQL += "herb_remark, herb_pres_unit_tc, herb_pres_unit_sc, herb_pres_unit_en, herb_stk_unit_tc, herb_stk_unit_sc, herb_stk_unit_en, herb_weight, herb_def_val, "
        SQL += "herb_safe_val, herb_min_stk, herb_max_stk, herb_cost, "
        SQL += "herb_disp_cost, herb_exp, herb_exp_day_cost, herb_exp_max_unit, herb_exp_unit_cost, herb_tax_excluded, herb_status, herb_regcode, "
        SQL += "create_by, create_dt, update_by, update_dt) VALUES ("
        ' Each text column is wrapped in single quotes, and any quote inside the value is doubled.
        ' For example, O'Brien becomes 'O''Brien' and stays one literal.
        SQL += "'" + pdr("herb_id").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_name_tc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_name_sc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_name_en_lt").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_name_en_py").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_pinyin").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_stk_no").ToString.Replace("'", "''") + "', "
        ' herb_type is joined with & and no quotes, so the value's text form goes in as is. For
        ' example, a type of 1 adds "1, ".
        SQL += "" & pdr("herb_type") & ", "
        SQL += "'" + pdr("herb_brand_tc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_brand_sc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_brand_en").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_barcode").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("func_id").ToString.Replace("'", "''") + "', "
        SQL += "" & pdr("herb_combo") & ", "
        SQL += "'" + pdr("herb_ratio").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_remark").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_pres_unit_tc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_pres_unit_sc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_pres_unit_en").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_stk_unit_tc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_stk_unit_sc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herb_stk_unit_en").ToString.Replace("'", "''") + "', "
        ' From here the numeric stock and cost fields are written as quoted text taken from
        ' ToString. For example, a weight of 12.5 is sent as '12.5' and the database converts it
        ' to the column's type.
        SQL += "'" + pdr("herb_weight").ToString + "', "
        SQL += "'" + pdr("herb_def_val").ToString + "', "
        SQL += "'" + pdr("herb_safe_val").ToString + "', "
        SQL += "'" + pdr("herb_min_stk").ToString + "', "
        SQL += "'" + pdr("herb_max_stk").ToString + "', "
        SQL += "'" + pdr("herb_cost").ToString + "', "
        SQL += "'" + pdr("herb_disp_cost").ToString + "', "
        SQL += "" & pdr("herb_exp") & ", "
        SQL += "'" + pdr("herb_exp_day_cost").ToString + "', "
        SQL += "'" + pdr("herb_exp_max_unit").ToString + "', "
        SQL += "'" + pdr("herb_exp_unit_cost").ToString + "', "
        SQL += "'" + pdr("herb_tax_excluded").ToString + "', "
        SQL += "" & pdr("herb_status") & ", "
        SQL += "'" + pdr("herb_regcode").ToString.Replace("'", "''") + "', "
        ' create_by and update_by both get psStaff, and both timestamps come from the server's
        ' NOW(). A new row therefore starts with matching create and update values.
        SQL += "'" + psStaff + "', "
        SQL += "NOW(), "
        SQL += "'" + psStaff + "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Builds the UPDATE that matches insertHerb's columns, keyed on herb_id, which is not itself
    ''' changed. create_by and create_dt are left alone; only update_by and update_dt are refreshed.
    ''' </summary>
    Function updateHerb(ByVal pdr As DataRow, ByVal psStaff As String) As String

        SQL = "UPDATE herb SET "
        SQL += "herb_name_tc = '" + pdr("herb_name_tc").ToString.Replace("'", "''") + "', "
        SQL += "herb_name_sc = '" + pdr("herb_name_sc").ToString.Replace("'", "''") + "', "
        SQL += "herb_name_en_lt = '" + pdr("herb_name_en_lt").ToString.Replace("'", "''") + "', "
        SQL += "herb_name_en_py = '" + pdr("herb_name_en_py").ToString.Replace("'", "''") + "', "
        SQL += "herb_pinyin = '" + pdr("herb_pinyin").ToString.Replace("'", "''") + "', "
        SQL += "herb_stk_no = '" + pdr("herb_stk_no").ToString.Replace("'", "''") + "', "
        SQL += "herb_type = " & pdr("herb_type") & ", "
        SQL += "herb_brand_tc = '" + pdr("herb_brand_tc").ToString.Replace("'", "''") + "', "
        SQL += "herb_brand_sc = '" + pdr("herb_brand_sc").ToString.Replace("'", "''") + "', "
        SQL += "herb_brand_en = '" + pdr("herb_brand_en").ToString.Replace("'", "''") + "', "
        SQL += "herb_barcode = '" + pdr("herb_barcode").ToString.Replace("'", "''") + "', "
        SQL += "func_id = '" + pdr("func_id").ToString.Replace("'", "''") + "', "
        SQL += "herb_combo = " & pdr("herb_combo") & ", "
        SQL += "herb_ratio = '" + pdr("herb_ratio").ToString.Replace("'", "''") + "', "
        SQL += "herb_remark = '" + pdr("herb_remark").ToString.Replace("'", "''") + "', "
        SQL += "herb_pres_unit_tc = '" + pdr("herb_pres_unit_tc").ToString.Replace("'", "''") + "', "
        SQL += "herb_pres_unit_sc = '" + pdr("herb_pres_unit_sc").ToString.Replace("'", "''") + "', "
        SQL += "herb_pres_unit_en = '" + pdr("herb_pres_unit_en").ToString.Replace("'", "''") + "', "
        SQL += "herb_stk_unit_tc = '" + pdr("herb_stk_unit_tc").ToString.Replace("'", "''") + "', "
        SQL += "herb_stk_unit_sc = '" + pdr("herb_stk_unit_sc").ToString.Replace("'", "''") + "', "
        SQL += "herb_stk_unit_en = '" + pdr("herb_stk_unit_en").ToString.Replace("'", "''") + "', "
        SQL += "herb_weight = '" + pdr("herb_weight").ToString + "', "
        SQL += "herb_def_val = '" + pdr("herb_def_val").ToString + "', "
        SQL += "herb_safe_val = '" + pdr("herb_safe_val").ToString + "', "
        SQL += "herb_min_stk = '" + pdr("herb_min_stk").ToString + "', "
        SQL += "herb_max_stk = '" + pdr("herb_max_stk").ToString + "', "
        SQL += "herb_cost = '" + pdr("herb_cost").ToString + "', "
        SQL += "herb_disp_cost = '" + pdr("herb_disp_cost").ToString + "', "
        SQL += "herb_exp = " & pdr("herb_exp") & ", "
        SQL += "herb_exp_day_cost = '" + pdr("herb_exp_day_cost").ToString + "', "

        ' When the class-level type is 1, the two expiry-unit columns are set. For any other type
        ' they are left out of the SET list and keep their stored values. Each clause ends with ",
        ' ", so the list stays well formed either way.
        If type = 1 Then
            SQL += "herb_exp_max_unit = '" + pdr("herb_exp_max_unit").ToString + "', "
            SQL += "herb_exp_unit_cost = '" + pdr("herb_exp_unit_cost").ToString + "', "
        End If

        ' Unlike insertHerb, herb_tax_excluded is written without quotes here.
        SQL += "herb_tax_excluded = " & pdr("herb_tax_excluded") & ", "
        SQL += "herb_status = " & pdr("herb_status") & ", "
        SQL += "herb_regcode = '" + pdr("herb_regcode").ToString.Replace("'", "''") + "', "
        SQL += "update_by = '" + psStaff + "', "
        SQL += "update_dt = NOW() "
        ' The WHERE names one herb_id, so only rows with that id change. If none match, the
        ' statement changes nothing.
        SQL += "WHERE herb_id = '" + pdr("herb_id").ToString.Replace("'", "''") + "'"

        Return SQL

    End Function

    ''' <summary>
    ''' Sets herb_status to false instead of deleting the row. It also stamps location_id from the
    ''' class field sLocationID, along with the staff and the time.
    ''' </summary>
    Function updateHerbStatus(ByVal psHerbID As String, ByVal psStaff As String) As String

        SQL = "UPDATE herb SET herb_status = false, location_id = '" + sLocationID + "', update_by = '" + psStaff + "', update_dt = NOW() WHERE herb_id = '" + psHerbID + "'"
        Return SQL

    End Function

    ''' <summary>
    ''' Builds one herb_combo_detail row that links the combo herb psHerbID to the component
    ''' described in pdr. The combo unit arrives as one string and is stored in two scripts.
    ''' pbComboHerb is not read here.
    ''' </summary>
    Function insertHerbComboDetail(ByVal pdr As DataRow, ByVal psHerbID As String, ByVal pbComboHerb As Boolean, ByVal psComboQty As String, ByVal psComboUnit As String, ByVal psComboEngUnit As String, ByVal psStaff As String) As String

        SQL = "INSERT INTO herb_combo_detail ("
        SQL += "herb_id, combo_id, herbComboDtl_type, herbComboDtl_combo_amt, herbComboDtl_combo_unit_tc, herbComboDtl_combo_unit_sc, herbComboDtl_combo_unit_en, "
        SQL += "herbComboDtl_herb_id, herbComboDtl_herb_name_tc, herbComboDtl_herb_name_sc, herbComboDtl_herb_name_en_lt, herbComboDtl_herb_name_en_py, herbComboDtl_herb_pinyin, herbComboDtl_herb_brand_tc, herbComboDtl_herb_brand_sc, herbComboDtl_herb_brand_en, "
        SQL += "herbComboDtl_herb_amt, herbComboDtl_herb_unit_tc, herbComboDtl_herb_unit_sc, herbComboDtl_herb_unit_en, "
        SQL += "location_id, create_by, create_dt, update_by, update_dt) VALUES ("
        SQL += "'" + psHerbID + "', "
        SQL += "'" + pdr("combo_id").ToString + "', "
        ' herbComboDtl_type is added without quotes, so it must already be valid literal text such
        ' as a number.
        SQL += pdr("herbComboDtl_type").ToString + ", "
        SQL += "'" + psComboQty + "', "
        ' StrConv turns the same unit text into traditional and then simplified form, with 2052
        ' passed as StrConv's locale id argument. psComboEngUnit is stored unchanged.
        SQL += "'" + StrConv(psComboUnit, vbTraditionalChinese, 2052) + "', "
        SQL += "'" + StrConv(psComboUnit, vbSimplifiedChinese, 2052) + "', "
        SQL += "'" + psComboEngUnit + "', "
        SQL += "'" + pdr("herbComboDtl_herb_id").ToString + "', "
        SQL += "'" + pdr("herbComboDtl_herb_name_tc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herbComboDtl_herb_name_sc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herbComboDtl_herb_name_en_lt").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herbComboDtl_herb_name_en_py").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herbComboDtl_herb_pinyin").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herbComboDtl_herb_brand_tc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herbComboDtl_herb_brand_sc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herbComboDtl_herb_brand_en").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herbComboDtl_herb_amt").ToString + "', "
        SQL += "'" + pdr("herbComboDtl_herb_unit_tc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herbComboDtl_herb_unit_sc").ToString.Replace("'", "''") + "', "
        SQL += "'" + pdr("herbComboDtl_herb_unit_en").ToString.Replace("'", "''") + "', "
        ' location_id comes from the class field sLocationID, not from pdr.
        SQL += "'" + sLocationID + "', "
        SQL += "'" + psStaff + "', "
        SQL += "NOW(), "
        SQL += "'" + psStaff + "', "
        SQL += "NOW() "
        SQL += ")"

        Return SQL

    End Function

    ''' <summary>
    ''' Updates one component row, found by herb_id plus combo_id. Both are read from pdr and
    ''' neither is changed. location_id is re-stamped from sLocationID.
    ''' </summary>
    Function updateHerbComboDetail(ByVal pdr As DataRow, ByVal psStaff As String) As String

        SQL = "UPDATE herb_combo_detail SET "
        SQL += "herbComboDtl_type = " & pdr("herbComboDtl_type") & ", "
        SQL += "herbComboDtl_combo_amt = '" + pdr("herbComboDtl_combo_amt").ToString + "', "
        SQL += "herbComboDtl_combo_unit_tc = '" + pdr("herbComboDtl_combo_unit_tc").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_combo_unit_sc = '" + pdr("herbComboDtl_combo_unit_sc").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_combo_unit_en = '" + pdr("herbComboDtl_combo_unit_en").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_herb_id = '" + pdr("herbComboDtl_herb_id").ToString + "', "
        SQL += "herbComboDtl_herb_name_tc = '" + pdr("herbComboDtl_herb_name_tc").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_herb_name_sc = '" + pdr("herbComboDtl_herb_name_sc").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_herb_name_en_lt = '" + pdr("herbComboDtl_herb_name_en_lt").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_herb_name_en_py = '" + pdr("herbComboDtl_herb_name_en_py").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_herb_pinyin = '" + pdr("herbComboDtl_herb_pinyin").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_herb_brand_tc = '" + pdr("herbComboDtl_herb_brand_tc").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_herb_brand_sc = '" + pdr("herbComboDtl_herb_brand_sc").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_herb_brand_en = '" + pdr("herbComboDtl_herb_brand_en").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_herb_amt = '" + pdr("herbComboDtl_herb_amt").ToString + "', "
        SQL += "herbComboDtl_herb_unit_tc = '" + pdr("herbComboDtl_herb_unit_tc").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_herb_unit_sc = '" + pdr("herbComboDtl_herb_unit_sc").ToString.Replace("'", "''") + "', "
        SQL += "herbComboDtl_herb_unit_en = '" + pdr("herbComboDtl_herb_unit_en").ToString.Replace("'", "''") + "', "
        SQL += "location_id = '" + sLocationID + "', "
        SQL += "update_by = '" + psStaff + "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE herb_id = '" + pdr("herb_id").ToString + "' AND "
        ' combo_id is not quoted, so it is compared as a number.
        SQL += "combo_id = " + pdr("combo_id").ToString

        Return SQL

    End Function

    ''' <summary>
    ''' Deletes a single component, matching on both the herb id and the combo id. psComboID is
    ''' inserted without quotes.
    ''' </summary>
    Function deleteHerbComboDetail(ByVal psHerbID As String, ByVal psComboID As String) As String

        SQL = "DELETE FROM herb_combo_detail WHERE herb_id = '" + psHerbID + "' AND combo_id = " + psComboID + ""
        Return SQL

    End Function

    ''' <summary>
    ''' This overload has no combo_id filter, so it deletes every component row of that herb.
    ''' </summary>
    Function deleteHerbComboDetail(ByVal psHerbID As String) As String

        SQL = "DELETE FROM herb_combo_detail WHERE herb_id = '" + psHerbID + "'"
        Return SQL

    End Function

    ''' <summary>
    ''' Adds a current_stock row for one herb with its stock starting at zero.
    ''' </summary>
    Function insertCurrentStock(ByVal psHerbID As String, Optional ByVal psLocationID As String = "") As String

        SQL = "INSERT INTO current_stock ("
        SQL += "herb_id, currentStk_herb_stk, location_id) VALUES ("
        SQL += "'" + psHerbID + "', "
        SQL += "'0', "
        ' If psLocationID is empty, which is the default, the row goes to the class's
        ' sDispLocationID. IIf evaluates both arguments, which does no harm here because both are
        ' plain strings.
        SQL += "'" & IIf(psLocationID = "", sDispLocationID, psLocationID) & "'"
        SQL += ")"
        Return SQL

    End Function

    Function fetchLocationName(ByVal psLocationID As String) As String

        ' location_id is compared without quotes, so psLocationID has to be the numeric text of
        ' the id.
        SQL = "SELECT location_name FROM location WHERE location_id = " + psLocationID + ""
        Return SQL

    End Function

    Function fetchLicence() As String

        ' Adds a constant empty-string column named status to every licence row, so the returned
        ' table already contains that column.
        SQL = "SELECT *, '' AS status FROM licence"
        Return SQL

    End Function

    Function fetchGeneralSetting() As String

        SQL = "SELECT * FROM general_setting"
        Return SQL

    End Function

    ''' <summary>
    ''' Records one machine's licence row with licence_login_status set to true and location_id
    ''' taken from sLocationID. Only the three staff names have their quotes doubled; the other
    ''' values go in exactly as given.
    ''' </summary>
    Function insertLicence(ByVal psGUID As String, ByVal psMac As String, ByVal psPCName As String, ByVal psStaffNo As String, ByVal psStaffName_tc As String, ByVal psStaffName_sc As String, ByVal psStaffName_en As String) As String

        SQL = "INSERT INTO licence ("
        SQL += "licence_GUID, licence_mac_addr, licence_pc_name, licence_login_status, location_id,staff_id,staff_name_tc, staff_name_sc, staff_name_en "
        SQL += ") VALUES ("
        SQL += "'" + psGUID + "', "
        SQL += "'" + psMac + "', "
        SQL += "'" + psPCName + "', "
        SQL += "" + "true, "
        SQL += "'" + sLocationID + "', "
        SQL += "'" + psStaffNo + "', "
        SQL += "'" + psStaffName_tc.Replace("'", "''") + "', "
        SQL += "'" + psStaffName_sc.Replace("'", "''") + "', "
        SQL += "'" + psStaffName_en.Replace("'", "''") + "' "
        SQL += ")"
        Return SQL

    End Function

End Class
