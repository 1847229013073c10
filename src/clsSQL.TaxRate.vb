Partial Public Class clsSQL
#Region "Tax"

    ''' <summary>
    ''' The setting name is trimmed and has its quotes doubled. create_by and update_by are copied
    ''' from the row as-is, and both timestamps use NOW().
    ''' </summary>
    Public Function insertTaxRate(ByVal pdr As DataRow) As String
        SQL = "INSERT INTO general_setting "
        SQL += " (genSet_name, genSet_val, create_by, create_dt, update_by, update_dt) "
        SQL += " VALUES ("
        SQL += "'" & pdr("genSet_name").ToString().Trim.Replace("'", "''")
        SQL += "', '" & pdr("genSet_val").ToString().Replace("'", "''")
        SQL += "', '" & pdr("create_by")
        SQL += "', NOW(), "
        SQL += "'" & pdr("update_by")
        SQL += "', NOW())"
        Return SQL
    End Function

    ''' <summary>
    ''' Finds the setting by its trimmed name, the same form insertTaxRate stores, and then replaces
    ''' its value and update audit fields.
    ''' </summary>
    Public Function updateTaxRate(ByVal pdr As DataRow) As String
        SQL = "UPDATE general_setting SET "
        SQL += "genSet_val='" & pdr("genSet_val").ToString().Replace("'", "''") & "', "
        SQL += "update_by = '" & pdr("update_by") & "', "
        SQL += "update_dt = NOW() "
        SQL += "WHERE (genSet_name='" & pdr("genSet_name").ToString().Trim.Replace("'", "''") & "')"
        Return SQL
    End Function

    ''' <summary>
    ''' In LIKE, the underscore matches any single character, so 'tax_%' matches names of four or
    ''' more characters that begin with "tax".
    ''' </summary>
    Public Function fetchTaxSetting(Optional ByVal pbLog As Boolean = False) As String
        SQL = "SELECT * FROM general_setting WHERE genSet_name like 'tax_%'"
        Return SQL
    End Function
#End Region
End Class
