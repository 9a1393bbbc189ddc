Imports System.Web
Imports BOSL.localsetting
Imports SaveTR

'Does the save page's part: SaveTRExample.exe trtab trTypeCode form [batch], form URL-encoded as a browser posts it,
'on the database whose Npgsql connection string is in SAVETR_DB
Module Program
    Sub Main(ByVal args() As String)
        Dim followupSQL As String = "", batch As String = If(args.Length > 3, args(3), "")
        Dim totals() As Double = {0, 0}, mainwaters() As String = {}
        PostedForm.Post(args(2), "1")
        Dim trDateText = HttpContext.Current.Request.Form("TrDate")
        Dim trDate As Long = If(trDateText Is Nothing, 0, DateParse(trDateText))
        Dim Db As New ADODB.Connection()
        Db.Open(Environment.GetEnvironmentVariable("SAVETR_DB"))
        Dim RS As New ADODB.Recordset()
        RS.ActiveConnection = Db
        Console.WriteLine("BeforeUpdateEval: " & BeforeUpdateEval(RS, args(0), args(1), "", batch <> "", Val(batch), followupSQL, totals, totals, mainwaters, "", trDate))
        If batch <> "" Then
            Console.WriteLine("DeleteEval: " & DeleteEval(RS, args(0), args(1), "", batch, followupSQL))
        End If
        Console.WriteLine("followupSQL: " & followupSQL)
        Db.Close()
    End Sub
End Module
