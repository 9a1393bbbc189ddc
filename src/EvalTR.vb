Imports System.Web
Imports BOSL.databasesys
Imports BOSL.localsetting
Imports BOSG.mdef
Imports BOSL

''' <summary>
''' Holds validation routines for transaction documents and their grid lines. Each routine returns
''' an empty string when its checks pass and otherwise a message. The routines read the posted form
''' of the current HTTP request directly.
''' </summary>
Public Module EvalTR
    ''' <summary>
    ''' Returns the posted form value for the given field name.
    ''' </summary>
    Private Function frmitem(ByRef item As String) As String
        frmitem = HttpContext.Current.Request.Form(item)
    End Function
    ''' <summary>
    ''' Grid cells are posted under names built as i, element code, underscore, column, double
    ''' underscore, row; e.g. element 1004, column 2, row 3 gives the field i1004_2__3.
    ''' </summary>
    Private Function frmcell(ByRef elm As String, ByRef col As String, ByRef row As String) As String
        frmcell = HttpContext.Current.Request.Form("i" & elm & "_" & col & "__" & row)
    End Function
    ''' <summary>
    ''' Uses the same field name as frmcell, strips number separators with RemNumSepr and converts
    ''' the result with CDbl.
    ''' </summary>
    Private Function frmcellNum(ByRef elm As String, ByRef col As String, ByRef row As String) As Double
        frmcellNum = CDbl(RemNumSepr(HttpContext.Current.Request.Form("i" & elm & "_" & col & "__" & row)))
    End Function
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Hara
    ''' becomes O''Hara; Nothing becomes an empty string.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Validates one grid line. CalledBy 1 is the save path, which reads the line's cells for row
    ''' lineNumber from the form. DeleteEval passes 2 with values taken from stored rows, so every
    ''' branch guarded by CalledBy = 1 is skipped on delete. Checks run in order. The blocks that
    ''' call Exit Function return at once; otherwise a later failing check overwrites an earlier
    ''' message.
    ''' </summary>
    Public Function WaterEval(ByRef RS As ADODB.Recordset, ByVal elmsrc As Long, ByVal dstID As Long, ByVal trtab As String, ByVal trTypeCode As String, ByVal elm As String, _
         ByVal elmName As String, ByVal ET As Integer, ByVal waterID As String, ByRef InventoryCheck As Boolean, ByRef TrDir As Integer, ByRef TrDate As Long, ByVal WShift As String, ByVal batch As String, _
         ByVal lineNumber As Integer, ByVal CalledBy As Int16) As String
        Dim tmpStr As String, sqlWHERE As String, sqlWHEREEnd As String
        Dim HasSignStart As Boolean, HasSignEnd As Boolean
        Dim RangeStart As Long, RangeEnd As Long
        Dim salePrice As Double
        ' Empty means no check failed; a failure sets a message shaped as code^detail;.
        WaterEval = ""
        ' A line of the batch that already has child rows (rows whose RefI points at it) stops
        ' evaluation with code 605. The filter keeps batch rows with this water ID, or any batch
        ' row whose type is not WS3.
        If batch <> "" AndAlso waterID <> "" Then
            RS.Open("Select T1.I From " & trtab & " T1 Inner Join " & trtab & " T2 On T1.I=T2.RefI Where T1.B=" & batch & " And (T1.WaterID=" & waterID & " Or T1.T<>'WS3')")
            If Not RS.EOF Then
                WaterEval = "605^" & elmName & " (line number: " & lineNumber & ");"
            End If
            RS.Close()
            If WaterEval <> "" Then
                Exit Function
            End If
        End If
        'WS3
        If ET = 3 AndAlso CalledBy = 1 Then
            ' On the save path, an ET 3 line needs an integer in column 12, or it is rejected with
            ' INV_NOT_NUMBER. When TrDir is 1, the pair of column 11 (compared upper-cased) and
            ' column 12 must not exist in another batch, or the result is INV_OCCUPIED.
            tmpStr = frmcell(elm, 12, lineNumber)
            If isAyInteger(tmpStr) Then
                If TrDir = 1 Then
                    ' Excluding B=batch lets an edited document keep the number it already saved.
                    RS.Open("Select I From " & trtab & " Where ET=3 And Upper(i11)='" & SqlText(UCase(frmcell(elm, 11, lineNumber))) & "' And CAST(i12 AS " & SQLDataType("BIGINT") & ")='" & CLng(tmpStr) & "'" & IIf(batch <> "", " And B<>" & batch, ""))
                    If Not RS.EOF Then
                        RS.Close()
                        WaterEval = "INV_OCCUPIED^;"
                        Exit Function
                    End If
                    RS.Close()
                End If
            Else
                WaterEval = "INV_NOT_NUMBER^Số hóa đơn không hợp lệ;"
                Exit Function
            End If
        End If
        'create/edit: WS1-603: check qty with water available in stock
        If WShift <> "" Then
            '=== WS3 Only: create/edit
            If ET = 3 Then
                'advanced-check: WS3
                tmpStr = frmcell(elm, 12, lineNumber)
                ' With a shift, an ET 3 line is accepted only if a WS1 row of element 10031 in
                ' that shift has the InvMaster code from column 11 and a range i2..i3 containing
                ' the column 12 number; e.g. range 100..200 accepts 150 and rejects 201 with
                ' INV_NOT_FOUND. A non-numeric column 12 skips the lookup.
                If IsNumeric(tmpStr) Then
                    ' tmpStr now holds the number as text, ready to be concatenated into the range
                    ' test.
                    tmpStr = CLng(frmcell(elm, 12, lineNumber))
                    RS.Open("Select TR.I From " & trtab & " TR Inner Join InvMaster On waterID=InvMaster.I Where T='WS1' And E=10031 And WShift=" & WShift & " And Upper(InvMaster.C)='" & SqlText(UCase(frmcell(elm, 11, lineNumber))) & "' And i2<=" & tmpStr & " And i3>=" & tmpStr)
                    If RS.EOF Then
                        WaterEval = "INV_NOT_FOUND^;"
                    End If
                    RS.Close()
                End If
                ' Ends the ET 3 path whether or not a range was found, so the type-code checks
                ' below never run for these lines.
                Exit Function
            Else
                'advanced-check: WS2
                If ET <> 1 AndAlso Not SetORIndex(UCase(trTypeCode), "WS1", "WS3") >= 0 Then
                    Exit Function
                End If
            End If
            Select Case UCase(trTypeCode)
                Case "WS1"
                    ' A WS1 line with ET 1 may occur only once per shift and water ID, or the
                    ' result is 601; on edit the own batch is excluded.
                    RS.Open("Select I From " & trtab & " Where T='" & trTypeCode & "' And ET=1 And WShift=" & WShift & " And WaterID=" & waterID & IIf(batch <> "", " And B<>" & batch, ""))
                    If Not (RS.EOF) Then
                        WaterEval = "601^" & elmName & " (line number: " & lineNumber & ");"
                    End If
                    RS.Close()
                    ' A source of -1 on the element also needs user role 101, and this message
                    ' replaces a 601 set just above.
                    If frmitem("src" & elm) = "-1" AndAlso Not isUserRole("101") Then
                        WaterEval = "101^" & elmName & ";"
                    End If
                Case "WS3"
                ' These type codes skip the tank check, and so does WS3 through its empty case.
                Case "491", "IV1", "GA3", "WS0", "D1", "D10", "D2", "D3", "B5", "B15", "WS5", "GL4" 'skip tank checking
                Case Else
                    ' On the save path, other types need the water to be open in this shift. That
                    ' means either an ET 1 WS1 row whose pump's tank has P equal to waterID, or an
                    ' ET 2 WS1 row for the water itself. With neither, the result is 6021.
                    If CalledBy = 1 Then
                        RS.Open("Select TPL.waterID From " & trtab & " TPL Inner Join Pump On TPL.WaterID=Pump.I Inner Join Tank On Pump.Tank=Tank.I Where T='WS1' And Wshift=" & WShift & " And Tank.P=" & waterID & " And ET=1 UNION Select TPL.waterID From " & trtab & " TPL Where T='WS1' And Wshift=" & WShift & " And TPL.waterID=" & waterID & " And ET=2")
                        If RS.EOF Then
                            WaterEval = "6021^" & elmName & " (line number: " & lineNumber & ");"
                        End If
                        RS.Close()
                    End If
            End Select
        End If
        ' This block runs whether or not WShift was set, and its messages overwrite any earlier
        ' one not followed by Exit Function.
        Select Case UCase(trTypeCode)
            Case "IV1", "IV2", "E421", "E422", "E423" 'always: inventory relation (parent child)
                If ET = 1 AndAlso CalledBy = 1 Then
                    ' The 0.001 tolerance absorbs rounding: a quantity of 10.0005 against a parent
                    ' quantity of 10 gives 9.9995, which is not greater and passes. A quantity of
                    ' 10.002 fails with 603.
                    If frmcellNum(elm, 6, lineNumber) - 0.001 > frmcellNum(elm, 9, lineNumber) Then
                        WaterEval = "603^" & elmName & " (line number: " & lineNumber & ", Qty parent=" & FMN(CDbl(frmcell(elm, 9, lineNumber)), 2) & ");"
                    End If
                    ' A negative elmsrc skips the trace check. Otherwise, the row referenced by
                    ' the posted RefI field of this line must have SrcID equal to elmsrc, or the
                    ' result is 603.2.
                    If elmsrc >= 0 Then
                        'check invtrace_control
                        RS.Open("Select SrcID From " & trtab & " Where I=" & CLng(frmitem("RefI" & elm & "__" & lineNumber)) & " And SrcID=" & elmsrc)
                        If RS.EOF Then
                            WaterEval = "603.2^" & elmName & ";"
                        End If
                        RS.Close()
                    End If
                End If
            Case "CM1" 'always: inventory relation
                ' CM1 has no CalledBy guard. It compares column 6 for ET 1 and column 16 for ET 2
                ' against the parent quantity in column 9, with the same 0.001 tolerance.
                If ET = 1 Then
                    If frmcellNum(elm, 6, lineNumber) - 0.001 > frmcellNum(elm, 9, lineNumber) Then
                        WaterEval = "603^" & elmName & " (line number: " & lineNumber & ", Qty parent=" & FMN(CDbl(frmcell(elm, 9, lineNumber)), 2) & ");"
                    End If
                ElseIf ET = 2 Then
                    If frmcellNum(elm, 16, lineNumber) - 0.001 > frmcellNum(elm, 9, lineNumber) Then
                        WaterEval = "603.3^" & elmName & " (line number: " & lineNumber & ", Qty parent=" & FMN(CDbl(frmcell(elm, 9, lineNumber)), 2) & ");"
                    End If
                End If
            Case "B15", "B20"
                If ET = 1 Then
                    ' The compared amount column is two before the element's posted paramCnt; e.g.
                    ' paramCnt 12 compares column 10 against the parent amount in column 9.
                    If CDbl(RemNumSepr(frmcell(elm, CInt(frmitem("paramCnt" & elm)) - 2, lineNumber))) - 0.001 > CDbl(RemNumSepr(frmcell(elm, 9, lineNumber))) Then
                        WaterEval = "603.5^" & elmName & " (line number: " & lineNumber & ", Amt parent=" & FMN(CDbl(frmcell(elm, 9, lineNumber)), 2) & ");"
                    End If
                End If
            Case "WS5" 'getnoted: 1004(2): LW1 >= FW5 - WS2.UW1, 1004(3): UW5 <= WS2.UW1
                If CalledBy = 1 Then
                    ' Only element 1004 is checked. Its range from columns 2 and 3 must lie wholly
                    ' inside the i2..i3 range of a WS1 row of element 10031 for the same water and
                    ' shift, joined to POS by DstID; otherwise the result is INV_WS5_R.
                    If elm = "1004" Then
                        RangeStart = CLng(frmcellNum(elm, 2, lineNumber))
                        RangeEnd = CLng(frmcellNum(elm, 3, lineNumber))
                        RS.Open("Select i2, i3 From " & trtab & " Inner Join POS On DstID=POS.I Where (T='WS1' And E=10031) And WaterID=" & waterID & " And Wshift=" & WShift & " And i2<=" & RangeStart & " And i3>=" & RangeEnd)
                        If RS.EOF Then
                            WaterEval = "INV_WS5_R^" & elmName & " (line number: " & lineNumber & ");"
                        End If
                        RS.Close()
                    End If
                End If
            Case "401", "411", "412", "GA1", "GA2", "GAS1", "GAS2", "SR2"
                If CalledBy = 1 Then
                    'check in TPRICE for sales
                    Dim frmCode As String
                    ' Prices come from the element named by the posted elmCode1, not from elm, at
                    ' the same lineNumber.
                    frmCode = frmitem("elmCode1")
                    ' Column 8 holds the TPRICE key. The minimum is i8, falling back to i7 when i8
                    ' is null, and the maximum is i9, also falling back to i7. So i7=100 with i8
                    ' and i9 null requires a price of exactly 100.
                    RS.Open("Select Coalesce(i8,i7),coalesce(i9,i7) From TPRICE Where I='" & CLng(frmcell(frmCode, 8, lineNumber)) & "'")
                    salePrice = frmcellNum(frmCode, 7, lineNumber)
                    'Case of no amount defined for customer-fare scheme
                    If Not RS.EOF Then
                        'check in price scheme
                        If salePrice < RS.Fields(0).Value Then
                            WaterEval = "SALE_PRICE_MIN^at line number: " & lineNumber & ". " & salePrice & "<" & FMN(RS.Fields(0).Value, 2) & ");"
                        ElseIf salePrice > RS.Fields(1).Value Then
                            WaterEval = "SALE_PRICE_MAX^at line number: " & lineNumber & ". " & salePrice & ">" & FMN(RS.Fields(1).Value, 2) & ");"
                        End If
                    Else
                        ' A missing price row counts as a failure, not a pass.
                        WaterEval = "SALE_PRICE_NA^at line number: " & lineNumber & ".;"
                    End If
                    RS.Close()
                End If
        End Select
        'interval check for both case: PX, WS1 or WS4
        HasSignStart = (UCase(trTypeCode) = "SE1" Or (UCase(trTypeCode) = "SE2" Or UCase(trTypeCode) = "SE3") And elm = "10031" Or UCase(trTypeCode) = "WS5" And frmcell(elm, 4, lineNumber) = "11" Or UCase(trTypeCode) = "SE5") 'WS5: POS2Div: prevent int
        ' End lines are SE2 or SE3 with element 1003, SE4, or WS1 element 10031 whose posted
        ' src10031 is -1 or -2. sqlWHEREEnd matches the same kinds of stored rows, with SrcID<0 in
        ' place of the src test.
        HasSignEnd = ((UCase(trTypeCode) = "SE2" Or UCase(trTypeCode) = "SE3") And elm = "1003" Or UCase(trTypeCode) = "SE4") Or _
        (UCase(trTypeCode) = "WS1" And elm = "10031" And (frmitem("src10031") = "-1" _
            Or frmitem("src10031") = "-2"))
        sqlWHERE = "(T='SE1' Or (T='SE2' Or T='SE3') And E=10031 Or T='WS5' And i4=11 Or T='SE5')"
        sqlWHEREEnd = "((T='SE2' Or T='SE3') And E=1003 Or T='WS1' And E=10031 And SrcID<0 Or T='SE4')"
        ' Range checks run only on the save path. A line matching both flags takes the start
        ' branch.
        If CalledBy = 1 Then
            If HasSignStart Then
                RangeStart = CLng(frmcellNum(elm, 2, lineNumber))
                RangeEnd = CLng(frmcellNum(elm, 3, lineNumber))
                ' Two ranges overlap when the new start or end falls inside a stored range, or a
                ' stored start falls inside the new range. So a new 50..80 against a stored
                ' 70..120 matches on the end test, and a new 50..200 matches on the third test.
                ' Rows must share water, destination and column 5; on edit the own batch is
                ' excluded.
                RS.Open("Select i2, i3 From " & trtab & " Where " & sqlWHERE & " And WaterID=" & waterID & " And dstID=" & dstID & " And i5=" & CLng(frmcell(elm, 5, lineNumber)) & " And (" & " i2<=" & RangeStart & " And i3>=" & RangeStart & " Or" & " i2<=" & RangeEnd & " And i3>=" & RangeEnd & " Or" & " i2>=" & RangeStart & " And i2<=" & RangeEnd & ")" & IIf(batch <> "", " And B<>" & batch, ""))
                If Not RS.EOF Then
                    ' The message reports the first overlapping stored range.
                    WaterEval = "INV_I_R^" & elmName & " (line number: " & lineNumber & ". Range=" & CLng(RS.Fields(0).Value) & "-" & CLng(RS.Fields(1).Value) & ");"
                End If
                RS.Close()
            ElseIf HasSignEnd Then
                RangeStart = CLng(frmcellNum(elm, 2, lineNumber))
                RangeEnd = CLng(frmcellNum(elm, 3, lineNumber))
                ' An end line must take its whole range from a single start row, one with
                ' i2<=start and i3>=end; e.g. issued 1..500 covers 20..40, but 490..510 gives
                ' INV_O_R.
                RS.Open("Select TR.I From " & trtab & " TR Where " & sqlWHERE & " And WaterID=" & waterID & " And DstID=" & dstID & " And i5=" & CLng(frmcell(elm, 5, lineNumber)) & " And i2<=" & RangeStart & " And i3>=" & RangeEnd)
                If RS.EOF Then
                    WaterEval = "INV_O_R^" & elmName & " (line number: " & lineNumber & ");"
                End If
                RS.Close()
                'WS4 check additional
                If WaterEval = "" Then
                    ' Only after coverage passes, the range must also not overlap another end row
                    ' with the same water, destination and column 5. It uses the same three-way
                    ' overlap test, and on edit the own batch is excluded.
                    RS.Open("Select TR.I From " & trtab & " TR Where " & sqlWHEREEnd & " And WaterID=" & waterID & " And DstID=" & dstID & " And i5=" & CLng(frmcell(elm, 5, lineNumber)) & " And (" & " i2<=" & RangeStart & " And i3>=" & RangeStart & " Or" & " i2<=" & RangeEnd & " And i3>=" & RangeEnd & " Or" & " i2>=" & RangeStart & " And i2<=" & RangeEnd & ")" & IIf(batch <> "", " And B<>" & batch, ""))
                    If Not RS.EOF Then
                        WaterEval = "INV_U_R^" & elmName & " (line number: " & lineNumber & ");"
                    End If
                    RS.Close()
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Only CM1 is checked: the displayed totals at indexes 1 and 2 may differ by at most 1. Totals
    ''' of 1000 and 1000.8 pass, while 1000 and 1002 return 701 with the difference -2. Other type
    ''' codes return an empty string.
    ''' </summary>
    Function ElmAmtEval(ByVal trTypeCode As String, ByRef elmTotalsAmt() As Double, ByRef elmTotalsDisp() As Double, ByVal elmCnt As Int16) As String
        ElmAmtEval = ""
        Select Case UCase(trTypeCode)
            Case "CM1"
                If Math.Abs(elmTotalsDisp(1) - elmTotalsDisp(2)) > 1 Then
                    ElmAmtEval = "701^(Chênh lệch=" & elmTotalsDisp(1) - elmTotalsDisp(2) & ");"
                End If
        End Select
    End Function
    ''' <summary>
    ''' Validates a whole document before saving and may add statements to followupSQL, each ending
    ''' with the same marker. Its messages start with @; instead of code^. Checks keep running after
    ''' a failure, and each failing check assigns its own message, so the last failing check wins.
    ''' </summary>
    Public Function BeforeUpdateEval(ByRef RS As ADODB.Recordset, ByVal trtab As String, ByVal trTypeCode As String, _
        ByVal WShift As String, ByVal IsEdit As Boolean, ByRef Batch As Long, ByRef followupSQL As String, _
        ByRef elmTotalsAmt() As Double, ByRef elmTotalsDisp() As Double, _
        ByRef mainwaters() As String, ByRef creditarea As String, ByRef TrDate As Long) As String
        Dim i As Integer, j As Integer, tmpStr As String
        Dim i_RangeStart As Long, i_RangeEnd As Long, j_RangeStart As Long, j_RangeEnd As Long
        Dim rangeFound() As String, rangeAmt() As Double, tmpFound As String, WasFound As Boolean
        Dim CusCode As String, POSID, frmCode As String
        Dim tmpCnt As Integer, WShiftID As Double
        Dim CLimit As Double, CreditLimit As Double, CPeriodGrace As Double, CreditStopper As String
        
        CusCode = ""
        POSID = ""
        BeforeUpdateEval = ""
        WShiftID = 0
        ' The document date must not fall before the shift's WDate nor, when CloseDate is set,
        ' after CloseDate. WS5 is exempt from this check.
        If WShift <> "" AndAlso UCase(trTypeCode) <> "WS5" Then
            RS.Open("Select WDate, CloseDate From WShift Where I=" & WShift)
            If TrDate < RS.Fields(0).Value Then
                BeforeUpdateEval = "@;Ngày chứng từ không được nhỏ hơn ngày mở ca (" & DateTimeStrVN(RS.Fields(0).Value) & ")"
            ElseIf Not IsDBNull(RS.Fields(1).Value) AndAlso TrDate > RS.Fields(1).Value Then
                BeforeUpdateEval = "@;Ngày chứng từ không được lớn hơn ngày đóng ca (" & DateTimeStrVN(RS.Fields(1).Value) & ")"
            End If
            RS.Close()
        End If
        
        Select Case UCase(trTypeCode)
            Case "491"
                ' Saving a 491 closes the shift with the document date and WStatus 1; DeleteEval
                ' reopens it.
                followupSQL = followupSQL & "Update WShift Set CloseDate=" & CStr(TrDate) & ", WStatus=1 Where I='" & WShift & "'Œ¿"
            Case "SE1", "SE2", "SE3", "SE4", "SE5", "WS5", "WS1" 'check range overlap
                ' WS1 checks element 10031. Unless its source is -1, the first filled line's code
                ' and column 2 value are queued to update SeriNumber for the session's POS, but
                ' only when the code belongs to an InvMaster item with SEType 1.
                If UCase(trTypeCode) = "WS1" Then
                    frmCode = "10031"
                    tmpStr = frmitem("src" & frmCode)
                    If tmpStr <> "-1" Then
                        'find if WS1 has water of "MENU" by looking at the filled-out lines
                        For i = 1 To frmitem("waterMaxLines" & frmCode)
                            tmpStr = ExtractCodePart(frmcell(frmCode, 0, i))
                            If tmpStr <> "" Then
                                'minify the Seri (in case the line is removed: flag is set inside the grid itself OR inside the server side
                                followupSQL = followupSQL & "Update SeriNumber Set Seri='" & SqlText(tmpStr) & "', num=" & frmcellNum(frmCode, 2, i) & " Where POS=" & HttpContext.Current.Session("U_POS") & " And '" & SqlText(tmpStr) & "' In (Select C From InvMaster Where SEType=1)Œ¿"
                                Exit For
                            End If
                        Next
                    End If
                Else
                    frmCode = frmitem("elmCode1")
                End If
                ' Compares each line i with every later line j that has the same column 0 value.
                ' The outer loop stops one short because the last line has no later partner. The
                ' first overlap ends both loops.
                For i = 1 To frmitem("waterMaxLines" & frmCode) - 1
                    If frmcell(frmCode, 0, i) <> "" Then
                        i_RangeStart = CLng(frmcellNum(frmCode, 2, i))
                        i_RangeEnd = CLng(frmcellNum(frmCode, 3, i))
                        For j = i + 1 To frmitem("waterMaxLines" & frmCode)
                            If frmcell(frmCode, 0, j) = frmcell(frmCode, 0, i) Then
                                j_RangeStart = CLng(frmcellNum(frmCode, 2, j))
                                j_RangeEnd = CLng(frmcellNum(frmCode, 3, j))
                                ' With i = 10..20, the overlap is caught for j = 15..30 by j's
                                ' start, for j = 5..12 by j's end, and for j = 5..30 by i's start.
                                If j_RangeStart >= i_RangeStart And j_RangeStart <= i_RangeEnd Or j_RangeEnd >= i_RangeStart And j_RangeEnd <= i_RangeEnd Or _
                                    (i_RangeStart >= j_RangeStart And i_RangeStart <= j_RangeEnd) Then
                                    BeforeUpdateEval = "@;Không cho phép nhập dãy số trùng nhau (dòng " & i & " và " & j & ");"
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If BeforeUpdateEval <> "" Then Exit For
                Next i
            Case "412C"
                ' Sums column 6 per distinct item code into parallel arrays used from index 1, so
                ' codes A:5, B:2, A:7 give A=12 and B=2, with tmpCnt counting the distinct codes.
                ReDim rangeFound(100), rangeAmt(100)
                frmCode = frmitem("elmCode1")
                For i = 1 To frmitem("waterMaxLines" & frmCode)
                    If frmcell(frmCode, 0, i) <> "" Then
                        tmpFound = ExtractCodePart(frmcell(frmCode, 0, i))
                        WasFound = False
                        'find if waterID already exists
                        For j = 1 To tmpCnt
                            If rangeFound(j) = tmpFound Then
                                'just sum up the amount
                                rangeAmt(j) = rangeAmt(j) + frmcellNum(frmCode, 6, i)
                                WasFound = True
                                Exit For
                            End If
                        Next
                        If Not WasFound Then
                            tmpCnt = tmpCnt + 1
                            rangeFound(tmpCnt) = tmpFound
                            'just put the amount
                            rangeAmt(tmpCnt) = frmcellNum(frmCode, 6, i)
                        End If
                    End If
                Next
                For i = 1 To tmpCnt
                    ' Each summed item needs a row in the referenced document (N equal to the
                    ' posted source of elmCode1) with the same item code and i6 equal to the sum
                    ' exactly. WShiftID keeps the shift of the last match.
                    Call RS.Open("Select TR.I,WShift From " & trtab & " TR Inner Join v_Pa On waterID=v_Pa.I Where TR.N='" & SqlText(frmitem("src" & frmitem("elmCode1"))) & "' And v_Pa.C='" & SqlText(rangeFound(i)) & "' And i6=" & rangeAmt(i))
                    If RS.EOF Then
                        BeforeUpdateEval = "@;Mã hàng hóa " & rangeFound(i) & " không khớp với chứng từ chốt tạm!"
                        RS.Close()
                        Exit For
                    Else
                        WShiftID = RS.Fields("WShift").Value
                    End If
                    RS.Close()
                Next
                ' On success followupSQL is replaced, not appended. The batch's rows, found
                ' through the [=BATCH] placeholder, become type 412 with the TT id from BOS.TT, B
                ' set to minus their I, and the shift found above. The referenced document's rows
                ' at this POS are deleted.
                If BeforeUpdateEval = "" Then
                    RS.Open("Select I From BOS.TT Where C='412'")
                    followupSQL = "Update " & trtab & " Set B=-I,SrcID=i8,src=i8,T='412',TT=" & RS.Fields(0).Value & ",E=412,Wshift=" & WShiftID & " Where B=[=BATCH]Œ¿"
                    'adtlSQL: below for legacy auto generated code for CREIND creation
                    followupSQL = followupSQL & "Delete From " & trtab & " Where N='" & SqlText(frmitem("src" & frmitem("elmCode1"))) & "' And DstID=" & HttpContext.Current.Session("U_POS") & "Œ¿"
                    RS.Close()
                End If
            Case "G101", "Z002"
                ' Replaces followupSQL rather than appending to it, copying i8 into SrcID and src
                ' for the batch's rows.
                followupSQL = "Update " & trtab & " Set SrcID=i8,src=i8 Where B=[=BATCH]Œ¿"
        End Select
        ' When a WS3 document is edited, every pump code of a child row linked to this batch must
        ' still appear in column 0 of some line of elmCode2.
        If UCase(trTypeCode) = "WS3" Then
            If IsEdit Then
                RS.Open("Select Pump.C As PumpCode From " & trtab & " T1 Inner Join " & _
                    trtab & " T2 On T1.I = T2.RefI Inner Join Pump On T2.WaterID=Pump.I Where T1.B=" & Batch)
                If Not RS.EOF Then
                    frmCode = frmitem("elmCode2")
                    While Not RS.EOF
                        WasFound = False
                        For i = 1 To frmitem("waterMaxLines" & frmCode)
                            If CStr(RS.Fields("PumpCode").Value) = ExtractCodePart(frmcell(frmCode, 0, i)) Then
                                WasFound = True
                                Exit For
                            End If
                        Next
                        If Not WasFound Then
                            BeforeUpdateEval = "@;Không được đổi mặt hàng khi đã phát sinh chứng từ phụ thuộc (child trans)"
                            Exit While
                        End If
                        RS.MoveNext()
                    End While
                End If
                RS.Close()
            End If
        End If
        ' The same rule for V422 and 412, compared against mainwaters, which is indexed by form
        ' line from 1 and must cover waterMaxLines of elmCode1.
        If SetORIndex(UCase(trTypeCode), "V422", "412") >= 0 Then
            If IsEdit Then
                'add warning: water is typed but not picked from the combo
                RS.Open("Select T2.WaterID, T2.I6 As Qty From " & trtab & " T1 Inner Join " & _
                    trtab & " T2 On T1.I = T2.RefI Where T1.B=" & Batch)
                If Not RS.EOF Then
                    frmCode = frmitem("elmCode1")
                    While Not RS.EOF
                        WasFound = False
                        For i = 1 To frmitem("waterMaxLines" & frmCode)
                            If RS.Fields("WaterID").Value = mainwaters(i) Then
                                WasFound = True
                                Exit For
                            End If
                        Next
                        If Not WasFound Then
                            BeforeUpdateEval = "@;Không được đổi mặt hàng khi đã phát sinh chứng từ phụ thuộc (child trans)"
                            Exit While
                        End If
                        RS.MoveNext()
                    End While
                End If
                RS.Close()
            End If
        End If
        ''=== Begin: CRED in LOS anl. ===
        If creditarea <> "" AndAlso UCase(trTypeCode) <> "412C" AndAlso UCase(trTypeCode) <> "Z002" Then
            POSID = HttpContext.Current.Session("U_POS")
            tmpStr = frmitem("src" & frmitem("elmCode1"))
            CusCode = ExtractCodePart(tmpStr)
            RS.Open("Select CLimit,CLimitGrace,CPeriodGrace,Stopper From Cust2POS Inner Join v_Customer On Cust2POS.Cust=v_Customer.I Where DateFrom<=" & TrDate & " And DateTo+86399>=" & TrDate & " And Cust2POS.Role=" & creditarea & " And Cust2POS.POS=" & POSID & " And v_Customer.C='" & SqlText(CusCode) & "' ORDER BY RISKCATEGORY DESC")
            If Not RS.EOF Then ' There's customer limit
                CreditStopper = StrNull(RS.Fields("Stopper").Value)
                CLimit = CDblNull(RS.Fields(1).Value)
                ' A positive second column replaces the first as the limit; a zero or null second
                ' column falls back to the first.
                If CLimit > 0 Then
                    CreditLimit = CLimit
                Else
                    CreditLimit = CDblNull(RS.Fields(0).Value)
                End If
                CPeriodGrace = CDblNull(RS.Fields(2).Value)
                RS.Close()
                
                frmCode = frmitem("elmCode1")
                ' Stoppers 1 and 3 check the amount: the limit minus this document's displayed
                ' total minus the balance dated up to TrDate must not be negative. A limit of
                ' 10000, a balance of 7000 and a document of 4000 give -1000 and fail. Every T in
                ' trtab is replaced by GL, and an edit excludes its own batch.
                If CreditStopper = "1" Or CreditStopper = "3" Then 'Case Amount
                    Call RS.Open("Select Sum(CnoDr-CnoCr) From " & Replace(trtab, "T", "GL") & " GL Inner Join v_Customer Cust On Sub=Cust.I Where Acct=" & CLng(frmitem("SrcClass" & frmCode)) & " And Cust.C='" & SqlText(CusCode) & "' And DstID=" & POSID & " And GL.D<=" & CStr(TrDate) & IIf(IsEdit, " And B<>" & CStr(Batch), ""))
                    If CreditLimit - elmTotalsDisp(1) - CDblNull(RS.Fields(0).Value) < 0 Then
                        BeforeUpdateEval = "@;Khách vượt hạn mức công nợ tại cửa hàng" & _
                            " (hạn mức check=" & FMN(CreditLimit, 0) & ", công nợ=" & FMNull(RS.Fields(0).Value, 0) & "/ giao dịch = " & FMN(elmTotalsDisp(1), 0) & ")"
                    End If
                    RS.Close()
                End If
                ' And binds tighter than Or, so stopper 2 always runs this check while stopper 3
                ' runs it only if no message is set yet. It fails on any open document for this
                ' customer, POS, class and area whose i10 is earlier than the form date minus
                ' CPeriodGrace days. A document counts as open while its displayed amount exceeds
                ' the sum of its CM1 E=4 children.
                If CreditStopper = "2" Or (CreditStopper = "3") And BeforeUpdateEval = "" Then        'Case Grace Period  And BeforeUpdateEval = "" (From CreditStopper = "3" will not implement until next re-implement)
                    RS.Open("Select TR.D, TR.N From " & trtab & " TR Inner Join v_Customer Cust On TR.srcID=Cust.I " & _
                            "Left Join (Select RefI, Sum(DispAmt) As DispamtChild From " & trtab & " Where T='CM1' And E=4 Group By RefI) ChildTR On TR.I=ChildTR.RefI " & _
                            "Where (InvLevel In (3,5) Or T='Z002') And SysS Is Null And DstId=" & POSID & " And Cust.C='" & SqlText(CusCode) & "' And SrcClass=" & CLng(frmitem("SrcClass" & frmCode)) & " And D<=" & CStr(TrDate) & " And i9=" & creditarea & " And i10<" & DateParse(AyDate(DateAdd("d", -CPeriodGrace, ConvDate(ExtractDatePart(frmitem("TrDate")))))) & " And DispAmt-Coalesce(DispamtChild, 0)>0")
                    If Not RS.EOF Then
                        BeforeUpdateEval = "@;Khách vượt số ngày nợ (due-date + grace) tại cửa hàng" & _
                            " (chứng từ vượt hạn mức ngày " & DateTimeStrVN(RS.Fields("D").Value) & ", số " & RS.Fields("N").Value & ")"
                    End If
                    RS.Close()
                End If
            Else
                ' Without a limit row, the customer is refused credit at this POS.
                RS.Close()
                BeforeUpdateEval = "@;Khách không có hạn mức tại cửa hàng"
            End If
        End If
        ''=== End: CRED in LOS anl. ===
    End Function
    ''' <summary>
    ''' Queues reversing statements for some types, then runs WaterEval on every stored row of the
    ''' batch with CalledBy 2, stopping at the first message. When ADOGetRows reports false, the
    ''' result is 490.
    ''' </summary>
    Public Function DeleteEval(ByRef RS As ADODB.Recordset, ByVal trtab As String, ByVal trTypeCode As String, _
        ByVal WShift As String, ByVal batch As String, ByRef followupSQL As String) As String
        Dim i As Integer, trRows(,) As Object
        
        DeleteEval = ""
        Select Case UCase(trTypeCode)
            Case "491"
                ' Reopens the shift that a 491 save closed.
                followupSQL = followupSQL & "Update WShift Set CloseDate=NULL,WStatus=0 Where I='" & WShift & "'Œ¿"
            Case "8111", "8118" '8111 was for deleting lines in new cash register
                ' Replaces followupSQL, restoring FAStatus from SavedStatus for the asset whose
                ' code is posted as src8111.
                followupSQL = "Update AssetParams Set FAStatus=SavedStatus Where A=(Select I From v_Assets Where C='" & SqlText(ExtractCodePart(frmitem("src8111"))) & "')"
        End Select
        If ADOGetRows(RS, "Select E, T, ET, Coalesce(WaterID, -1) From " & trtab & " Where B=" & batch, trRows) Then
            For i = 0 To UBound(trRows, 2)
                ' Stored E, T, ET and WaterID (-1 when null) fill elm, elmName, ET and waterID,
                ' and the row index is passed as lineNumber. elmsrc and dstID are -1, while the
                ' document's type code is used for every row.
                DeleteEval = WaterEval(RS, -1, -1, trtab, trTypeCode, trRows(0, i), trRows(1, i), trRows(2, i), trRows(3, i), False, -1, -1, WShift, batch, i, 2)
                If DeleteEval <> "" Then
                    Exit For
                End If
            Next
        Else
            DeleteEval = "490^" & batch & ";"
        End If
    End Function
End Module
