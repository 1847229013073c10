' Job 4: patients.
Public Class PatientTests

    <Fact>
    Public Sub InsertContactStoresTraditionalAndSimplifiedName()
        Dim dt As New DataTable()
        For Each sCol As String In {"patContact_pat_id", "rel_name_tc", "rel_name_sc", "rel_name_en"}
            dt.Columns.Add(sCol)
        Next
        dt.Rows.Add("P-0002", "父親", "父亲", "Father")
        Dim dv As New DataView(dt)
        Dim sSQL As String = NewSQL(1).insertContact("P-0001", dv(0), " 陳大文 ", "Chan Tai Man", "91234567", "amy")
        Assert.StartsWith("INSERT INTO patient_contact (pat_id, patContact_pat_id, patContact_pat_name_tc, patContact_pat_name_sc, patContact_pat_name_en, patContact_pat_tel, ", sSQL)
        Assert.Contains("('P-0002',  'P-0001',  '陳大文',  '陈大文',  'Chan Tai Man',  '91234567',  '父親',  '父亲',  'Father',  1,  'amy'", sSQL)
    End Sub

    <Fact>
    Public Sub UpdateContactSetsTheColumnsInsertWrites()
        Dim dt As New DataTable()
        For Each sCol As String In {"patContact_pat_id", "patContact_pat_name_tc", "patContact_pat_name_sc", "patContact_pat_name_en", "patContact_pat_tel",
                                    "rel_name_tc", "rel_name_sc", "rel_name_en", "update_by"}
            dt.Columns.Add(sCol)
        Next
        dt.Rows.Add("P-0002", "陳大文", "陈大文", "Chan Tai Man", "91234567", "父親", "父亲", "Father", "old clerk")
        Dim dv As New DataView(dt)
        Dim sSQL As String = NewSQL(1).updateContact("P-0001", dv(0), "amy")
        Assert.Contains(" patContact_pat_name_tc = '陳大文',  patContact_pat_name_sc = '陈大文',  patContact_pat_name_en = 'Chan Tai Man', ", sSQL)
        Assert.Contains(" rel_name_tc = '父親',  rel_name_sc = '父亲',  rel_name_en = 'Father', ", sSQL)
        Assert.Contains(" update_by = 'amy', ", sSQL)
        Assert.EndsWith("WHERE pat_id = 'P-0001' and  patContact_pat_id = 'P-0002'", sSQL)
    End Sub

End Class
