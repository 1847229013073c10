' Job 8: dispensing, get-medicine and re-dispensing.
Public Class DispensingTests

    <Fact>
    Public Sub BackslashDoubledOnlyForMySQL()
        Assert.EndsWith("WHERE consult_id = 'a\\b''c'", NewSQL(1).GetDispList("a\b'c"))
        Assert.EndsWith("WHERE consult_id = 'a\b''c'", NewSQL(0).GetDispList("a\b'c"))
    End Sub

    <Fact>
    Public Sub RedispenseSearchPresDetailUsesTheDialectsIf()
        Dim dt As New DataTable()
        dt.Columns.Add("pres_id")
        dt.Rows.Add("C-01-1")
        dt.Rows.Add("C-02-1")
        Assert.Contains(" IIF(pd.presDtl_combo = true, '複', '單') as presDtl_combo", NewSQL(0).redispense_searchPresDetail(New DataView(dt)))
        Dim sSQL As String = NewSQL(1).redispense_searchPresDetail(New DataView(dt))
        Assert.Contains(" IF(pd.presDtl_combo = true, '複', '單') as presDtl_combo", sSQL)
        Assert.Contains("WHERE pres_id IN ( 'C-01-1' , 'C-02-1'  ) ", sSQL)
    End Sub

    <Fact>
    Public Sub RedispenseGetItemUnitFiltersOnAStoredColumn()
        Assert.Contains(" WHERE herb_pres_unit_tc <> '錢' AND herb_pres_unit_tc <> '克' ", NewSQL(1, "en").redispense_GetItemUnit())
    End Sub

End Class
