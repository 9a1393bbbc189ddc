Imports Npgsql
Imports Xunit

'Each test posts its form and fills the tables of the database that SAVETR_DB names (loaded with src/schema.sql)
Public Class EvalTRTests
    Implements IDisposable
    ''' <summary>
    ''' Every evaluation call receives this as its transaction date, counted in the same seconds
    ''' that DateParse returns.
    ''' </summary>
    Private Const TrDate As Long = 1797323400 '15/12/2026 08:30
    Private ReadOnly Db As New ADODB.Connection()
    Private ReadOnly RS As New ADODB.Recordset()
    ''' <summary>
    ''' This is a second, separate connection for setting up rows and reading results. The code
    ''' under test uses only Db through RS.
    ''' </summary>
    Private ReadOnly Sql As New NpgsqlConnection(Environment.GetEnvironmentVariable("SAVETR_DB"))
    ''' <summary>
    ''' Tests read this after each call to see the statements that the call queued.
    ''' </summary>
    Private FollowupSQL As String = ""

    Public Sub New()
        Db.Open(Environment.GetEnvironmentVariable("SAVETR_DB"))
        RS.ActiveConnection = Db
        Sql.Open()
        ' xUnit builds a new instance for each test, so every test starts with all the tables it
        ' fills emptied.
        Exec("Truncate T01, GL01, TPRICE, WShift, v_Customer, Cust2POS, v_Pa, BOS.TT")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Close()
        Sql.Close()
    End Sub

    Private Function Exec(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using cmd As New NpgsqlCommand(text, Sql)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Sub Insert(ByVal table As String, ByVal columns As String, ByVal ParamArray values() As Object)
        ' Three values yield "Values (@p0,@p1,@p2)", and the column list must name them in the
        ' same order.
        Exec("Insert Into " & table & " (" & columns & ") Values (" & String.Join(",", Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)) & ")", values)
    End Sub

    Private Function BeforeUpdate(ByVal trTypeCode As String, ByVal WShift As String, Optional ByVal creditarea As String = "", Optional ByVal amount As Double = 0) As String
        ' The same array goes to both totals arguments, with the amount in element 1. No batch is
        ' given, so the calls evaluate a new transaction.
        Dim totals() As Double = {0, amount}
        Return BeforeUpdateEval(RS, "T01", trTypeCode, WShift, False, 0, FollowupSQL, totals, totals, Nothing, creditarea, TrDate)
    End Function

    'line 1 of element 1001 on the form, for a new transaction
    Private Function WaterLine(ByVal form As String, ByVal trTypeCode As String, ByVal ET As Integer, Optional ByVal waterID As String = "") As String
        PostedForm.Post("elmCode1=1001&" & form, "1")
        Return WaterEval(RS, -1, 1, "T01", trTypeCode, "1001", "A92", ET, waterID, False, 1, TrDate, "", "", 1, 1)
    End Function

    <Fact>
    Public Sub WaterEvalChecksSalePriceAgainstTPrice()
        Insert("TPRICE", "I,i7,i8,i9", 7, 10000, 9500, 12000)
        ' The TPRICE row with I=7 applies because column 8 posts 7. The posted "9%2C000" arrives
        ' as "9,000" and is compared with the 9,500 minimum.
        Assert.Equal("SALE_PRICE_MIN^at line number: 1. 9000<9,500.00);", WaterLine("i1001_8__1=7&i1001_7__1=9%2C000", "401", 1))
    End Sub

    <Fact>
    Public Sub WaterEvalLineRules()
        Assert.Equal("INV_NOT_NUMBER^Số hóa đơn không hợp lệ;", WaterLine("i1001_11__1=aa&i1001_12__1=12a", "WS3", 3))
        Insert("T01", "I,B,ET,i11,i12", 1, 40, 3, "AA", "123")
        ' The stored row holds "AA" while the form posts "aa", and the pair still counts as taken.
        Assert.Equal("INV_OCCUPIED^;", WaterLine("i1001_11__1=aa&i1001_12__1=123", "WS3", 3))
        ' The posted quantity of 1,250 exceeds the parent quantity of 1,200.
        Assert.Equal("603^A92 (line number: 1, Qty parent=1,200.00);", WaterLine("i1001_6__1=1%2C250&i1001_9__1=1%2C200", "IV1", 1))
        Insert("TPRICE", "I,i7,i8,i9", 7, 10000, 9500, 12000)
        Assert.Equal("SALE_PRICE_MAX^at line number: 1. 12500>12,000.00);", WaterLine("i1001_8__1=7&i1001_7__1=12%2C500", "401", 1))
        ' Item 8 has no TPRICE row.
        Assert.Equal("SALE_PRICE_NA^at line number: 1.;", WaterLine("i1001_8__1=8&i1001_7__1=12%2C500", "401", 1))
        Insert("T01", "I,B,T,WaterID,DstID,i5,i2,i3", 2, 41, "SE1", 7, 1, 1, 100, 200)
        ' The posted range 150-250 overlaps the stored 100-200 of item 7.
        Assert.Equal("INV_I_R^A92 (line number: 1. Range=100-200);", WaterLine("i1001_2__1=150&i1001_3__1=250&i1001_5__1=1", "SE1", 1, "7"))
    End Sub

    <Fact>
    Public Sub ElmAmtEvalBalancesCM1Within1()
        ' A gap of 100 - 98 = 2 is refused, while the gap of 1 below passes.
        Assert.Equal("701^(Chênh lệch=2);", ElmAmtEval("CM1", New Double() {0, 100, 98}, New Double() {0, 100, 98}, 2))
        Assert.Equal("", ElmAmtEval("CM1", New Double() {0, 100, 99}, New Double() {0, 100, 99}, 2))
    End Sub

    <Fact>
    Public Sub BeforeUpdateEvalRefusesOverlappingRangesAndChangedItems()
        PostedForm.Post("elmCode1=1002&waterMaxLines1002=2&i1002_0__1=SE01&i1002_2__1=100&i1002_3__1=200&i1002_0__2=SE01&i1002_2__2=150&i1002_3__2=250", "1")
        Assert.Equal("@;Không cho phép nhập dãy số trùng nhau (dòng 1 và 2);", BeforeUpdate("SE1", ""))
        'editing batch 80 of V422, whose line has a child transaction on item 7
        Insert("T01", "I,B,WaterID", 1, 80, 7)
        ' Row 2 refers to row 1 through RefI, which gives batch 80 a child transaction.
        Insert("T01", "I,B,RefI,WaterID,i6", 2, 81, 1, 7, 5)
        PostedForm.Post("elmCode1=1001&waterMaxLines1001=1", "1")
        ' The items passed are compared with the stored item 7: "8" is refused and "7" passes.
        Assert.Equal("@;Không được đổi mặt hàng khi đã phát sinh chứng từ phụ thuộc (child trans)", BeforeUpdateEval(RS, "T01", "V422", "", True, 80, FollowupSQL, Nothing, Nothing, {"", "8"}, "", TrDate))
        Assert.Equal("", BeforeUpdateEval(RS, "T01", "V422", "", True, 80, FollowupSQL, Nothing, Nothing, {"", "7"}, "", TrDate))
    End Sub

    <Fact>
    Public Sub BeforeUpdateEvalHoldsCustomerToCreditLimit()
        Insert("v_Customer", "I,C", 5, "KH01")
        ' The limit of 1,000,000 plus the 900,000 already owed in GL01 make a 200,000 sale too
        ' much. KH02 below has no Cust2POS row.
        Insert("Cust2POS", "Cust,POS,Role,DateFrom,DateTo,CLimit,Stopper", 5, 1, 3, 1796083200L, 1797292800L, 1000000, 1)
        Insert("GL01", "B,D,DstID,Acct,Sub,CnoDr,CnoCr", 70, 1797242400L, 1, 131, 5, 900000, 0)
        PostedForm.Post("elmCode1=1001&src1001=KH01+-+Kh%C3%A1ch&SrcClass1001=131", "1")
        Assert.Equal("@;Khách vượt hạn mức công nợ tại cửa hàng (hạn mức check=1,000,000, công nợ=900,000/ giao dịch = 200,000)", BeforeUpdate("401", "", "3", 200000))
        PostedForm.Post("elmCode1=1001&src1001=KH02&SrcClass1001=131", "1")
        Assert.Equal("@;Khách không có hạn mức tại cửa hàng", BeforeUpdate("401", "", "3", 200000))
    End Sub

    <Fact>
    Public Sub BeforeUpdateEvalClosesShiftOn491()
        ' Shift 9 is open (WStatus 0).
        Insert("WShift", "I,WDate,WStatus", 9, 1797314400L, 0)
        PostedForm.Post("", "1")
        Assert.Equal("", BeforeUpdate("491", "9"))
        Assert.Equal("Update WShift Set CloseDate=1797323400, WStatus=1 Where I='9'Œ¿", FollowupSQL)
        ' Statements end with "Œ¿"; RemoveEmptyEntries drops the empty piece after the last one.
        For Each statement In FollowupSQL.Split({"Œ¿"}, StringSplitOptions.RemoveEmptyEntries)
            Exec(statement)
        Next
        Assert.Equal(TrDate, Exec("Select CloseDate From WShift Where WStatus=1 And I=@p0", 9))
        '412C of one line matching temporary closing CT01 of shift 9 moves the batch into that shift
        Insert("v_Pa", "I,C", 7, "A92")
        Insert("BOS.TT", "I,C", 412, "412")
        ' Item 7 is A92 through v_Pa, and the quantity of 1000 equals the posted 1,000 on that
        ' item.
        Insert("T01", "I,N,WaterID,WShift,i6", 3, "CT01", 7, 9, 1000)
        PostedForm.Post("elmCode1=1001&waterMaxLines1001=1&src1001=CT01&i1001_0__1=A92+-+X%C4%83ng&i1001_6__1=1%2C000", "1")
        Assert.Equal("", BeforeUpdate("412C", ""))
        ' StartsWith allows further statements after the first.
        Assert.StartsWith("Update T01 Set B=-I,SrcID=i8,src=i8,T='412',TT=412,E=412,Wshift=9 Where B=[=BATCH]Œ¿", FollowupSQL)
    End Sub

    <Fact>
    Public Sub BeforeUpdateEvalDateRules()
        ' The shift's WDate is 1800 seconds after TrDate, so the transaction date falls before the
        ' shift opened.
        Insert("WShift", "I,WDate,WStatus", 9, 1797325200L, 0)
        PostedForm.Post("", "1")
        Assert.Equal("@;Ngày chứng từ không được nhỏ hơn ngày mở ca (15/12/2026 09:00)", BeforeUpdate("401", "9"))
        'grace of 5 days from 15/12: a sale due 10/12 is not yet overdue, one due 09/12 is
        Insert("v_Customer", "I,C", 5, "KH01")
        Insert("Cust2POS", "Cust,POS,Role,DateFrom,DateTo,CPeriodGrace,Stopper", 5, 1, 3, 1796083200L, 1797292800L, 5, 2)
        Insert("T01", "I,N,T,InvLevel,DstID,SrcID,SrcClass,D,i9,i10,DispAmt", 1, "HD01", "401", 3, 1, 5, 131, 1796083200L, 3, 1796860800L, 100)
        PostedForm.Post("elmCode1=1001&src1001=KH01&SrcClass1001=131&TrDate=15%2F12%2F2026+08%3A30", "1")
        Assert.Equal("", BeforeUpdate("401", "", "3"))
        ' HD02 is due 86400 seconds before HD01. That one day puts it past the grace, and the
        ' message names HD02 with its D value formatted.
        Insert("T01", "I,N,T,InvLevel,DstID,SrcID,SrcClass,D,i9,i10,DispAmt", 2, "HD02", "401", 3, 1, 5, 131, 1796169600L, 3, 1796774400L, 100)
        Assert.Equal("@;Khách vượt số ngày nợ (due-date + grace) tại cửa hàng (chứng từ vượt hạn mức ngày 02/12/2026 00:00, số HD02)", BeforeUpdate("401", "", "3"))
    End Sub

    <Fact>
    Public Sub DeleteEvalRefusesBatchWithChildren()
        ' Row 2 refers to row 1 through RefI, so batch 50 has a child.
        Insert("T01", "I,B,T,E,ET,WaterID", 1, 50, "401", 1001, 1, 7)
        Insert("T01", "I,B,T,RefI", 2, 51, "CM1", 1)
        PostedForm.Post("", "1")
        Assert.StartsWith("605^401 ", DeleteEval(RS, "T01", "401", "", "50", FollowupSQL))
        ' Batch 52 has no rows.
        Assert.Equal("490^52;", DeleteEval(RS, "T01", "401", "", "52", FollowupSQL))
    End Sub

    <Fact>
    Public Sub DeleteEvalRules()
        Insert("T01", "I,B,T,E,ET", 1, 60, "491", 491, 1)
        PostedForm.Post("", "1")
        ' Deleting the 491 batch reverses the shift closing seen in
        ' BeforeUpdateEvalClosesShiftOn491.
        Assert.Equal("", DeleteEval(RS, "T01", "491", "9", "60", FollowupSQL))
        Assert.Equal("Update WShift Set CloseDate=NULL,WStatus=0 Where I='9'Œ¿", FollowupSQL)
        'a WS1 line with no source (-1) is deleted only by a user with role 101
        Insert("T01", "I,B,T,E,ET,WaterID", 2, 61, "WS1", 10031, 1, 8)
        ' The roles "100" lack 101, while "100,101" below includes it.
        PostedForm.Post("src10031=-1", "1", "100")
        Assert.Equal("101^WS1;", DeleteEval(RS, "T01", "WS1", "9", "61", FollowupSQL))
        PostedForm.Post("src10031=-1", "1", "100,101")
        Assert.Equal("", DeleteEval(RS, "T01", "WS1", "9", "61", FollowupSQL))
    End Sub
End Class
