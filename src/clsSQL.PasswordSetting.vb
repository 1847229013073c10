Partial Public Class clsSQL

#Region "define General setting & password setting "
    ''' <summary>
    ''' Builds one UPDATE that writes the eight password-policy values from pdr into every
    ''' general_setting row the LIKE pattern matches. It also stamps the location, the staff name
    ''' and the current time. Each value is trimmed and has its single quotes doubled, so O'x
    ''' becomes 'O''x'. Even numeric settings such as set_len are written as quoted text.
    ''' </summary>
    Public Function PwdSetting(ByVal pdr As DataRow, ByVal sStaff As String) As String
        With pdr
            SQL = " UPDATE general_setting SET "
            SQL &= "sUpper = '" & Replace(pdr.Item("set_upper").ToString.Trim, "'", "''") & "', "
            SQL &= "sLower = '" & Replace(pdr.Item("set_lower").ToString.Trim, "'", "''") & "', "
            SQL &= "sNum = '" & Replace(pdr.Item("set_num").ToString.Trim, "'", "''") & "', "
            SQL &= "sSpecial = '" & Replace(pdr.Item("set_special").ToString.Trim, "'", "''") & "', "
            SQL &= "sLen = '" & Replace(pdr.Item("set_len").ToString.Trim, "'", "''") & "', "
            SQL &= "sLenVal = '" & Replace(pdr.Item("set_Len_Val").ToString.Trim, "'", "''") & "', "
            SQL &= "sPwdAge = '" & Replace(pdr.Item("set_PwdAge").ToString.Trim, "'", "''") & "', "
            SQL &= "sPwdAgeVal = '" & Replace(pdr.Item("set_PwdAge_val").ToString.Trim, "'", "''") & "', "
            SQL &= "location_id = '" & Replace(sLocationID, "'", "''") & "', "
            SQL &= "update_by = '" & Replace(sStaff, "'", "''") & "', "
            SQL &= "update_dt = NOW() "
            ' In LIKE the underscore matches any single character, so this pattern selects names
            ' containing 'set' followed by at least one more character, such as set_upper.
            ' fetchpwdSetting reads rows back with the same pattern.
            SQL &= "WHERE genSet_name LIKE '%set_%'"
        End With
        Return SQL
    End Function

    Public Function fetchpwdSetting() As String
        SQL = "SELECT * FROM general_setting WHERE genSet_name LIKE '%set_%'"
        Return SQL
    End Function

    ''' <summary>
    ''' Changes genSet_val of the one setting whose name is exactly pwGenSetName. If Sstaff is
    ''' omitted, update_by is set to an empty string.
    ''' </summary>
    Function updatepwdSet(ByVal pwGenSetName As String, ByVal pwGenSetVal As String, Optional ByVal Sstaff As String = "") As String

        SQL = "UPDATE general_setting SET "
        SQL &= " genSet_val = '" & Replace(pwGenSetVal, "'", "''") & "',update_by =  '" & Replace(Sstaff, "'", "''") & "',update_dt = NOW() "
        SQL &= " WHERE genSet_name = '" & Replace(pwGenSetName, "'", "''") & "'"
        Return SQL
    End Function

#End Region

End Class
