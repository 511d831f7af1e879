Imports System.Threading
Imports MySQLDriverCS

''' <summary>
''' Handles one device session. Each instance is built with the session number, and doParsing is
''' called once per received message. Every database helper opens a fresh connection through DBInit
''' rather than reusing one. Across messages the instance keeps only the option cache, the last
''' generated deal number and the last inserted row id.
''' </summary>
Public Class CThreadTask

    ''' <summary>
    ''' Upper bound on the length of customer and product codes. NewCusEntry and NewProEntry pass it
    ''' to GetNextSEQFIXPart as the field length, and they reject any code longer than this, whether
    ''' typed or generated.
    ''' </summary>
    Private Const CODE_LEN As Integer = 6
    ''' <summary>
    ''' Connection used by whichever helper ran last. DBInit assigns a brand-new MySQLConnection to
    ''' it on every call, so its value only matters between a DBInit call and the DBTerminate that
    ''' follows in the same helper.
    ''' </summary>
    Private m_oConn As MySQLConnection = Nothing
    ''' <summary>
    ''' Host, database, user and password come from application settings when the instance is
    ''' created. GetRecordset, SQLExecute and the failure logs all read them. The database name is
    ''' also written into each command log line and tested by SlaveSave.
    ''' </summary>
    Private m_sDBHost As String = My.Settings.db_host
    Private m_sDBName As String = My.Settings.db_name
    Private m_sDBUser As String = My.Settings.db_user
    Private m_sDBPwd As String = My.Settings.db_pwd
    ''' <summary>
    ''' Holds the id returned by SELECT LAST_INSERT_ID() after the latest SQLExecute call made with
    ''' bGetLastInsertID = True. A call that did not ask for it, or that affected no rows, resets it
    ''' to 0. MasterSave, SignImgSave and AutoMakingSetProd_SaveSQL therefore read it straight after
    ''' their insert, before another statement runs.
    ''' </summary>
    Private m_nLastInsertID As Long
    ''' <summary>
    ''' Session number in text form. Together with clSEQ it forms the "[session:seq]" prefix on
    ''' every log line, so log entries can be matched to a message; clSEQ is overwritten at the
    ''' start of each doParsing call.
    ''' </summary>
    Private clNo As String = ""
    Private clSEQ As Long
    ''' <summary>
    ''' Cache of option values for this session, filled lazily by GetOptionValue. Once a key is
    ''' stored, it is never reread from the options table for the life of the instance.
    ''' </summary>
    Private m_Options As Hashtable = Nothing
    ''' <summary>
    ''' Deal number created by the last "003" or "203" message when automatic deal numbers are
    ''' enabled. A following "103" message reuses it, so its rows land on the same deal.
    ''' </summary>
    Private m_sDealNo As String = ""
    ''' <summary>
    ''' Only records the session number and creates the empty option cache; no database work happens
    ''' until doParsing runs.
    ''' </summary>
    Public Sub New(ByVal SessionID As Long)
        clNo = SessionID.ToString
        m_Options = New Hashtable
    End Sub
    ''' <summary>
    ''' Decodes one message and returns the reply. The message is rows separated by CR: row 0 is a
    ''' tab-separated header (location, user code, command number, row value) and the remaining rows
    ''' are the payload. The command number selects a case below, which sets sMsg, and the reply is
    ''' sMsg followed by Chr(3). Any exception ends the message with "f" plus Chr(3), while an empty
    ''' message returns an empty string with no terminator.
    ''' </summary>
    Public Function doParsing(ByVal recData As String, ByVal nSEQ As Long) As String
        Dim i As Integer
        Dim j As Integer
        Dim sReturn As String
        Dim rowData() As String
        Dim colData() As String
        Dim sCmdNum As String
        Dim iRow As Integer
        Dim sRow As String

        Dim ULoc As String = ""

        sCmdNum = ""
        iRow = 0
        sRow = ""
        Dim sMsg As String = ""

        Dim sUserCode As String = ""
        sReturn = ""
        ' Stored before any work, so every log line written while this message is processed
        ' carries its sequence.
        clSEQ = nSEQ

        Try
            ' An empty message is only logged. sReturn stays "", so the caller gets an empty reply
            ' rather than one ending in Chr(3).
            If recData = "" Then
                xLog.Save_Log_Exception(Nothing, "[" & clNo & ":" & clSEQ.ToString & "] 0 byte Message Received")
            Else
                ' Splits on CR only; any LF from a CRLF stream stays at the start of the following
                ' row.
                rowData = recData.Split(vbCr)

                ' The header must have at least four tab-separated fields. Fewer raise
                ' IndexOutOfRangeException, which the Catch turns into the "f" reply.
                colData = rowData(0).Split(vbTab)

                ULoc = colData(0)
                sUserCode = colData(1)
                sCmdNum = colData(2)
                ' The header's fourth field minus one becomes the buy/sale code handed to
                ' InsertDataField, where 0 means buy and 1 means sale. For example, a header value
                ' of "2" gives iRow = 1 (sale) and "1" gives 0 (buy). A blank or non-numeric value
                ' gives Val = 0 and iRow = -1, which matches neither.
                iRow = Val(colData(3)) - 1

                ''처음행은 헤드 이므로 루프 돌지 않는다
                For i = 1 To rowData.Length - 1
                    ' Rows 1 onward are joined back with a CR between rows and none after the
                    ' last, so "H<CR>A<CR>B" yields sRow = "A<CR>B". A header-only message leaves
                    ' sRow empty. Most cases below split sRow again or strip its CRs.
                    If i <> rowData.Length - 1 Then
                        sRow = sRow & rowData(i) & vbCr
                    Else
                        sRow = sRow & rowData(i)
                    End If
                Next

                ' One reader variable shared by the query cases; each case that fills it closes it
                ' before leaving.
                Dim oDR As MySQLDataReader = Nothing
                Select Case sCmdNum
                    ' Echoes the payload back unchanged.
                    Case "444"
                        sMsg = sRow
                    Case "100"
                        sMsg = "s"
                    ' Only logs the payload with the database name and answers "good"; nothing
                    ' touches the database.
                    Case "777"
                        xLog.Save_Log("777자동연결", m_sDBName & ";" & sRow & "###")
                        sMsg = "good"
                    ' Runs the payload as a query against a separate database whose connection
                    ' values are given inline. It answers "s" when the first row's cnt column is
                    ' greater than "0". The comparison is between strings, so "0" gives "f" while
                    ' counts such as "3" or "12" give "s". No row gives "f" and a failed query
                    ' gives "e"; only "s" and "f" carry a trailing CR.
                    Case "001"
                        If GetRecordset2(oDR, sRow, "webhost.example", "<DB_USER>", "<DB_PASSWORD>", "webhost") = True Then
                            If oDR.Read() Then
                                If oDR("cnt").ToString > "0" Then
                                    sMsg = "s" & vbCr
                                Else
                                    sMsg = "f" & vbCr
                                End If
                            Else
                                sMsg = "f" & vbCr
                            End If
                            oDR.Close()
                            oDR = Nothing
                        Else
                            sMsg = "e"
                        End If
                    ' Runs the payload as a query and streams the result back as "s", then each
                    ' row's columns joined by tabs and ended by CR. Two rows (a, b) and (c, d)
                    ' give "sa<TAB>b<CR>c<TAB>d<CR>". A failed query answers "e" plus CR.
                    Case "002"
                        xLog.Save_Log("002일반쿼리", m_sDBName & ";" & sRow & "###")
                        If GetRecordset(oDR, sRow) = True Then
                            sMsg = "s"
                            Do While oDR.Read()
                                sMsg &= oDR(0).ToString
                                For j = 1 To oDR.FieldCount - 1
                                    sMsg = sMsg & vbTab & oDR(j).ToString
                                Next
                                sMsg &= vbCr
                            Loop
                            oDR.Close()
                            oDR = Nothing
                        Else
                            sMsg = "e" & vbCr
                        End If
                    ' Buy or sale lines, one CR-separated row each, with at most 17 tab-separated
                    ' fields; more raise an index error and answer "f". "003" starts a deal and
                    ' "103" continues it on the same session. Rows are inserted in order, and the
                    ' first failed row answers "f" and stops the loop, leaving earlier rows in
                    ' place.
                    Case "003", "103" ''입고등록 
                        Dim sField(16) As String
                        Dim sTrade() As String = sRow.Split(vbCr)
                        xLog.Save_Log("003매입매출", m_sDBName & ";" & sRow & "###")
                        Dim sDeallistNo As String = ""
                        ' A deal number is attached only to sales (iRow = 1), and only when the
                        ' automatic deal number option is "1". "003" generates a new number and
                        ' remembers it in m_sDealNo; "103" reuses that remembered value, so it
                        ' must arrive after a "003" on the same session. In every other case
                        ' sDeallistNo stays empty.
                        If iRow = 1 Then

                            If GetOptionValue("PDA-R자동거래번호") = "1" Then
                                If sCmdNum = "003" Then
                                    sDeallistNo = CreateNewDeallistNo(sUserCode)
                                    m_sDealNo = sDeallistNo
                                Else
                                    sDeallistNo = m_sDealNo
                                End If
                            End If
                        End If

                        For j = 0 To sTrade.Length - 1
                            Dim sVal() As String = sTrade(j).Split(vbTab)
                            ' sField is filled field by field and not cleared between rows, so a
                            ' row with fewer fields keeps the trailing values of the row before
                            ' it.
                            For k = 0 To sVal.Length - 1
                                sField(k) = sVal(k)
                            Next
                            If InsertDataField(iRow, sUserCode, sField, sDeallistNo) = False Then
                                sMsg = "f"
                                Exit For
                            End If
                            sMsg = "s"
                        Next
                    ' Single return line: only the first payload row is used, with up to 18
                    ' fields. With automatic deal numbers enabled, a new number is generated and
                    ' remembered; otherwise field 16 supplies it. On success the reply is the deal
                    ' number itself, so the device learns which number was used; on failure it is
                    ' "f".
                    Case "203" ''반품,환입등록 
                        Dim sField(17) As String
                        Dim sTrade() As String = sRow.Split(vbCr)
                        xLog.Save_Log("203매입매출", m_sDBName & ";" & sRow & "###")
                        Dim sDeallistNo As String = ""

                        Dim sVal() As String = sTrade(0).Split(vbTab)

                        For k = 0 To sVal.Length - 1
                            sField(k) = sVal(k)
                        Next

                        If GetOptionValue("PDA-R자동거래번호") = "1" Then
                            sDeallistNo = CreateNewDeallistNo(sUserCode)
                            m_sDealNo = sDeallistNo
                        Else
                            sDeallistNo = sField(16)
                        End If

                        If InsertDataField(iRow, sUserCode, sField, sDeallistNo) = True Then
                            sMsg = sDeallistNo
                        Else
                            sMsg = "f"
                        End If
                    ' Return lines, each taking its deal number from field 16 of its own row. A
                    ' row that splits into a single field, such as a blank line, is skipped; if
                    ' every row is skipped, sMsg stays "" and the reply is just Chr(3). The first
                    ' failed insert answers "f" and stops the loop.
                    Case "303" ''반품,환입등록 
                        Dim sField(17) As String
                        Dim sTrade() As String = sRow.Split(vbCr)
                        xLog.Save_Log("303매입매출", m_sDBName & ";" & sRow & "###")
                        Dim sDeallistNo As String = ""

                        For j = 0 To sTrade.Length - 1
                            Dim sVal() As String = sTrade(j).Split(vbTab)
                            If sVal.Length <> 1 Then
                                For k = 0 To sVal.Length - 1
                                    sField(k) = sVal(k)
                                Next
                                sDeallistNo = sField(16)
                                If InsertDataField(iRow, sUserCode, sField, sDeallistNo) = False Then
                                    sMsg = "f"
                                    Exit For
                                End If
                                sMsg = "s"
                            End If
                        Next
                    ' Whole order in one message. The first row creates the order master, and the
                    ' order number it returns is used for the detail of every row, the first
                    ' included. The reply is "s" once the loop finishes, because SlaveSave logs
                    ' its own failures instead of reporting them.
                    Case "004" ''주문등록 
                        Dim sField(13) As String
                        Dim sTrade() As String = sRow.Split(vbCr)
                        xLog.Save_Log("004주문등록", m_sDBName & ";" & sRow & "###")
                        ''주문 마스터 등록 후 리턴 되는 번호로 정보를 계속 저장
                        Dim OrderNo As Long
                        For j = 0 To sTrade.Length - 1
                            Dim sVal() As String = sTrade(j).Split(vbTab)
                            For k = 0 To sVal.Length - 1
                                sField(k) = sVal(k)
                            Next
                            If j = 0 Then
                                ' MasterSave returns 0 when the master insert affected no rows;
                                ' the details are then saved against order number 0.
                                OrderNo = MasterSave(sUserCode, sField)
                            End If
                            SlaveSave(sUserCode, sField, OrderNo)
                        Next
                        sMsg = "s"
                    ' Creates only the order master from the first payload row and answers with
                    ' the new order number, or "0" if nothing was inserted. The details arrive
                    ' separately with command "204".
                    Case "104" ''주문 마스터 등록
                        Dim sField(13) As String
                        Dim OrderNo As Long = 0
                        Dim sTrade() As String = sRow.Split(vbCr)
                        xLog.Save_Log("104주문등록", m_sDBName & ";" & sRow & "###")
                        Dim sVal() As String = sTrade(0).Split(vbTab)
                        For k = 0 To sVal.Length - 1
                            sField(k) = sVal(k)
                        Next
                        OrderNo = MasterSave(sUserCode, sField)
                        sMsg = OrderNo.ToString
                    ' Detail rows for an order created earlier by "104". Each row carries the
                    ' order number in field 14, so rows need 15 fields.
                    Case "204" ''주문등록 
                        Dim sField(14) As String
                        Dim sTrade() As String = sRow.Split(vbCr)
                        xLog.Save_Log("204주문등록", m_sDBName & ";" & sRow & "###")
                        Dim OrderNo As Long
                        For j = 0 To sTrade.Length - 1
                            Dim sVal() As String = sTrade(j).Split(vbTab)
                            For k = 0 To sVal.Length - 1
                                sField(k) = sVal(k)
                            Next
                            ' Implicit String-to-Long conversion: a non-numeric field raises
                            ' InvalidCastException and the reply becomes "f", after any earlier
                            ' rows were already saved.
                            OrderNo = sField(14)
                            SlaveSave(sUserCode, sField, OrderNo)
                        Next
                        sMsg = "s"
                    ' Executes the payload through GetRecordset and answers "s" when the reader
                    ' was obtained, "e" otherwise. The payload is logged only on success.
                    Case "005" ''수정삭제 
                        If GetRecordset(oDR, sRow) = True Then
                            xLog.Save_Log("005수정삭제", m_sDBName & ";" & sRow & "###")
                            sMsg = "s"
                            oDR.Close()
                            oDR = Nothing
                        Else
                            sMsg = "e"
                        End If

                    ' Receipt entry: one row of at least ten tab-separated fields (office,
                    ' customer, amount, discount, memo, cash type, type code, type name, points
                    ' saved, points used). Insert_Reception does the insert and the balance
                    ' updates, and the reply is always "s".
                    Case "006" ''입금등록 
                        Dim sField(10) As String
                        Dim nOcode As Long
                        Dim sCcode As String
                        Dim Price As Double
                        Dim DC As Double
                        Dim Memo As String
                        Dim dSavePoint As Double
                        Dim dUsePoint As Double
                        Dim sGubunCode As String
                        Dim sGubunName As String
                        Dim iCashType As Integer
                        Dim dFee As Double

                        ' Removing the CRs turns the payload into one tab-separated line. This
                        ' also drops a trailing CR that would otherwise stick to the last field.
                        sRow = Replace(sRow, vbCr, "")

                        ' The Split result replaces the declared array, so the declared size
                        ' neither limits nor pads the field count. Fewer than ten fields raise an
                        ' index error and answer "f".
                        sField = sRow.Split(vbTab)
                        nOcode = Val(sField(0))
                        sCcode = sField(1)
                        Price = Val(sField(2))
                        DC = Val(sField(3))
                        Memo = sField(4)
                        iCashType = Val(sField(5))
                        sGubunCode = sField(6)
                        sGubunName = sField(7)
                        dSavePoint = Val(sField(8))
                        dUsePoint = Val(sField(9))

                        ' Only cash type 5 looks up a fee rate, using field 6 as the card code.
                        ' For any other type dFee stays 0, and Insert_Reception stores a fee of 0.
                        If iCashType = 5 Then ''카드- 카드 수수료 처리루틴 추가 211126
                            dFee = GetFee(sGubunCode) ''카드 수수료를 가져온다
                        End If

                        xLog.Save_Log("006입금등록", m_sDBName & ";" & sRow & "###")

                        Call Insert_Reception(nOcode, sCcode, Price, DC, Memo, iCashType, sGubunCode, sGubunName, dSavePoint, dUsePoint, dFee, sUserCode)
                        sMsg = "s"
                    ' Stock count entry. Field 0 is the switch SilsaDataEntry uses: "1" inserts a
                    ' new count row and anything else updates the existing one.
                    Case "007" ''재고실사 
                        Dim sField(6) As String
                        Dim sCCODE As String
                        Dim sSdate As String
                        Dim iOcode As Integer
                        Dim iScode As Integer
                        Dim sPcode As String
                        Dim dQnt As Double
                        Dim dOldQnt As Double

                        sRow = Replace(sRow, vbCr, "")
                        sField = sRow.Split(vbTab)
                        sCCODE = sField(0).ToString
                        sSdate = sField(1).ToString
                        iOcode = Val(sField(2))
                        iScode = Val(sField(3))
                        sPcode = sField(4).ToString
                        dQnt = Val(sField(5))
                        dOldQnt = Val(sField(6))

                        xLog.Save_Log("007재고실사", m_sDBName & ";" & sRow & "###")
                        SilsaDataEntry(sCCODE, sSdate, iOcode, iScode, sPcode, dQnt, dOldQnt)

                        sMsg = "s"
                    ' Answers with the database upgrade version held in g_sDBUpGradeVer, without
                    ' touching the database.
                    Case "008" ''DB 업그레이드 버전
                        sMsg = g_sDBUpGradeVer
                    ' Stock move between offices and storehouses. The first ten fields are
                    ' required. Field 10 (the move or plan flag) is optional and defaults to 0.
                    ' The four box and piece quantities in fields 11-14 are read only when all of
                    ' them are present; otherwise all four are 0.
                    Case "009" ''재고이동
                        Dim sField(14) As String
                        Dim sCCODE As String
                        Dim iIpOffice As Integer
                        Dim iCulOffice As Integer
                        Dim sPcode As String
                        Dim dQnt As Double
                        Dim dG_Qnt As Double
                        Dim iIpStore As Integer
                        Dim iCulStore As Integer
                        Dim sRegUser As String
                        Dim dPrice As Double
                        Dim iGubun As Integer
                        Dim dBoxQnt As Double
                        Dim dPicQnt As Double
                        Dim dG_BoxQnt As Double
                        Dim dG_PicQnt As Double

                        iGubun = 0
                        sRow = Replace(sRow, vbCr, "")
                        sField = sRow.Split(vbTab)
                        sCCODE = sField(0).ToString
                        iCulOffice = Val(sField(1).ToString)
                        iCulStore = Val(sField(2).ToString)
                        iIpOffice = Val(sField(3).ToString)
                        iIpStore = Val(sField(4).ToString)
                        sPcode = sField(5).ToString
                        dQnt = Val(sField(6).ToString)
                        dG_Qnt = Val(sField(7).ToString)
                        sRegUser = sField(8).ToString
                        dPrice = Val(sField(9).ToString)

                        ' A flag of 0 means an actual move that also changes stock. Any other
                        ' value records a planned move in invn_move_plan without touching stock.
                        If sField.Length >= 11 Then
                            iGubun = Val(sField(10).ToString)
                        Else
                            iGubun = 0
                        End If

                        If sField.Length >= 15 Then
                            dBoxQnt = Val(sField(11).ToString)
                            dG_BoxQnt = Val(sField(12).ToString)
                            dPicQnt = Val(sField(13).ToString)
                            dG_PicQnt = Val(sField(14).ToString)
                        Else
                            dBoxQnt = 0.0
                            dG_BoxQnt = 0.0
                            dPicQnt = 0.0
                            dG_PicQnt = 0.0
                        End If

                        If iGubun = 0 Then
                            xLog.Save_Log("009재고이동", m_sDBName & ";" & sRow & "###")
                        Else
                            xLog.Save_Log("009재고이동계획", m_sDBName & ";" & sRow & "###")
                        End If
                        ' Field 0 is passed as MoveDataEntry's sGubun, so "1" inserts a new move
                        ' row and any other value updates today's matching row.
                        Call MoveDataEntry(sCCODE, iCulOffice, iCulStore, iIpOffice, iIpStore, sPcode, dBoxQnt, dG_BoxQnt, dPicQnt, dG_PicQnt, dQnt, dG_Qnt, sRegUser, dPrice, iGubun)
                        sMsg = "s"
                    ' New customer from one row of 17 fields. The reply is NewCusEntry's result
                    ' text ("s" or a failure message) rather than a fixed code.
                    Case "020" ''신규거래처등록 
                        Dim sField(16) As String
                        Dim nPart As Integer
                        Dim nTax As Integer
                        Dim sCompCode As String = ""
                        Dim sCompName As String = ""
                        Dim sCeoname As String = ""
                        Dim sCompsn As String = ""
                        Dim sTelno1 As String = ""
                        Dim sFax As String = ""
                        Dim sHPNo As String = ""
                        Dim sZipCode As String = ""
                        Dim sAddr1 As String = ""
                        Dim sAddr2 As String = ""
                        Dim sStatus As String = ""
                        Dim sItem As String = ""
                        Dim sEmail As String = ""
                        Dim sBigo As String = ""
                        Dim nOCODE As Long

                        sRow = Replace(sRow, vbCr, "")
                        sField = sRow.Split(vbTab)
                        nPart = Val(sField(0).ToString)
                        nTax = Val(sField(1).ToString)
                        sCompCode = sField(2).ToString
                        sCompName = sField(3).ToString
                        sCeoname = sField(4).ToString
                        sCompsn = sField(5).ToString
                        sTelno1 = sField(6).ToString
                        sFax = sField(7).ToString
                        sHPNo = sField(8).ToString
                        sZipCode = sField(9).ToString
                        sAddr1 = sField(10).ToString
                        sAddr2 = sField(11).ToString
                        sStatus = sField(12).ToString
                        sItem = sField(13).ToString
                        sEmail = sField(14).ToString
                        sBigo = sField(15).ToString
                        nOCODE = Val(sField(16).ToString)

                        xLog.Save_Log("020신규거래처등록", m_sDBName & ";" & sRow)

                        sMsg = NewCusEntry(nPart, nTax, sCompCode, sCompName, sCeoname, sCompsn, sTelno1, sFax, sHPNo, sZipCode, sAddr1, sAddr2, sStatus, sItem, sEmail, sBigo, nOCODE, sUserCode)
                    ' New product from one row of 13 fields. Field 4 goes to the barcode parameter
                    ' and field 5 to the admin code parameter; the reply is NewProEntry's result
                    ' text.
                    Case "021" ''신규상품등록 
                        Dim sField(12) As String
                        Dim sBunrugu As String
                        Dim nTax As Integer
                        Dim sProcode As String
                        Dim sProname As String
                        Dim sAcode As String
                        Dim sBcode As String
                        Dim sProgubun As String
                        Dim sBogandan As String
                        Dim dSaleprice As Double
                        Dim dBuyprice As Double
                        Dim nQnt As Integer
                        Dim sRemark As String
                        Dim nOcode As Integer

                        sRow = Replace(sRow, vbCr, "")
                        sField = sRow.Split(vbTab)
                        sBunrugu = sField(0).ToString
                        nTax = Val(sField(1).ToString)
                        sProcode = sField(2).ToString
                        sProname = sField(3).ToString
                        sBcode = sField(4).ToString
                        sAcode = sField(5).ToString
                        sProgubun = sField(6).ToString
                        sBogandan = sField(7).ToString
                        dSaleprice = Val(sField(8).ToString)
                        dBuyprice = Val(sField(9).ToString)
                        nQnt = Val(sField(10).ToString)
                        sRemark = sField(11).ToString
                        nOcode = Val(sField(12).ToString)

                        xLog.Save_Log("021신규상품등록", m_sDBName & ";" & sRow)
                        sMsg = NewProEntry(sBunrugu, nTax, sProcode, sProname, sBcode, sAcode, sProgubun, sBogandan, dSaleprice, dBuyprice, nQnt, sRemark, nOcode)

                    ' Product edit. The raw field array goes to ProductUpdate, which decides from
                    ' its length whether prices are also changed.
                    Case "022" ''상품수정 
                        Dim strData() As String

                        sRow = Replace(sRow, vbCr, "")

                        strData = sRow.Split(vbTab)

                        xLog.Save_Log("022상품수정", m_sDBName & ";" & sRow)
                        sMsg = ProductUpdate(strData, sUserCode)
                    ' Customer edit. CustomerUpdate expects 11 fields with the customer code
                    ' first.
                    Case "023" ''거래처수정 
                        Dim strData() As String

                        sRow = Replace(sRow, vbCr, "")

                        strData = sRow.Split(vbTab)

                        xLog.Save_Log("023거래처수정", m_sDBName & ";" & sRow)
                        sMsg = CustomerUpdate(strData)

                    ' Deletes one buy or sale line and reverses its effect. The eight fields are
                    ' kind (2 = buy, anything else = sale), trade code, quantity, amount,
                    ' customer, product, office and storehouse. The line is logged only when the
                    ' delete succeeded.
                    Case "025" ''입출삭제 
                        Dim sField(7) As String
                        Dim iBuySaleGu As Integer
                        Dim sTradeNum As String
                        Dim dTotalQnt As Double
                        Dim dTotalMoney As Double
                        Dim sCcode As String
                        Dim sPcode As String
                        Dim iOcode As Integer
                        Dim iScode As Integer

                        sRow = Replace(sRow, vbCr, "")
                        sField = sRow.Split(vbTab)

                        iBuySaleGu = Val(sField(0).ToString)
                        sTradeNum = sField(1).ToString
                        dTotalQnt = Val(sField(2).ToString)
                        dTotalMoney = Val(sField(3).ToString)
                        sCcode = sField(4).ToString
                        sPcode = sField(5).ToString
                        iOcode = Val(sField(6).ToString)
                        iScode = Val(sField(7).ToString)

                        If DeleteBuySaleList(iBuySaleGu, sTradeNum, dTotalQnt, dTotalMoney, sCcode, sPcode, iOcode, iScode) = True Then
                            xLog.Save_Log("025입출삭제", m_sDBName & ";" & sRow & "###")
                            sMsg = "s"
                        Else
                            sMsg = "f"
                        End If
                    ' Order receipt processing. The loop stops one row before the end, so the
                    ' payload is expected to end with a CR that leaves an empty last row; without
                    ' it, the final real row is ignored. Each processed row must have at least 15
                    ' fields, or an index error answers "f" after earlier rows were already
                    ' applied.
                    Case "030"
                        '' 주문설정

                        Dim sField(14) As String
                        Dim sUnit() As String
                        Dim sVal() As String
                        sUnit = sRow.Split(vbCr)

                        xLog.Save_Log("030주문처리", m_sDBName & ";" & sRow)
                        For j = 0 To sUnit.Length - 2
                            sVal = sUnit(j).Split(vbTab)
                            For k = 0 To 14
                                sField(k) = sVal(k)
                            Next
                            OrderDispos(sField)
                        Next
                        sMsg = "s"
                    ' Assigns or clears the handler of an AS record: field 2 = "1" stores the user
                    ' in field 1, and any other value clears it.
                    Case "040"
                        ''선택취소
                        Dim sField(2) As String
                        Dim nAScode As Long
                        Dim sCharge As String
                        Dim sGubun As String

                        sRow = Replace(sRow, vbCr, "")
                        sField = sRow.Split(vbTab)

                        nAScode = Val(sField(0))
                        sCharge = sField(1)
                        sGubun = sField(2)

                        xLog.Save_Log("040선택취소", m_sDBName & ";" & sRow)

                        Call AS_Chois(nAScode, sCharge, sGubun)
                        sMsg = "s"
                    ' AS detail rows of eight tab-separated fields each (record code, product, two
                    ' type codes, amount, free flag, customer, memo). Every row is inserted in
                    ' turn and the reply is "s".
                    Case "110" ''AS입고  처리등록 2012.07.12
                        Dim sField(7) As String
                        Dim sVal() As String

                        sVal = sRow.Split(vbCr)

                        xLog.Save_Log("110AS처리등록", m_sDBName & ";" & sRow)

                        For j = 0 To sVal.Length - 1
                            Dim sUnit() As String = sVal(j).Split(vbTab)
                            For k = 0 To 7
                                sField(k) = sUnit(k)
                            Next
                            ASInsertDataField(iRow, sUserCode, sField)
                        Next
                        sMsg = "s"
                    ' AS payment: one row of six fields, whose first field is stored as the
                    ' customer code of the receipt.
                    Case "120"
                        ''AS입금  처리등록 2012.07.18
                        Dim sField(5) As String
                        Dim sASCODE As String
                        Dim dAmount As Double
                        Dim dDc As Double
                        Dim iType As Integer
                        Dim sCharge As String
                        Dim sBigo As String

                        sRow = Replace(sRow, vbCr, "")

                        sField = sRow.Split(vbTab)

                        sASCODE = sField(0)
                        dAmount = Val(sField(1))
                        dDc = Val(sField(2))
                        iType = Val(sField(3))
                        sCharge = sField(4)
                        sBigo = sField(5)

                        xLog.Save_Log("120AS입금등록", m_sDBName & ";" & sRow)

                        ASInsert_Reception(sASCODE, dAmount, dDc, iType, sBigo, sCharge)
                        sMsg = "s"
                    ' Consignment lines. Each row needs at least 17 fields because the memo is
                    ' read from field 16, while fields 0-2, 14 and 15 are not read. "130" records
                    ' a consignment transfer that also moves stock; "140" records a consignment
                    ' sale without a stock change. An empty payload yields a single empty row,
                    ' whose index error answers "f".
                    Case "130", "140" ''위탁입고/출고 거래입력처리 2012.11.07
                        Dim sVal() As String

                        sVal = sRow.Split(vbCr)

                        If sCmdNum = "130" Then
                            xLog.Save_Log("130위탁입고", m_sDBName & ";" & sRow & "###")
                        Else
                            xLog.Save_Log("140위탁출고", m_sDBName & ";" & sRow & "###")
                        End If

                        For j = 0 To sVal.Length - 1
                            Dim sUnit() As String = sVal(j).Split(vbTab)
                            Dim dBoxQnt As Double
                            Dim dPiceQnt As Double
                            Dim dQnt As Double
                            Dim dPrice As Double
                            Dim dFee As Double

                            Dim iCulOffice As Integer
                            Dim iCulStore As Integer
                            Dim iIpOffice As Integer
                            Dim iIpStore As Integer
                            Dim sCcode As String
                            Dim sPcode As String
                            Dim sBigo As String

                            dBoxQnt = Val(sUnit(3).ToString)
                            dPiceQnt = Val(sUnit(4).ToString)
                            dQnt = Val(sUnit(5).ToString)
                            dPrice = Val(sUnit(6).ToString)
                            dFee = Val(sUnit(7).ToString)
                            iCulOffice = Val(sUnit(8).ToString)
                            iCulStore = Val(sUnit(9).ToString)
                            iIpOffice = Val(sUnit(10).ToString)
                            iIpStore = Val(sUnit(11).ToString)
                            sCcode = sUnit(12).ToString
                            sPcode = sUnit(13).ToString
                            sBigo = sUnit(16).ToString

                            If (sCmdNum = "130") Then
                                ConsignAddDataEntry(iCulOffice, iCulStore, iIpOffice, iIpStore, sPcode, dBoxQnt, dPiceQnt, dQnt, sUserCode, dPrice, sCcode, dFee, sBigo)
                            Else
                                ConsignSaleDataEntry(iCulOffice, iCulStore, iIpOffice, iIpStore, sPcode, dBoxQnt, dPiceQnt, dQnt, sUserCode, dPrice, sCcode, dFee, sBigo)
                            End If
                            sMsg = "s"
                        Next

                    ' Consignment stock count, using the same seven-field layout as "007" but
                    ' written to the consignment count table.
                    Case "150" ''위탁실사 
                        Dim sField(6) As String
                        Dim sCCODE As String
                        Dim sSdate As String
                        Dim iOcode As Integer
                        Dim iScode As Integer
                        Dim sPcode As String
                        Dim dQnt As Double
                        Dim dOldQnt As Double

                        sRow = Replace(sRow, vbCr, "")
                        sField = sRow.Split(vbTab)
                        sCCODE = sField(0).ToString
                        sSdate = sField(1).ToString
                        iOcode = Val(sField(2))
                        iScode = Val(sField(3))
                        sPcode = sField(4).ToString
                        dQnt = Val(sField(5))
                        dOldQnt = Val(sField(6))

                        xLog.Save_Log("150위탁실사", m_sDBName & ";" & sRow & "###")
                        ConsignSilsaDataEntry(sCCODE, sSdate, iOcode, iScode, sPcode, dQnt, dOldQnt)

                        sMsg = "s"

                    ' Stores a signature image and answers with its new id. Assigning 0 makes the
                    ' reply start as "0", and it stays "0" when the signature option is not 8517
                    ' or when nothing was inserted.
                    Case "401" ''전자서명 사인 이미지 수신, 저장
                        sMsg = 0 ''실패, db에 저장실패
                        If GetOptionValue("PDAR전자서명", "0") <> "8517" Then
                            Exit Select
                        End If
                        Dim sField() As String
                        Dim sSignImg As String
                        Dim iSignNID As Integer

                        sRow = Replace(sRow, vbCr, "")
                        sField = sRow.Split(vbTab)

                        sSignImg = sField(0).ToString
                        iSignNID = SignImgSave(sSignImg)
                        sMsg = iSignNID.ToString

                        xLog.Save_Log("401사인이미지저장", m_sDBName & ";" & sRow & "###")
                    ' Links receipts to a stored signature: field 0 is the signature id and field
                    ' 1 a comma-separated list of receipt codes. When the signature option is not
                    ' 8517, the reply is "s" without any update. Otherwise the reply is "s" when
                    ' at least one receipt row changed and "e" when none did.
                    Case "402" ''전자서명 수신코드로  입금건 사인 업데이트
                        sMsg = "s"
                        If GetOptionValue("PDAR전자서명", "0") <> "8517" Then
                            Exit Select
                        End If
                        Dim sField() As String
                        Dim nSignNID As String
                        Dim sReceipt As String

                        sRow = Replace(sRow, vbCr, "")
                        sField = sRow.Split(vbTab)

                        nSignNID = Val(sField(0).ToString)
                        sReceipt = sField(1).ToString ''다수의 코드인 경우 콤마로 구분
                        If RecvSignUpdate(nSignNID, sReceipt) = True Then
                            sMsg = "s"
                        Else
                            sMsg = "e"
                        End If

                        xLog.Save_Log("402입금사인업데이트", m_sDBName & ";" & sRow & "###")
                End Select

                ' The reply is logged before the terminator is added.
                xLog.Save_Log_Socket("S[" & clNo & ":" & clSEQ.ToString & "]", sMsg)
                ' Chr(3) marks the end of the reply for the device.
                sReturn = sMsg & Chr(3)
            End If
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
            sReturn = "f" & Chr(3)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Removes a buy or sale line by its code and reverses it: the customer's buy or sale balance
    ''' drops by dTotalMoney, and stock is corrected by dTotalQnt. Deleting a sale of 5 units worth
    ''' 10000 lowers curn_baln_sale by 10000 and adds 5 back to stock. Deleting a purchase with the
    ''' same numbers lowers curn_baln_buy by 10000 and removes 5 from stock. Returns True only when
    ''' the delete removed a row.
    ''' </summary>
    Private Function DeleteBuySaleList(ByVal iBSG As Integer, ByVal sTradeNum As String, ByVal dTotalQnt As Double, ByVal dTotalMoney As Double, ByVal sCcode As String, ByVal sPcode As String, ByVal iOcode As Integer, ByVal iScode As Integer) As Boolean
        ''입력한 건 삭제 및 잔액 수정 iBSG=2 매입, 그 외 매출
        Dim sSQL As String
        Dim sGUBUN As String
        Dim sMoneyType As String
        Dim bResult As Boolean = False


        ' Here 2 means buy, a numbering different from InsertDataField, where "0" is buy.
        If iBSG = 2 Then
            sGUBUN = "buy"
            sMoneyType = "curn_baln_buy"
            ' A purchase added stock, so deleting it must subtract; a sale removed stock, so its
            ' quantity is added back as sent.
            dTotalQnt = dTotalQnt * -1
        Else
            sGUBUN = "sale"
            sMoneyType = "curn_baln_sale"
        End If

        Try
            sSQL = ""
            sSQL = sSQL & "DELETE FROM " & sGUBUN
            sSQL = sSQL & " WHERE code = @code "

            ' Balance and stock are touched only when the delete removed at least one row, so
            ' repeating the same delete changes nothing and returns False. The results of the two
            ' follow-up updates are not checked.
            If SQLExecute(sSQL, False, New Dictionary(Of String, Object) From {{"@code", sTradeNum}}) > 0 Then
                sSQL = ""
                sSQL = sSQL & "UPDATE customer SET "
                ' Adds the negated amount, so dTotalMoney 10000 produces "curn_baln_sale +
                ' -10000".
                sSQL = sSQL & sMoneyType & "=" & sMoneyType & " + " & dTotalMoney * (-1)
                sSQL = sSQL & ", lastmodify = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "' "
                sSQL = sSQL & " WHERE code = '" & sCcode & "'"
                SQLExecute(sSQL)
                Call UpdateStockQty(sPcode, iOcode, dTotalQnt, iScode)
                bResult = True
            Else
                bResult = False
            End If


        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
            bResult = False
        End Try

        Return bResult

    End Function
    ''상품제고 조정 함수 
    Private Sub UpdateStockQty(ByVal pcode As String, ByVal iDestOCODE As Integer, ByVal qnt As Double, Optional ByVal shouse As Integer = 1, Optional ByVal bSetProdChekcSkip As Boolean = False)
        ' Adds qnt (negative to remove) to the real stock of product pcode at office iDestOCODE
        ' and storehouse shouse. Zero quantities and product "000000" do nothing. Unless
        ' bSetProdChekcSkip is True, a product with bmanage = 2 is left alone when the two set
        ' options are 2852 and 1, the same condition under which InsertDataField deducts a set's
        ' components instead. If no invn_real row exists for the product, office and storehouse,
        ' the UPDATE changes nothing.
        Dim sSQL As String
        If qnt = 0 Then Exit Sub

        If pcode = "000000" Then
            '' 기본 상품이면 통과
            Exit Sub
        End If

        ' Callers that already made this check, or that are adjusting the components of a set,
        ' pass True to skip the two option lookups and the product query.
        If bSetProdChekcSkip = False Then
            If Val(GetOptionValue("세트관리", "0")) = 2852 Then
                If Val(GetOptionValue("세트상품처리방식", "0")) = 1 Then
                    sSQL = "SELECT bmanage FROM product_m WHERE code = '" & pcode & "'"
                    If Val(GetSQLResult(sSQL)) = 2 Then
                        Exit Sub
                    End If
                End If
            End If
        End If

        sSQL = ""
        sSQL = sSQL & "UPDATE invn_real SET"
        sSQL = sSQL & " qnt = qnt + " & qnt
        sSQL = sSQL & ",lastmodify = NOW()"
        sSQL = sSQL & " WHERE pcode = '" & pcode & "'"
        sSQL = sSQL & " AND ocode = " & iDestOCODE
        ' Storehouse 0 is treated as storehouse 1; for example, shouse = 0 updates the row with
        ' scode = 1.
        sSQL = sSQL & " AND scode = " & IIf(shouse = 0, 1, shouse)

        SQLExecute(sSQL)

    End Sub

    ''' <summary>
    ''' Records a stock count line. sGubun "1" inserts a new invn_chk row with dQnt. Any other value
    ''' updates the row for the same date, office, storehouse and product, setting its quantity to
    ''' dQnt + dOldQnt; a recount of 3 on top of 7 counted earlier stores 10.
    ''' </summary>
    Private Sub SilsaDataEntry(ByVal sGubun As String, ByVal sSdate As String, ByVal iOcode As Integer, ByVal iScode As Integer, ByVal sPcode As String, ByVal dQnt As Double, ByVal dOldQnt As Double)
        Dim sSQL As String
        Dim changeQnt As Double = dQnt + dOldQnt

        Try
            If sGubun = "1" Then
                sSQL = ""
                sSQL = sSQL & "INSERT INTO invn_chk "
                sSQL = sSQL & " ( dealdate, ocode, scode, pcode, qnt ) "
                sSQL = sSQL & " VALUES ( "
                sSQL = sSQL & " '" & sSdate & "' "
                sSQL = sSQL & ", " & iOcode
                sSQL = sSQL & ", " & iScode
                sSQL = sSQL & ", '" & sPcode & "' "
                sSQL = sSQL & ", " & dQnt
                sSQL = sSQL & " ) "
                If SQLExecute(sSQL) <> 0 Then
                    Exit Sub
                End If
            Else
                sSQL = ""
                sSQL = sSQL & "UPDATE invn_chk SET "
                sSQL = sSQL & " dealdate = '" & sSdate & "' "
                sSQL = sSQL & ", qnt = " & changeQnt
                sSQL = sSQL & " WHERE scode = " & iScode
                sSQL = sSQL & " AND pcode = '" & sPcode & "' "
                sSQL = sSQL & " AND ocode = " & iOcode
                sSQL = sSQL & " AND scode = " & iScode
                sSQL = sSQL & " AND dealdate = '" & sSdate & "' "
                SQLExecute(sSQL)
            End If
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try


    End Sub
    ''' <summary>
    ''' Inserts an opening balance row in cust_base for the given month; mon defaults to the current
    ''' year and month in yyyyMM form. CreateBaseBaln calls it with "000000" and with each month
    ''' already present.
    ''' </summary>
    Private Sub InsertBaseBaln(ByVal CCode As String, ByVal amount_buy As Double, ByVal amount_sale As Double, Optional ByVal mon As String = "")
        Dim sSQL As String
        ''파라미터 초기화
        If mon = "" Then
            mon = Format(Now, "yyyyMM")
        End If

        sSQL = ""
        sSQL = sSQL & "INSERT INTO cust_base"
        sSQL = sSQL & " (yyyymm, ccode, baln_buy, baln_sale)"
        sSQL = sSQL & " VALUES ("
        sSQL = sSQL & " '" & mon & "'"
        sSQL = sSQL & ",'" & CCode & "'"
        sSQL = sSQL & "," & amount_buy
        sSQL = sSQL & "," & amount_sale
        sSQL = sSQL & ")"
        SQLExecute(sSQL)
    End Sub
    ''' <summary>
    ''' Returns the fee rate of the card whose numeric code is sCardCode, read from crcard; Val
    ''' turns a non-numeric code into 0. An exception, or a query that cannot run, gives 0, and
    ''' Insert_Reception then stores a fee of 0.
    ''' </summary>
    Private Function GetFee(ByVal sCardCode As String) As Double
        Dim oDR As MySQLDataReader = Nothing

        Dim sSQL As String
        GetFee = 0
        Try
            sSQL = ""
            sSQL = sSQL & "SELECT fee "
            sSQL = sSQL & " FROM crcard "
            sSQL = sSQL & " WHERE code = " & Val(sCardCode)
            If GetRecordset(oDR, sSQL) = True Then
                oDR.Read()
                GetFee = Val(oDR("fee"))
                oDR.Close()
                oDR = Nothing
            End If
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
            GetFee = 0
        End Try

    End Function
    ''' <summary>
    ''' Records a stock move or planned move. sGubun "1" inserts a row dated today. Any other value
    ''' updates today's row for the same offices, storehouses, product and user, storing the sums of
    ''' the new and previous quantities (pqut + g_pQut, and likewise for box and piece counts). The
    ''' stock change uses pqut alone, so on updates it acts as the increment.
    ''' </summary>
    Private Sub MoveDataEntry(ByVal sGubun As String, ByVal iCulOffice As Integer, ByVal iCulStore As Integer, ByVal iIpOffice As Integer, ByVal iIpStore As Integer, ByVal pcode As String, ByVal pBoxqnt As Double, ByVal g_pBoxqnt As Double, ByVal pPiceqnt As Double, ByVal g_pPiceqnt As Double, ByVal pqut As Double, ByVal g_pQut As Double, ByVal sUserCode As String, ByVal pPrice As Double, ByVal iGubun As Integer)
        Dim sSQL As String
        Dim sTblNM As String

        ' iGubun selects the table: 0 writes invn_move and marks the row arrived (1); any other
        ' value writes invn_move_plan with arrive 0.
        If iGubun = 0 Then
            sTblNM = "invn_move"
        Else
            sTblNM = "invn_move_plan"
        End If

        Dim sumQnt As Double = pqut + g_pQut
        Dim sumBoxNM As Double = pBoxqnt + g_pBoxqnt
        Dim sumPiceNum As Double = pPiceqnt + g_pPiceqnt
        Try
            If sGubun = "1" Then
                sSQL = ""
                sSQL = sSQL & "INSERT INTO " & sTblNM
                sSQL = sSQL & " ( ocode_o, ocode_i, scode_o, scode_i, pcode, boxqnt, piceqnt, qnt, price, dealdate, regucode, arrive ) "
                sSQL = sSQL & " VALUES ( "
                sSQL = sSQL & " " & iCulOffice
                sSQL = sSQL & ", " & iIpOffice
                sSQL = sSQL & ", " & iCulStore
                sSQL = sSQL & ", " & iIpStore
                sSQL = sSQL & ", '" & pcode & "' "
                sSQL = sSQL & ", " & pBoxqnt
                sSQL = sSQL & ", " & pPiceqnt
                sSQL = sSQL & ", " & pqut
                sSQL = sSQL & ", " & pPrice
                sSQL = sSQL & ", '" & Format(Today, "yyyy-MM-dd") & "' "
                sSQL = sSQL & ", '" & sUserCode & "' "
                If iGubun = 0 Then
                    sSQL = sSQL & ", 1"
                Else
                    sSQL = sSQL & ", 0"
                End If
                sSQL = sSQL & " ) "
                SQLExecute(sSQL)
            Else
                sSQL = ""
                sSQL = sSQL & "UPDATE " & sTblNM & " SET "
                sSQL = sSQL & " boxqnt = " & sumBoxNM
                sSQL = sSQL & ",piceqnt = " & sumPiceNum
                sSQL = sSQL & ",qnt = " & sumQnt
                sSQL = sSQL & " WHERE ocode_o = " & iCulOffice
                sSQL = sSQL & " AND ocode_i = " & iIpOffice
                sSQL = sSQL & " AND scode_o = " & iCulStore
                sSQL = sSQL & " AND scode_i = " & iIpStore
                sSQL = sSQL & " AND pcode = '" & pcode & "' "
                sSQL = sSQL & " AND dealdate = '" & Format(Today, "yyyy-MM-dd") & "' "
                sSQL = sSQL & " AND regucode = '" & sUserCode & "' "
                SQLExecute(sSQL)
            End If

            ' Only actual moves change stock: pqut is added at the receiving office and storehouse
            ' and subtracted at the sending one. Moving 4 units from office 1, store 2 to office
            ' 3, store 1 gives +4 at (3,1) and -4 at (1,2).
            If iGubun = 0 Then
                Call UpdateStockQty(pcode, iIpOffice, pqut, iIpStore)
                Call UpdateStockQty(pcode, iCulOffice, pqut * (-1), iCulStore)
            End If

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try


    End Sub

    ''' <summary>
    ''' Consignment transfer: inserts an invn_move row (marked arrived, with customer, fee, memo and
    ''' HHmm time). It then moves pqut from the sending office and storehouse to the receiving one,
    ''' following the same stock rule as MoveDataEntry.
    ''' </summary>
    Private Sub ConsignAddDataEntry(ByVal iCulOffice As Integer, ByVal iCulStore As Integer, ByVal iIpOffice As Integer, ByVal iIpStore As Integer, ByVal pcode As String, ByVal pBoxqnt As Double, ByVal pPiceqnt As Double, ByVal pqut As Double, ByVal sUserCode As String, ByVal pPrice As Double, ByVal ccode As String, ByVal pFee As Double, ByVal bigo As String)
        Dim sSQL As String

        Try

            sSQL = ""
            sSQL = sSQL & "INSERT INTO invn_move"
            sSQL = sSQL & " ( ocode_o, ocode_i, scode_o, scode_i, pcode, boxqnt, piceqnt, qnt, price, dealdate, regucode, arrive ,ccode , fee ,prnbigo, dealtime ) "
            sSQL = sSQL & " VALUES ( "
            sSQL = sSQL & " " & iCulOffice
            sSQL = sSQL & ", " & iIpOffice
            sSQL = sSQL & ", " & iCulStore
            sSQL = sSQL & ", " & iIpStore
            sSQL = sSQL & ", '" & pcode & "' "
            sSQL = sSQL & ", " & pBoxqnt
            sSQL = sSQL & ", " & pPiceqnt
            sSQL = sSQL & ", " & pqut
            sSQL = sSQL & ", " & pPrice
            sSQL = sSQL & ", '" & Format(Today, "yyyy-MM-dd") & "' "
            sSQL = sSQL & ", '" & sUserCode & "' "
            sSQL = sSQL & ", 1"
            sSQL = sSQL & ", '" & ccode & "' "
            sSQL = sSQL & ", " & pFee
            sSQL = sSQL & ", '" & bigo & "' "
            sSQL = sSQL & ",'" & Format(Now, "HHmm") & "'"
            sSQL = sSQL & " ) "
            SQLExecute(sSQL)

            Call UpdateStockQty(pcode, iIpOffice, pqut, iIpStore)

            Call UpdateStockQty(pcode, iCulOffice, pqut * (-1), iCulStore)


        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try


    End Sub


    ''' <summary>
    ''' Consignment sale: inserts one consign_sale row using the sending office as ocode, plus both
    ''' storehouses. Unlike ConsignAddDataEntry, it leaves stock unchanged.
    ''' </summary>
    Private Sub ConsignSaleDataEntry(ByVal iCulOffice As Integer, ByVal iCulStore As Integer, ByVal iIpOffice As Integer, ByVal iIpStore As Integer, ByVal pcode As String, ByVal pBoxqnt As Double, ByVal pPiceqnt As Double, ByVal pqut As Double, ByVal sUserCode As String, ByVal pPrice As Double, ByVal ccode As String, ByVal pFee As Double, ByVal bigo As String)
        Dim sSQL As String

        Try

            sSQL = ""
            sSQL = sSQL & "INSERT INTO consign_sale"
            sSQL = sSQL & " (ocode, ccode, pcode, qnt, price, fee "
            sSQL = sSQL & ", boxqnt, piceqnt, bigo, scode_o, scode_i, dealdate, regucode, dealtime)"
            sSQL = sSQL & " VALUES ( "
            sSQL = sSQL & " " & iCulOffice
            sSQL = sSQL & ", '" & ccode & "' "
            sSQL = sSQL & ", '" & pcode & "' "
            sSQL = sSQL & ", " & pqut
            sSQL = sSQL & ", " & pPrice
            sSQL = sSQL & ", " & pFee
            sSQL = sSQL & ", " & pBoxqnt
            sSQL = sSQL & ", " & pPiceqnt
            sSQL = sSQL & ", '" & bigo & "' "
            sSQL = sSQL & ", " & iCulStore
            sSQL = sSQL & ", " & iIpStore
            sSQL = sSQL & ", '" & Format(Today, "yyyy-MM-dd") & "' "
            sSQL = sSQL & ", '" & sUserCode & "' "
            sSQL = sSQL & ",'" & Format(Now, "HHmm") & "'"
            sSQL = sSQL & " ) "
            SQLExecute(sSQL)

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try

    End Sub

    ''' <summary>
    ''' Consignment stock count with the same insert/update rule as SilsaDataEntry, written to
    ''' Consign_chk with an HHmm time on inserts. The update sets qnt to dQnt + dOldQnt.
    ''' </summary>
    Private Sub ConsignSilsaDataEntry(ByVal sGubun As String, ByVal sSdate As String, ByVal iOcode As Integer, ByVal iScode As Integer, ByVal sPcode As String, ByVal dQnt As Double, ByVal dOldQnt As Double)
        Dim sSQL As String
        Dim changeQnt As Double = dQnt + dOldQnt

        Try
            If sGubun = "1" Then
                sSQL = ""
                sSQL = sSQL & "INSERT INTO Consign_chk "
                sSQL = sSQL & " ( dealdate, ocode, scode, pcode, qnt, dealtime) "
                sSQL = sSQL & " VALUES ( "
                sSQL = sSQL & " '" & sSdate & "' "
                sSQL = sSQL & ", " & iOcode
                sSQL = sSQL & ", " & iScode
                sSQL = sSQL & ", '" & sPcode & "' "
                sSQL = sSQL & ", " & dQnt
                sSQL = sSQL & ",'" & Format(Now, "HHmm") & "'"
                sSQL = sSQL & " ) "
                If SQLExecute(sSQL) <> 0 Then
                    Exit Sub
                End If
            Else
                sSQL = ""
                sSQL = sSQL & "UPDATE Consign_chk SET "
                sSQL = sSQL & " dealdate = '" & sSdate & "' "
                sSQL = sSQL & ", qnt = " & changeQnt
                sSQL = sSQL & " WHERE scode = " & iScode
                sSQL = sSQL & " AND pcode = '" & sPcode & "' "
                sSQL = sSQL & " AND ocode = " & iOcode
                sSQL = sSQL & " AND scode = " & iScode
                sSQL = sSQL & " AND dealdate = '" & sSdate & "' "
                SQLExecute(sSQL)
            End If
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try


    End Sub

    ''' <summary>
    ''' Creates a customer. A blank code is replaced by the next numeric six-digit code, and a code
    ''' that is still empty or longer than CODE_LEN answers "코드자동등록실패". The row uses the company
    ''' name as its alias, today as the registration date, zero open and close dates and the user as
    ''' handler. CreateBaseBaln then adds zero opening balances. An exception answers "거래처등록실패".
    ''' </summary>
    Private Function NewCusEntry(ByVal nPart As Integer, ByVal nTax As Integer, ByVal sCompCode As String, ByVal sCompName As String, ByVal sCeoname As String, ByVal sCompsn As String, ByVal sTelno1 As String, ByVal sFax As String, ByVal sHPNo As String, ByVal sZipCode As String, ByVal sAddr1 As String, ByVal sAddr2 As String, ByVal sStatus As String, ByVal sItem As String, ByVal sEmail As String, ByVal sBigo As String, ByVal nOCODE As Long, ByVal sUserCode As String) As String
        '20 거래처등록
        '출력자료    "s" = 성공
        '    "코드자동등록실패"    코드 생성 실패
        '    "거래처등록실패"      실패
        Dim sRet As String

        sRet = "s"

        Try
            ' With an empty prefix, GetNextSEQFIXPart returns the largest all-digit six-character
            ' code plus one, so "000123" becomes "000124". When the largest is "999999", the
            ' result would need seven digits and comes back empty, which the next check reports.
            If Trim(sCompCode) = "" Then
                ''코드가 없으면 자동생성으로 한다
                sCompCode = GetNextSEQFIXPart("customer", "code", CODE_LEN, sCompCode)
            End If

            If Trim(sCompCode) = "" Then
                sRet = "코드자동등록실패"
                Exit Try
            Else
                ' A code supplied by the device is held to the same length limit as a generated
                ' one.
                If Len(sCompCode) > CODE_LEN Then
                    sRet = "코드자동등록실패"
                    Exit Try
                End If
            End If

            Dim sCurDate As String
            Dim sSQL As String

            sCurDate = Format(Now, "yyyy-MM-dd")
            sSQL = ""
            sSQL = sSQL & "INSERT INTO customer "
            sSQL = sSQL & " ( code, ocode, compname, compalias, ceoname, compsn, telno1, fax, hpno, zipcode, addr1, addr2, status, item, regdate, opendate, closedate, part, taxmode, email, bigo, charge )"
            sSQL = sSQL & " VALUES ( "
            sSQL = sSQL & " '" & sCompCode & "' "
            sSQL = sSQL & ", " & nOCODE
            ' Free-text fields go through CnvSQLData, which doubles quotes and backslashes; codes,
            ' numbers and phone fields are inserted as sent.
            sSQL = sSQL & ", '" & CnvSQLData(sCompName) & "' "
            sSQL = sSQL & ", '" & CnvSQLData(sCompName) & "' "
            sSQL = sSQL & ", '" & CnvSQLData(sCeoname) & "' "
            sSQL = sSQL & ", '" & sCompsn & "' "
            sSQL = sSQL & ", '" & sTelno1 & "' "
            sSQL = sSQL & ", '" & sFax & "' "
            sSQL = sSQL & ", '" & sHPNo & "' "
            sSQL = sSQL & ", '" & sZipCode & "' "
            sSQL = sSQL & ", '" & CnvSQLData(sAddr1) & "' "
            sSQL = sSQL & ", '" & CnvSQLData(sAddr2) & "' "
            sSQL = sSQL & ", '" & CnvSQLData(sStatus) & "' "
            sSQL = sSQL & ", '" & CnvSQLData(sItem) & "' "
            sSQL = sSQL & ", '" & sCurDate & "' "
            sSQL = sSQL & ", '0000-00-00' "
            sSQL = sSQL & ", '0000-00-00' "
            sSQL = sSQL & ", " & nPart
            sSQL = sSQL & ", " & nTax
            sSQL = sSQL & ", '" & CnvSQLData(sEmail) & "' "
            sSQL = sSQL & ", '" & CnvSQLData(sBigo) & "' "
            sSQL = sSQL & ", '" & sUserCode & "' "
            sSQL = sSQL & " ) "
            SQLExecute(sSQL)

            ' Must follow the insert, since the opening balance rows refer to the new customer
            ' code.
            CreateBaseBaln(sCompCode, 0, 0)

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
            sRet = "거래처등록실패"
        End Try

        NewCusEntry = sRet

    End Function
    ''' <summary>
    ''' Gives a customer an opening balance row for the special month "000000" and one for every
    ''' month that already has rows in cust_base. If two months already exist, three rows are
    ''' inserted.
    ''' </summary>
    Private Sub CreateBaseBaln(ByVal CCode As String, ByVal fAmount_buy As Double, ByVal fAmount_sale As Double)
        Dim sSQL As String
        Dim oDR As MySQLDataReader = Nothing

        InsertBaseBaln(CCode, fAmount_buy, fAmount_sale, "000000")

        sSQL = ""
        sSQL = sSQL & "SELECT yyyymm FROM cust_base"
        ' GROUP BY yields each existing month once, however many customers already have a row for
        ' it.
        sSQL = sSQL & " WHERE yyyymm <> '000000'"
        sSQL = sSQL & " GROUP BY yyyymm"
        sSQL = sSQL & " ORDER BY yyyymm"

        If GetRecordset(oDR, sSQL) = True Then
            Do While oDR.Read()
                Call InsertBaseBaln(CCode, fAmount_buy, fAmount_sale, oDR(0))
            Loop
            oDR.Close()
            oDR = Nothing
        End If


    End Sub
    ''' <summary>
    ''' Records a payment from customer cCode and adjusts the customer. For card payments (type 5),
    ''' the stored fee is Price × dFee / 100 truncated: 10000 at 2.5 gives 250, and so does 10001.
    ''' Text values travel as parameters. When the insert succeeds, the sale balance falls by Price
    ''' + DC + dUsePoint and the point balance changes by dSavePoint - dUsePoint.
    ''' </summary>
    Private Sub Insert_Reception(ByVal nOcode As Long, ByVal cCode As String, ByVal Price As Double, ByVal DC As Double, ByVal Memo As String, ByVal iCashType As Integer, ByVal sGubunCode As String, ByVal sGubunName As String, ByVal dSavePoint As Double, ByVal dUsePoint As Double, ByVal dFee As Double, ByVal UserCode As String)
        Dim sSQL As String
        Dim Price2 As Double
        Dim fee As Double

        If iCashType = 5 Then
            fee = Fix(Price * (dFee / 100))
        End If

        Try
            sSQL = ""
            sSQL = sSQL & "INSERT INTO receive"
            sSQL = sSQL & " (ocode, dealdate, expiredate, ccode, amount, dc, type, subcode, subMemo, fee, charge, regucode, bigo, savepoint, usepoint, dealtime)"
            sSQL = sSQL & " VALUES"
            sSQL = sSQL & " ("
            sSQL = sSQL & nOcode
            sSQL = sSQL & ", '" & Format(Now, "yyyy-MM-dd") & "' "
            sSQL = sSQL & ", '0000-00-00' "
            sSQL = sSQL & ", @ccode "
            sSQL = sSQL & ", " & Price
            sSQL = sSQL & ", " & DC
            sSQL = sSQL & ", " & iCashType
            ' Type 5 stores the card code, card name and computed fee. Type 1 stores an empty code
            ' and name with fee 0. Every other type stores the code and name with fee 0.
            If iCashType = 5 Then
                sSQL = sSQL & ", @subcode "
                sSQL = sSQL & ", @submemo "
                sSQL = sSQL & ", " & fee
            ElseIf iCashType = 1 Then
                sSQL = sSQL & ", '' "
                sSQL = sSQL & ", '' "
                sSQL = sSQL & ", 0 "
            Else
                sSQL = sSQL & ", @subcode "
                sSQL = sSQL & ", @submemo "
                sSQL = sSQL & ", 0 "
            End If
            sSQL = sSQL & ", @ucode "
            sSQL = sSQL & ", @ucode "
            sSQL = sSQL & ", @memo "
            sSQL = sSQL & ", " & dSavePoint
            sSQL = sSQL & ", " & dUsePoint
            sSQL = sSQL & ", '" & Format(Now, "HHmm") & "' "
            sSQL = sSQL & ")"

            If SQLExecute(sSQL, False, New Dictionary(Of String, Object) From {{"@ccode", cCode}, {"@subcode", sGubunCode}, {"@submemo", sGubunName}, {"@ucode", UserCode}, {"@memo", Memo}}) > 0 Then
                ' Discount and used points settle the balance just as paid money does: 9000 paid,
                ' 500 discount and 500 points lower curn_baln_sale by 10000. A zero total skips
                ' the update.
                Price2 = Price + DC + dUsePoint
                If Price2 <> 0 Then
                    sSQL = ""
                    sSQL = sSQL & "UPDATE customer SET"
                    sSQL = sSQL & " curn_baln_sale = curn_baln_sale + " & Price2 * (-1)
                    sSQL = sSQL & ", lastmodify = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
                    sSQL = sSQL & " WHERE code = '" & cCode & "'"
                    SQLExecute(sSQL)
                End If

                If dSavePoint - dUsePoint <> 0 Then
                    sSQL = ""
                    sSQL = sSQL & "UPDATE customer SET"
                    ' Subtraction binds tighter than &, so the net change is computed first. 100
                    ' saved and 30 used appends "+ 70"; more used than saved appends a negative
                    ' number such as "+ -30".
                    sSQL = sSQL & " curnpoint = curnpoint + " & dSavePoint - dUsePoint
                    sSQL = sSQL & ", lastmodify = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
                    sSQL = sSQL & " WHERE code = '" & cCode & "'"
                    SQLExecute(sSQL)
                End If

            End If

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try
    End Sub

    ''' <summary>
    ''' Records an AS payment in receive, with the handler as both charge and registrant, an empty
    ''' deal list number and an HH:mm time. If the insert succeeds, UpdateCurnBaln lowers the
    ''' customer's nowmoney by amount + discount; 5000 and 500 give -5500.
    ''' </summary>
    Private Sub ASInsert_Reception(ByVal sCcode As String, ByVal dAmount As Double, ByVal dDC As Double, ByVal iType As Integer, ByVal sBigo As String, ByVal sCharge As String)
        Dim sSQL As String
        Dim dAmount2 As Double
        Try
            sSQL = ""
            sSQL = sSQL & "INSERT INTO receive "
            sSQL = sSQL & " ( dealdate, ccode, amount, dc, type"
            sSQL = sSQL & ", charge, bigo, regucode, deallistno, dealtime"
            sSQL = sSQL & ")"
            sSQL = sSQL & " VALUES"
            sSQL = sSQL & " ("
            sSQL = sSQL & " '" & Format(Now, "yyyy-MM-dd") & "'"
            sSQL = sSQL & ",'" & sCcode & "'"
            sSQL = sSQL & ", " & dAmount
            sSQL = sSQL & ", " & dDC
            sSQL = sSQL & ", " & iType
            sSQL = sSQL & ",'" & sCharge & "'"
            sSQL = sSQL & ",'" & sBigo & "'"
            sSQL = sSQL & ",'" & sCharge & "'"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",'" & Format(Now, "HH:mm") & "'"
            sSQL = sSQL & " )"

            If SQLExecute(sSQL) > 0 Then
                dAmount2 = dAmount + dDC
                Call UpdateCurnBaln(sCcode, dAmount2 * (-1))
            End If
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try
    End Sub

    ''' <summary>
    ''' Splits qnt × Price into supply amount and VAT according to the VAT type from GetVATType. The
    ''' total is first rounded to the number of decimals set by the amount-decimals option. Type 0
    ''' keeps the whole total as supply. Type 1 treats VAT as included: 11000 → 10000 + 1000, and
    ''' 1000 → 909 + 91. Type 2 adds 10%: 1000 → 1000 + 100. Any other type leaves both outputs as
    ''' the caller had them.
    ''' </summary>
    Private Sub GetCalcVat(ByVal CCode As String, ByVal pcode As String, ByVal qnt As Double, ByVal Price As Double, ByRef OutGong As Double, ByRef OutVAT As Double)

        Dim mTotSaleAmount As Double  '' 총금액 
        Dim iDigit As Long  '' 소수점 자리수

        iDigit = Val(GetOptionValue("금액소수점수", "0"))
        mTotSaleAmount = RoundArith(qnt * Price, iDigit)

        Select Case GetVATType(CCode, pcode)
            Case 0 ''면세
                OutGong = mTotSaleAmount
                OutVAT = 0
            Case 1 ''내수세액(포함된 금액)
                OutGong = RoundArith(mTotSaleAmount / 1.1, 0)
                OutVAT = mTotSaleAmount - OutGong
            Case 2 ''외부세액(부가세 추가된 금액)
                OutGong = mTotSaleAmount
                OutVAT = RoundArith(mTotSaleAmount * 0.1, 0)
        End Select

    End Sub

    ''' <summary>
    ''' A product whose taxmode is "0" makes the line tax-free whatever the customer says; otherwise
    ''' the customer's taxmode decides. Product "000000" skips the product check, and a failed
    ''' product lookup falls through to the customer. If the customer cannot be read, the result
    ''' stays 0.
    ''' </summary>
    Private Function GetVATType(ByVal CCode As String, ByVal pcode As String) As Integer
        ''거래처에 정의된 부과세 구분을 반환 0 = 면세 ,1= 부과세포함 2= 부가세 별도
        Dim oDR As MySQLDataReader = Nothing
        Dim sSQL As String
        GetVATType = 0

        If pcode <> "000000" Then
            sSQL = "SELECT taxmode FROM product_m WHERE code = '" & pcode & "'"
            Try
                If GetRecordset(oDR, sSQL) = True Then
                    oDR.Read()
                    If oDR("taxmode").ToString = "0" Then
                        oDR.Close()
                        Exit Function
                    End If
                    oDR.Close()
                    oDR = Nothing
                End If
            Catch ex As Exception
                xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
            End Try
        End If
        sSQL = "SELECT taxmode FROM customer WHERE code = '" & CCode & "'"

        Try
            If GetRecordset(oDR, sSQL) = True Then
                oDR.Read()
                GetVATType = oDR("taxmode")
                oDR.Close()
                oDR = Nothing
            End If
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try

    End Function

    ''' <summary>
    ''' Rounds half away from zero to Factor decimals by scaling, adding or subtracting 0.5, and
    ''' truncating with Fix. For example, 2.125 with Factor 2 gives Fix(213.0)/100 = 2.13, -2.5 with
    ''' Factor 0 gives Fix(-3.0) = -3, and 909.09 gives 909.
    ''' </summary>
    Private Function RoundArith(ByVal x As Double, Optional ByVal Factor As Double = 0) As Double
        Dim XInt As Double
        Dim op As Double
        If Factor = 0 Then
            XInt = 1
        Else
            XInt = 10 ^ Factor
        End If
        If x < 0 Then
            op = Fix(x * XInt - 0.5) / XInt
        Else
            op = Fix(x * XInt + 0.5) / XInt
        End If
        RoundArith = op
    End Function


    ''' <summary>
    ''' Adds one AS detail row from eight fields (record code, product, two type codes, amount, free
    ''' flag, customer, memo) and charges the customer. Blank or zero type codes default to 2 and 3.
    ''' The row gets the next sequence for its record. On the first row (sequence 1), the AS master
    ''' is stamped with today's work date and time and state 9. The customer's nowmoney then grows
    ''' by the amount unless the free flag is non-zero.
    ''' </summary>
    Private Sub ASInsertDataField(ByVal BuySaleGu As String, ByVal UserCode As String, ByRef sValue() As String)
        Dim sSQL As String
        Dim iRow As Integer
        Dim CCode As String

        Dim nTypeCode1 As Integer
        Dim nTypeCode2 As Integer
        Dim lcode As Long
        Dim pcode As String
        Dim sBigo As String
        Dim bfree As Integer
        Dim dCTAmount As Double

        lcode = Val(sValue(0))
        pcode = sValue(1)
        nTypeCode1 = IIf(Val(sValue(2)) = 0, 2, Val(sValue(2)))
        nTypeCode2 = IIf(Val(sValue(3)) = 0, 3, Val(sValue(3)))
        dCTAmount = Val(sValue(4))
        bfree = Val(sValue(5))
        CCode = sValue(6)
        sBigo = sValue(7)

        ' Next sequence for this record: 1 when it has no rows yet, otherwise the current maximum
        ' plus one (rows 1, 2 and 5 give 6).
        iRow = GetMAXSEQNum("aslist_d", "seq", "code = " & lcode)

        sSQL = ""
        sSQL = sSQL & "INSERT INTO aslist_d"
        sSQL = sSQL & " ("
        sSQL = sSQL & "code, seq, pcode, typecode1, typecode2, workbigo"
        sSQL = sSQL & ", amount, isfree"
        sSQL = sSQL & ")"
        sSQL = sSQL & " VALUES"
        sSQL = sSQL & " ("
        sSQL = sSQL & lcode
        sSQL = sSQL & ", " & iRow
        sSQL = sSQL & ",'" & pcode & "'"
        sSQL = sSQL & ", " & nTypeCode1
        sSQL = sSQL & ", " & nTypeCode2
        sSQL = sSQL & ",'" & sBigo & "'"
        sSQL = sSQL & ", " & dCTAmount
        sSQL = sSQL & ", " & bfree
        sSQL = sSQL & " )"

        If SQLExecute(sSQL) > 0 Then

            If iRow = 1 Then ''2012.06.04
                sSQL = ""
                sSQL = sSQL & "UPDATE aslist_m SET"
                sSQL = sSQL & " workdate = '" & Format(Now(), "yyyy-MM-dd") & "' "
                sSQL = sSQL & ",worktime = '" & Format(Now(), "HH:mm") & "' "

                sSQL = sSQL & ",state = 9"
                sSQL = sSQL & " WHERE code = " & lcode
                SQLExecute(sSQL)
            End If

            ' A free item charges nothing: the amount becomes 0, which UpdateCurnBaln ignores.
            If bfree <> 0 Then
                dCTAmount = 0
            End If

            Call UpdateCurnBaln(CCode, dCTAmount)
        End If

    End Sub

    ''' <summary>
    ''' Adds AddAmount to the customer's nowmoney column; negative values lower it and 0 does
    ''' nothing. This is a different column from the curn_baln_* balances that Reprice maintains.
    ''' </summary>
    Private Sub UpdateCurnBaln(ByVal CCode As String, ByVal AddAmount As Double)
        Dim sSQL As String
        If AddAmount = 0 Then Exit Sub
        sSQL = ""
        sSQL = sSQL & "UPDATE customer SET"
        sSQL = sSQL & " nowmoney = nowmoney + " & AddAmount
        sSQL = sSQL & " WHERE code = '" & CCode & "'"
        SQLExecute(sSQL)

    End Sub
    ''' <summary>
    ''' sGubun "1" stores sUcode as the handler of the AS record; any other value clears the
    ''' handler.
    ''' </summary>
    Private Sub AS_Chois(ByVal nAScode As Long, ByVal sUcode As String, ByVal sGubun As String)
        Dim sUSQL As String

        If sGubun = "1" Then ''AS 수리완료 처리
            sUSQL = ""
            sUSQL = sUSQL & "Update aslist_m"
            sUSQL = sUSQL & " SET"
            sUSQL = sUSQL & " charge = '" & sUcode & "' "
            sUSQL = sUSQL & " WHERE code = " & nAScode
        Else ''AS 수리완료 처리 취소
            sUSQL = ""
            sUSQL = sUSQL & "Update aslist_m"
            sUSQL = sUSQL & " SET"
            sUSQL = sUSQL & " charge = '' "
            sUSQL = sUSQL & " WHERE code = " & nAScode
        End If
        SQLExecute(sUSQL)
    End Sub
    ''' <summary>
    ''' Builds a buy/sale line code from a six-character date prefix (yyMMdd), a four-character
    ''' counter from GetNextSEQFIXPart2 over the given table, and the user code. Because the counter
    ''' search matches every code with today's prefix, all users share one daily counter, and the
    ''' user code merely follows it.
    ''' </summary>
    Private Function CreateNewSaleNo(ByVal usercode As String, ByVal TblName As String) As String '' 자동번호생성
        Dim sAutoNo As String
        sAutoNo = Format(Now, "yyMMdd")
        sAutoNo = GetNextSEQFIXPart2(TblName, "code", 10, sAutoNo)
        sAutoNo = sAutoNo & usercode
        CreateNewSaleNo = sAutoNo
    End Function
    ''' <summary>
    ''' Same scheme as CreateNewSaleNo but counting over sale.deallistno, so deal numbers have their
    ''' own daily counter.
    ''' </summary>
    Private Function CreateNewDeallistNo(ByVal usercode As String) As String '' 자동번호생성  수주 등록 에 적용
        Dim sAutoNo As String
        sAutoNo = Format(Now, "yyMMdd")
        sAutoNo = GetNextSEQFIXPart2("sale", "deallistno", 10, sAutoNo)
        sAutoNo = sAutoNo & usercode
        CreateNewDeallistNo = sAutoNo
    End Function

    ''거래처 명 로드
    Private Function Load_CompNm(ByVal Ccode As String) As String
        ' Returns the customer's name, or "" when the query cannot run.
        Dim oDR As MySQLDataReader = Nothing
        Dim sSQL As String
        sSQL = "SELECT compname FROM customer WHERE code = '" & Ccode & "'"

        If GetRecordset(oDR, sSQL) = True Then
            oDR.Read()
            Load_CompNm = oDR("compname").ToString
            oDR.Close()
            oDR = Nothing
        Else
            Load_CompNm = ""

        End If

    End Function
    Private Function Load_OCompany(ByVal usercode As String) As Integer
        Dim oDR As MySQLDataReader = Nothing
        Dim sSQL As String
        ' Returns the office code of a local user. When the query cannot run the function returns
        ' 0, and InsertDataField and MasterSave then record office 0.
        sSQL = "SELECT ocode FROM local_user WHERE code = '" & usercode & "'"

        If GetRecordset(oDR, sSQL) = True Then
            oDR.Read()
            Load_OCompany = oDR("ocode").ToString
            oDR.Close()
            oDR = Nothing
        End If
    End Function

    ''주문 처리 루틴
    Private Function OrderDispos(ByRef sValue() As String) As Long
        ' Applies one received order line with 15 fields: kind, office, storehouse, order date,
        ' deal date, customer, order number, product, ordered, received and back-ordered
        ' quantities, user, price, name and spec. The order detail is marked delivered first. A
        ' non-zero received quantity then becomes a sale or purchase line with VAT, and the
        ' customer balance and stock are updated.
        Dim sMONEY_GU As String = ""
        Dim sBuySaleGubun As String = "" ''매입매출 구분

        Try '' 주문에서 상품수령 처리
            Dim sBuySaleGu As String ''매출 0, 매입 1
            Dim Ocode As Integer ''사무실
            Dim Scode As Integer ''창고
            Dim sOrdDate As String
            Dim sDealDate As String
            Dim ccode As String
            Dim ordno As Integer
            Dim pcode As String
            Dim dOrdQnt As Double
            Dim qnt As Double
            Dim dBackQnt As Double
            Dim username As String
            Dim dPrice As Double ''단가
            Dim pname As String
            Dim pnorm As String
            Dim iDelType As Integer
            Dim dStockQnt As Double ''재고 변동 수량
            Dim dAmount As Double ''금액
            Dim dTax As Double ''세금
            Dim dTotSaleBuyPrice As Double
            Dim sSaleCode As String
            Dim sSQL As String

            sBuySaleGu = sValue(0)
            Ocode = Val(sValue(1))
            Scode = Val(sValue(2))
            sOrdDate = sValue(3)
            sDealDate = sValue(4)
            ccode = sValue(5)
            ordno = Val(sValue(6))
            pcode = sValue(7)
            dOrdQnt = Val(sValue(8))
            qnt = Val(sValue(9))
            dBackQnt = Val(sValue(10))
            username = sValue(11)
            dPrice = Val(sValue(12))
            pname = sValue(13)
            pnorm = sValue(14)

            ' Any back-ordered quantity marks the detail as partly delivered (2); otherwise it is
            ' fully delivered (1).
            If dBackQnt <> 0 Then
                iDelType = 2
            Else
                iDelType = 1
            End If

            sSQL = "Update ordbook_d"
            sSQL = sSQL & " SET"
            sSQL = sSQL & " deltype = " & iDelType
            sSQL = sSQL & ", delqnt = " & qnt
            sSQL = sSQL & ", dealdate = '" & sDealDate & "'"
            sSQL = sSQL & " WHERE ordno = " & ordno
            sSQL = sSQL & " AND pcode = '" & pcode & "' "
            SQLExecute(sSQL)

            If qnt <> 0 Then

                ' Here "0" is a sale and "1" a purchase, the reverse of InsertDataField. A sale
                ' removes stock and raises the sale balance (Reprice code "1"); a purchase adds
                ' stock and raises the buy balance. Any other value leaves the table name empty,
                ' so the insert fails and neither balance nor stock changes.
                Select Case sBuySaleGu
                    Case "0"
                        sBuySaleGubun = "sale"
                        dStockQnt = (-qnt)
                        sMONEY_GU = "1"
                    Case "1"
                        sBuySaleGubun = "buy"
                        dStockQnt = qnt
                        sMONEY_GU = "0"
                End Select

                Call GetCalcVat(ccode, pcode, qnt, dPrice, dAmount, dTax)
                ' Called with the line table, so the code counter runs over that table's codes.
                sSaleCode = CreateNewSaleNo(username, sBuySaleGubun)

                sSQL = ""
                sSQL = sSQL & "INSERT INTO " & sBuySaleGubun
                sSQL = sSQL & " (code, ocode, ccode, scode, pcode, pname, pnorm, qnt, price, amount"
                sSQL = sSQL & ", tax, dc, total, dealdate, charge,regucode, boxqnt, piceqnt, delcarcode, cartage, tcode, gcode, dealtime)"
                sSQL = sSQL & " VALUES"
                sSQL = sSQL & " ("
                sSQL = sSQL & " '" & sSaleCode & "'"
                sSQL = sSQL & "," & Ocode
                sSQL = sSQL & ",'" & ccode & "'"
                sSQL = sSQL & ", " & Scode
                sSQL = sSQL & ",'" & pcode & "'"
                sSQL = sSQL & ",'" & CnvSQLData(pname) & "'"
                sSQL = sSQL & ",'" & CnvSQLData(pnorm) & "'"
                sSQL = sSQL & "," & qnt     '' 수량
                sSQL = sSQL & "," & dPrice  '' 단가
                sSQL = sSQL & "," & dAmount '' 금액
                sSQL = sSQL & "," & dTax '' 세금
                ' Order lines carry no discount, so the total column is amount + tax; the box
                ' count is 0 and the piece count equals the quantity.
                sSQL = sSQL & ",0 "  '' dc
                sSQL = sSQL & "," & dAmount + dTax '' 총금액
                sSQL = sSQL & ",'" & Format(Now, "yyyy-MM-dd") & "'"  '' 판매일자
                sSQL = sSQL & ",'" & username & "'" ''담당자
                sSQL = sSQL & ",'" & username & "'" '' 등록자
                sSQL = sSQL & ",0 "
                sSQL = sSQL & ", " & qnt    '' n개입
                sSQL = sSQL & ", 0"
                sSQL = sSQL & ", 0"
                sSQL = sSQL & ", 1"
                sSQL = sSQL & ", 0"
                sSQL = sSQL & ",'" & Format(Now, "HHmm") & "'"
                sSQL = sSQL & " )"
                ' The same amount + tax is added to the customer balance once the insert succeeds.
                dTotSaleBuyPrice = dAmount + dTax
                If SQLExecute(sSQL) > 0 Then
                    Call Reprice(ccode, dTotSaleBuyPrice, sMONEY_GU)
                    Call UpdateStockQty(pcode, Ocode, dStockQnt, Scode)
                End If
            End If

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try

    End Function
    ''' <summary>
    ''' Adds addamount to the customer's sale balance when curn_baln_gu is "1" and to the buy
    ''' balance otherwise; 0 does nothing. InsertDataField passes its buy/sale code directly ("1" =
    ''' sale), while OrderDispos maps its own codes onto these.
    ''' </summary>
    Private Sub Reprice(ByVal ccode As String, ByVal addamount As Double, ByVal curn_baln_gu As String)
        Dim sSQL As String
        Dim curn_baln As String
        If addamount = 0 Then Exit Sub

        If curn_baln_gu = "1" Then
            curn_baln = "curn_baln_sale"
        Else
            curn_baln = "curn_baln_buy"
        End If
        sSQL = ""
        sSQL = sSQL & "UPDATE customer SET "
        sSQL = sSQL & curn_baln & " = " & curn_baln & " + " & addamount
        sSQL = sSQL & " WHERE code = '" & ccode & "'"
        SQLExecute(sSQL)
    End Sub

    ''' <summary>
    ''' Creates a product. A blank code gets the next numeric six-digit code, and a code that is
    ''' empty or longer than CODE_LEN answers "코드자동등록실패". After the product_m row, it adds one price
    ''' row per office, plus zero-quantity base and real stock rows for every office × storehouse
    ''' pair, so UpdateStockQty later finds a row to update. An exception answers "상품등록실패".
    ''' </summary>
    Private Function NewProEntry(ByVal sBunru As String, ByVal iTax As Integer, ByVal sCODE As String, ByVal sProName As String, ByVal sBcode As String, ByVal sAdmincode As String, ByVal sGu As String, ByVal sDan As String, ByVal dSaleP As Double, ByVal dBuyP As Double, ByVal iInQnt As Integer, ByVal sBigo As String, ByVal iOcode As Integer) As String
        Dim oDR As MySQLDataReader = Nothing
        Dim sSQL As String
        Dim sSQL_d As String

        NewProEntry = "s"

        Try
            ''code 자동생성 루틴

            If Trim(sCODE) = "" Then
                sCODE = GetNextSEQFIXPart("product_m", "code", CODE_LEN, sCODE)
            End If

            If Trim(sCODE) = "" Then
                NewProEntry = "코드자동등록실패"
                Exit Try
            Else
                If Len(sCODE) > CODE_LEN Then
                    NewProEntry = "코드자동등록실패"
                    Exit Try
                End If
            End If

            ' Parameter mapping: sAdmincode → code2, sGu → norm, sDan → unit, sBunru → classcode,
            ' iInQnt → packqnt. bmanage and qcode start at 1, and the picture and extra barcode
            ' columns start empty.
            sSQL = ""
            sSQL = sSQL & "INSERT INTO product_m"
            sSQL = sSQL & " (code, code2, bcode, name, norm, taxmode, packqnt, classcode"
            sSQL = sSQL & ", unit, bmanage, regdate, lastmodify, bigo, ccode, qcode"
            sSQL = sSQL & ", pic1, pic2, pic3, pic4, pic5, pic6 "
            sSQL = sSQL & ", bcode2, bcode3, bcode4, bcode5, bcode6 "
            sSQL = sSQL & ")"
            sSQL = sSQL & " VALUES"
            sSQL = sSQL & " ("
            sSQL = sSQL & " '" & sCODE & "'"
            sSQL = sSQL & ",'" & sAdmincode & "'"
            sSQL = sSQL & ",'" & sBcode & "'"
            sSQL = sSQL & ",'" & CnvSQLData(sProName) & "'"
            sSQL = sSQL & ",'" & CnvSQLData(sGu) & "'"
            sSQL = sSQL & ", " & iTax
            sSQL = sSQL & ", " & iInQnt
            sSQL = sSQL & ",'" & sBunru & "'"
            sSQL = sSQL & ",'" & sDan & "'"
            sSQL = sSQL & ", 1"
            sSQL = sSQL & ",'" & Format(Now, "yyyy-MM-dd") & "'"
            sSQL = sSQL & ",'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
            sSQL = sSQL & ",'" & sBigo & "'"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ", 1"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"

            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & " )"

            SQLExecute(sSQL)

            ''' product_d 데이터 생성

            sSQL = ""
            sSQL = sSQL & "SELECT code FROM office ORDER BY code"

            ' One product_d row per office, each with the same buy and sale prices; two offices
            ' give two rows.
            If GetRecordset(oDR, sSQL) = True Then
                Do While oDR.Read()

                    sSQL_d = ""
                    sSQL_d = sSQL_d & "INSERT INTO product_d"
                    sSQL_d = sSQL_d & " (pcode, ocode, buyprice, saleprice, loadplace, salecharge)"
                    sSQL_d = sSQL_d & " VALUES"
                    sSQL_d = sSQL_d & " ("
                    sSQL_d = sSQL_d & " '" & sCODE & "'"
                    sSQL_d = sSQL_d & ", " & oDR(0)
                    sSQL_d = sSQL_d & ", " & dBuyP
                    sSQL_d = sSQL_d & ", " & dSaleP
                    sSQL_d = sSQL_d & ", ''"
                    sSQL_d = sSQL_d & ", ''"
                    sSQL_d = sSQL_d & " )"
                    SQLExecute(sSQL_d)

                Loop
                oDR.Close()
                oDR = Nothing
            End If

            ' Cross join of office and storehouse: 2 offices and 3 storehouses give 6 base rows
            ' for month "000000" at the buy price, each with quantity 0, since both IF branches
            ' yield 0.
            sSQL = ""
            sSQL = sSQL & "INSERT INTO invn_base"
            sSQL = sSQL & " (yyyymm, ocode, scode, pcode, price, indate, qnt)"
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & " '000000' AS yyyymm"
            sSQL = sSQL & ", o.code AS ocode"
            sSQL = sSQL & ", s.code AS scode"
            sSQL = sSQL & ", '" & sCODE & "' AS pcode"
            sSQL = sSQL & ", " & dBuyP & " AS price"
            sSQL = sSQL & ",'0000-00-00'"
            sSQL = sSQL & ", IF(o.code = " & iOcode & " AND s.code = 1, 0, 0) AS qnt"
            sSQL = sSQL & " FROM office AS o, storehouse AS s"
            sSQL = sSQL & " ORDER BY o.code, s.code"
            SQLExecute(sSQL)


            ' Same cross join for invn_real, so each office/storehouse pair starts with real stock
            ' 0.
            sSQL = ""
            sSQL = sSQL & "INSERT INTO invn_real"
            sSQL = sSQL & " (ocode, scode, pcode, qnt, lastmodify)"
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & " o.code AS ocode"
            sSQL = sSQL & ", s.code AS scode"
            sSQL = sSQL & ", '" & sCODE & "' AS pcode"
            sSQL = sSQL & ", IF(o.code = " & iOcode & " AND s.code = 1, 0, 0) AS qnt"
            sSQL = sSQL & ",'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "' AS lastmodify"
            sSQL = sSQL & " FROM office AS o, storehouse AS s"
            sSQL = sSQL & " ORDER BY o.code, s.code"

            SQLExecute(sSQL)

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
            NewProEntry = "상품등록실패"
        End Try

    End Function

    ''' <summary>
    ''' Updates a product. Fields 0-2 (code, barcode, second barcode) are always used. When more
    ''' than three fields arrive, fields 3-6 must also be present: office, buy price, sale price and
    ''' pack quantity. Pack quantity and last user go to product_m, and the prices to that office's
    ''' product_d row. A buy price of "-1" leaves the stored buy price unchanged.
    ''' </summary>
    Private Function ProductUpdate(ByVal strData() As String, ByVal userCode As String) As String
        'PRODUCTMOD 상품 수정
        '성공 s
        '실패 상품수정실패
        Dim sSQL As String

        ProductUpdate = "s"

        Try
            Dim oParams As New Dictionary(Of String, Object) From {{"@code", strData(0)}}
            sSQL = "update product_m set"
            sSQL = sSQL & " bcode='" & CnvSQLData(strData(1)) & "'"
            sSQL = sSQL & ",bcode2='" & CnvSQLData(strData(2)) & "'"
            sSQL = sSQL & ",lastmodify = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"

            ' The parameter set is rebuilt with every value the longer form needs, because both
            ' the product_m and the product_d statements draw on it.
            If strData.Length > 3 Then
                sSQL = sSQL & ",packqnt=@packqnt"
                sSQL = sSQL & ",lastucode = @ucode"
                oParams = New Dictionary(Of String, Object) From {{"@code", strData(0)}, {"@ocode", strData(3)}, {"@buyprice", strData(4)}, {"@saleprice", strData(5)}, {"@packqnt", strData(6)}, {"@ucode", userCode}}
            End If
            sSQL = sSQL & " where code=@code"

            SQLExecute(sSQL, False, oParams)

            If strData.Length > 3 Then
                sSQL = "update product_d set"
                sSQL = sSQL & " saleprice=@saleprice"
                If strData(4) <> "-1" Then
                    sSQL = sSQL & ",buyprice=@buyprice"
                End If
                sSQL = sSQL & " where pcode=@code"
                sSQL = sSQL & " and ocode=@ocode"
                SQLExecute(sSQL, False, oParams)
            End If

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
            ProductUpdate = "상품수정실패"
        End Try
    End Function

    ''' <summary>
    ''' Updates a customer from 11 fields: code, compname, compalias, code2, ceoname, telno1, fax,
    ''' compsn, zipcode, addr1 and addr2. Fewer fields raise an index error and answer "거래처수정실패".
    ''' Text fields go through CnvSQLData, and lastmodify is set to now.
    ''' </summary>
    Private Function CustomerUpdate(ByVal strData() As String) As String
        '거래처 수정
        '성공 s
        '실패 거래처수정실패
        Dim sSQL As String

        CustomerUpdate = "s"

        Try
            sSQL = "update customer set"
            sSQL = sSQL & " compname = '" & CnvSQLData(strData(1)) & "'"
            sSQL = sSQL & ", compalias = '" & CnvSQLData(strData(2)) & "'"
            sSQL = sSQL & ", code2 = '" & CnvSQLData(strData(3)) & "'"
            sSQL = sSQL & ", ceoname ='" & CnvSQLData(strData(4)) & "'"
            sSQL = sSQL & ", telno1 = '" & CnvSQLData(strData(5)) & "'"
            sSQL = sSQL & ", fax = '" & CnvSQLData(strData(6)) & "'"
            sSQL = sSQL & ", compsn = '" & CnvSQLData(strData(7)) & "'"
            sSQL = sSQL & ", lastmodify = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
            sSQL = sSQL & ", zipcode = '" & CnvSQLData(strData(8)) & "'"
            sSQL = sSQL & ", addr1 = '" & CnvSQLData(strData(9)) & "'"
            sSQL = sSQL & ", addr2 = '" & CnvSQLData(strData(10)) & "'"

            sSQL = sSQL & " where code='" & strData(0) & "'"

            SQLExecute(sSQL)
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
            CustomerUpdate = "거래처수정실패"
        End Try

    End Function

    ''' <summary>
    ''' Inserts one buy ("0") or sale ("1") line and applies its effects. Fields used: 1 name, 2
    ''' spec, 3 boxes, 4 pieces, 5 quantity (blank → 1), 6 price, 7 storehouse, 9 customer, 10
    ''' product, 11 discount, 13 special-price flag, 14 print memo, 17 signature id. Returns True
    ''' once the insert affected a row; the customer balance, stock (or set components) and special
    ''' price follow. Exceptions are logged, and the result stays False unless the insert had
    ''' already succeeded.
    ''' </summary>
    Private Function InsertDataField(ByVal BuySaleGu As String, ByVal UserCode As String, ByRef sValue() As String, ByVal sDealNo As String) As Boolean
        Dim sBuySaleDate As String = Format(Now, "yyyy-MM-dd")
        Dim now_time As String = Format(Now, "HHmmss")
        Dim sSQL As String
        Dim sSaleCode As String
        Dim Gubun As String = ""

        Dim sCode2 As String
        Dim sName As String
        Dim dDC As Double  '' 할인
        Dim dTax As Double  '' 부과세
        Dim dSale As Double ''  금액
        Dim dPrice As Double  '' 단가
        Dim dQnt As Double
        Dim sCcode As String
        Dim sPcode As String
        Dim Ocode As Integer
        Dim Scode As Integer

        Dim dPic As Double
        Dim dBox As Double
        Dim sSpecPrice As String
        Dim sPrnBigo As String
        Dim dStockQnt As Double '' 재고 변동 수량
        Dim dTotalSaleAmount As Double

        '' 전자서명 관련 2012.06.07 
        Dim Compare_Sign As Boolean
        Dim Sign_nid As Integer

        Dim bSetProdChekcSkip As Boolean

        Try
            Select Case BuySaleGu
                Case "0"    '' 매입
                    Gubun = "buy"
                    ' Purchases add the quantity to stock and sales subtract it; a blank quantity
                    ' counts as 1. Any other code leaves Gubun empty, so the insert fails.
                    dQnt = IIf(Trim(sValue(5)) = "", 1, Val(sValue(5)))
                    dStockQnt = dQnt
                Case "1"            ''매출
                    Gubun = "sale"
                    dQnt = IIf(Trim(sValue(5)) = "", 1, Val(sValue(5)))
                    dStockQnt = (-dQnt)
            End Select

            sCode2 = sValue(1)
            sName = sValue(2)
            dBox = Val(sValue(3))
            dPic = Val(sValue(4))
            ' A blank price counts as 0. Non-blank text is converted to Double implicitly, so a
            ' non-numeric price raises an exception and the line is not inserted.
            dPrice = IIf(sValue(6) = "", 0, sValue(6))
            Scode = Val(sValue(7))
            sCcode = sValue(9)  '' 거래처 코드
            sPcode = sValue(10)  '' 상품코드
            dDC = Val(sValue(11))
            sSpecPrice = sValue(13)
            sPrnBigo = IIf(sValue(14) = Nothing, "", sValue(14))
            Sign_nid = 0

            ' Only arrays longer than 17 elements can carry a signature id, in field 17.
            If sValue.Length > 17 Then
                Sign_nid = IIf(sValue(17) = Nothing, 0, Val(sValue(17)))
            End If

            ' Negative quantities go to the disposal storehouse when the auto-disposal option is
            ' 1. The storehouse code comes from option "폐기창고코드" (default 1) and is kept only if
            ' exactly one storehouse has that code; otherwise the storehouse from field 7 is
            ' restored.
            If dQnt < 0 Then
                If Val(GetOptionValue("폐기창고자동등록", "0")) = 1 Then
                    Scode = Val(GetOptionValue("폐기창고코드", "1")) '' 폐기창고 자동으로 로드
                    If GetSQLCount("storehouse", "code = " & Scode) <> 1 Then
                        Scode = Val(sValue(7))
                    End If
                End If
            End If

            ' Fills dSale and dTax; 2 × 5500 for a VAT-included customer gives 10000 + 1000.
            GetCalcVat(sCcode, sPcode, dQnt, dPrice, dSale, dTax)

            sSaleCode = CreateNewSaleNo(UserCode, Gubun)

            Ocode = Load_OCompany(UserCode)

            sSQL = ""
            sSQL = sSQL & "INSERT INTO " & Gubun
            sSQL = sSQL & " (code, ocode, ccode, scode, pcode, pname, pnorm, qnt, price, amount"
            sSQL = sSQL & ", tax, dc, total, dealdate, charge,regucode, boxqnt, piceqnt, delcarcode, cartage, tcode, gcode, dealtime, prnbigo, deallistno, input_type"
            ' The sign_nid column and its value are added only when a signature id is present and
            ' the signature option is 8517. Both additions test the same two conditions, so the
            ' column and value lists stay aligned.
            If Sign_nid > 0 Then
                Compare_Sign = IIf(GetOptionValue("PDAR전자서명", "0") = "8517", True, False)
                If Compare_Sign = True Then
                    sSQL = sSQL & ", sign_nid"
                End If
            End If

            sSQL = sSQL & ")"
            sSQL = sSQL & " VALUES"
            sSQL = sSQL & " ("
            sSQL = sSQL & " '" & sSaleCode & "'"
            sSQL = sSQL & "," & Ocode
            sSQL = sSQL & ",'" & sCcode & "'"
            sSQL = sSQL & ", " & Scode
            sSQL = sSQL & ",'" & sPcode & "'"
            sSQL = sSQL & ",'" & CnvSQLData(sCode2) & "'"
            sSQL = sSQL & ",'" & CnvSQLData(sName) & "'"
            sSQL = sSQL & "," & dQnt   '' 수량
            sSQL = sSQL & "," & dPrice '' 단가
            sSQL = sSQL & "," & dSale '' 금액
            sSQL = sSQL & "," & dTax '' 세금
            sSQL = sSQL & "," & dDC
            ' Total = amount + tax - discount: 10000 + 1000 - 500 = 10500, which is also what
            ' Reprice adds to the customer balance.
            sSQL = sSQL & "," & dSale + dTax - dDC   '' 총금액
            sSQL = sSQL & ",'" & sBuySaleDate & "'"  '' 판매일자
            sSQL = sSQL & ",'" & UserCode & "'" ''담당자
            sSQL = sSQL & ",'" & UserCode & "'" '' 등록자

            sSQL = sSQL & ", " & dBox    '' 박스수량
            sSQL = sSQL & ", " & dPic    '' 개수
            sSQL = sSQL & ", 0"
            sSQL = sSQL & ", 0"
            sSQL = sSQL & ", 1"
            sSQL = sSQL & ", 0"
            ' dealtime keeps only hours and minutes (HHmm) from the HHmmss time.
            sSQL = sSQL & ",'" & now_time.Substring(0, 4) & "'"
            sSQL = sSQL & ",'" & sPrnBigo & "'"
            sSQL = sSQL & ",'" & sDealNo & "'"
            ' Every line inserted here gets input_type 21.
            sSQL = sSQL & ", 21"

            If Sign_nid > 0 Then
                If Compare_Sign = True Then
                    sSQL = sSQL & ", " & Sign_nid
                End If
            End If

            sSQL = sSQL & " )"

            dTotalSaleAmount = dSale + dTax - dDC

            If SQLExecute(sSQL) > 0 Then
                InsertDataField = True
                Call Reprice(sCcode, dTotalSaleAmount, BuySaleGu)

                bSetProdChekcSkip = False
                ' For sales of a product with bmanage = 2 under set options 2852 and 1, the set's
                ' components are deducted through AutoMakingSetProd_SaveSQL instead of the set's
                ' own stock. Purchases and all other products update the product's own stock
                ' directly, passing True so UpdateStockQty does not repeat the set check.
                If BuySaleGu = "1" Then
                    If Val(GetOptionValue("세트관리", "0")) = 2852 Then
                        If Val(GetOptionValue("세트상품처리방식", "0")) = 1 Then
                            sSQL = "SELECT bmanage FROM product_m WHERE code = '" & sPcode & "'"
                            If Val(GetSQLResult(sSQL)) = 2 Then
                                bSetProdChekcSkip = True
                            End If
                        End If
                    End If
                End If
                If bSetProdChekcSkip = False Then
                    Call UpdateStockQty(sPcode, Ocode, dStockQnt, Scode, True)
                Else
                    Call AutoMakingSetProd_SaveSQL(sBuySaleDate, sPcode, dQnt, Scode, Ocode)
                End If

                ' When the special-price flag is 1, the unit price is saved as this customer's
                ' special price for the product and the buy/sale kind.
                If sSpecPrice = 1 Then
                    Call SaveSpecPrice(BuySaleGu, sPcode, dPrice, sCcode)
                End If

            End If

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try
    End Function

    ''' <summary>
    ''' Records an automatic set assembly for a sale and deducts its components. The assembly record
    ''' is keyed by date, office, storehouse, set product and maketype 3. If none exists, a new
    ''' record is created with fQnt and its components via InsertSetMakeDetail, and its price
    ''' becomes the component cost of one set. If one exists, its quantity and each component's
    ''' quantity grow by fQnt (times the per-set unit quantity), and component stock falls
    ''' accordingly. A record whose quantity reaches 0 is deleted.
    ''' </summary>
    Private Function AutoMakingSetProd_SaveSQL(ByVal sDate As String, ByVal PCode As String, ByVal fQnt As Double, ByVal sCode As Integer, ByVal OCode As Integer) As Boolean
        Dim dBaseQnt As Double
        Dim SetProdPrice As Double '' 세트상품의 가격(구성상품의 합금액)
        Dim nMakeKey As Long
        Dim oDR As MySQLDataReader = Nothing
        Dim sSQL As String

        sSQL = ""
        sSQL = sSQL & "SELECT MAX(code) FROM makelist_m"
        sSQL = sSQL & " WHERE dealdate = '" & sDate & "'"
        sSQL = sSQL & " AND ocode = " & OCode
        sSQL = sSQL & " AND scode = " & sCode
        sSQL = sSQL & " AND pcode = '" & PCode & "'"
        sSQL = sSQL & " AND maketype = 3" '' 조합처리 2012.06.30
        nMakeKey = Val(GetSQLResult(sSQL))

        ' MAX(code) is NULL when no record exists; GetSQLResult then gives "", and Val turns it
        ' into 0.
        If nMakeKey = 0 Then
            ''key 가 없는 경우 새로 생성
            sSQL = ""
            sSQL = sSQL & "INSERT INTO makelist_m"
            sSQL = sSQL & " (ocode, scode, ccode, dealdate, pcode, qnt, pcucost, pccost, badqnt, recyle, price, bigo, maketype)"
            sSQL = sSQL & " VALUES"
            sSQL = sSQL & " ("
            sSQL = sSQL & OCode
            sSQL = sSQL & ", " & sCode
            sSQL = sSQL & ", ''"
            sSQL = sSQL & ", '" & sDate & "'"
            sSQL = sSQL & ",'" & PCode & "'"
            sSQL = sSQL & ", " & fQnt
            sSQL = sSQL & ", 0"
            sSQL = sSQL & ", 0"
            sSQL = sSQL & ", 0"
            sSQL = sSQL & ", 0"
            sSQL = sSQL & ", 0"
            sSQL = sSQL & ", ''"
            sSQL = sSQL & ", 3"
            sSQL = sSQL & " )"
            SQLExecute(sSQL, True)
            ' The new record's id is taken right after the insert, which SQLExecute ran with the
            ' last-insert-id option.
            nMakeKey = m_nLastInsertID

            SetProdPrice = InsertSetMakeDetail(PCode, fQnt, nMakeKey, sCode, OCode)

            sSQL = "UPDATE makelist_m SET price = " & SetProdPrice & " WHERE code = " & nMakeKey
            SQLExecute(sSQL)
        Else
            ''key 가 있는 경우 수량만 갱신
            sSQL = ""
            sSQL = sSQL & "UPDATE makelist_m"
            sSQL = sSQL & " SET qnt = qnt + " & fQnt
            sSQL = sSQL & " WHERE code = " & nMakeKey
            SQLExecute(sSQL)

            sSQL = ""
            sSQL = sSQL & "SELECT pcode, unitqnt"
            sSQL = sSQL & " FROM makelist_d"
            sSQL = sSQL & " WHERE code = " & nMakeKey

            If GetRecordset(oDR, sSQL) = True Then
                Do While oDR.Read()
                    ' Each component's added quantity is its per-set unit quantity times the sets
                    ' sold: 2 units per set and 3 sets add 6 to the detail and remove 6 from
                    ' stock. A negative fQnt reverses both.
                    dBaseQnt = CDbl(oDR("unitqnt")) * fQnt
                    sSQL = "UPDATE makelist_d SET"
                    sSQL = sSQL & " qnt = qnt + " & dBaseQnt
                    sSQL = sSQL & " WHERE code = " & nMakeKey
                    sSQL = sSQL & " AND pcode = '" & oDR("pcode").ToString & "'"
                    SQLExecute(sSQL)

                    Call UpdateStockQty(oDR("pcode").ToString, OCode, dBaseQnt * (-1), sCode, True)
                Loop
                oDR.Close()
                oDR = Nothing
            End If

            ''수량이 0이면 삭제
            sSQL = ""
            ' After the quantities change, a record whose total quantity is 0, such as a sale
            ' followed by an equal return, is removed.
            sSQL = sSQL & "SELECT qnt FROM makelist_m WHERE code = " & nMakeKey
            If Val(GetSQLResult(sSQL)) = 0 Then
                sSQL = "DELETE FROM makelist_m WHERE code = " & nMakeKey
                SQLExecute(sSQL)
            End If
        End If

    End Function

    ''' <summary>
    ''' Saves the component lines of a new assembly record and deducts their stock. Components come
    ''' from prodset joined to product data and to the buy price for office OCode, so a component
    ''' without a product_d row for that office is left out. Each component stores its per-set
    ''' quantity, the total for fMQnt sets and its buy price. Returns the cost of one set:
    ''' components A (2 at 300) and B (1 at 500) give 1100, and selling 3 sets deducts 6 of A and 3
    ''' of B.
    ''' </summary>
    Private Function InsertSetMakeDetail(ByVal PCode As String, ByVal fMQnt As Double, ByVal nRecKey As Long, ByVal sCode As Integer, ByVal OCode As Integer) As Double
        ''세트상품 조립내역 저장
        Dim dBaseQnt As Double   ''구성수량
        Dim dBaseBuyPrice As Double ''구성상품 매입가
        Dim SetProdPrice As Double
        Dim oDR As MySQLDataReader = Nothing
        Dim sSQL As String

        SetProdPrice = 0
        sSQL = ""
        sSQL = sSQL & "SELECT b.pscode, b.qnt, p.name, p.norm, pd.buyprice"
        sSQL = sSQL & " FROM prodset AS b, product_m AS p, product_d AS pd"
        sSQL = sSQL & " WHERE b.pscode = p.code AND p.code = pd.pcode"
        sSQL = sSQL & " AND pd.ocode = " & OCode
        sSQL = sSQL & " AND b.pcode = '" & PCode & "'"
        sSQL = sSQL & " ORDER BY p.name, p.norm, b.pscode"
        If GetRecordset(oDR, sSQL) = True Then
            Do While oDR.Read()
                dBaseQnt = CDbl(oDR("qnt")) * fMQnt
                dBaseBuyPrice = CDbl(oDR("buyprice"))
                SetProdPrice = SetProdPrice + (dBaseBuyPrice * CDbl(oDR("qnt")))

                sSQL = ""
                sSQL = sSQL & "INSERT INTO makelist_d"
                sSQL = sSQL & " (code, pcode, unitqnt, qnt, price)"
                sSQL = sSQL & " VALUES"
                sSQL = sSQL & " ("
                sSQL = sSQL & nRecKey
                sSQL = sSQL & ",'" & oDR("pscode") & "'"
                sSQL = sSQL & ", " & CDbl(oDR("qnt"))
                sSQL = sSQL & ", " & dBaseQnt
                sSQL = sSQL & ", " & dBaseBuyPrice
                sSQL = sSQL & " )"
                SQLExecute(sSQL)

                ' True skips the set check, so components are deducted directly even if they are
                ' flagged as sets themselves.
                Call UpdateStockQty(oDR("pscode").ToString, OCode, dBaseQnt * (-1), sCode, True)

            Loop
            oDR.Close()
            oDR = Nothing
        End If
        InsertSetMakeDetail = SetProdPrice
    End Function

    ''' <summary>
    ''' Returns an option value, reading the options table only the first time a key is asked for in
    ''' this session. The value stored is whatever the first lookup produced, default included, so
    ''' later calls with a different default still get the first result.
    ''' </summary>
    Private Function GetOptionValue(ByVal strKey As String, Optional ByVal defaultVal As String = "") As String
        ' Hashtable.Item returns Nothing for a missing key rather than throwing, which is how an
        ' uncached key is detected.
        Dim strTmp As String = m_Options.Item(strKey)
        If strTmp Is Nothing Then
            strTmp = GetOptionValueDB(strKey, defaultVal)
            m_Options.Add(strKey, strTmp)
            Return strTmp
        End If
        Return strTmp
    End Function

    Private Function GetOptionValueDB(ByVal strKey As String, Optional ByVal defaultVal As String = "") As String
        Dim oDR As MySQLDataReader = Nothing
        Dim sSQL As String
        ' Returns defaultVal when the option row is missing, the query cannot run or an exception
        ' occurs; otherwise it returns the first row's optvalue as text.
        GetOptionValueDB = defaultVal
        Try
            sSQL = "SELECT optvalue FROM options WHERE optname = '" & strKey & "'"
            If GetRecordset(oDR, sSQL) = True Then
                If oDR.Read() Then
                    GetOptionValueDB = oDR(0).ToString
                End If
                oDR.Close()
                oDR = Nothing
            End If
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try
    End Function

    ''' <summary>
    ''' Saves a special price for one product, customer and kind (part = Val(BuySaleGu)). If no row
    ''' exists, one is inserted dated today. Otherwise every matching row gets today's date, the new
    ''' amount and a new lastmodify.
    ''' </summary>
    Private Sub SaveSpecPrice(ByVal BuySaleGu As String, ByVal sPCode As String, ByVal dPrice As Double, ByVal sCCode As String)
        Dim iSpecCount As Integer ''임시 생성시 count 체크
        Dim sSpdate As String
        Dim sSQL As String
        sSpdate = Format(Now, "yyyy-MM-dd")

        iSpecCount = GetSQLCount("special_price", "pcode = '" & sPCode & "' AND ccode = '" & sCCode & "' AND part = " & Val(BuySaleGu))
        If iSpecCount = 0 Then
            ''조회된 key값이 없는 경우 즉 첨 판매가 되는 거래처 물건
            sSQL = ""
            sSQL = sSQL & "INSERT INTO special_price"
            sSQL = sSQL & "(sdate, amount, pcode, ccode, part,lastmodify)"
            sSQL = sSQL & " VALUES ("
            sSQL = sSQL & " '" & sSpdate & "'"
            sSQL = sSQL & ", " & dPrice
            sSQL = sSQL & ",'" & sPCode & "'"
            sSQL = sSQL & ",'" & sCCode & "'"
            sSQL = sSQL & ", " & Val(BuySaleGu)
            sSQL = sSQL & ",'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
            sSQL = sSQL & ")"
            SQLExecute(sSQL)
        Else
            ''조회된 key 값이 있는 경우 즉 update 처리
            sSQL = ""
            sSQL = sSQL & "UPDATE special_price SET"
            sSQL = sSQL & " sdate = '" & sSpdate & "'"
            sSQL = sSQL & ",amount = " & dPrice
            sSQL = sSQL & ",lastmodify = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
            sSQL = sSQL & " WHERE pcode = '" & sPCode & "'"
            sSQL = sSQL & " AND ccode = '" & sCCode & "'"
            sSQL = sSQL & " AND part = " & BuySaleGu
            SQLExecute(sSQL)
        End If

    End Sub

    ''' <summary>
    ''' Returns the office's buy price for code "0" or sale price for "1" from product_d. Any other
    ''' code leaves the SELECT list empty, so the query fails and the result is 0; an exception also
    ''' gives 0.
    ''' </summary>
    Private Function GetBasePrice(ByVal BuySaleGu As String, ByVal sPCode As String, ByVal iOcode As Integer) As Double
        Dim oDR As MySQLDataReader = Nothing
        Dim sSQL As String
        Try
            sSQL = ""
            Select Case BuySaleGu
                Case "0" '' 매입
                    sSQL = sSQL & "SELECT buyprice "
                Case "1"
                    sSQL = sSQL & "SELECT saleprice "
            End Select

            sSQL = sSQL & " FROM product_d"
            sSQL = sSQL & " WHERE pcode = '" & sPCode & "'"
            sSQL = sSQL & " AND ocode = " & iOcode

            If GetRecordset(oDR, sSQL) = True Then
                oDR.Read()
                GetBasePrice = Val(oDR(0))
                oDR.Close()
                oDR = Nothing
            End If
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try
    End Function

    ''' <summary>
    ''' Creates an order master from fields 7 (order date), 8 (delivery date), 9 (customer) and 11
    ''' (part), with route and state 0, the user's office and a yyMMddHHmm order time. Returns the
    ''' new order number, or 0 when no row was inserted.
    ''' </summary>
    Private Function MasterSave(ByVal UserCode As String, ByRef sValue() As String) As Long
        Dim sSQL As String
        Dim sOrdDate As String
        Dim sDelDate As String
        Dim ccode As String '' 거래처코드
        Dim part As Integer      ''거래처 분류 매출1,매입2,입고5
        Dim ocode As Integer       ''사무실

        ocode = Load_OCompany(UserCode)

        sOrdDate = sValue(7)
        sDelDate = sValue(8)
        ccode = sValue(9)
        part = Val(sValue(11))

        sSQL = "INSERT INTO ordbook_m"
        sSQL = sSQL & " ( part, route, ordstate, ocode, ccode, orddate, deldate, ordtime, ucode)"
        sSQL = sSQL & " VALUES ("
        sSQL = sSQL & part
        sSQL = sSQL & ",  0"
        sSQL = sSQL & ",  0"
        sSQL = sSQL & ",  " & ocode
        sSQL = sSQL & ", '" & ccode & "' "
        sSQL = sSQL & ", '" & sOrdDate & "' "
        sSQL = sSQL & ", '" & sDelDate & "' "
        sSQL = sSQL & ", '" & Format(Now, "yyMMddHHmm") & "' "
        sSQL = sSQL & ", '" & UserCode & "' "
        sSQL = sSQL & " )"

        If SQLExecute(sSQL, True) > 0 Then
            MasterSave = m_nLastInsertID
        End If
    End Function

    ''' <summary>
    ''' Adds one order detail from fields 1 (name), 2 (spec), 5 (quantity, blank → 1), 6 (price,
    ''' blank → 0) and 10 (product). When field 13 is "1", the price is also saved as a special
    ''' price, using field 11 as the kind and field 9 as the customer. Failures are logged, not
    ''' reported.
    ''' </summary>
    Private Sub SlaveSave(ByVal UserCode As String, ByRef sValue() As String, ByRef ordno As Long)
        Dim sSQL As String
        Dim dQnt As Double, dAmount As Double
        Dim seq As Long
        Try
            Dim pname As String
            Dim pnorm As String
            Dim pcode As String

            pname = sValue(1)
            pnorm = sValue(2)
            dQnt = IIf(Trim(sValue(5)) = "", 1, sValue(5))
            dAmount = IIf(sValue(6) = "", 0, sValue(6))
            pcode = sValue(10)  '' 상품코드

            ' For a database whose name starts with "makepr", the seq column is left out of the
            ' insert, and parentseq gets 0 because seq is never assigned in that branch. Other
            ' databases get seq = the next number for the order, also stored as parentseq; an
            ' order with details 1 and 2 gets 3.
            If Left(m_sDBName, 6) = "makepr" Then
                sSQL = "INSERT INTO ordbook_d"
                sSQL = sSQL & " (ordno, pcode, pname, pnorm, ordqnt, price, parentseq)"
                sSQL = sSQL & " VALUES"
                sSQL = sSQL & " ("
                sSQL = sSQL & ordno
                sSQL = sSQL & ",'" & pcode & "'"
                sSQL = sSQL & ",'" & CnvSQLData(pname) & "'"
                sSQL = sSQL & ",'" & CnvSQLData(pnorm) & "'"
                sSQL = sSQL & ", " & dQnt
                sSQL = sSQL & ", " & dAmount
                sSQL = sSQL & ", " & seq
                sSQL = sSQL & ")"
            Else
                seq = Val(GetMAXSEQNum("ordbook_d", "seq", "ordno = '" & ordno & "'"))
                sSQL = "INSERT INTO ordbook_d"
                sSQL = sSQL & " (ordno, seq, pcode, pname, pnorm, ordqnt, price, parentseq)"
                sSQL = sSQL & " VALUES"
                sSQL = sSQL & " ("
                sSQL = sSQL & ordno
                sSQL = sSQL & "," & seq
                sSQL = sSQL & ",'" & pcode & "'"
                sSQL = sSQL & ",'" & CnvSQLData(pname) & "'"
                sSQL = sSQL & ",'" & CnvSQLData(pnorm) & "'"
                sSQL = sSQL & ", " & dQnt
                sSQL = sSQL & ", " & dAmount

                sSQL = sSQL & ", " & seq

                sSQL = sSQL & ")"
            End If

            If SQLExecute(sSQL) > 0 Then
                If sValue(13) = "1" Then
                    Call SaveSpecPrice(Val(sValue(11)), pcode, dAmount, sValue(9)) '' 특수가 저장
                End If
            End If


        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row as text, or "" when there is no row or the query
    ''' cannot run. An exception returns "0" instead.
    ''' </summary>
    Private Function GetSQLResult(ByVal sSQL As String) As String
        Dim oDR As MySQLDataReader = Nothing
        Dim sRet As String

        sRet = ""
        Try
            If GetRecordset(oDR, sSQL) = True Then
                If oDR.Read() Then
                    sRet = oDR(0).ToString
                End If
                oDR.Close()
                oDR = Nothing
            End If

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]" & sSQL & " <" & m_sDBName & "/" & m_sDBHost & "/" & m_sDBUser & "> ")
            sRet = 0
        End Try

        GetSQLResult = sRet
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''  GetSQLCount(sTBL As String, Optional ByVal sWHERE As String = "") As Long
    ''
    '' Get Record 된 Data 의 Count 값 Return
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function GetSQLCount(ByVal sTBL As String, Optional ByVal sWHERE As String = "") As Long
        ' Counts the rows of sTBL, optionally filtered by sWHERE, returning 0 when the query
        ' cannot run or throws. InsertDataField uses it to check that exactly one storehouse has a
        ' given code, and SaveSpecPrice uses it to choose between insert and update.
        Dim oDR As MySQLDataReader = Nothing
        Dim sSQL As String = ""

        GetSQLCount = 0
        Try
            sSQL = "SELECT COUNT(*) FROM " & sTBL
            If sWHERE <> "" Then
                sSQL = sSQL & " WHERE " & sWHERE
            End If

            If GetRecordset(oDR, sSQL) = True Then
                If oDR.Read() Then
                    GetSQLCount = oDR(0)
                End If
                oDR.Close()
                oDR = Nothing
            End If
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]" & sSQL & " <" & m_sDBName & "/" & m_sDBHost & "/" & m_sDBUser & "> ")
            GetSQLCount = 0
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''  GetMAXSEQNum(sTBL As String, sField As String, Optional ByVal sWHERE As String = "", Optional ByVal sGu as Boolean = True) As Long
    ''
    '' 다음 일련번호(sGu = False 이면 최대값) Return
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function GetMAXSEQNum(ByVal sTBL As String, ByVal sField As String, Optional ByVal sWHERE As String = "", Optional ByVal sGu As Boolean = True) As Long
        ' Returns the next sequence for sField in sTBL, optionally filtered: 1 when no rows match,
        ' otherwise MAX + 1, or MAX itself when sGu is False. Gaps are not reused, so values 1, 2
        ' and 5 give 6.
        Dim oDR As MySQLDataReader = Nothing
        Dim sRet As String = ""
        Dim sSQL As String

        sSQL = "SELECT count(" & sField & ") as cnt, MAX(" & sField & ") FROM " & sTBL

        If sWHERE <> "" Then
            sSQL = sSQL & " WHERE " & sWHERE
        End If

        If GetRecordset(oDR, sSQL) = True Then
            oDR.Read()
            If CInt(oDR("cnt").ToString) < 1 Then
                sRet = "1"
            Else
                If sGu = True Then
                    sRet = CInt(oDR(1).ToString) + 1
                Else
                    sRet = oDR(1).ToString
                End If
            End If
            oDR.Close()
            oDR = Nothing
        End If

        GetMAXSEQNum = sRet

    End Function

    ''' <summary>
    ''' Generates the next code of iFieldLen characters that starts with sLeftFixText, using the
    ''' part after the prefix in the current maximum as the counter. With a 6-character prefix and
    ''' length 10, the counter has 4 characters: no match gives prefix + "0001", and "0041" gives
    ''' "0042". Past 9999 the counter switches to hexadecimal: "9999" is read as hex and gives
    ''' "999A", and "999A" gives "999B". Shorter results are padded with zeros to the counter width.
    ''' </summary>
    Private Function GetNextSEQFIXPart2(ByVal sTBL As String, ByVal sField As String, ByVal iFieldLen As Integer, ByVal sLeftFixText As String, Optional ByVal sWHERE As String = "") As String
        Dim sRet As String
        Dim sLeftFixLen As String
        Dim bInc As Boolean
        Dim Inc_Len As String
        Dim Inc_No As Long
        Dim sLR As String
        Dim oDR As MySQLDataReader = Nothing
        Dim sSQL As String

        sRet = ""
        sLeftFixLen = Len(sLeftFixText)
        ' Counter width = total length minus prefix length, e.g. 10 - 6 = 4.
        Inc_Len = iFieldLen - sLeftFixLen
        ''일련번호 마지막 값을 가져온다.

        sSQL = "SELECT MAX(" & sField & ") FROM " & sTBL
        sSQL = sSQL & " WHERE " & sField & " LIKE '" & sLeftFixText & "%'"

        If sWHERE <> "" Then
            sSQL = sSQL & " AND " & sWHERE
        End If

        If GetRecordset(oDR, sSQL) = True Then
            oDR.Read()
            If oDR(0).ToString = "" Then
                sRet = sLeftFixText + Format(1, "0".PadLeft(Inc_Len, "0"c))
            Else
                ' Left first cuts the maximum to iFieldLen characters, dropping the user code that
                ' CreateNewSaleNo appends; Right then takes the counter part.
                sLR = Right(Left(oDR(0).ToString, iFieldLen), Inc_Len)
                ' Text comparison: counters at or above "9999" are hex. Below that, a counter that
                ' reads back unchanged as a four-digit decimal is decimal; otherwise it is parsed
                ' as hex and switches to hex output once it reaches 9999.
                If sLR < "9999" Then
                    bInc = False
                    If Format(Val(sLR), "0000") = sLR Then
                        Inc_No = Val(sLR)
                    Else
                        ' Val reads the "&h" prefix as hexadecimal, so "9999" here becomes 39321,
                        ' and adding one gives Hex "999A".
                        Inc_No = Val("&h" & sLR & "&")
                        If Inc_No >= 9999 Then
                            bInc = True
                        End If
                    End If
                ElseIf sLR >= "9999" Then
                    bInc = True
                    Inc_No = Val("&h" & sLR & "&")
                End If
                Inc_No = Inc_No + 1
                If bInc = True Then
                    sLR = Hex(Inc_No)
                Else
                    sLR = Inc_No
                End If

                ' Pads with zeros on the left, so "42" with width 4 becomes "0042".
                If Len(sLR) < Inc_Len Then
                    sLR = Format((0), "0".PadLeft(Inc_Len - Len(sLR), "0"c)) & sLR
                End If

                sRet = sLeftFixText & sLR
            End If

            oDR.Close()
            oDR = Nothing
        End If
        GetNextSEQFIXPart2 = sRet
    End Function
    ''' <summary>
    ''' Generates the next purely numeric code after prefix sText. It counts only existing codes
    ''' that lie between '000000' and '999999', are exactly Inc_Len characters long and contain no
    ''' capitals or hyphens, so codes in other formats do not disturb the counter. The number is
    ''' formatted to six digits after sText, and a result longer than iFieldLen returns "".
    ''' </summary>
    Private Function GetNextSEQFIXPart(ByVal sTBL As String, ByVal sField As String, ByVal iFieldLen As Integer, ByVal sText As String, Optional ByVal sWHERE As String = "") As String
        ''GetNextSEQFIXPart: 고정부분 + 일련번호
        ''
        ''Parameter:
        ''sTBL: Table Name
        ''sField: 검색할 Key Field
        ''iFieldLen:Field 전체길이
        ''sText:고정부분 문자열
        Dim oDR As MySQLDataReader = Nothing
        Dim sRet As String
        Dim sLeftFixLen As String
        Dim Inc_Len As String
        Dim sSQL As String
        Dim sTemp As String

        sTemp = ""
        sRet = ""
        sLeftFixLen = Len(sText)
        Inc_Len = iFieldLen - sLeftFixLen
        ''일련번호 마지막 값을 가져온다.

        sSQL = "SELECT count(" & sField & ") as cnt, MAX(" & sField & ") FROM " & sTBL
        sSQL = sSQL & " WHERE " & sField & " LIKE '" & sText & "%'"

        If sWHERE <> "" Then
            sSQL = sSQL & " AND " & sWHERE
        End If

        ' 20111125 최종코드포맷에 맞지 않으면 신규코드 자동생성에서 제외
        sSQL = sSQL & " AND " & sField & " BETWEEN '000000'"
        sSQL = sSQL & " AND '999999'"
        sSQL = sSQL & " AND LENGTH(" & sField & ") = " & Inc_Len
        sSQL = sSQL & " AND " & sField & " NOT REGEXP '[A-Z]|-'"

        If GetRecordset(oDR, sSQL) = True Then
            oDR.Read()
            ' No qualifying code gives sText + "000001". Otherwise the last Inc_Len characters of
            ' the maximum are incremented by one, so "000123" becomes "000124".
            If CInt(oDR("cnt").ToString) < 1 Then
                sTemp = sText + Format(1, "000000")
            Else
                sTemp = sText + Format(CInt(Right(oDR(1).ToString, Inc_Len)) + 1, "000000")
            End If
            oDR.Close()
            oDR = Nothing
        End If

        ' Overflow check: "999999" + 1 gives "1000000", seven characters, so "" is returned and
        ' the callers report a code failure.
        If Len(sTemp) > iFieldLen Then
            GetNextSEQFIXPart = ""
        Else
            GetNextSEQFIXPart = sTemp
        End If
    End Function

    ''' <summary>
    ''' Opens a connection and runs sSql as a reader, returning True when the reader was created;
    ''' the caller reads from oDR and closes it. False means the connection could not be opened or
    ''' the command failed, and both cases are logged with the session prefix.
    ''' </summary>
    Private Function GetRecordset(ByRef oDR As MySQLDataReader, ByRef sSql As String) As Boolean
        Dim oCmd As MySQLCommand
        Dim sSQLLOG As String
        Dim iPos As Integer

        sSQLLOG = sSql
        GetRecordset = False
        ' If Chr(3) appears at an index above 10, the text from it onward is cut off before
        ' execution and logging, so the terminator and anything after it are not executed.
        iPos = sSql.IndexOf(CStr(Chr(3)))
        If iPos > 10 Then
            sSQLLOG = sSQLLOG.Substring(0, iPos)
        End If

        Try
            If DBInit(m_sDBHost, m_sDBUser, m_sDBPwd, m_sDBName) = False Then
                xLog.Save_Log_Exception(Nothing, "[" & clNo & ":" & clSEQ.ToString & "] " & "DB연결실패! " & sSql & " <" & m_sDBName & "/" & m_sDBHost & "/" & m_sDBUser & ">")
                GetRecordset = False
                Exit Function
            End If
            oCmd = New MySQLCommand(sSQLLOG, m_oConn)
            ' CommandBehavior.CloseConnection asks that closing the reader also close its
            ' connection.
            oDR = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
            xLog.Save_Log_SQL(sSQLLOG & " <" & m_sDBName & "/" & m_sDBHost & ">", clNo & ":" & clSEQ.ToString)

            DBTerminate(m_oConn)
            GetRecordset = True

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]" & sSQLLOG & " <" & m_sDBName & "/" & m_sDBHost & "/" & m_sDBUser & "> " & sSql & " ")

            DBTerminate(m_oConn)
            GetRecordset = False
        End Try


    End Function

    ''' <summary>
    ''' Same as GetRecordset, but against the host, user, password and database given by the caller
    ''' instead of the settings; command "001" uses it. The query is logged with its connection
    ''' values after execution.
    ''' </summary>
    Private Function GetRecordset2(ByRef oDR As MySQLDataReader, ByRef sSql As String, ByVal Host As String, ByVal User As String, ByVal Password As String, ByVal DBName As String) As Boolean
        Dim oCmd As MySQLCommand
        GetRecordset2 = False
        Try
            If DBInit(Host, User, Password, DBName) = False Then
                Exit Function
            End If
            oCmd = New MySQLCommand(sSql, m_oConn)
            oDR = oCmd.ExecuteReader(CommandBehavior.CloseConnection)

            DBTerminate(m_oConn)
            xLog.Save_Log_SQL(sSql & " <" & DBName & "/" & Host & "/" & User & "> ", clNo & ":" & clSEQ.ToString)
            GetRecordset2 = True

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]" & sSql & " <" & DBName & "/" & Host & "/" & User & "> ")

            DBTerminate(m_oConn)
            GetRecordset2 = False
        End Try


    End Function

    ''' <summary>
    ''' Replaces m_oConn with a new connection built from the given values and tries to open it up
    ''' to three times, waiting 500 ms after each of the first two failures (about one second in
    ''' total). Open exceptions are logged and swallowed. The result is True as soon as the state is
    ''' Open, and False after the third failure.
    ''' </summary>
    Private Function DBInit(ByVal HOST As String, ByVal User As String, ByVal Password As String, ByVal DBName As String) As Boolean
        Dim connstr As MySQLConnectionString
        Dim iTryCnt As Integer

        DBInit = False

        connstr = New MySQLConnectionString(HOST, DBName, User, Password)
        m_oConn = New MySQLConnection(connstr.AsString)

        iTryCnt = 0
        Do While True
            Try
                m_oConn.Open()
            Catch ex As Exception
                xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "] " & "<" & DBName & "/" & HOST & "/" & User & "> ")
            End Try
            If m_oConn.State = ConnectionState.Open Then
                Return True
            Else
                ' iTryCnt is 0 and then 1 on the first two failures, which retry; on the third
                ' failure it is 2 and the function gives up.
                If iTryCnt = 2 Then
                    Return False
                End If
                iTryCnt = iTryCnt + 1
                Threading.Thread.Sleep(500)
            End If
        Loop

    End Function


    ''' <summary>
    ''' Closes the given connection through CloseObj.
    ''' </summary>
    Private Sub DBTerminate(ByVal oConn As Object)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '  DBTerminate([IN]:Connection Object)
        '
        '  Description : DB Connection Close
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        CloseObj(oConn)
    End Sub

    ''' <summary>
    ''' Executes a non-query on a fresh connection and returns the affected row count, or -1 on any
    ''' exception. Named parameters in oParams are added before execution. With bGetLastInsertID and
    ''' at least one affected row, the id of the inserted row is read into m_nLastInsertID;
    ''' otherwise it is reset to 0.
    ''' </summary>
    Private Function SQLExecute(ByRef sSql As String, Optional ByVal bGetLastInsertID As Boolean = False, Optional ByVal oParams As Dictionary(Of String, Object) = Nothing) As Integer
        Dim oCmd As MySQLCommand
        Dim oDR As MySQLDataReader

        Try
            DBInit(m_sDBHost, m_sDBUser, m_sDBPwd, m_sDBName)
            oCmd = New MySQLCommand(sSql, m_oConn)
            If oParams IsNot Nothing Then
                For Each oParam In oParams
                    oCmd.Parameters.Add(oParam.Key, oParam.Value)
                Next
            End If
            SQLExecute = oCmd.ExecuteNonQuery()

            ' LAST_INSERT_ID is tracked per MySQL connection, so it is read with the same command
            ' and connection before DBTerminate closes them.
            If bGetLastInsertID = True AndAlso SQLExecute > 0 Then
                oCmd.CommandText = "SELECT LAST_INSERT_ID()"
                oDR = oCmd.ExecuteReader
                If oDR Is Nothing = False Then
                    If oDR.Read() Then
                        m_nLastInsertID = oDR(0).ToString
                    End If
                    oDR.Close()
                    oDR = Nothing
                End If
            Else
                m_nLastInsertID = 0
            End If

            DBTerminate(m_oConn)
            xLog.Save_Log_SQL(sSql & " -> " & SQLExecute & " <" & m_sDBName & "/" & m_sDBHost & "/" & m_sDBUser & "> ", clNo & ":" & clSEQ.ToString)
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]" & sSql & " <" & m_sDBName & "/" & m_sDBHost & "/" & m_sDBUser & "> ")
            DBTerminate(m_oConn)
            SQLExecute = -1
        End Try
    End Function

    ''' <summary>
    ''' Non-query against an explicitly given database, without parameters; returns the affected row
    ''' count, or -1 after logging an exception.
    ''' </summary>
    Private Function SQLExecute2(ByVal Host As String, ByVal User As String, ByVal Password As String, ByVal DBName As String, ByRef sSql As String) As Integer
        Dim oCmd As MySQLCommand
        Try
            DBInit(Host, User, Password, DBName)
            oCmd = New MySQLCommand(sSql, m_oConn)
            SQLExecute2 = oCmd.ExecuteNonQuery()
            DBTerminate(m_oConn)
            xLog.Save_Log_SQL(sSql & " -> " & SQLExecute2 & " <" & DBName & "/" & Host & "/" & User & "> ", clNo & ":" & clSEQ.ToString)
        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]" & sSql & " <" & DBName & "/" & Host & "/" & User & "> ")
            DBTerminate(m_oConn)
            SQLExecute2 = -1
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' CnvSQLData ([IN]:sData As String) As String
    '
    ' 입력한 데이터를 SQL문에 사용 가능하게 변환해 준다.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function CnvSQLData(ByVal sData As String) As String
        ' Doubles single quotes and backslashes so text can sit inside a quoted SQL literal: a'b\c
        ' becomes a''b\\c. Neither replacement produces the other's character, so the order of the
        ' two steps does not change the result.
        sData = Replace(sData, "'", "''")
        CnvSQLData = Replace(sData, "\", "\\")
    End Function
    Private Sub CloseObj(ByVal obj As Object)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '    CloseObj (obj : DB Object)
        '
        '    Open되어 있는 DB Object를 Close하고 풀어준다.
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        If Not (obj Is Nothing) Then
            ' Late-bound: obj must expose state and close, as the connections passed in do, and
            ' only an open object is closed.
            If obj.state = obj.state.open Then
                obj.close()
            End If
            ' obj is ByVal, so clearing it here leaves the caller's reference, such as m_oConn,
            ' pointing to the closed connection.
            obj = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Stores the signature image text in sign_img with the current time and returns the new row
    ''' id, or 0 when nothing was inserted or an exception occurred.
    ''' </summary>
    Private Function SignImgSave(ByVal sSignImg As String) As Integer
        Dim sSQL As String
        Dim nSignNID As Integer = 0

        sSQL = ""
        Try
            sSQL = "INSERT INTO sign_img(sign, uptime) VALUES('" & sSignImg & "', NOW())"

            If SQLExecute(sSQL, True) > 0 Then
                nSignNID = m_nLastInsertID
            End If

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]" & sSQL & " <" & m_sDBName & "/" & m_sDBHost & "/" & m_sDBUser & "> ")
            nSignNID = 0
        End Try

        SignImgSave = nSignNID
    End Function

    Private Function RecvSignUpdate(ByVal nSignNID, ByRef sRecvCodes) As Boolean
        Dim sSQL As String
        RecvSignUpdate = False

        sSQL = ""
        Try
            Dim oParams As New Dictionary(Of String, Object)
            For Each sCode In Split(sRecvCodes, ",")
                ' oParams.Count grows with each Add, numbering the names @code0, @code1 and so on.
                oParams.Add("@code" & oParams.Count, sCode)
            Next
            sSQL = "UPDATE receive SET sign_nid = " & nSignNID & " WHERE code in (" & String.Join(",", oParams.Keys) & ")"
            If SQLExecute(sSQL, False, oParams) > 0 Then
                RecvSignUpdate = True
            End If

        Catch ex As Exception
            xLog.Save_Log_Exception(ex, "[" & clNo & ":" & clSEQ.ToString & "]" & sSQL & " <" & m_sDBName & "/" & m_sDBHost & "/" & m_sDBUser & "> ")
            RecvSignUpdate = False
        End Try

    End Function
End Class
