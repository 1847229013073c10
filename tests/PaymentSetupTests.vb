' Job 9: payment set-up.
Public Class PaymentSetupTests

    ''' <summary>
    ''' Builds one MySQL generator set to English and location 2, then checks each payment set-up
    ''' insert. Inserts that take no location argument write '2' from the settings, and they stamp
    ''' the user argument into both create_by and update_by with NOW().
    ''' </summary>
    <Fact>
    Public Sub PaymentSetupJob()
        Dim cSQL As clsSQL = NewSQL(1, "en", "2")
        ' The English name with an apostrophe comes back with the quote doubled. The status column
        ' is written as the bare literal true, not as a quoted string.
        Assert.Equal("INSERT INTO payment_group (payGrp_id,payGrp_order, payGrp_item_name_tc, payGrp_item_name_sc, payGrp_item_name_en, payGrp_status, location_id, create_by, create_dt, update_by, update_dt) VALUES ('G1', '1', '長者', '长者', 'Elder''s', true, '2', 'amy', NOW(), 'amy', NOW() )",
                     cSQL.insertPaymentGroup(Row("payGrp_id", "G1", "payGrp_order", "1", "payGrp_item_name_tc", "長者", "payGrp_item_name_sc", "长者", "payGrp_item_name_en", "Elder's"), "amy"))
        ' insertPaymentMethod takes its location and timestamp as arguments. The given time string
        ' replaces NOW() in both timestamp columns, and '5' replaces the configured location '2'.
        Assert.Equal("INSERT INTO payment_method (payMethod_order, payMethod_name_tc, payMethod_name_sc, payMethod_name_en,location_id, create_by, create_dt, update_by, update_dt) VALUES ('2', '現金', '现金', 'Cash', '5', 'amy', '2026/12/01 10:00:00', 'amy', '2026/12/01 10:00:00' )",
                     cSQL.insertPaymentMethod(Row("payMethod_order", "2", "payMethod_name_tc", "現金", "payMethod_name_sc", "现金", "payMethod_name_en", "Cash"), "amy", "2026/12/01 10:00:00", "5"))

        ' These are lookup tables of item types in traditional, simplified and English form.
        ' insertPaymentItem finds the row's value in one of these columns and writes all three
        ' forms of the match.
        Dim dtItemType As DataTable = View("payItem_type, payItem_sc_type, payItem_eng_type", {"診金", "诊金", "Consult. Fee"}, {"藥費", "药费", "Pres. Fee"}).Table
        ' This is the matching lookup for herb-cost settings. The second entry is the one the item
        ' row below refers to.
        Dim dtCost As DataTable = View("payItem_herb_cost_setting, payItem_herb_cost_sc_setting, payItem_herb_cost_eng_setting", {"按日", "按日", "By day"}, {"按劑", "按剂", "By dose"}).Table
        ' The item row names its type by the English form and its cost setting by the simplified
        ' form. This shows that a match in any language column yields the full trio.
        Dim drItem As DataRow = Row("payItem_type", "Pres. Fee", "payItem_herb_cost_setting", "按剂", "payGrp_id", "G1", "payItem_id", "I1", "payItem_order", "1",
                                    "payItem_name_tc", "藥費", "payItem_name_sc", "药费", "payItem_name_en", "Herbs", "payItem_herb_day", "", "payItem_cost", "80",
                                    "payItem_default", "1", "payItem_display", "1", "payItem_default_prepaid", "0", "payItem_prepaid_amt", "0")
        ' The two matched trios appear in traditional, simplified, English order. The empty herb
        ' day becomes NULL. The default, display and prepaid flags are written unquoted, while the
        ' cost stays quoted.
        Assert.EndsWith("VALUES ('G1', 'I1', '1', '藥費', '药费', 'Herbs', '藥費','药费','Pres. Fee','按劑','按剂','By dose',NULL, '80', 1, 1, 0, 0, '2', 'amy', NOW(), 'amy', NOW() )",
                        cSQL.insertPaymentItem(drItem, "amy", dtItemType, dtCost))

        ' The discount formula symbol and its value are both stored as quoted text.
        Assert.EndsWith("VALUES ('G1', 'D1', '1', '長者', '长者', 'Elder', '*', '0.8', '2', 'amy', NOW(), 'amy', NOW() )",
                        cSQL.insertPaymentDiscount(Row("payGrp_id", "G1", "payDisct_id", "D1", "payDisct_order", "1", "payDisct_name_tc", "長者", "payDisct_name_sc", "长者",
                                                       "payDisct_name_en", "Elder", "payDisct_formula", "*", "payDisct_val", "0.8"), "amy"))
        Assert.EndsWith("VALUES ( 'V1', '1',  '醫療券', '医疗券', 'Elderly Health Voucher',  '50', '1', '2',  'amy', NOW(), 'amy', NOW())",
                        cSQL.insertVoucherItem(Row("voucherItem_id", "V1", "voucherItem_order", "1", "voucherItem_name_tc", "醫療券", "voucherItem_name_sc", "医疗券",
                                                   "voucherItem_name_en", "Elderly Health Voucher", "voucherItem_val", "50"), "amy"))
        ' The expiry column holds a Date value, not a string. It is written as year/month/day with
        ' no time part.
        Assert.EndsWith("VALUES ('K1', 'G1', '1', '十次針灸', '十次针灸', '10 Acupuncture', '1500', '2027/06/30', '2', 'amy', NOW(), 'amy', NOW() )",
                        cSQL.insertPackage(Row("pack_id", "K1", "payGrp_id", "G1", "pack_order", "1", "pack_name_tc", "十次針灸", "pack_name_sc", "十次针灸",
                                               "pack_name_en", "10 Acupuncture", "pack_amt", "1500", "pack_expiry_dt", #2027-06-30#), "amy"))
        ' Unlike the other inserts, insertTaxRate reads create_by and update_by from the row
        ' itself, so the two can differ. It also trims the padded setting name before writing it.
        Assert.Equal("INSERT INTO general_setting  (genSet_name, genSet_val, create_by, create_dt, update_by, update_dt)  VALUES ('tax_rate', '0.05', 'amy', NOW(), 'bob', NOW())",
                     cSQL.insertTaxRate(Row("genSet_name", " tax_rate ", "genSet_val", "0.05", "create_by", "amy", "update_by", "bob")))
    End Sub

    ''' <summary>
    ''' The type and cost setting here are missing from the lookup tables. All six looked-up name
    ''' columns are therefore written as empty strings rather than failing.
    ''' </summary>
    <Fact>
    Public Sub PaymentItemWithUnknownTypeAndDays()
        Dim dtItemType As DataTable = View("payItem_type, payItem_sc_type, payItem_eng_type", {"診金", "诊金", "Consult. Fee"}).Table
        Dim dtCost As DataTable = View("payItem_herb_cost_setting, payItem_herb_cost_sc_setting, payItem_herb_cost_eng_setting", {"按日", "按日", "By day"}).Table
        ' The herb day is non-empty, so it stays quoted as '7'. The empty cost becomes NULL, and
        ' the flags stay unquoted as 0 and 1.
        Dim drItem As DataRow = Row("payItem_type", "Other", "payItem_herb_cost_setting", "", "payGrp_id", "G1", "payItem_id", "I2", "payItem_order", "2",
                                    "payItem_name_tc", "雜費", "payItem_name_sc", "杂费", "payItem_name_en", "Misc", "payItem_herb_day", "7", "payItem_cost", "",
                                    "payItem_default", "0", "payItem_display", "1", "payItem_default_prepaid", "0", "payItem_prepaid_amt", "0")
        Assert.Contains("'Misc', '','','','','','','7', NULL, 0, 1, ", NewSQL(1).insertPaymentItem(drItem, "amy", dtItemType, dtCost))
    End Sub

End Class
