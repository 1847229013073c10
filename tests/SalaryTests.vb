' Job 16: salary.
Public Class SalaryTests

    ''' <summary>
    ''' Uses MySQL and English. Covers the basic salary list, monthly amounts, discount totals, the
    ''' combined report, and the insert, update and delete of a salary row.
    ''' </summary>
    <Fact>
    Public Sub SalaryJob()
        Dim cSQL As clsSQL = NewSQL(1, "en")
        Dim sBasic As String = cSQL.fetchBasicSalary()
        Assert.StartsWith("SELECT s.staff_name_en staff_name, s.staff_id,", sBasic)
        Assert.Contains(" COALESCE(a.payGrp_item_name, 'Base Salary') AS payGrp_item_name,", sBasic)
        Assert.Contains(" payItem_name_en AS payItem_name,", sBasic)
        ' The basic list skips staff 1-001 and keeps only active staff whose salary flag is set.
        ' Group 0 supplies the base-salary items.
        Assert.EndsWith(" WHERE paygrp_id = 0) AS a ON s.staff_id = a.staff_id WHERE s.staff_id <> '1-001' AND s.staff_status = 1 AND s.staff_salary AND s.staff_id = a.staff_id", sBasic)

        ' Year and month are written as bare integers and compared with DATE_FORMAT parts. Voided
        ' payments and discount, package-detail and voucher lines are left out.
        Dim sAmount As String = cSQL.fetchAmount("2026", "4")
        Assert.StartsWith("SELECT s.staff_name_en AS staff_name, r.staff_id, COUNT(*) AS number_of_record, pg.payGrp_id, pg.payGrp_item_name_en AS payGrp_item_name,", sAmount)
        Assert.EndsWith(" WHERE DATE_FORMAT(r.reg_start_time, '%Y') = 2026 AND DATE_FORMAT(r.reg_start_time, '%m') = 4 AND p.pay_void_status = 0" &
                        " AND pd.payDtl_class <> 'DISCOUNT' AND pd.payDtl_class <> 'PACKAGEDETAIL' AND pd.payDtl_class <> 'Voucher'" &
                        " GROUP BY staff_id, pg.payGrp_item_name_en, pd.payDtl_type, pd.payDtl_name_en", sAmount)

        ' Discounts are totalled per staff under the fixed label 'Discount' instead of a group
        ' name.
        Dim sDiscount As String = cSQL.fetchDisctAmt("2026", "3")
        Assert.Contains(" pg.payGrp_id, 'Discount' as payGrp_item_name,", sDiscount)
        Assert.Contains(" AND DATE_FORMAT(r.reg_start_time, '%Y') = 2026 AND DATE_FORMAT(r.reg_start_time, '%m') = 3 AND p.pay_void_status = 0", sDiscount)
        Assert.EndsWith(" GROUP by staff_id  ORDER BY staff_id, payGrp_id, payItem_id", sDiscount)

        ' The report applies the month filter in two places, hence the expected match count of 2.
        Dim sReport As String = cSQL.fetchSalaryReport("2026", "12")
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(sReport, "DATE_FORMAT\(r.reg_start_time, '%m'\) = 12 ").Count)
        Assert.Contains(" payGrp_item_name_en payGrp_item_name, ", sReport)
        Assert.Contains(" pg.payGrp_item_name_en AS payGrp_item_name,   pd.payItem_id,pd.payDtl_name_en AS payDtl_name, ", sReport)
        Assert.Contains(" GROUP BY r.staff_id, payGrp_item_name, pd.payDtl_type, payDtl_name) AS a  ON a.payItem_id =  pi.payItem_id AND a.staff_id = s.staff_id ", sReport)
        Assert.Contains(" SELECT s.staff_id,  s.staff_name_en AS staff_name, ", sReport)
        Assert.EndsWith(" ORDER BY staff_id,payGrp_id", sReport)

        Dim drSalary As DataRow = Row("staff_id", "2-0001", "payItem_name_tc", "底薪", "payItem_name_sc", "底薪", "payItem_name_en", "Base's", "salary_cal_method", "+", "salary_amt", "20000",
                                      "payGrp_id", "0", "payGrp_item_name_tc", "底薪", "payGrp_item_name_sc", "底薪", "payGrp_item_name_en", "Base", "payItem_id", "0",
                                      "payItem_package", "0", "create_by", "amy", "update_by", "bob")
        ' InsertSalary takes create_by and update_by from the row. It doubles the quote in the
        ' English item name.
        Assert.EndsWith(" VALUES ('2-0001', '底薪', '底薪', 'Base''s', '+', '20000', '0', '底薪', '底薪', 'Base', '0', '0', 'amy', NOW(), 'bob', NOW())", cSQL.InsertSalary(drSalary))
        ' UpdateSalary writes the numeric salary_id unquoted in the WHERE clause and doubles the
        ' quote in update_by.
        Assert.Equal(" UPDATE salary SET  salary_cal_method='%',  salary_amt='10',  update_by='b''ob',  update_dt=NOW()  WHERE (salary_id=7) ",
                     cSQL.UpdateSalary(Row("salary_cal_method", "%", "salary_amt", "10", "update_by", "b'ob", "salary_id", 7)))
        Assert.Equal(" DELETE FROM salary  WHERE (salary_id=7) ", cSQL.DeleteSalary("7"))
    End Sub

    ''' <summary>
    ''' A month of ' 03 ' is trimmed and parsed to 3. A fraction raises FormatException, and a year
    ''' beyond the Int32 range raises OverflowException.
    ''' </summary>
    <Fact>
    Public Sub SalaryYearAndMonthMustBeIntegers()
        Dim cSQL As clsSQL = NewSQL(1)
        Assert.Contains("'%m') = 3 AND", cSQL.fetchDisctAmt("2026", " 03 "))
        Assert.Throws(Of FormatException)(Function() cSQL.fetchDisctAmt("2026", "3.5"))
        Assert.Throws(Of OverflowException)(Function() cSQL.fetchSalaryReport("99999999999", "3"))
    End Sub

End Class
