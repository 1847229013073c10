' Job 10: billing.
Public Class BillingTests

    <Fact>
    Public Sub CombinedColumnJoinsTextWithConcatForMySQL()
        Dim sConcat As String = "convert(if(pd.payDtl_formula = '*', CONCAT(Round(pd.payDtl_val*100), '.0%') , CONCAT(pd.payDtl_formula, pd.payDtl_val, '.00')),char) as payDtl_combined"
        Dim cSQL As clsSQL = NewSQL(1)
        Assert.Contains(sConcat, cSQL.GetPaymentDtl("R-01", False))
        Assert.Contains(sConcat, cSQL.GetTaxDtl("R-01"))
    End Sub

End Class
