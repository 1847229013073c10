' Job 17: administration.
Public Class AdministrationTests

    <Fact>
    Public Sub UpdateLocationKeepsAnActivatedLocationInEnglish()
        Dim dt As New DataTable()
        For Each sCol As String In {"location_id", "location_name", "status"}
            dt.Columns.Add(sCol)
        Next
        dt.Rows.Add("2", "Central", "Activated")
        Assert.Equal("UPDATE location SET location_name = 'Central', location_status = 1 WHERE location_id = 2", NewSQL(1, "en").updateLocation(dt.Rows(0)))
    End Sub

End Class
