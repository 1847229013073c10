Imports System.Globalization

Partial Public Class clsSQL

#Region "Dispense"


    ''' <summary>
    ''' Deducts one herb row's quantity from current_stock at sDispLocationID, after converting it
    ''' from the prescription unit into the herb's stock unit. The herb's ratio and unit come from
    ''' the matching pdtItemList row. If no row matches, indexing (0) on the empty Select result
    ''' throws.
    ''' </summary>
    Public Function dispense_updateHerbStk(ByVal pdrvDispDetail As DataRowView, ByVal pdtItemList As DataTable) As String
        Dim dblHerbRatio As Double = 0
        Dim dblPresQty, dblHerbUnitWeight As Double
        Dim sPresUnit, sHerbUnit, sQty As String


        ' Same rule as dispense_chkHerbStk: only text exactly "0" falls back to the prescribed
        ' quantity.
        If pdrvDispDetail("dispenseDtl_dispense_qty").ToString = "0" Then
            sQty = CStr(pdrvDispDetail("dispenseDtl_pres_qty"))
        Else
            sQty = CStr(pdrvDispDetail("dispenseDtl_dispense_qty"))
        End If
        dblPresQty = CDbl(sQty)
        ' herb_ratio serves as the factor between plain grams and concentrate grams. The Select is
        ' run a second time for the unit below with the same filter.
        dblHerbUnitWeight = CDbl(pdtItemList.Select("herb_id = '" & pdrvDispDetail("herb_id") & "'")(0)("herb_ratio"))
        sPresUnit = CStr(pdrvDispDetail("dispenseDtl_unit"))
        ' The herb unit is read from the tc column, but the cases below also accept the sc and en
        ' spellings.
        sHerbUnit = CStr(pdtItemList.Select("herb_id = '" & pdrvDispDetail("herb_id") & "'")(0)("herb_pres_unit_tc"))

        'Check unit
        Select Case sPresUnit
            Case "克", "g"
                Select Case sHerbUnit
                    Case "克(濃)", "克(浓)", "g(Conc.)"
                        dblHerbRatio = dblPresQty / dblHerbUnitWeight
                    Case "錢", "钱", "qian"
                        dblHerbRatio = dblPresQty / 3
                    Case Else
                        dblHerbRatio = dblPresQty
                End Select
            Case "克(濃)", "克(浓)", "g(Conc.)"
                Select Case sHerbUnit
                    Case "克", "g"
                        dblHerbRatio = dblPresQty * dblHerbUnitWeight
                    Case "錢", "钱", "qian"
                        dblHerbRatio = dblPresQty / 3 * dblHerbUnitWeight
                    Case Else
                        dblHerbRatio = dblPresQty
                End Select
            Case "錢", "钱", "qian"
                Select Case sHerbUnit
                    Case "克(濃)", "克(浓)", "g(Conc.)"
                        dblHerbRatio = dblPresQty * 3 / dblHerbUnitWeight
                    Case "克", "g"
                        dblHerbRatio = dblPresQty * 3
                    Case Else
                        dblHerbRatio = dblPresQty
                End Select
            Case Else
                dblHerbRatio = dblPresQty
        End Select

        SQL = "UPDATE current_stock SET "
        ' The converted amount is concatenated as text and the result is rounded to one decimal in
        ' SQL.
        SQL &= " currentStk_herb_stk = round(currentStk_herb_stk - " & dblHerbRatio & ", 1) "
        SQL &= " WHERE herb_id = '" & pdrvDispDetail("herb_id") & "' AND "
        SQL &= " location_id = " & sDispLocationID & " "


        Return SQL
    End Function

    ''' <summary>
    ''' Adds the row's quantity back to stock in the row's own unit, with the same "0" fallback to
    ''' the prescribed quantity. Unlike dispense_updateHerbStk, no ratio lookup is made.
    ''' </summary>
    Public Function dispense_recoverHerbStk(ByVal pdrvDispDetail As DataRowView) As String
        Dim sQty As String

        If pdrvDispDetail("dispenseDtl_dispense_qty").ToString = "0" Then
            sQty = CStr(pdrvDispDetail("dispenseDtl_pres_qty"))
        Else
            sQty = CStr(pdrvDispDetail("dispenseDtl_dispense_qty"))
        End If

        SQL = "UPDATE current_stock SET "
        SQL &= " currentStk_herb_stk = round(currentStk_herb_stk + " & sQty & ", 1)"
        SQL &= " WHERE herb_id = '" & pdrvDispDetail("herb_id") & "' AND "
        SQL &= " location_id = " & sDispLocationID & " "
        Return SQL
    End Function

    ''' <summary>
    ''' Sets the registration's status. piStatus is an Integer, so it always renders as a bare
    ''' number.
    ''' </summary>
    Public Function dispense_updateRegStatus(ByVal psRegID As String, ByVal piStatus As Integer, ByVal psStaff As String) As String

        SQL = "UPDATE registration SET "
        SQL &= " regStatus_id = " & piStatus & ", "
        SQL &= " update_by = '" & psStaff & "', update_dt = NOW() "
        SQL &= " WHERE reg_id = '" & psRegID & "'"


        Return SQL
    End Function

    ''' <summary>
    ''' Puts the registration back to status 7, matching dispense_resetDispenseList.
    ''' </summary>
    Public Function dispense_resetRegStatus(ByVal psRegID As String, ByVal psStaff As String) As String

        SQL = "UPDATE registration SET "
        SQL &= " regStatus_id = 7, "
        SQL &= " update_by = '" & psStaff & "', update_dt = NOW() "
        SQL &= " WHERE reg_id = '" & psRegID & "'"


        Return SQL
    End Function

    ''' <summary>
    ''' A barcode array with exactly one element is treated as a plain code. In that case the text
    ''' fields are written as empty strings, and weight and ratio as 0. Otherwise pdtBarcode maps
    ''' each field name (dynBar_name) to its position (dynBar_val) in the array, always taking the
    ''' first matching row. For example, if batch_no has dynBar_val 2, the batch is element 2.
    ''' </summary>
    Public Function dispense_insertDipsHist(ByVal psPatID As String, ByVal psRegID As String, ByVal psDispID As String, ByVal psDispNo As String, ByVal psHerbID As String, ByVal pBarCode As String, ByVal pArryBarCodeInfo As ArrayList, ByVal psStaff As String, ByVal pdtBarcode As DataTable) As String
        Dim provider As CultureInfo = CultureInfo.InvariantCulture
        Dim dtmExpiryDt As Date
        SQL = "INSERT INTO dispense_history (pat_id, reg_id, dispense_id, dispense_no,"
        SQL &= " dispHist_barCode, herb_id, dispHist_batch_no, dispHist_expiry_dt,"
        SQL &= " dispHist_weight, dispHist_ratio, dispHist_bottle_id, dispHist_country, dispHist_version,"
        SQL &= " dispHist_dispense_dt, location_id, update_by, update_dt, create_by, create_dt)"
        SQL &= " VALUES "
        SQL &= " ( "
        SQL &= "'" & SqlText(psPatID) & "', "
        SQL &= "'" & SqlText(psRegID) & "', "
        SQL &= "'" & SqlText(psDispID) & "', "
        ' psDispNo goes in unquoted and must be numeric text.
        SQL &= psDispNo & ", "
        If pArryBarCodeInfo.Count = 1 Then
            SQL &= "'" & SqlText(pBarCode) & "', "
            SQL &= "'" & SqlText(psHerbID) & "', "
            SQL &= "'" & "" & "', "
            SQL &= "'" & "" & "', "
            SQL &= "0, "
            SQL &= "0, "
            SQL &= "'" & "" & "', "
            SQL &= "'" & "" & "', "
            SQL &= "'" & "" & "', "
        Else
            SQL &= "'" & SqlText(pBarCode) & "', "
            SQL &= "'" & SqlText(psHerbID) & "', "
            SQL &= "'" & SqlText(pArryBarCodeInfo(pdtBarcode.Select("dynBar_name = 'batch_no'")(0).Item("dynBar_val"))) & "', "

            ' The expiry is parsed with the pattern stored under expiry_date_format, using the
            ' invariant culture. Text that does not fit the pattern makes ParseExact throw, so no
            ' statement is built.
            dtmExpiryDt = Date.ParseExact(pArryBarCodeInfo(pdtBarcode.Select("dynBar_name = 'expiry_date'")(0).Item("dynBar_val")), pdtBarcode.Select("dynBar_name = 'expiry_date_format'")(0).Item("dynBar_val"), provider)

            SQL &= "'" & dtmExpiryDt.ToString("yyyyMMdd") & "', "

            ' An empty weight or ratio element becomes "0". It is still written as a quoted value.
            SQL &= "'" & SqlText(If(pArryBarCodeInfo(pdtBarcode.Select("dynBar_name = 'weight'")(0).Item("dynBar_val")).ToString = "", "0", pArryBarCodeInfo(pdtBarcode.Select("dynBar_name = 'weight'")(0).Item("dynBar_val")).ToString)) & "', "
            SQL &= "'" & SqlText(If(pArryBarCodeInfo(pdtBarcode.Select("dynBar_name = 'ratio'")(0).Item("dynBar_val")).ToString = "", "0", pArryBarCodeInfo(pdtBarcode.Select("dynBar_name = 'ratio'")(0).Item("dynBar_val")).ToString)) & "', "

            SQL &= "'" & SqlText(pArryBarCodeInfo(pdtBarcode.Select("dynBar_name = 'bottle_id'")(0).Item("dynBar_val")).ToString) & "', "
            SQL &= "'" & SqlText(pArryBarCodeInfo(pdtBarcode.Select("dynBar_name = 'country'")(0).Item("dynBar_val")).ToString) & "', "
            SQL &= "'" & SqlText(pArryBarCodeInfo(pdtBarcode.Select("dynBar_name = 'version'")(0).Item("dynBar_val")).ToString) & "', "
        End If
        SQL &= "NOW(), "
        ' The location comes from sLocationID, not the sDispLocationID used by the stock methods.
        SQL &= "'" & sLocationID & "', "
        SQL &= "'" & SqlText(psStaff) & "', "
        SQL &= "NOW(), "
        SQL &= "'" & SqlText(psStaff) & "', "
        SQL &= "NOW()"
        SQL &= " ) "

        Return SQL
    End Function

    ''' <summary>
    ''' Sets an arbitrary column named by psColName. When pbString is False, every apostrophe built
    ''' so far is removed, including any inside psVal. For example, column qty with value 5 gives
    ''' "qty = 5,". update_by and the WHERE clause are appended after the Replace, so they keep
    ''' their quotes.
    ''' </summary>
    Public Function dispense_updateDispDB(ByVal psColName As String, ByVal psVal As String, ByVal pbString As Boolean, ByVal psRegID As String, ByVal psStaff As String) As String
        SQL = "UPDATE dispense SET "
        SQL &= psColName & " = '" & psVal & "', "
        If pbString = False Then SQL = SQL.Replace("'", "")
        SQL &= " update_by = '" & psStaff & "',"
        SQL &= " update_dt = NOW() "
        SQL &= " WHERE reg_id = '" & psRegID & "'"
        Return SQL
    End Function

#End Region

#Region "Prescription"
    ''' <summary>
    ''' Patient names are stored encrypted and decrypted with psEncryptKey. For English the
    ''' "Chinese" name reads the tc column. Each name falls back to the other language when its own
    ''' decrypts to an empty string; a NULL result does not fall back.
    ''' </summary>
    Public Function getMedicine_readList(ByVal psEncryptKey As String, ByVal pbShowComplete As Boolean, ByVal pbShowToday As Boolean) As String
        SQL = "SELECT DISTINCT "
        SQL &= "c.consult_id, "
        SQL &= "c.reg_id, "
        SQL &= "c.pat_id, "
        SQL &= "c.consult_cmp_name, "
        SQL &= "IF(CONVERT(AES_DECRYPT(p.pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ", '" & psEncryptKey & "'), CHAR) = '', CONVERT(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), CHAR), CONVERT(AES_DECRYPT(p.pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ", '" & psEncryptKey & "'), CHAR)) AS pat_chi_name, "
        SQL &= "IF(CONVERT(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), CHAR) = '', CONVERT(AES_DECRYPT(p.pat_name_" & IIf(msLang.Equals("en"), "tc", msLang) & ", '" & psEncryptKey & "'), CHAR), CONVERT(AES_DECRYPT(p.pat_name_en, '" & psEncryptKey & "'), CHAR)) AS pat_eng_name, "
        SQL &= "r.regStatus_id, "
        SQL &= "rs.regStatus_name_" & msLang & " AS regStatus_name "
        SQL &= "FROM "
        ' Both sides use the same format, so the date test keeps only registrations whose start
        ' time falls on the current day.
        SQL &= "(SELECT * FROM registration" & IIf(pbShowToday, " WHERE Date_Format(reg_start_time, '%y/%M/%d') = Date_Format(Now(), '%y/%M/%d')", "") & ") AS r "
        SQL &= "LEFT JOIN dispense AS d ON r.reg_id = d.reg_id "
        SQL &= "LEFT JOIN consultation AS c ON r.reg_id = c.reg_id "
        SQL &= "LEFT JOIN patient AS p ON r.pat_id = p.pat_id "
        SQL &= "LEFT JOIN reg_status AS rs ON r.regStatus_id = rs.regStatus_id "
        ' Because the WHERE clause tests d.regStatus_id, registrations with no dispense row are
        ' dropped despite the LEFT JOIN. DISTINCT collapses the duplicates that come from several
        ' dispense rows per registration.
        If Not pbShowComplete Then
            SQL &= " WHERE r.regStatus_id IN (9,10,11,12,13) AND d.regStatus_id IN (9,10,11,12,13) "
        Else
            SQL &= " WHERE r.regStatus_id IN (11,12,13) AND d.regStatus_id IN (9,11,12,13) "
        End If
        SQL &= " ORDER BY rs.regStatus_order, r.reg_disp_order, r.reg_id"
        Return SQL
    End Function

    Public Function readGetMedDispList(ByVal psRegId As String)
        SQL = "SELECT "
        SQL &= "d.dispense_id, "
        SQL &= "d.dispense_no, "
        SQL &= "d.regStatus_id, "
        ' Builds a combined id of the form "id-no". For example, dispense_id D1 with number 2
        ' gives "D1-2".
        SQL &= "CONVERT(CONCAT(d.dispense_id, '-', d.dispense_no), CHAR) AS dispense_id_long, "
        SQL &= "rs.regStatus_name_" & msLang & " AS regStatus_name "
        SQL &= "FROM "
        SQL &= "dispense AS d "
        SQL &= "LEFT JOIN reg_status AS rs ON d.regStatus_id = rs.regStatus_id "
        SQL &= "WHERE d.reg_id = '" & psRegId & "'"
        Return SQL
    End Function
#End Region

#Region "Purchase Order"
    ''' <summary>
    ''' Lists every purchase order, newest first, with all three language columns. The LEFT JOIN
    ''' keeps orders whose status has no matching row.
    ''' </summary>
    Public Function fetchPO() As String

        SQL = "SELECT "
        SQL &= "po_id, po_staff_id, "
        SQL &= "po_staff_name_tc AS po_staff_name_tc, "
        SQL &= "po_staff_name_sc AS po_staff_name_sc, "
        SQL &= "po_staff_name_en AS po_staff_name_en, "
        SQL &= "po_dt, "
        SQL &= "po_confirm_staff_tc AS po_confirm_staff_tc, "
        SQL &= "po_confirm_staff_sc AS po_confirm_staff_sc, "
        SQL &= "po_confirm_staff_en AS po_confirm_staff_en, "
        SQL &= "po_confirm_dt, "
        SQL &= "po.invStatus_id, "
        SQL &= "inv.invStatus_name_tc AS invStatus_name_tc, "
        SQL &= "inv.invStatus_name_sc AS invStatus_name_sc, "
        SQL &= "inv.invStatus_name_en AS invStatus_name_en, "
        SQL &= "po_progress_status, "
        SQL &= "po_remark, "
        SQL &= "po_total_cost, "
        SQL &= "location_id "
        SQL &= "FROM purchase_order AS po LEFT JOIN inventory_status AS inv ON po.invStatus_id = inv.invStatus_id "
        SQL &= "ORDER BY po_dt DESC, po_confirm_dt DESC, po_id"

        Return SQL
    End Function

    Public Function fetchPODtl(ByVal psPOID As String) As String
        SQL = "SELECT "
        SQL &= "poDtl_id, "
        SQL &= "po_id, "
        SQL &= "herb_id, "
        SQL &= "poDtl_herb_name_tc AS poDtl_herb_name_tc, "
        SQL &= "poDtl_herb_name_sc AS poDtl_herb_name_sc, "
        SQL &= "poDtl_herb_name_en_lt AS poDtl_herb_name_en_lt, "
        SQL &= "poDtl_herb_name_en_py AS poDtl_herb_name_en_py, "
        SQL &= "poDtl_herb_brand_tc AS poDtl_herb_brand_tc, "
        SQL &= "poDtl_herb_brand_sc AS poDtl_herb_brand_sc, "
        SQL &= "poDtl_herb_brand_en AS poDtl_herb_brand_en, "
        SQL &= "poDtl_herb_qty, "
        SQL &= "poDtl_herb_unit_tc AS poDtl_herb_unit_tc, "
        SQL &= "poDtl_herb_unit_sc AS poDtl_herb_unit_sc, "
        SQL &= "poDtl_herb_unit_en AS poDtl_herb_unit_en, "
        SQL &= "poDtl_confirm_qty, "
        SQL &= "poDtl_confirm_unit_tc AS poDtl_confirm_unit_tc, "
        SQL &= "poDtl_confirm_unit_sc AS poDtl_confirm_unit_sc, "
        SQL &= "poDtl_confirm_unit_en AS poDtl_confirm_unit_en, "
        SQL &= "poDtl_cost, "
        ' The sub-cost is the confirmed quantity times the unit cost, so 4 × 2.5 gives 10. A NULL
        ' confirmed quantity gives NULL.
        SQL &= "(poDtl_confirm_qty * poDtl_cost) AS poDtl_sub_cost, "
        SQL &= "poDtl_current_stk, "
        SQL &= "poDtl_suggest_stk "
        SQL &= "FROM purchase_order_detail "
        ' An empty psPOID omits the filter and returns every detail row. The trailing space keeps
        ' ORDER BY separate.
        SQL &= IIf(psPOID = "", "", "WHERE po_id = '" & psPOID & "' ")
        SQL &= "ORDER BY herb_id"
        Return SQL
    End Function
#End Region


End Class
