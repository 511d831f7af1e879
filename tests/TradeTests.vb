Imports Xunit

Public Class TradeTests
    ''' <summary>
    ''' Automatic deal numbers are expected as today's yyMMdd, a four-digit counter and the user,
    ''' for example yyMMdd0001U1.
    ''' </summary>
    Private ReadOnly m_sDay As String = Format(Now, "yyMMdd")

    <Fact>
    Sub SaleEntry003MakesTheDealNumberAnd103ReusesIt()
        Dim oTask = Fresh("INSERT INTO options VALUES ('PDA-R자동거래번호', '1')")
        ' The 1100 price includes 10% tax at taxmode 1. Two units total 2200, split into amount
        ' 2000 and tax 200.
        Assert.Equal("s" & ETX, Ask(oTask, "003", 2, Trade(2, 1100, nSpec:=1)))
        ' Command 103 is expected to reuse the deal number made by 003. Its 3 × 1200 = 3600 splits
        ' into 3273 + 327 before the 100 dc is taken, so total is 3500.
        Assert.Equal("s" & ETX, Ask(oTask, "103", 2, Trade(3, 1200, dDC:=100, nSpec:=1)))
        ' A price of "abc" answers "f", and the later checks show it wrote no row and moved no
        ' stock.
        Assert.Equal("f" & ETX, Ask(oTask, "103", 2, Row(0, "Prod", "Std", 0, 0, 1, "abc", 1, 0, "C1", "P1", 0, 0, 0, "", 0, "")))
        Dim sDeal = m_sDay & "0001U1"
        Assert.Equal($"{m_sDay}0001U1|2|1100|2000|200|0|2200|{sDeal};{m_sDay}0002U1|3|1200|3273|327|100|3500|{sDeal}",
                     Rows("SELECT code, qnt, price, amount, tax, dc, total, deallistno FROM sale ORDER BY code"))
        ' The sale balance sums both totals, 2200 + 3500 = 5700. Stock falls by 2 + 3 to 95, and
        ' the nSpec flag keeps the last price, 1200, as a special price.
        Assert.Equal("5700|0", Rows("SELECT curn_baln_sale, curn_baln_buy FROM customer"))
        Assert.Equal("95", Rows("SELECT qnt FROM invn_real"))
        Assert.Equal("1200|1", Rows("SELECT amount, part FROM special_price"))
    End Sub

    <Fact>
    Sub BuyTaxFollowsTheCustomersTaxmodeUnlessTheProductIsTaxFree()
        Dim oTask = Fresh("INSERT INTO customer (code, taxmode) VALUES ('T0', 0), ('T2', 2)", "INSERT INTO product_m (code, taxmode) VALUES ('F', 0)")
        ' The customer's taxmode decides tax. At 0 there is none (1100). At 1 tax is inside the
        ' price (1000 + 100). At 2 tax is added on top (1100 + 110 = 1210). Product F with taxmode
        ' 0 has no tax even for C1.
        Assert.Equal("s" & ETX, Ask(oTask, "003", 1, Trade(1, 1100, "T0"), Trade(1, 1100), Trade(1, 1100, "T2"), Trade(1, 1100, "C1", "F")))
        Assert.Equal("T0|1100|0|1100;C1|1000|100|1100;T2|1100|110|1210;C1|1100|0|1100", Rows("SELECT ccode, amount, tax, total FROM buy ORDER BY code"))
        Assert.Equal("C1|2200|0;T0|1100|0;T2|1210|0", Rows("SELECT code, curn_baln_buy, curn_baln_sale FROM customer ORDER BY code"))
        ' Only the three P1 buys add stock (100 + 3), and no invn_real row appears for F.
        Assert.Equal("103", Rows("SELECT qnt FROM invn_real"))
    End Sub

    <Fact>
    Sub AmountIsRoundedToTheOptionsDecimalPlaces()
        ' 1.5 × 10.333 = 15.4995. Without the option it is stored as 15; with two decimal places,
        ' set before a new session starts, it becomes 15.5.
        Ask(Fresh("INSERT INTO customer (code) VALUES ('T0')"), "003", 1, Trade(1.5, 10.333, "T0"))
        Exec("INSERT INTO options VALUES ('금액소수점수', '2')")
        Ask(New CThreadTask(2), "003", 1, Trade(1.5, 10.333, "T0"))
        Assert.Equal("15;15.5", Rows("SELECT amount FROM buy ORDER BY code"))
    End Sub

    <Fact>
    Sub NegativeQuantityGoesToTheDisposalStoreWhileItExists()
        Dim oTask = Fresh("INSERT INTO options VALUES ('폐기창고자동등록', '1'), ('폐기창고코드', '9')", "INSERT INTO storehouse VALUES (9)",
                          "INSERT INTO invn_real (ocode, scode, pcode, qnt) VALUES (1, 9, 'P1', 0)")
        ' With the disposal option on, the −2 sale goes to store 9, whose stock goes 0 → 2. Once
        ' store 9 is deleted, the −3 goes to store 1, 100 → 103.
        Ask(oTask, "003", 2, Trade(-2, 100))
        Exec("DELETE FROM storehouse WHERE code = 9")
        Ask(oTask, "003", 2, Trade(-3, 100))
        Assert.Equal("9;1", Rows("SELECT scode FROM sale ORDER BY code"))
        Assert.Equal("1|103;9|2", Rows("SELECT scode, qnt FROM invn_real ORDER BY scode"))
    End Sub

    <Fact>
    Sub ReturnEntry203AnswersTheDealNumber()
        ' With automatic numbers on, 203 answers the number it made. Without the option it answers
        ' the row's own deal number, D-7, and the −1100 total lowers the sale balance.
        Assert.Equal(m_sDay & "0001U1" & ETX, Ask(Fresh("INSERT INTO options VALUES ('PDA-R자동거래번호', '1')"), "203", 2, Trade(-1, 1100, sDealNo:="D-7")))
        Assert.Equal(m_sDay & "0001U1|-1|-1100", Rows("SELECT deallistno, qnt, total FROM sale"))
        Assert.Equal("D-7" & ETX, Ask(Fresh(), "203", 2, Trade(-1, 1100, sDealNo:="D-7")))
        Assert.Equal("D-7|101|-1100", Rows("SELECT deallistno, invn_real.qnt, curn_baln_sale FROM sale, invn_real, customer"))
    End Sub

    <Fact>
    Sub ReturnEntries303TakeEachRowsDealNumber()
        ' Each 303 row keeps its own deal number. The trailing empty row still leaves the answer
        ' "s" and adds no sale row.
        Assert.Equal("s" & ETX, Ask(Fresh(), "303", 2, Trade(-1, 100, sDealNo:="D-1"), Trade(-2, 100, sDealNo:="D-2"), ""))
        Assert.Equal("-1|D-1;-2|D-2", Rows("SELECT qnt, deallistno FROM sale ORDER BY code"))
    End Sub

    <Fact>
    Sub Order004SavesTheMasterAndALinePerRow()
        ' One ordbook_m row is expected with order number 1, the office (3) of the header user and
        ' the second date as deldate. Each data row becomes a line with seq 1 and 2.
        Assert.Equal("s" & ETX, Ask(Fresh("UPDATE local_user SET ocode = 3"), "004", 1, Order(4, 500), Order(2, 300)))
        Assert.Equal("1|3|C1|1|2026-12-05|U1", Rows("SELECT ordno, ocode, ccode, part, DATE_FORMAT(deldate, '%Y-%m-%d'), ucode FROM ordbook_m"))
        Assert.Equal("1|1|P1|4|500;1|2|P1|2|300", Rows("SELECT ordno, seq, pcode, ordqnt, price FROM ordbook_d ORDER BY seq"))
    End Sub

    <Fact>
    Sub OrderMaster104AnswersTheNumberThatOrderLines204Use()
        Dim oTask = Fresh()
        ' Command 104 answers the new order number. An impossible date (February 30) answers "0",
        ' and 204 rows carry the number after their fields.
        Assert.Equal("1" & ETX, Ask(oTask, "104", 1, Order(4, 500)))
        Assert.Equal("0" & ETX, Ask(oTask, "104", 1, Order(4, 500).Replace("2026-12-01", "2026-02-30")))
        Assert.Equal("s" & ETX, Ask(oTask, "204", 1, Order(4, 500) & vbTab & "1", Order(2, 300) & vbTab & "1"))
        Assert.Equal("1|1|4;1|2|2", Rows("SELECT ordno, seq, ordqnt FROM ordbook_d ORDER BY seq"))
    End Sub

    <Fact>
    Sub OrderProcessing030DeliversTheLineAndWritesTheSaleOrBuy()
        Dim oTask = Fresh("INSERT INTO ordbook_d (ordno, seq, pcode, ordqnt) VALUES (1, 1, 'P1', 4), (2, 1, 'P1', 5)")
        ' The first row (kind 0) delivers 3 of the 4 ordered and writes a sale: 3 × 1100 = 3300,
        ' split as 3000 + 300. The second (kind 1) delivers all 5 and writes a buy of 5500. Stock
        ' ends at 100 − 3 + 5 = 102.
        Assert.Equal("s" & ETX, Ask(oTask, "030", 0, Row(0, 1, 1, "2026-12-01", "2026-12-02", "C1", 1, "P1", 4, 3, 1, "U1", 1100, "Prod", "Std"),
                                    Row(1, 1, 1, "2026-12-01", "2026-12-02", "C1", 2, "P1", 5, 5, 0, "U1", 1100, "Prod", "Std"), ""))
        Assert.Equal("1|2|3|2026-12-02;2|1|5|2026-12-02", Rows("SELECT ordno, deltype, delqnt, DATE_FORMAT(dealdate, '%Y-%m-%d') FROM ordbook_d ORDER BY ordno"))
        Assert.Equal("3|3000|300|3300", Rows("SELECT qnt, amount, tax, total FROM sale"))
        Assert.Equal("5|5500", Rows("SELECT qnt, total FROM buy"))
        Assert.Equal("3300|5500|102", Rows("SELECT curn_baln_sale, curn_baln_buy, qnt FROM customer, invn_real"))
    End Sub

    <Fact>
    Sub Delete025GivesBalanceAndStockBackOrAnswersF()
        Dim oTask = Fresh("INSERT INTO sale (code, ccode, pcode, qnt, total) VALUES ('S1', 'C1', 'P1', 2, 2200)",
                          "INSERT INTO buy (code, ccode, pcode, qnt, total) VALUES ('B1', 'C1', 'P1', 5, 500)",
                          "UPDATE customer SET curn_baln_sale = 2200, curn_baln_buy = 500")
        ' Deleting sale S1 gives back 2200 of sale balance and 2 units. Deleting buy B1 clears its
        ' 500 and removes 5 units, 100 + 2 − 5 = 97. Repeating the first delete answers "f"
        ' because the row is gone.
        Assert.Equal("s" & ETX, Ask(oTask, "025", 0, Row(1, "S1", 2, 2200, "C1", "P1", 1, 1)))
        Assert.Equal("s" & ETX, Ask(oTask, "025", 0, Row(2, "B1", 5, 500, "C1", "P1", 1, 1)))
        Assert.Equal("0|0|0|97", Rows("SELECT (SELECT COUNT(*) FROM sale) + (SELECT COUNT(*) FROM buy), curn_baln_sale, curn_baln_buy, qnt FROM customer, invn_real"))
        Assert.Equal("f" & ETX, Ask(oTask, "025", 0, Row(1, "S1", 2, 2200, "C1", "P1", 1, 1)))
    End Sub

    <Fact>
    Sub Payment006LowersTheBalanceAndTakesTheCardFee()
        Dim oTask = Fresh("INSERT INTO crcard VALUES (7, 2.5)", "UPDATE customer SET curn_baln_sale = 10000, curnpoint = 100")
        ' Type 5 with card 7 takes a 2.5% fee, 25 on 1000. Balance falls by amount, dc and used
        ' points, 10000 − 1000 − 100 − 20 − 500 − 300 = 8080. Points become 100 + 30 − 20 = 110.
        Assert.Equal("s" & ETX, Ask(oTask, "006", 0, Row(1, "C1", 1000, 100, "paid", 5, 7, "VISA", 30, 20)))
        ' A memo with an apostrophe is expected to be stored exactly as sent.
        Assert.Equal("s" & ETX, Ask(oTask, "006", 0, Row(1, "C1", 500, 0, "Kim's cash", 1, "", "", 0, 0)))
        Assert.Equal("s" & ETX, Ask(oTask, "006", 0, Row(1, "C1", 300, 0, "transfer", 2, 3, "KB", 0, 0)))
        Assert.Equal("C1|1000|100|5|7|VISA|25|paid|30|20;C1|500|0|1|||0|Kim's cash|0|0;C1|300|0|2|3|KB|0|transfer|0|0",
                     Rows("SELECT ccode, amount, dc, type, subcode, subMemo, fee, bigo, savepoint, usepoint FROM receive ORDER BY code"))
        Assert.Equal("8080|110", Rows("SELECT curn_baln_sale, curnpoint FROM customer"))
    End Sub
End Class
