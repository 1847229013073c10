' Job 17: administration.
Public Class AdministrationTests

    ''' <summary>
    ''' updateLocation trims the name (" King's " becomes 'King''s'), doubles the quote, and turns
    ''' the status display word back into 0 or 1. So the row's status column must hold one of the
    ''' words that fetchLocation emits for the current language.
    ''' </summary>
    <Fact>
    Public Sub AdministrationJob()
        Dim cSQL As clsSQL = NewSQL(1, "tc", "2")
        Assert.Equal("SELECT location_id,location_name,location_addr,location_contact_name,location_tel, IF(location_status=true,'啟用','停用') AS status FROM location ORDER BY location_id", cSQL.fetchLocation())
        Assert.Equal("UPDATE location SET location_name = 'King''s', location_status = 0 WHERE location_id = 2",
                     cSQL.updateLocation(Row("location_name", " King's ", "status", "停用", "location_id", "2")))
        ' The two UpdateSetting overloads produce different statements. The first takes a value
        ' and a key by name. The second reads genSet_val and genSet_id from a row and quotes the
        ' id. Exact-match assertions pin their spacing too.
        Assert.Equal("UPDATE general_setting SET genSet_val = '30', update_by = 'amy', update_dt = NOW() WHERE genSet_name = 'inv_autocal_granule_minstk'",
                     cSQL.UpdateSetting("30", "inv_autocal_granule_minstk", "amy"))
        Assert.Equal(" UPDATE general_setting  SET genSet_val = '60',  update_by = 'amy',  update_dt = NOW()  WHERE genSet_id = '4'",
                     cSQL.UpdateSetting(Row("genSet_val", "60", "genSet_id", "4"), "amy"))
        ' The creator argument has its quote doubled, just like the values.
        Assert.Equal("INSERT INTO general_setting  (genSet_name, genSet_val, update_by, update_dt)  VALUES  ('tax_rate', '0.05', 'a''my', NOW())", cSQL.InsertGenSet("tax_rate", "0.05", "a'my"))
        Assert.Equal("SELECT * FROM key_setting WHERE key_name = 'backup'", cSQL.GetKey("backup"))
        Assert.Equal("INSERT INTO database_backup (dbBackup_action, dbBackup_by, dbBackup_dt) VALUES ('backup', 'amy', NOW() )", cSQL.insertDatabaseBackup("backup", "amy"))
        Assert.Equal("INSERT INTO synchronization (sync_server_ip_addr, sync_dt, sync_status, sync_log_text, sync_log_status, create_by, create_dt) VALUES ('localhost', '2026/12/01 10:00:00', '1', 'done', '0', 'amy', NOW() )",
                     cSQL.insertSynchronization("localhost", "2026/12/01 10:00:00", "1", "done", "0", "amy"))
        ' The key argument is spliced into every AES_DECRYPT call, so each encrypted column is
        ' decrypted in the query itself.
        Dim sLog As String = cSQL.fetchLogPatient("2026/12/01 10:00:00", "k3y")
        Assert.StartsWith("SELECT log_id,  convert(AES_DECRYPT(pat_name_tc, 'k3y'), char) as pat_chi_name, ", sLog)
        Assert.EndsWith("FROM patient WHERE log_dt >= '2026/12/01 10:00:00' ORDER BY log_dt", sLog)
        ' An empty date drops the log_dt condition entirely; there is no comparison against an
        ' empty string.
        Assert.EndsWith("FROM patient ORDER BY log_dt", cSQL.fetchLogPatient("", "k3y"))
        ' Free text with embedded quotes checks that each lab-result value is escaped, not just
        ' the names.
        Dim drLab As DataRow = Row("labResult_id", "L1", "patient_id", "P-01", "patLabResult_type_tc", "血", "patLabResult_type_sc", "血", "patLabResult_type_en", "Blood",
                                   "patLabResult_name_tc", "血糖", "patLabResult_name_sc", "血糖", "patLabResult_name_en", "Crohn's", "patLabResult_val", "5.6 'fasting'", "patLabResult_result", "N")
        ' Fixed arguments sit between the lab id and the patient id, in the order registration,
        ' consultation, NOW(), group. The '2' after the result code is the location passed to
        ' NewSQL.
        Assert.EndsWith("VALUES ('L1', 'R-01', 'C-01', NOW(), 'G1', 'P-01', '血', '血', 'Blood', '血糖', '血糖', 'Crohn''s', '5.6 ''fasting''', 'N', '2', 'amy', NOW(), 'amy', NOW() )",
                        cSQL.insertPatLabResult(drLab, "R-01", "C-01", "G1", "amy"))
    End Sub

    ''' <summary>
    ''' Dialect 0 switches IF to IIF, and the sc language switches to the simplified status words.
    ''' </summary>
    <Fact>
    Public Sub LocationStatusPerLanguageAndDialect()
        Assert.Contains(" IIF(location_status=true,'启用','停用') AS status", NewSQL(0, "sc").fetchLocation())
        Assert.Contains("location_status = 1 ", NewSQL(1, "sc").updateLocation(Row("location_name", "Central", "status", "启用", "location_id", "2")))
    End Sub

    <Fact>
    Public Sub KeyNameEscapesQuoteAndBackslashWithBackslashes()
        ' GetKey escapes with backslashes even for dialect 0: a backslash becomes two and a quote
        ' becomes \'. Other methods in these tests double the quote under dialect 0 instead.
        Assert.Equal("SELECT * FROM key_setting WHERE key_name = 'a\\b\'c'", NewSQL(0).GetKey("a\b'c"))
    End Sub

    <Fact>
    Public Sub UpdateLocationKeepsAnActivatedLocationInEnglish()
        ' The English status word maps to 1, the same as the Chinese words do.
        Assert.Equal("UPDATE location SET location_name = 'Central', location_status = 1 WHERE location_id = 2",
                     NewSQL(1, "en").updateLocation(Row("location_name", "Central", "status", "Activated", "location_id", "2")))
    End Sub

    <Fact>
    Public Sub AdministrationTextIsEscaped()
        Dim cSQL As clsSQL = NewSQL(1)
        Dim drLab As DataRow = Row("patLabResult_val", "5.6", "patLabResult_result", "it's", "patLabResult_id", "3")
        ' The update reads the result text from the row, so a quote inside it must be doubled.
        Assert.Contains("patLabResult_result = 'it''s', ", cSQL.updatePatLabResult(drLab, "G1", "amy"))
        Assert.Equal("UPDATE general_setting SET  genSet_val = 'it''s',update_by =  'D''Arcy',update_dt = NOW()  WHERE genSet_name = 'remark'", cSQL.updateGenSet("remark", "it's", "D'Arcy"))
    End Sub

End Class
