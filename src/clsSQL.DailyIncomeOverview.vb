' Builds, but does not run, one MySQL query text that reports a single day's clinic income, split
' into morning, afternoon and night columns with one row per income item. The one method returns
' the text and also leaves it in the class's SQL field. A caller runs it elsewhere and reads rows
' of item_name, amt_am, amt_pm and amt_night. Two branches give the same row layout: piScheUsed =
' 1 places each registration in a period using the times in the location's latest schedule row,
' and any other value uses fixed cut-offs at 14:30 and 19:00. Every part shares the same day
' filter, optional location filter and optional void filter. msLang picks the row labels and also
' names the payDtl_name_ column used for free-form items.
Imports System.Data.SqlClient
Imports System.Globalization

Partial Public Class clsSQL

    ''' <summary>
    ''' Returns the full query text for one day. psDateFilter must be written the way MySQL's
    ''' '%Y/%m/%d' format prints a date, such as 2015/04/11, because every part compares against
    ''' that exact string. pbShowVoid = False adds a pay_void_status = false test to most parts.
    ''' piScheUsed chooses the branch. psLocationId = "0" means no location filter. Nothing is
    ''' executed here, and the same text remains in the SQL field after the method returns.
    ''' </summary>
    Public Function fetch_dailyIncomeOverview(ByVal psDateFilter As String, ByVal pbShowVoid As Boolean, ByVal piScheUsed As Integer, ByVal psLocationId As String) As String
        'Created
        '   2014-09-05
        'Modified
        '   2014-10-29      17:55
        '   2014-12-10      15:09       Add item sale
        '   2015-01-09      11:41       change psLocation to string

        'newly created
        '2015-02-13

        'as time is almost a must and also in schedule section
        '2015-02-27

        '2015-03-07
        '20-03-2015                 Fixed backdated schedule for voucher

        'valur "0" = all location id/not selected
        'retrieve daily income overview as filter by the para
        'if psLocationId = 0 mean all location
        'to help retrieve all the record
        '2015-04-11

        If psDateFilter IsNot Nothing Then
            ' Each backslash is doubled and each single quote is doubled so the value can sit
            ' inside the single-quoted literal that every part compares against. For example, a\'b
            ' becomes a\\''b. The two replacements touch different characters, so neither one
            ' undoes the other. A Nothing value skips both replacements.
            psDateFilter = psDateFilter.Replace("\", "\\").Replace("'", "''")
        End If
        ' Any value other than the exact text "0" is parsed as a whole number and written back in
        ' invariant form, so " 12 " or "012" becomes "12". Only digits, with an optional sign,
        ' reach the query. A value such as "00" is rewritten to "0" here, so every later check
        ' treats it as all locations. Text that is not an integer throws FormatException, a value
        ' beyond the Long range throws OverflowException, and Nothing reaches Long.Parse and
        ' throws ArgumentNullException. All of these happen before any SQL is built.
        If Not psLocationId = "0" Then
            psLocationId = Long.Parse(psLocationId, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        End If

        ' piScheUsed = 1 selects the branch that places each registration in a period using its
        ' location's schedule row. Any other value, including 0 or 2, falls to the fixed-time
        ' branch after Else. Both branches produce the same four columns and the same labels, so a
        ' caller can read either result the same way.
        If piScheUsed = 1 Then
            ' This extra join condition is reused by every part of this branch. For each
            ' registration's location it keeps only the schedule row with the highest schedule_id
            ' whose creation date is on or before today. Dates are compared as zero-padded
            ' yyyy/mm/dd text, which sorts the same way as the dates themselves. The choice
            ' depends on today's date, not on psDateFilter, so the same period times apply to
            ' whichever day is reported.
            Dim sLatestSchedule As String = " and s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = s.location_id and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d'))"

            ' Only this first label uses plain assignment, which discards any text left in SQL by
            ' an earlier call; every later piece appends. The match is on the exact codes tc, sc
            ' and en, and there is no Case Else. Any other code writes neither a label nor the
            ' SELECT keyword.
            Select Case msLang
                Case "tc"
                    SQL = "SELECT '應診人數' as item_name,"
                Case "sc"
                    SQL = "SELECT '应诊人数' as item_name,"
                Case "en"
                    SQL = "SELECT 'No. of Patient' as item_name,"
            End Select

            ' A registration counts as morning when its start time, as zero-padded HH:MM text,
            ' sorts before the schedule's morning end and the morning duty flag is 1. There is no
            ' lower bound, so a 07:00 start counts as morning. With a morning end of 13:00, a
            ' 12:59 start counts and a 13:00 start does not. COALESCE turns the NULL that SUM
            ' gives over no rows into 0.
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i') and s.schedule_am_duty = 1, 1, 0)), 0) as amt_am,"
            ' The afternoon uses a half-open range: the start is included and the end is excluded.
            ' With 14:00 to 18:00, a 14:00 start counts and an 18:00 start does not. A start
            ' between the morning end and the afternoon start falls in no column. So does any
            ' start in a period whose duty flag is not 1.
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time, '%H:%i') and s.schedule_pm_duty = 1, 1, 0)), 0) as amt_pm,"
            ' Night is the only range closed at both ends. With 19:00 to 22:00, both 19:00 and
            ' 22:00 count. A registration is counted in more than one column only if the
            ' schedule's period ranges overlap.
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time, '%H:%i') and s.schedule_night_duty = 1, 1, 0)), 0) as amt_night"
            '--------------------

            SQL &= " FROM"
            ' Schedule is joined on location and narrowed to that location's latest schedule row.
            SQL &= " ((payment p LEFT JOIN registration r ON p.reg_id = r.reg_id) LEFT JOIN schedule s on r.location_id = s.location_id" & sLatestSchedule & ")"
            ' This first part joins payment to registration only. The figure is therefore a count
            ' of payment rows whose registration started on the day, not of distinct patients. Two
            ' payments on one registration count twice.
            SQL &= " WHERE "

            '2015-04-11
            If Not psLocationId = "0" Then
                ' With a location chosen, the payment's location must match, and the joined
                ' schedule must be that location's latest row. Because this test sits in WHERE,
                ' rows whose registration has no schedule row are dropped. With "0" there is no
                ' such test: those rows stay but add to no column, because each duty test compares
                ' against NULL. The trailing "and" joins onto the date test below.
                SQL &= " p.location_id = " & psLocationId & " and " & _
                        "s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d')) and"
            End If

            ' Keeps rows whose registration started on the requested day, compared as yyyy/mm/dd
            ' text. A payment with no registration gives NULL here and is dropped, so the left
            ' joins behave like inner joins on that side. This part has no void test, so
            ' pbShowVoid does not change the patient count.
            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            ' Every part is joined by UNION, not UNION ALL, so two result rows that are identical
            ' in all four columns merge into one. No ORDER BY follows, so the database decides the
            ' row order.
            SQL &= " UNION"

            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '預繳' as item_name,"
                Case "sc"
                    SQL &= " SELECT '预缴' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Prepaid' as item_name,"
            End Select

            '============================================
            '               PREPAID Part I
            '============================================

            'Prepaid Amount(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i') and s.schedule_am_duty = 1, pd.payDtl_prepaid_amt, 0)), 0) as amt_am,"

            'Prepaid Amount(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time, '%H:%i') and s.schedule_pm_duty = 1, pd.payDtl_prepaid_amt, 0)), 0) as amt_pm,"

            'Prepaid Amount(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time, '%H:%i') and s.schedule_night_duty = 1, pd.payDtl_prepaid_amt, 0)), 0) as amt_night"

            SQL &= " FROM"
            ' From here on, each part starts from payment_detail and walks to payment,
            ' registration and schedule. One payment with several detail lines therefore
            ' contributes each line separately to the sums. The prepaid row adds
            ' payDtl_prepaid_amt from every detail line, whatever its type or class.
            SQL &= " (((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) LEFT JOIN schedule s on r.location_id = s.location_id" & sLatestSchedule & ")"
            SQL &= " WHERE "

            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " and " & _
                        "s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d')) and"
            End If

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            ' With pbShowVoid False, lines belonging to void payments are left out. With True,
            ' they are summed alongside the rest. The same applies in each later part that repeats
            ' this test.
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"

            '============================================
            '               PREPAID Part I
            '============================================

            '============================================
            '               FIXED
            ' Consult. Fee
            '============================================
            Select Case msLang
                Case "tc"
                    ' Each fixed row labels a sum of detail lines whose payDtl_type equals the
                    ' fixed type text used in the sums below. That text is the same for every
                    ' language; only the label changes with msLang.
                    SQL &= " SELECT '診金' as item_name,"
                Case "sc"
                    SQL &= " SELECT '诊金' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Consult. Fee' as item_name,"
            End Select

            '------------------------

            'Total Consult Fee(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i') and s.schedule_am_duty = 1 and pd.payDtl_type = '診金' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_am,"

            'Total Consult Fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time, '%H:%i') and s.schedule_pm_duty = 1 and pd.payDtl_type = '診金' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_pm,"

            'Total Consult Fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time, '%H:%i') and s.schedule_night_duty = 1 and pd.payDtl_type = '診金' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_night"

            SQL &= " FROM"
            ' Consult. Fee keeps only lines whose class is 'PAYMENT' and whose type is the consult
            ' type, each summed into its period. The type test sits inside SUM, not in WHERE, and
            ' the query has no GROUP BY. The aggregate therefore still returns one row of zeros on
            ' a day with no such lines, so this label always appears.
            SQL &= " (((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) LEFT JOIN schedule s on r.location_id = s.location_id" & sLatestSchedule & ")"
            SQL &= " WHERE "

            If Not psLocationId = "0" Then
                SQL &= "p.location_id = " & psLocationId & " and " & _
                        "s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d')) and"
            End If


            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            ' Void payments are filtered the same way as in the prepaid part. The payment-row
            ' count above is the only part of this branch without this test.
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"

            '============================================
            '               FIXED Consult. Fee
            '============================================

            '============================================
            '               FIXED
            ' PRES. FEE
            '============================================

            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '藥費' as item_name,"
                Case "sc"
                    SQL &= " SELECT '药费' as item_name,"
                Case "en"
                    ' Pres. Fee follows the same pattern as the consult fee, with its own type
                    ' text. Only lines of class 'PAYMENT' are summed, and a day with none still
                    ' yields a row of zeros.
                    SQL &= " SELECT 'Pres. Fee' as item_name,"
            End Select

            'Total Pres Fee(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i') and s.schedule_am_duty = 1 and pd.payDtl_type = '藥費' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_am,"

            'Total Pres Fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time, '%H:%i') and s.schedule_pm_duty = 1 and pd.payDtl_type = '藥費' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_pm,"

            'Total Pres Fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time, '%H:%i') and s.schedule_night_duty = 1 and pd.payDtl_type = '藥費' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_night"

            SQL &= " FROM"
            SQL &= " (((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) LEFT JOIN schedule s on r.location_id = s.location_id" & sLatestSchedule & ")"
            SQL &= " WHERE "

            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " and " & _
                        "s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d')) and"
            End If

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"

            '============================================
            '               FIXED PRES. FEE
            '============================================

            '============================================
            '               FIXED
            ' ACUPUNCTURE
            '============================================


            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '針灸' as item_name,"
                Case "sc"
                    SQL &= " SELECT '针灸' as item_name,"
                Case "en"
                    ' Acupuncture repeats the fixed-row pattern with its own type text. Changing
                    ' the period rules means editing the same three expressions in every part of
                    ' this branch, because each part spells them out separately.
                    SQL &= " SELECT 'Acupuncture' as item_name,"
            End Select

            'Total Accu Fee(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i') and s.schedule_am_duty = 1 and pd.payDtl_type = '針灸' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_am,"

            'Total Accu Fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time, '%H:%i') and s.schedule_pm_duty = 1 and pd.payDtl_type = '針灸' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_pm,"

            'Total Accu Fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time, '%H:%i') and s.schedule_night_duty = 1 and pd.payDtl_type = '針灸' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_night"

            SQL &= " FROM"
            SQL &= " (((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) LEFT JOIN schedule s on r.location_id = s.location_id" & sLatestSchedule & ")"
            SQL &= " WHERE "

            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " and " & _
                        "s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d')) and "
            End If

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"

            '============================================
            '               FIXED ACCU FEE
            '============================================

            '============================================
            '               FIXED
            ' TUI NA
            '============================================

            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '推拿' as item_name,"
                Case "sc"
                    SQL &= " SELECT '推拿' as item_name,"
                Case "en"
                    ' The two Chinese labels for this row are the same text; only the English
                    ' label differs from them.
                    SQL &= " SELECT 'Massage' as item_name,"
            End Select

            'Total TUI NA Fee(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i') and s.schedule_am_duty = 1 and pd.payDtl_type = '推拿' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_am,"

            'Total TUI NA Fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time, '%H:%i') and s.schedule_pm_duty = 1 and pd.payDtl_type = '推拿' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_pm,"

            'Total TUI NA Fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time, '%H:%i') and s.schedule_night_duty = 1 and pd.payDtl_type = '推拿' AND pd.payDtl_class = 'PAYMENT', pd.payDtl_subTotal, 0)), 0) as amt_night"

            SQL &= " FROM"
            ' The massage part uses the same join chain and latest-schedule condition as every
            ' other part of this branch.
            SQL &= " (((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) LEFT JOIN schedule s on r.location_id = s.location_id" & sLatestSchedule & ")"
            SQL &= " WHERE "

            If Not psLocationId = "0" Then
                SQL &= "p.location_id = " & psLocationId & " and " & _
                        "s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d')) and"
            End If

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"

            '============================================
            '               FIXED TUI NA FEE
            '============================================

            '============================================
            '               NOT FIXED
            ' paymentDetail like "套票"
            '============================================

            SQL &= " SELECT pd.payDtl_name_" & msLang & " as item_name,"

            'Not Consult Pres Acc TuiNa Fee(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i') and s.schedule_am_duty = 1 and pd.payDtl_type = '套票' , pd.payDtl_subTotal, 0)), 0) as amt_am,"

            'Not Consult Pres Acc TuiNa Fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time, '%H:%i') and s.schedule_pm_duty = 1 and pd.payDtl_type = '套票', pd.payDtl_subTotal, 0)), 0) as amt_pm,"

            'Not Consult Pres Acc TuiNa Fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time, '%H:%i') and s.schedule_night_duty = 1 and pd.payDtl_type = '套票', pd.payDtl_subTotal, 0)), 0) as amt_night"

            ' Unlike the fixed rows, this label comes from the detail line itself. msLang is
            ' appended to payDtl_name_, so it must also be a valid column suffix, such as
            ' payDtl_name_en.
            SQL &= " FROM"
            SQL &= " (((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) LEFT JOIN schedule s on r.location_id = s.location_id" & sLatestSchedule & ")"
            SQL &= " WHERE "

            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " and " & _
                        "s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d')) and"
            End If

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            ' The '套票' type is also required in WHERE, and this part has no payDtl_class test, so
            ' lines of any class with that type are summed.
            SQL &= " and pd.payDtl_type = '套票'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            ' This produces one row per distinct name in the current language. Because of GROUP
            ' BY, a day with no such lines gives no row at all, whereas the fixed rows still give
            ' a row of zeros. Lines sharing a name are added together: two morning lines of 200
            ' and 300 give one row with amt_am 500.
            SQL &= " GROUP BY pd.payDtl_name_" & msLang
            SQL &= " UNION"

            ' This catch-all covers PAYMENT lines whose type is none of the five listed, again
            ' giving one row per name and no row when nothing matches.
            SQL &= " SELECT pd.payDtl_name_" & msLang & " as item_name,"

            'Total of some not fixed item(*IMPORTANT: Someone may add it into the 5 item above)(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i') and s.schedule_am_duty = 1 and pd.payDtl_class = 'PAYMENT' and pd.payDtl_type NOT IN ('診金', '藥費', '套票', '針灸', '推拿'), pd.payDtl_subTotal, 0)), 0) as amt_am,"

            'Total of some not fixed item(*IMPORTANT: Someone may add it into the 5 item above)(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time, '%H:%i') and s.schedule_pm_duty = 1 and pd.payDtl_class = 'PAYMENT' and pd.payDtl_type NOT IN ('診金', '藥費', '套票', '針灸', '推拿'), pd.payDtl_subTotal, 0)), 0) as amt_pm,"

            'Total of some not fixed item(*IMPORTANT: Someone may add it into the 5 item above)(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time, '%H:%i') and s.schedule_night_duty = 1 and pd.payDtl_class = 'PAYMENT' and pd.payDtl_type NOT IN ('診金', '藥費', '套票', '針灸', '推拿'),  pd.payDtl_subTotal, 0)), 0) as amt_night"


            SQL &= " FROM"
            SQL &= " (((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) LEFT JOIN schedule s on r.location_id = s.location_id" & sLatestSchedule & ")"
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " and " & _
                        "s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d')) and"
            End If

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            ' The NOT IN list must name every type that has its own row above. If a new type gets
            ' a fixed row but is not added here, its amounts appear in both rows. It also has to
            ' be added to the three sums of this part and to the same lists in the other branch.
            SQL &= " and pd.payDtl_class = 'PAYMENT' and pd.payDtl_type NOT IN ('診金', '藥費', '套票', '針灸', '推拿')"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            ' If a name appears both here and in the '套票' part with identical amounts in all three
            ' columns, UNION merges the two rows into one.
            SQL &= " GROUP BY pd.payDtl_name_" & msLang
            '*****************************************

            SQL &= " UNION"

            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '小計' as item_name,"
                Case "sc"
                    SQL &= " SELECT '小计' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Sub-total' as item_name,"
            End Select

            'SubTotal not include Disc and voucher
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i') and s.schedule_am_duty = 1 and pd.payDtl_class <> 'DISCOUNT' AND pd.payDtl_class <> 'Voucher', pd.payDtl_prepaid_amt + pd.payDtl_subTotal, 0)), 0) as amt_am,"
            ' Sub-total adds the prepaid amount and the line subtotal of every line whose class is
            ' neither 'DISCOUNT' nor 'Voucher', whatever its type. A PAYMENT line with prepaid 100
            ' and subtotal 300 adds 400, while a DISCOUNT line of -50 adds nothing here. If either
            ' column is NULL, the addition is NULL and SUM skips that line.
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time, '%H:%i') and s.schedule_pm_duty = 1 and pd.payDtl_class <> 'DISCOUNT' AND pd.payDtl_class <> 'Voucher', pd.payDtl_prepaid_amt + pd.payDtl_subTotal, 0)), 0) as amt_pm,"
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time, '%H:%i') and s.schedule_night_duty = 1 and pd.payDtl_class <> 'DISCOUNT' AND pd.payDtl_class <> 'Voucher', pd.payDtl_prepaid_amt + pd.payDtl_subTotal, 0)), 0) as amt_night"


            SQL &= " FROM"
            SQL &= " (((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) LEFT JOIN schedule s on r.location_id = s.location_id" & sLatestSchedule & ")"

            SQL &= " WHERE "

            If Not psLocationId = "0" Then
                SQL &= "p.location_id = " & psLocationId & " and " & _
                        "s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d')) and"
            End If

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"

            'discount

            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '優惠' as item_name,"
                Case "sc"
                    SQL &= " SELECT '优惠' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Discount' as item_name,"
            End Select
            ' Discount sums payDtl_subTotal of DISCOUNT lines as stored, so the sign shown is the
            ' stored sign. Nothing is negated here, unlike the voucher row.
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i') and s.schedule_am_duty = 1 and pd.payDtl_class = 'DISCOUNT', pd.payDtl_subTotal, 0)),0) as amt_am, "
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time, '%H:%i') and s.schedule_pm_duty = 1 and pd.payDtl_class = 'DISCOUNT', pd.payDtl_subTotal, 0)),0) as amt_pm, "
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time, '%H:%i') and date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time, '%H:%i') and s.schedule_night_duty = 1 and pd.payDtl_class = 'DISCOUNT', pd.payDtl_subTotal, 0)),0) as amt_night "
            SQL &= " FROM "
            SQL &= " (((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) LEFT JOIN schedule s on r.location_id = s.location_id" & sLatestSchedule & ") "
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " and " & _
                        "s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d')) and "
            End If

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"
            'voucher
            ' extra cons.fee  pres.fee   acc.fee   Tuina.fee don't include
            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '醫療券' as item_name,"
                Case "sc"
                    SQL &= " SELECT '医疗券' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Vouncher' as item_name,"
            End Select

            'Total voucher fee(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time, '%H:%i')"
            ' Vouchers come from the voucher table, not from payment_detail. Each row adds
            ' quantity times the amount each, negated, so 2 vouchers of 50 in the morning give
            ' -100.
            SQL &= " and s.schedule_am_duty = 1, pd.voucher_qty*pd.voucher_each_amt * -1 , 0)),0) as amt_am,"

            'Total voucher fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time, '%H:%i')"
            SQL &= " and date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time, '%H:%i')"
            SQL &= " and s.schedule_pm_duty = 1, pd.voucher_qty*pd.voucher_each_amt * -1, 0)),0) as amt_pm,"

            'Total voucher fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time, '%H:%i')"
            SQL &= " and date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time, '%H:%i')"
            SQL &= " and s.schedule_night_duty = 1, pd.voucher_qty*pd.voucher_each_amt * -1, 0)),0) as amt_night"

            ' The voucher table takes the alias pd so the period tests and filters can be written
            ' the same way as in the other parts. Only the summed columns differ.
            SQL &= " FROM (((voucher pd LEFT JOIN payment p ON pd.pay_id = p.pay_id)"
            ' Here the registration is reached through the payment's reg_id. The voucher part of
            ' the Total below uses the voucher's own reg_id instead.
            SQL &= " LEFT JOIN registration r ON p.reg_id = r.reg_id)"
            SQL &= " LEFT JOIN schedule s on r.location_id = s.location_id" & sLatestSchedule & ")"

            SQL &= " WHERE "

            If Not psLocationId = "0" Then
                ' The location test is wrapped in parentheses, and the latest-schedule test is
                ' appended separately. The resulting condition is the same as in the other parts.
                SQL &= " (p.location_id = " & psLocationId & ")"
                SQL &= " and s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d')) and "
            End If

            SQL &= "  date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"
            SQL &= " UNION"

            ' The Total row is an outer query over two derived tables. tempA holds the detail-line
            ' sums, and tempB holds voucher amounts not already recorded as detail lines; matching
            ' period columns are added together. The IF turns a NULL voucher sum into 0, so tempA
            ' am 500 and tempB am -100 give Total am 400, and a day without vouchers leaves tempA
            ' unchanged.
            SQL &= " SELECT "
            '*****Description item_name
            SQL &= " item_name,"

            '*****Detail of amt_am
            SQL &= " amt_am +IF (payDtl_subTotal_am IS NULL,0,payDtl_subTotal_am) AS amt_am,"

            '*****Detail of amt_pm
            SQL &= " amt_pm +IF (payDtl_subTotal_pm IS NULL,0,payDtl_subTotal_pm) AS amt_pm,"

            '*****Detail of amt_night
            SQL &= " amt_night +IF (payDtl_subTotal_night IS NULL,0,payDtl_subTotal_night) AS amt_night"

            SQL &= " FROM"
            ' tempA sums prepaid plus subtotal over every detail line of the day with no class
            ' test. DISCOUNT and 'Voucher' lines are therefore included here, while Sub-total
            ' leaves them out.
            SQL &= " (SELECT"

            'Description total
            Select Case msLang
                Case "tc"
                    SQL &= " '總計' AS item_name,"
                Case "sc"
                    SQL &= " '总计' AS item_name,"
                Case "en"
                    SQL &= " 'Total' AS item_name,"
            End Select

            'Total(Morning)
            SQL &= " COALESCE (sum(IF (date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time,'%H:%i')"
            SQL &= " AND s.schedule_am_duty = 1,pd.payDtl_prepaid_amt+pd.payDtl_subTotal,0)),0) AS amt_am,"

            'Total(Noon)
            SQL &= " COALESCE (sum(IF (date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time,'%H:%i')"
            SQL &= " AND date_format(r.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time,'%H:%i')"
            SQL &= " AND s.schedule_pm_duty = 1,pd.payDtl_prepaid_amt+pd.payDtl_subTotal,0)),0) AS amt_pm,"

            'Total(Night)
            SQL &= " COALESCE (sum(IF (date_format(r.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time,'%H:%i')"
            SQL &= " AND date_format(r.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time,'%H:%i')"
            SQL &= " AND s.schedule_night_duty = 1,pd.payDtl_prepaid_amt+pd.payDtl_subTotal,0)),0) AS amt_night"

            SQL &= " FROM"
            SQL &= " (((payment_detail pd"
            SQL &= " LEFT JOIN payment p ON pd.pay_id = p.pay_id)"
            SQL &= " LEFT JOIN registration r ON p.reg_id = r.reg_id)"
            SQL &= " LEFT JOIN schedule s ON r.location_id = s.location_id" & sLatestSchedule & ")"
            ' WHERE 1=1 lets every optional test below start with "and", whether or not the
            ' location test is added.
            SQL &= " WHERE 1=1"

            If Not psLocationId = "0" Then
                SQL &= " and (p.location_id = " & psLocationId & ")"
                SQL &= " and s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d'))"
            End If

            SQL &= " AND date_format( r.reg_start_time, '%Y/%m/%d' ) = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"
            ' tempA is an aggregate with no GROUP BY, so it always has exactly one row, even on a
            ' day without payments.
            SQL &= " ) AS tempA"
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

            SQL &= " INNER JOIN ("
            '********************************************
            SQL &= " SELECT"

            ' tempB is also a single-row aggregate, and voucher amounts are negated here too. The
            ' morning sum uses COALESCE with only one argument, so it can be NULL; the outer IF
            ' then turns that into 0.
            SQL &= " COALESCE (sum(IF (date_format(reg.reg_start_time, '%H:%i') < date_format(s.schedule_am_end_time,'%H:%i')"
            ' Inside each period, a void payment contributes 0 even when pbShowVoid is True, so
            ' void vouchers never reach the Total.
            SQL &= " AND s.schedule_am_duty = 1,IF (pay.pay_void_status = 1,0,- v.voucher_qty * voucher_each_amt),0))) AS payDtl_subTotal_am,"

            SQL &= " COALESCE (sum(IF (date_format(reg.reg_start_time, '%H:%i') >= date_format(s.schedule_pm_start_time,'%H:%i')"
            SQL &= " AND date_format(reg.reg_start_time, '%H:%i') < date_format(s.schedule_pm_end_time,'%H:%i')"
            SQL &= " AND s.schedule_pm_duty = 1,IF (pay.pay_void_status = 1,0,- v.voucher_qty * voucher_each_amt),0)),0) AS payDtl_subTotal_pm,"

            SQL &= " COALESCE (sum(IF (date_format(reg.reg_start_time, '%H:%i') >= date_format(s.schedule_night_start_time,'%H:%i')"
            SQL &= " AND date_format(reg.reg_start_time, '%H:%i') <= date_format(s.schedule_night_end_time,'%H:%i')					"
            SQL &= " AND s.schedule_night_duty = 1,IF (pay.pay_void_status = 1,0,- v.voucher_qty * voucher_each_amt),0)),0) AS payDtl_subTotal_night"
            SQL &= " FROM"
            SQL &= " voucher v"
            SQL &= " LEFT JOIN payment pay ON v.pay_id = pay.pay_id"
            ' The period and date tests use the registration named by the voucher's own reg_id,
            ' while the payment is found through v.pay_id.
            SQL &= " LEFT JOIN registration reg ON v.reg_id = reg.reg_id"
            SQL &= " LEFT JOIN schedule s ON reg.location_id = s.location_id" & sLatestSchedule
            SQL &= " WHERE"
            ' A voucher row is skipped when its payment already has a payment_detail line of class
            ' 'Voucher' on the same day. tempA already includes that line, so the same voucher is
            ' not added twice.
            SQL &= " pay.pay_id NOT IN ("
            'subquery start
            'exist discount care voucher only
            SQL &= " Select DISTINCT"
            SQL &= " pd.pay_id"
            SQL &= " 		FROM"
            SQL &= " 		payment_detail AS pd"
            SQL &= " 		LEFT JOIN payment AS pay ON pd.pay_id = pay.pay_id"
            SQL &= " 		LEFT JOIN registration AS reg ON pay.reg_id = reg.reg_id"

            SQL &= "        WHERE"
            SQL &= " 	pd.payDtl_class = 'Voucher'"
            ' Only payments with pay_status 1, 2 or 3 are considered, both in this subquery and in
            ' the outer voucher filter. A voucher whose payment is missing fails that outer test
            ' and is dropped.
            SQL &= " 	AND pay.pay_status in (1,2,3)"
            SQL &= " 	AND DATE_Format(reg.reg_start_time,'%Y/%m/%d' ) = '" & psDateFilter & "'"
            If Not psLocationId = "0" Then
                SQL &= " and (pay.location_id = " & psLocationId & ")"
            End If
            ' The subquery repeats the day, location and void filters, so it lists only payments
            ' the outer query could otherwise count.
            If pbShowVoid = False Then SQL &= " and pay.pay_void_status = false"
            SQL &= " )"
            '*******************************
            If pbShowVoid = False Then SQL &= " and pay.pay_void_status = false"
            ' These outer filters mirror the subquery, and with pbShowVoid False void payments are
            ' removed here before the IF above is reached.
            SQL &= " AND pay.pay_status in (1,2,3)"
            SQL &= " AND DATE_Format(reg.reg_start_time,'%Y/%m/%d'	) = '" & psDateFilter & "'"

            If Not psLocationId = "0" Then
                SQL &= " and (pay.location_id = " & psLocationId & ")"
                ' The location and latest-schedule tests match the other parts. With "0", the join
                ' condition still narrows each voucher to its own location's latest schedule.
                SQL &= " and s.schedule_id = (SELECT max(schedule_id) FROM schedule WHERE location_id = " & psLocationId & " and date_format(create_dt, '%Y/%m/%d') <= date_format(NOW(), '%Y/%m/%d'))  "
            End If

            ' The INNER JOIN has no ON clause, so MySQL pairs every row of tempA with every row of
            ' tempB. Since each has exactly one row, the Total part yields one row.
            SQL &= " ) AS tempB"



        Else

            '==========================================================                
            '               Start of the Old Schedule
            '==========================================================

            Select Case msLang
                ' Fixed-time branch: the row layout and labels are the same, but the periods are
                ' set cut-offs and no schedule table is joined, so no duty flag can leave a
                ' registration out.
                Case "tc"
                    SQL = "SELECT '應診人數' as item_name,"
                Case "sc"
                    SQL = "SELECT '应诊人数' as item_name,"
                Case "en"
                    SQL = "SELECT 'No. of Patient' as item_name,"
            End Select

            ' Morning is any start before 14:30, afternoon is from 14:30 up to but not including
            ' 19:00, and night is from 19:00 through 23:59. Every HH:MM value falls in exactly one
            ' of the three, so 14:29 is morning, 14:30 is afternoon and 19:00 is night.
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < '14:30', 1, 0)),0) as amt_am, "
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30' and date_format(r.reg_start_time, '%H:%i') < '19:00' , 1, 0)),0) as amt_pm, "
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00' and date_format(r.reg_start_time, '%H:%i') <= '23:59' , 1, 0)),0) as amt_night "

            SQL &= " FROM "
            SQL &= " (payment p LEFT JOIN registration r ON p.reg_id = r.reg_id)  "
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " And "
            End If
            ' This branch always requires the payment and its registration to share a location,
            ' including when psLocationId is "0". The scheduled branch has no such test.
            SQL &= " p.location_id = r.location_id And "
            ' As in the other branch, the payment-row count has no void test, so pbShowVoid does
            ' not change it.
            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"

            SQL &= " UNION"

            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '預繳' as item_name,"
                Case "sc"
                    SQL &= " SELECT '预缴' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Prepaid' as item_name,"
            End Select

            '============================================
            '               PREPAID Part I
            '============================================

            'Prepaid Amount(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < '14:30', pd.payDtl_prepaid_amt, 0)),0) as amt_am, "

            'Prepaid Amount(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30' and date_format(r.reg_start_time, '%H:%i') < '19:00', pd.payDtl_prepaid_amt, 0)),0) as amt_pm, "

            'Prepaid Amount(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00' and date_format(r.reg_start_time, '%H:%i') <= '23:59', pd.payDtl_prepaid_amt, 0)),0) as amt_night "

            SQL &= " FROM "
            ' Each part here joins payment_detail to payment and registration only, so detail
            ' lines are counted once each and never narrowed by a schedule row.
            SQL &= " ((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) "
            SQL &= " WHERE "

            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " And "
            End If
            SQL &= " p.location_id = r.location_id And "

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"

            '============================================
            '               PREPAID Part I
            '============================================

            '============================================
            '               FIXED
            ' Consult. Fee
            '============================================

            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '診金' as item_name,"
                Case "sc"
                    SQL &= " SELECT '诊金' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Consult. Fee' as item_name,"
            End Select

            'Total Consult Fee(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < '14:30'  and pd.payDtl_type = '診金', pd.payDtl_subTotal, 0)),0) as amt_am, "

            'Total Consult Fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30' and date_format(r.reg_start_time, '%H:%i') < '19:00'  and pd.payDtl_type = '診金', pd.payDtl_subTotal, 0)),0) as amt_pm, "

            'Total Consult Fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00' and date_format(r.reg_start_time, '%H:%i') <= '23:59'  and pd.payDtl_type = '診金', pd.payDtl_subTotal, 0)),0) as amt_night "

            ' The fixed rows in this branch test only payDtl_type, with no payDtl_class =
            ' 'PAYMENT' check, so a line of any class with the matching type is summed. The
            ' scheduled branch also requires PAYMENT.
            SQL &= " FROM "
            SQL &= " ((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) "
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " And "
            End If
            SQL &= " p.location_id = r.location_id And "


            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"

            '============================================
            '               FIXED Consult. Fee
            '============================================

            '============================================
            '               FIXED
            ' PRES. FEE
            '============================================

            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '藥費' as item_name,"
                Case "sc"
                    SQL &= " SELECT '药费' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Pres. Fee' as item_name,"
            End Select

            'Total Pres Fee(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < '14:30' and pd.payDtl_type = '藥費', pd.payDtl_subTotal, 0)),0) as amt_am, "

            'Total Pres Fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30' and date_format(r.reg_start_time, '%H:%i') < '19:00' and pd.payDtl_type = '藥費', pd.payDtl_subTotal, 0)),0) as amt_pm, "

            'Total Pres Fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00' and date_format(r.reg_start_time, '%H:%i') <= '23:59' and pd.payDtl_type = '藥費', pd.payDtl_subTotal, 0)),0) as amt_night "

            SQL &= " FROM "
            SQL &= " ((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id)  "
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " And "
            End If
            SQL &= " p.location_id = r.location_id And "

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            ' Void payments are filtered the same way as in the scheduled branch whenever
            ' pbShowVoid is False.
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"

            '============================================
            '               FIXED PRES. FEE
            '============================================

            '============================================
            '               FIXED
            ' ACUPUNCTURE
            '============================================


            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '針灸' as item_name,"
                Case "sc"
                    SQL &= " SELECT '针灸' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Acupuncture' as item_name,"
            End Select

            'Total Accu Fee(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') <'14:30' and pd.payDtl_type = '針灸', pd.payDtl_subTotal, 0)),0) as amt_am, "

            'Total Accu Fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30' and date_format(r.reg_start_time, '%H:%i') < '19:00' and pd.payDtl_type = '針灸', pd.payDtl_subTotal, 0)),0) as amt_pm, "

            'Total Accu Fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00' and date_format(r.reg_start_time, '%H:%i') <= '23:59' and pd.payDtl_type = '針灸', pd.payDtl_subTotal, 0)),0) as amt_night "

            SQL &= " FROM "
            SQL &= " ((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id)"
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " And "
            End If
            SQL &= " p.location_id = r.location_id And "

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"
            SQL &= " UNION"

            '============================================
            '               FIXED ACCU FEE
            '============================================

            '============================================
            '               FIXED
            ' TUI NA
            '============================================

            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '推拿' as item_name,"
                Case "sc"
                    SQL &= " SELECT '推拿' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Massage' as item_name,"
            End Select

            'Total TUI NA Fee(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < '14:30' and pd.payDtl_type = '推拿', pd.payDtl_subTotal, 0)),0) as amt_am, "

            'Total TUI NA Fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30' and date_format(r.reg_start_time, '%H:%i') < '19:00'  and pd.payDtl_type = '推拿', pd.payDtl_subTotal, 0)),0) as amt_pm, "

            'Total TUI NA Fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00' and date_format(r.reg_start_time, '%H:%i') <= '23:59'  and pd.payDtl_type = '推拿', pd.payDtl_subTotal, 0)),0) as amt_night "

            SQL &= " FROM"
            SQL &= " ((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) "
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " And "
            End If
            SQL &= " p.location_id = r.location_id And "


            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"
            SQL &= " UNION"

            '============================================
            '               FIXED TUI NA FEE
            '============================================

            '============================================
            '               NOT FIXED
            ' paymentDetail like "套票"
            '============================================

            SQL &= " SELECT pd.payDtl_name_" & msLang & " as item_name,"

            'Not Consult Pres Acc TuiNa Fee(Morning)

            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < '14:30' and pd.payDtl_type = '套票', pd.payDtl_subTotal, 0)),0) as amt_am, "

            'Not Consult Pres Acc TuiNa Fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30' and date_format(r.reg_start_time, '%H:%i') < '19:00' and pd.payDtl_type = '套票', pd.payDtl_subTotal, 0)),0) as amt_pm, "

            'Not Consult Pres Acc TuiNa Fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00' and date_format(r.reg_start_time, '%H:%i') <= '23:59' and pd.payDtl_type = '套票', pd.payDtl_subTotal, 0)),0) as amt_night "

            SQL &= " FROM"
            SQL &= " ((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id) "
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " And "
            End If
            SQL &= " p.location_id = r.location_id And "

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            SQL &= " and pd.payDtl_type = '套票'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            ' One row per name in the current language; on a day without '套票' lines this part
            ' contributes no row.
            SQL &= " GROUP BY pd.payDtl_name_" & msLang
            SQL &= " UNION"


            SQL &= " SELECT pd.payDtl_name_" & msLang & " as item_name, "

            'Total of some not fixed item(*IMPORTANT: Someone may add it into the 5 item above)(Morning)

            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < '14:30' and pd.payDtl_class = 'PAYMENT' and pd.payDtl_type NOT IN ('診金', '藥費', '套票', '針灸', '推拿'), pd.payDtl_subTotal, 0)),0) as amt_am, "

            'Total of some not fixed item(*IMPORTANT: Someone may add it into the 5 item above)(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30' and date_format(r.reg_start_time, '%H:%i') < '19:00' and pd.payDtl_class = 'PAYMENT' and pd.payDtl_type NOT IN ('診金', '藥費', '套票', '針灸', '推拿'), pd.payDtl_subTotal, 0)),0) as amt_pm, "

            'Total of some not fixed item(*IMPORTANT: Someone may add it into the 5 item above)(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00' and date_format(r.reg_start_time, '%H:%i') <= '23:59' and pd.payDtl_class = 'PAYMENT' and pd.payDtl_type NOT IN ('診金', '藥費', '套票', '針灸', '推拿'), pd.payDtl_subTotal, 0)),0) as amt_night "

            SQL &= " FROM "
            SQL &= " ((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id)"
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " And "
            End If
            SQL &= " p.location_id = r.location_id And "

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "' "
            ' This NOT IN list must stay in step with the fixed rows of this branch and with the
            ' same list in the scheduled branch.
            SQL &= " and pd.payDtl_class = 'PAYMENT' and pd.payDtl_type NOT IN ('診金', '藥費', '套票', '針灸', '推拿')"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " GROUP BY pd.payDtl_name_" & msLang
            SQL &= " UNION"
            'Sub Total
            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '小計' as item_name,"
                Case "sc"
                    SQL &= " SELECT '小计' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Sub-total' as item_name,"
            End Select
            'Total Sub Total

            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < '14:30' and pd.payDtl_class <> 'DISCOUNT' AND pd.payDtl_class <> 'Voucher', payDtl_prepaid_amt + pd.payDtl_subTotal, 0)),0) as amt_am, "
            ' Sub-total is computed as in the scheduled branch: prepaid plus subtotal for classes
            ' other than 'DISCOUNT' and 'Voucher', placed by the fixed cut-offs.
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30' and date_format(r.reg_start_time, '%H:%i') < '19:00' and pd.payDtl_class <> 'DISCOUNT' AND pd.payDtl_class <> 'Voucher', pd.payDtl_prepaid_amt + pd.payDtl_subTotal, 0)),0) as amt_pm, "
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00' and date_format(r.reg_start_time, '%H:%i') <= '23:59' and pd.payDtl_class <> 'DISCOUNT' AND pd.payDtl_class <> 'Voucher', pd.payDtl_prepaid_amt + pd.payDtl_subTotal, 0)),0) as amt_night "

            SQL &= " FROM"
            SQL &= " ((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id)"
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " And "
            End If
            SQL &= " p.location_id = r.location_id And "

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"

            '--Discount
            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '優惠' as item_name,"
                Case "sc"
                    SQL &= " SELECT '优惠' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Discount' as item_name,"
            End Select
            ' Discount lines are summed with their stored sign; nothing is negated.
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < '14:30' and pd.payDtl_class = 'DISCOUNT', pd.payDtl_subTotal, 0)),0) as amt_am, "
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30' and date_format(r.reg_start_time, '%H:%i') < '19:00' and pd.payDtl_class = 'DISCOUNT', pd.payDtl_subTotal, 0)),0) as amt_pm, "
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00' and date_format(r.reg_start_time, '%H:%i') <= '23:59' and pd.payDtl_class = 'DISCOUNT', pd.payDtl_subTotal, 0)),0) as amt_night "
            SQL &= " FROM"
            SQL &= " ((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id)  "
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " And "
            End If
            SQL &= " p.location_id = r.location_id And "

            SQL &= " date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"
            '--VOUCHER
            ' extra cons.fee  pres.fee   acc.fee   Tuina.fee don't include
            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '醫療券' as item_name,"
                Case "sc"
                    SQL &= " SELECT '医疗券' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Vouncher' as item_name,"
            End Select
            'Total voucher fee(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < '14:30',"
            ' The voucher quantity times the amount each is negated, so 3 vouchers of 20 in the
            ' afternoon give -60.
            SQL &= " pd.voucher_qty*pd.voucher_each_amt * -1 , 0)),0) as amt_am,"

            'Total voucher fee(Afternoon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30'"
            SQL &= " and date_format(r.reg_start_time, '%H:%i') < '19:00',"
            SQL &= " pd.voucher_qty*pd.voucher_each_amt * -1, 0)),0) as amt_pm,"

            'Total voucher fee(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00'"
            SQL &= " and date_format(r.reg_start_time, '%H:%i') <= '23:59',"
            SQL &= " pd.voucher_qty*pd.voucher_each_amt * -1, 0)),0) as amt_night"

            ' The voucher part reaches its registration through the payment and, as elsewhere in
            ' this branch, has no schedule join.
            SQL &= " FROM ((voucher pd LEFT JOIN payment p ON pd.pay_id = p.pay_id)"
            SQL &= " LEFT JOIN registration r ON p.reg_id = r.reg_id)"
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " and "
            End If
            ' The shared-location test applies here too, so a voucher whose payment and
            ' registration carry different locations is left out.
            SQL &= " p.location_id =r.location_id"
            SQL &= " and date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"

            SQL &= " UNION"
            '--TOTAL
            SQL &= " SELECT item_name,"
            '*****Detail of amt_am
            SQL &= " amt_am +IF (payDtl_subTotal_am IS NULL,	0,payDtl_subTotal_am) AS amt_am,"
            '*****Detail of amt_PM
            SQL &= " amt_pm +IF (	payDtl_subTotal_pm IS NULL,	0,payDtl_subTotal_pm) AS amt_pm,"
            '*****Detail of amt_night
            SQL &= " amt_night +IF (	payDtl_subTotal_night IS NULL,	0,payDtl_subTotal_night) AS amt_night"
            ' Total again adds tempB's voucher sums to tempA's detail sums, period by period, with
            ' NULL voucher sums treated as 0.
            SQL &= " FROM ("

            'Description total
            Select Case msLang
                Case "tc"
                    SQL &= " SELECT '總計' as item_name,"
                Case "sc"
                    SQL &= " SELECT '总计' as item_name,"
                Case "en"
                    SQL &= " SELECT 'Total' as item_name,"
            End Select

            'Total(Morning)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') < '14:30' , pd.payDtl_prepaid_amt + pd.payDtl_subTotal, 0)),0) as amt_am, "

            'Total(Noon)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '14:30' and date_format(r.reg_start_time, '%H:%i') < '19:00' , pd.payDtl_prepaid_amt + pd.payDtl_subTotal, 0)),0) as amt_pm, "

            'Total(Night)
            SQL &= " COALESCE(sum(if(date_format(r.reg_start_time, '%H:%i') >= '19:00' and date_format(r.reg_start_time, '%H:%i') <= '23:59' , pd.payDtl_prepaid_amt + pd.payDtl_subTotal, 0)),0) as amt_night "

            SQL &= " FROM"
            SQL &= " ((payment_detail pd LEFT JOIN payment p ON pd.pay_id = p.pay_id) LEFT JOIN registration r ON p.reg_id = r.reg_id)"
            SQL &= " WHERE "
            If Not psLocationId = "0" Then
                SQL &= " p.location_id = " & psLocationId & " And "
            End If
            SQL &= " p.location_id = r.location_id  "

            SQL &= " and date_format(r.reg_start_time, '%Y/%m/%d') = '" & psDateFilter & "'"
            If pbShowVoid = False Then SQL &= " and p.pay_void_status = false"
            ' tempA has exactly one row because it aggregates without GROUP BY.
            SQL &= "    ) AS tempA"
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

            SQL &= " INNER JOIN ("
            '********************************************
            SQL &= " SELECT"
            ' The morning column again uses one-argument COALESCE, and void payments contribute 0
            ' whatever pbShowVoid is.
            SQL &= " COALESCE (sum(IF (date_format(reg.reg_start_time, '%H:%i')  < '14:30' ,IF (pay.pay_void_status = 1,0,- v.voucher_qty * voucher_each_amt),0))) AS payDtl_subTotal_am,"
            SQL &= " COALESCE (sum(IF (date_format(reg.reg_start_time, '%H:%i') >= '14:30' and date_format(reg.reg_start_time, '%H:%i') < '19:00',IF (pay.pay_void_status = 1,0,- v.voucher_qty * voucher_each_amt),0)),0) AS payDtl_subTotal_pm,"
            SQL &= " COALESCE (sum(IF (date_format(reg.reg_start_time, '%H:%i') >= '19:00' and date_format(reg.reg_start_time, '%H:%i') <= '23:59',IF (pay.pay_void_status = 1,0,- v.voucher_qty * voucher_each_amt),0)),0) AS payDtl_subTotal_night"
            SQL &= " FROM"
            SQL &= " voucher v"
            SQL &= " LEFT JOIN payment pay ON v.pay_id = pay.pay_id"
            ' The registration comes from the voucher's own reg_id, and there is no schedule join,
            ' so no latest-schedule test applies.
            SQL &= " LEFT JOIN registration reg ON v.reg_id = reg.reg_id"
            SQL &= " WHERE"
            ' As in the other branch, vouchers whose payment already has a 'Voucher' detail line
            ' on the day are skipped, because tempA already counts that line.
            SQL &= " pay.pay_id NOT IN ("
            'subquery start
            'exist discount care voucher only
            SQL &= " Select DISTINCT pd.pay_id"
            SQL &= " FROM"
            SQL &= " payment_detail AS pd"
            SQL &= " LEFT JOIN payment AS pay ON pd.pay_id = pay.pay_id"
            SQL &= " LEFT JOIN registration AS reg ON pay.reg_id = reg.reg_id"

            SQL &= " WHERE"
            SQL &= " pd.payDtl_class = 'Voucher'"
            SQL &= " AND pay.pay_status in (1,2,3)"
            SQL &= " AND DATE_Format(reg.reg_start_time,'%Y/%m/%d')= '" & psDateFilter & "'"
            If Not psLocationId = "0" Then
                SQL &= "and pay.location_id = " & psLocationId
            End If
            If pbShowVoid = False Then SQL &= " and pay.pay_void_status = false "

            SQL &= " 	)"
            ' The outer voucher filter has location, void, status and date tests but no
            ' shared-location test, unlike the other parts of this branch.
            If Not psLocationId = "0" Then
                SQL &= "AND pay.location_id = " & psLocationId
            End If
            If pbShowVoid = False Then SQL &= " and pay.pay_void_status = false "

            SQL &= " AND pay.pay_status in (1,2,3)"
            SQL &= " AND DATE_Format(reg.reg_start_time,'%Y/%m/%d') = '" & psDateFilter & "'"
            SQL &= " ) AS tempB"

            '==========================================================                
            '               End of the Old Schedule
            '==========================================================
        End If

        ' Both branches end here, and the caller receives the same text that SQL now holds.
        Return SQL
    End Function

End Class
