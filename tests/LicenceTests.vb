' Job 3: licence records of the clinic's PCs.
Public Class LicenceTests

    <Fact>
    Public Sub LicenceJob()
        Dim cSQL As clsSQL = NewSQL(1, "tc", "2")
        ' Every licence row comes back with an empty status column added.
        Assert.Equal("SELECT *, '' AS status FROM licence", cSQL.fetchLicence())
        ' A new licence is always logged in (true) and takes the builder's location, 2. Each text
        ' value is escaped.
        Assert.Equal("INSERT INTO licence (licence_GUID, licence_mac_addr, licence_pc_name, licence_login_status, location_id,staff_id,staff_name_tc, staff_name_sc, staff_name_en ) VALUES ('G-1', '00:11:22:33:44:55', 'PC-A', true, '2', '2-0001', '陳大文', '陈大文', 'O''Brien' )",
                     cSQL.insertLicence("G-1", "00:11:22:33:44:55", "PC-A", "2-0001", "陳大文", "陈大文", "O'Brien"))
        ' The backslash in the PC name is doubled and the apostrophe in the name is doubled.
        Assert.Equal("UPDATE licence SET licence_mac_addr = '00:11:22:33:44:66',licence_pc_name = 'PC\\B',licence_login_status = False, location_id = '2', staff_id = '2-0001', staff_name_tc = '陳大文', staff_name_sc = '陈大文', staff_name_en = 'O''Brien' WHERE licence_GUID = 'G-1'",
                     cSQL.updateLicenceStatus("G-1", "00:11:22:33:44:66", "PC\B", False, "2-0001", "陳大文", "陈大文", "O'Brien"))
        ' The licence id is written bare.
        Assert.Equal("DELETE FROM licence WHERE licence_id = 7", cSQL.deleteLicence("7"))
    End Sub

End Class
