' Job 6: consultation.
Public Class ConsultationTests

    <Fact>
    Public Sub RefreshItemDetailKeepsActiveHerbsInBothDialects()
        Assert.Contains(" AND h.herb_status = -1 ", NewSQL(0).frmConcultation_RefreshItemDetail(0, 0, "1-0001", True))
        Assert.Contains(" AND h.herb_status = 1 ", NewSQL(1).frmConcultation_RefreshItemDetail(0, 0, "1-0001", True))
        Assert.DoesNotContain("herb_status", NewSQL(1).frmConcultation_RefreshItemDetail(0, 0, "1-0001", False))
    End Sub

    <Fact>
    Public Sub InsertPrescriptionSavesPresUseForAccess()
        Dim dt As New DataTable()
        For Each sCol As String In {"pres_id", "pres_day", "pres_time", "pres_pack", "pres_pack_unit_tc", "pres_pack_unit_sc", "pres_pack_unit_en",
                                    "pres_usage", "pres_caution", "pres_remark"}
            dt.Columns.Add(sCol)
        Next
        dt.Columns.Add("pres_use", GetType(Boolean))
        dt.Rows.Add("C-01-1", "3", "2", "1", "包", "包", "pack", "煎服", "", "", True)
        Dim sSQL As String = NewSQL(0).frmConsultation_InsertPrescription("C-01", "P-01", "R-01", "李醫師", "李医师", "Dr Lee", "M001", New DataView(dt), 0, "amy", #2026-12-01 09:30:00#)
        Assert.Contains("'M001',  1,  1,  3, 2,  1,'包','包','pack',", sSQL)
    End Sub

    <Fact>
    Public Sub RefreshListFallsBackToChineseNameWithoutEnglishName()
        Dim sSQL As String = NewSQL(1).ucConsultation_RefreshList("1-0001", "M001", "", 0, "k3y", "1")
        Assert.Contains("if(convert(AES_DECRYPT(p.pat_name_en, 'k3y'), char) = '', convert(AES_DECRYPT(p.pat_name_tc, 'k3y'), char), convert(AES_DECRYPT(p.pat_name_en, 'k3y'), char) ) as pat_eng_name", sSQL)
    End Sub

End Class
