Imports Npgsql
Imports Xunit

'Each test posts its form and fills the tables of the database that SAVETR_DB names (loaded with src/schema.sql)
Public Class EvalTRTests
    Implements IDisposable
    Private Const TrDate As Long = 1797323400 '15/12/2026 08:30
    Private ReadOnly Db As New ADODB.Connection()
    Private ReadOnly RS As New ADODB.Recordset()
    Private ReadOnly Sql As New NpgsqlConnection(Environment.GetEnvironmentVariable("SAVETR_DB"))
    Private FollowupSQL As String = ""

    Public Sub New()
        Db.Open(Environment.GetEnvironmentVariable("SAVETR_DB"))
        RS.ActiveConnection = Db
        Sql.Open()
        Exec("Truncate T01, GL01, TPRICE, WShift, v_Customer, Cust2POS")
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
        Exec("Insert Into " & table & " (" & columns & ") Values (" & String.Join(",", Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)) & ")", values)
    End Sub

    Private Function BeforeUpdate(ByVal trTypeCode As String, ByVal WShift As String, Optional ByVal creditarea As String = "", Optional ByVal amount As Double = 0) As String
        Dim totals() As Double = {0, amount}
        Return BeforeUpdateEval(RS, "T01", trTypeCode, WShift, False, 0, FollowupSQL, totals, totals, Nothing, creditarea, TrDate)
    End Function

    <Fact>
    Public Sub WaterEvalChecksSalePriceAgainstTPrice()
        Insert("TPRICE", "I,i7,i8,i9", 7, 10000, 9500, 12000)
        PostedForm.Post("elmCode1=1001&i1001_8__1=7&i1001_7__1=9%2C000", "1")
        Assert.Equal("SALE_PRICE_MIN^at line number: 1. 9000<9,500.00);", WaterEval(RS, 0, 1, "T01", "401", "1001", "A92", 1, "", False, 1, TrDate, "", "", 1, 1))
    End Sub

    <Fact>
    Public Sub ElmAmtEvalBalancesCM1Within1()
        Assert.Equal("701^(Chênh lệch=2);", ElmAmtEval("CM1", New Double() {0, 100, 98}, New Double() {0, 100, 98}, 2))
        Assert.Equal("", ElmAmtEval("CM1", New Double() {0, 100, 99}, New Double() {0, 100, 99}, 2))
    End Sub

    <Fact>
    Public Sub BeforeUpdateEvalRefusesOverlappingRanges()
        PostedForm.Post("elmCode1=1002&waterMaxLines1002=2&i1002_0__1=SE01&i1002_2__1=100&i1002_3__1=200&i1002_0__2=SE01&i1002_2__2=150&i1002_3__2=250", "1")
        Assert.Equal("@;Không cho phép nhập dãy số trùng nhau (dòng 1 và 2);", BeforeUpdate("SE1", ""))
    End Sub

    <Fact>
    Public Sub BeforeUpdateEvalHoldsCustomerToCreditLimit()
        Insert("v_Customer", "I,C", 5, "KH01")
        Insert("Cust2POS", "Cust,POS,Role,DateFrom,DateTo,CLimit,Stopper", 5, 1, 3, 1796083200L, 1797292800L, 1000000, 1)
        Insert("GL01", "B,D,DstID,Acct,Sub,CnoDr,CnoCr", 70, 1797242400L, 1, 131, 5, 900000, 0)
        PostedForm.Post("elmCode1=1001&src1001=KH01+-+Kh%C3%A1ch&SrcClass1001=131", "1")
        Assert.Equal("@;Khách vượt hạn mức công nợ tại cửa hàng (hạn mức check=1,000,000, công nợ=900,000/ giao dịch = 200,000)", BeforeUpdate("401", "", "3", 200000))
        PostedForm.Post("elmCode1=1001&src1001=KH02&SrcClass1001=131", "1")
        Assert.Equal("@;Khách không có hạn mức tại cửa hàng", BeforeUpdate("401", "", "3", 200000))
    End Sub

    <Fact>
    Public Sub BeforeUpdateEvalClosesShiftOn491()
        Insert("WShift", "I,WDate,WStatus", 9, 1797314400L, 0)
        PostedForm.Post("", "1")
        Assert.Equal("", BeforeUpdate("491", "9"))
        Assert.Equal("Update WShift Set CloseDate=1797323400, WStatus=1 Where I='9'Œ¿", FollowupSQL)
        For Each statement In FollowupSQL.Split({"Œ¿"}, StringSplitOptions.RemoveEmptyEntries)
            Exec(statement)
        Next
        Assert.Equal(TrDate, Exec("Select CloseDate From WShift Where WStatus=1 And I=@p0", 9))
    End Sub

    <Fact>
    Public Sub DeleteEvalRefusesBatchWithChildren()
        Insert("T01", "I,B,T,E,ET,WaterID", 1, 50, "401", 1001, 1, 7)
        Insert("T01", "I,B,T,RefI", 2, 51, "CM1", 1)
        PostedForm.Post("", "1")
        Assert.StartsWith("605^401 ", DeleteEval(RS, "T01", "401", "", "50", FollowupSQL))
        Assert.Equal("490^52;", DeleteEval(RS, "T01", "401", "", "52", FollowupSQL))
    End Sub
End Class
