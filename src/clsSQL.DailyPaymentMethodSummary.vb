Partial Public Class clsSQL

#Region "report"

    ''' <summary>
    ''' Returns one SELECT that totals payments per method for a single registration day. The msLang
    ''' suffix picks which language's method column is read and grouped.
    ''' </summary>
    Public Function report_fetchDailyPaymentMethodSummary(ByVal psCMPCode As String, ByVal psLocationID As String, ByVal pbShowVoid As Boolean, ByVal psDate As String, ByVal psEncryptKey As String, Optional ByVal psPayMethod As String = "") As String

        ' psDate is converted implicitly, so text that cannot be read as a date throws here,
        ' before any SQL is built.
        Dim ldDate As Date = psDate
        ' A voided payment adds 0 instead of being dropped, so with pbShowVoid True a method whose
        ' only payment is void still appears with total 0. For example, a void 100 and a valid 50
        ' sum to 50.
        SQL = "SELECT pay_method_" & msLang & " AS pay_method_name, SUM(if(p.pay_void_status = 1, 0, pay_prc_amt)) AS pay_method_amt"

        SQL += " FROM payment p"
        SQL += " LEFT JOIN registration r ON p.reg_id = r.reg_id"

        SQL += " WHERE "
        SQL += " YEAR(r.reg_start_time) = '" & ldDate.Year & "'"
        SQL += " AND MONTH(r.reg_start_time) = '" & ldDate.Month & "'"
        SQL += " AND DAY(r.reg_start_time) = '" & ldDate.Day & "'"

        ' "0" stands for every location, so no location filter is added.
        If Not psLocationID = "0" Then
            SQL += " AND p.location_id = '" & Replace(Replace(psLocationID, "\", "\\"), "'", "''") & "'"
        End If

        If psCMPCode.Length > 0 Then
            SQL += " AND r.staff_id = '" & Replace(Replace(psCMPCode, "\", "\\"), "'", "''") & "'"
        End If

        If pbShowVoid = False Then
            SQL += " AND p.pay_void_status = 0"
        End If

        ' Either literal or an empty string leaves every method in the result.
        If psPayMethod <> "全部" And psPayMethod <> "All" And psPayMethod <> "" Then
            SQL += " AND p.pay_method_" & msLang & " = '" & Replace(Replace(psPayMethod, "\", "\\"), "'", "''") & "' "
        End If

        SQL += " GROUP BY pay_method_" & msLang & " "

        Return SQL

    End Function

#End Region

End Class
