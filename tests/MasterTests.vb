Imports Xunit

Public Class MasterTests
    <Fact>
    Sub NewCustomer020TakesTheNextNumericCodeAndItsBaseRows()
        ' Of the existing codes, only the six-digit numeric one counts, so the new customer is
        ' expected to get 000042 and not something after AB0099 or 1234567. The cust_base row for
        ' 202611 of the older customer is why the new one gets a 202611 row beside its 000000 row.
        Dim oTask = Fresh("INSERT INTO customer (code) VALUES ('000041'), ('AB0099'), ('1234567')", "INSERT INTO cust_base VALUES ('202611', '000041', 0, 0)")
        ' The expected columns show how the fields land. The first field (1) is ocode, the second
        ' (2) is taxmode, and the empty third field asks for an automatic code. The last field (1)
        ' is part, and charge comes from the header user U1.
        Assert.Equal("s" & ETX, Ask(oTask, "020", 0, Row(1, 2, "", "New Co", "Kim", "123", "02-1", "02-2", "010", "12345", "Seoul", "1F", "svc", "it", "a@b.c", "note", 1)))
        Assert.Equal("000042|1|New Co|Kim|Seoul|1|2|U1", Rows("SELECT code, ocode, compname, ceoname, addr1, part, taxmode, charge FROM customer WHERE compname = 'New Co'"))
        Assert.Equal("000000;202611", Rows("SELECT yyyymm FROM cust_base WHERE ccode = '000042' ORDER BY yyyymm"))
    End Sub

    <Fact>
    Sub NewCustomer020RefusesACodeLongerThanSix()
        ' A supplied code of seven characters gets the failure text, and the count of 0 shows no
        ' customer row is written.
        Assert.Equal("코드자동등록실패" & ETX, Ask(Fresh(), "020", 0, Row(1, 2, "C123456", "Long", "", "", "", "", "", "", "", "", "", "", "", "", 1)))
        Assert.Equal("0", Rows("SELECT COUNT(*) FROM customer WHERE compname = 'Long'"))
    End Sub

    <Fact>
    Sub NewProduct021WritesItsRowsForEachOfficeAndStore()
        ' A second office and a second store make 2 × 2 combinations, so four invn_base and
        ' invn_real rows are expected, and one product_d row per office.
        Dim oTask = Fresh("INSERT INTO office VALUES (2)", "INSERT INTO storehouse VALUES (2)")
        ' No six-digit numeric product code exists yet (P1 is not numeric), so the code expected
        ' is 000001. The 1500 buy price becomes each store's invn_base price, and each invn_real
        ' row starts at 0.
        Assert.Equal("s" & ETX, Ask(oTask, "021", 0, Row("A1", 1, "", "Widget", "B123", "ADM", "Std", "EA", 2000, 1500, 10, "note", 1)))
        Assert.Equal("000001|ADM|B123|Widget|Std|1|10|A1|EA", Rows("SELECT code, code2, bcode, name, norm, taxmode, packqnt, classcode, unit FROM product_m WHERE name = 'Widget'"))
        Assert.Equal("1|1500|2000;2|1500|2000", Rows("SELECT ocode, buyprice, saleprice FROM product_d WHERE pcode = '000001' ORDER BY ocode"))
        Assert.Equal("1|1|1500;1|2|1500;2|1|1500;2|2|1500", Rows("SELECT ocode, scode, price FROM invn_base WHERE pcode = '000001' ORDER BY ocode, scode"))
        Assert.Equal("1|1|0;1|2|0;2|1|0;2|2|0", Rows("SELECT ocode, scode, qnt FROM invn_real WHERE pcode = '000001' ORDER BY ocode, scode"))
    End Sub

    <Fact>
    Sub ProductUpdate022ShortAndLongForm()
        Dim oTask = Fresh("INSERT INTO product_d (pcode, ocode, buyprice, saleprice) VALUES ('P1', 1, 900, 1000)")
        ' The three-field form only changes the barcodes. packqnt reads back as 0 and lastucode as
        ' empty.
        Assert.Equal("s" & ETX, Ask(oTask, "022", 0, Row("P1", "BC1", "BC2")))
        Assert.Equal("BC1|BC2|0|", Rows("SELECT bcode, bcode2, packqnt, lastucode FROM product_m"))
        ' In the long form a buy price of -1 keeps the stored 900 while the 2500 sale price is
        ' written. The header user U1 becomes lastucode.
        Assert.Equal("s" & ETX, Ask(oTask, "022", 0, Row("P1", "BC3", "BC4", 1, -1, 2500, 12)))
        Assert.Equal("BC3|BC4|12|U1", Rows("SELECT bcode, bcode2, packqnt, lastucode FROM product_m"))
        Assert.Equal("900|2500", Rows("SELECT buyprice, saleprice FROM product_d"))
        ' A non-negative buy price (800) does replace the stored one.
        Ask(oTask, "022", 0, Row("P1", "BC3", "BC4", 1, 800, 2600, 12))
        Assert.Equal("800|2600", Rows("SELECT buyprice, saleprice FROM product_d"))
    End Sub

    <Fact>
    Sub CustomerUpdate023()
        Assert.Equal("s" & ETX, Ask(Fresh(), "023", 0, Row("C1", "Name", "Alias", "C2", "Ceo", "Tel", "Fax", "SN", "Zip", "A1", "A2")))
        Assert.Equal("Name|Alias|C2|Ceo|Tel|Fax|SN|Zip|A1|A2", Rows("SELECT compname, compalias, code2, ceoname, telno1, fax, compsn, zipcode, addr1, addr2 FROM customer"))
    End Sub

    <Fact>
    Sub StockCount007InsertsThenUpdates()
        Dim oTask = Fresh()
        ' The first count inserts 5. The second sends 3, with the earlier 5 in its last field, and
        ' is expected to leave 8 = 5 + 3 in the same row.
        Assert.Equal("s" & ETX, Ask(oTask, "007", 0, Row(1, "2026-12-16", 1, 1, "P1", 5, 0)))
        Assert.Equal("5", Rows("SELECT qnt FROM invn_chk"))
        Assert.Equal("s" & ETX, Ask(oTask, "007", 0, Row(2, "2026-12-16", 1, 1, "P1", 3, 5)))
        Assert.Equal("8", Rows("SELECT qnt FROM invn_chk"))
    End Sub

    <Fact>
    Sub StockMove009MovesStockAndAPlanDoesNot()
        ' Store 2 starts at 0 of P1 so the move can be read back.
        Dim oTask = Fresh("INSERT INTO invn_real (ocode, scode, pcode, qnt) VALUES (1, 2, 'P1', 0)")
        ' A ten-field row is a real move: store 1 goes 100 → 96, store 2 goes 0 → 4, and the
        ' invn_move row gets arrive 1. The eleventh field 1 in the next row turns it into a plan
        ' in invn_move_plan with arrive 0, and it leaves stock untouched.
        Assert.Equal("s" & ETX, Ask(oTask, "009", 0, Row(1, 1, 1, 1, 2, "P1", 4, 0, "U1", 1500)))
        Assert.Equal("s" & ETX, Ask(oTask, "009", 0, Row(1, 1, 1, 1, 2, "P1", 6, 0, "U1", 1500, 1)))
        Assert.Equal("1|2|4|1500|U1|1", Rows("SELECT scode_o, scode_i, qnt, price, regucode, arrive FROM invn_move"))
        Assert.Equal("1|2|6|0", Rows("SELECT scode_o, scode_i, qnt, arrive FROM invn_move_plan"))
        Assert.Equal("96;4", Rows("SELECT qnt FROM invn_real ORDER BY scode"))
    End Sub

    <Fact>
    Sub ConsignInMovesStockAndConsignOutIsRecorded130And140()
        Dim oTask = Fresh("INSERT INTO invn_real (ocode, scode, pcode, qnt) VALUES (1, 2, 'P1', 0)")
        ' Command 130 moves 3 from store 1 to store 2 (97;3) and is recorded in invn_move with its
        ' fee. Command 140 writes a consign_sale row instead, and stock is expected unchanged by
        ' it.
        Assert.Equal("s" & ETX, Ask(oTask, "130", 0, Row(0, 0, 0, 1, 2, 3, 1500, 10, 1, 1, 1, 2, "C1", "P1", 0, 0, "in")))
        Assert.Equal("s" & ETX, Ask(oTask, "140", 0, Row(0, 0, 0, 1, 2, 3, 1500, 10, 1, 1, 1, 2, "C1", "P1", 0, 0, "out")))
        Assert.Equal("1|2|3|C1|10|in", Rows("SELECT scode_o, scode_i, qnt, ccode, fee, prnbigo FROM invn_move"))
        Assert.Equal("1|C1|P1|3|1500|10|out|1|2|U1", Rows("SELECT ocode, ccode, pcode, qnt, price, fee, bigo, scode_o, scode_i, regucode FROM consign_sale"))
        Assert.Equal("97;3", Rows("SELECT qnt FROM invn_real ORDER BY scode"))
    End Sub

    <Fact>
    Sub ConsignStockCount150InsertsThenUpdatesInALaterMinute()
        Dim oTask = Fresh()
        Assert.Equal("s" & ETX, Ask(oTask, "150", 0, Row(1, "2026-12-16", 1, 2, "P1", 7, 0)))
        Assert.Equal("2026-12-16|1|2|P1|7", Rows("SELECT DATE_FORMAT(dealdate, '%Y-%m-%d'), ocode, scode, pcode, qnt FROM Consign_chk"))
        ' Blanking dealtime puts the stored count outside the current minute. The second message
        ' then updates it to 7 + 3 = 10 rather than taking another path.
        Exec("UPDATE Consign_chk SET dealtime = ''")
        Assert.Equal("s" & ETX, Ask(oTask, "150", 0, Row(2, "2026-12-16", 1, 2, "P1", 3, 7)))
        Assert.Equal("10", Rows("SELECT qnt FROM Consign_chk"))
    End Sub

    <Fact>
    Sub ASCharge040SetsAndClears()
        Dim oTask = Fresh("INSERT INTO aslist_m (code) VALUES (5)")
        ' The last field 1 sets charge to the given user, and 0 clears it to empty.
        Assert.Equal("s" & ETX, Ask(oTask, "040", 0, Row(5, "U1", 1)))
        Assert.Equal("U1", Rows("SELECT charge FROM aslist_m"))
        Ask(oTask, "040", 0, Row(5, "U1", 0))
        Assert.Equal("", Rows("SELECT charge FROM aslist_m"))
    End Sub

    <Fact>
    Sub ASWorkLines110CountUpAndChargeWhatIsNotFree()
        Dim oTask = Fresh("INSERT INTO aslist_m (code) VALUES (5)")
        ' Header n is 1 and two rows follow. They get seq 1 and 2, and the master row gets today's
        ' workdate and state 9. Only the row with isfree 0 (3000) is added to the customer's
        ' nowmoney; the free 500 is not.
        Assert.Equal("s" & ETX, Ask(oTask, "110", 1, Row(5, "P1", 0, 0, 3000, 0, "C1", "fix"), Row(5, "P1", 4, 6, 500, 1, "C1", "free")))
        Assert.Equal("1|2|3|3000|0|fix;2|4|6|500|1|free", Rows("SELECT seq, typecode1, typecode2, amount, isfree, workbigo FROM aslist_d ORDER BY seq"))
        Assert.Equal("1|9", Rows("SELECT workdate = CURDATE(), state FROM aslist_m"))
        Assert.Equal("3000", Rows("SELECT nowmoney FROM customer"))
    End Sub

    <Fact>
    Sub ASPayment120WritesTheChargeAndMemoAndLowersNowmoney()
        ' Both amount and dc lower nowmoney: 3000 − 2000 − 100 = 900. The header user is stored as
        ' regucode.
        Assert.Equal("s" & ETX, Ask(Fresh("UPDATE customer SET nowmoney = 3000"), "120", 0, Row("C1", 2000, 100, 1, "U1", "as memo")))
        Assert.Equal("C1|2000|100|1|U1|U1|as memo", Rows("SELECT ccode, amount, dc, type, charge, regucode, bigo FROM receive"))
        Assert.Equal("900", Rows("SELECT nowmoney FROM customer"))
    End Sub

    <Fact>
    Sub SignatureCommands401And402ChangeNothingWhileTheFeatureIsNotBought()
        Dim oTask = Fresh("INSERT INTO receive (ccode) VALUES ('C1')")
        ' Command 401 answers "0" and 402 answers "s", yet the final check finds no sign_img row
        ' and sign_nid still 0.
        Assert.Equal("0" & ETX, Ask(oTask, "401", 0, "IMAGE"))
        Assert.Equal("s" & ETX, Ask(oTask, "402", 0, Row(1, "1")))
        Assert.Equal("0|0", Rows("SELECT (SELECT COUNT(*) FROM sign_img), sign_nid FROM receive"))
    End Sub
End Class
