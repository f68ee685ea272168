' Looks up expenditure records in actMain and its child and visa tables by year and expenditure
' number, and tells the caller whether that number can be opened in the caller's unit. Each
' ChkSearchAcmWordNum variant builds one SQL string from its mode flags, runs it through MsDbFun
' and scans the rows in order. It returns "OK" or a Chinese message naming the unit that holds the
' record, and fills ByRef outputs for department, month and pass flag from the row it accepts. The
' other functions check plan and outlay codes on visa lines, read a child's work unit, repoint
' actVisa.acmNoPrv, and set or revert automatic pass flags in one batch. Caller text placed inside
' quoted SQL literals goes through SqlLiteral.
Imports System.Data.SqlClient

Imports ToolsFun

''' <summary>
''' Holds only Shared functions and no fields, so calls share no state and need no set-up order.
''' </summary>
Public Class CoreFun
    '檢查動支編號 Model
    Public Shared Function ChkSearchAcmWordNumM(ByVal parAcmYear As Integer, parAcmWordNum As String, parModFlag As String _
                                          , parDefDepCode As String, parDefKidNum As String, parDefBgtKind As String _
                                          , Optional ByVal parVisaStage As String = "M", Optional ByVal parLoadSortDepFlag As String = "0" _
                                          , Optional ByVal parShowNotUnitPass As String = "0", Optional ByRef parSortDepCode As String = "" _
                                          , Optional ByRef parSortMonth As Integer = 0, Optional ByRef parSortMaxMonth As Integer = 0 _
                                          , Optional ByRef parSortMinMonth As Integer = 0, Optional ByRef parSortPassFlag As String = "")
        ' Finds actMain records whose own acmWordNum equals the part of parAcmWordNum before its
        ' first dash, so "X-2" is looked up as "X", and accepts the first row of the wanted kind.
        ' On success the ByRef outputs get the sort department and the month range of all records
        ' sharing that root number.
        Dim MsgStr As String = "動支"
        Dim ChkSearchAcmWordNumMsg As String = ""
        Dim mySql As String, myPrvTb As DataTable
        Dim i As Integer, strMsg As String

        ' The three month columns span every record in the year whose root number (acmTopWordNum,
        ' else acmSourWordNum, else acmWordNum) equals the given root, so they hold the same
        ' values on every returned row; acmMonth and acmMaxMonth are both the maximum. The budget
        ' unit falls back from the visa's department to the record's budget unit and then to its
        ' work unit.
        mySql = " Select Distinct " & vbCrLf _
              & "       M.acmWorkUnitNo  " & vbCrLf _
              & "       , IsNull(V.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) AS acmBgtUnitNo " & vbCrLf _
              & "       , IsNull(M.acmBgtKind ,'0') As acmBgtKind " & vbCrLf _
              & "       , M.acmKidNum " & vbCrLf _
              & "       , (Select Top 1 kidName From actKind Where kidNum=M.acmKidNum ) As acmKidName" & vbCrLf _
              & "       , (Select Max(MD.acmMonth) From actMain MD Where MD.acmYear=M.acmYear And IsNull(IsNull(MD.acmTopWordNum, MD.acmSourWordNum), MD.acmWordNum)='" & SqlLiteral(parAcmWordNum.Split("-")(0)) & "') As acmMonth" & vbCrLf _
              & "       , (Select Max(MD.acmMonth) From actMain MD Where MD.acmYear=M.acmYear And IsNull(IsNull(MD.acmTopWordNum, MD.acmSourWordNum), MD.acmWordNum)='" & SqlLiteral(parAcmWordNum.Split("-")(0)) & "') As acmMaxMonth" & vbCrLf _
              & "       , (Select Min(MD.acmMonth) From actMain MD Where MD.acmYear=M.acmYear And IsNull(IsNull(MD.acmTopWordNum, MD.acmSourWordNum), MD.acmWordNum)='" & SqlLiteral(parAcmWordNum.Split("-")(0)) & "') As acmMinMonth" & vbCrLf
        ' PassFlag depends on the mode. "2" reads the main pass flag, and "5" or any other value
        ' reads the unit pass flag. "3" takes the smallest product assessment flag of the record,
        ' so two products flagged '1' and '0' give '0', and no product rows also give '0'.
        If parModFlag = "2" Then
            mySql = mySql _
                  & "                   , IsNull(M.acmPassFlag, '0') As PassFlag " & vbCrLf
        ElseIf parModFlag = "3" Then
            mySql = mySql _
                  & "                   , IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0') As PassFlag " & vbCrLf
        ElseIf parModFlag = "5" Then
            mySql = mySql _
                  & "                   , IsNull(M.acmUnitPassFlag,'0') As PassFlag " & vbCrLf
        Else
            mySql = mySql _
                  & "                   , IsNull(M.acmUnitPassFlag,'0') As PassFlag " & vbCrLf
        End If
        ' The left join keeps records without a visa line; a record with several visa lines can
        ' give several rows, and Distinct merges them only when every selected column agrees.
        mySql = mySql _
              & "       From actMain M           Left Join actVisa V On M.acmYear=V.acmYear And M.acmNo=V.acmNo " & vbCrLf _
              & "       Where  M.acmYear=" & parAcmYear & vbCrLf _
              & "              And  M.acmWordNum='" & SqlLiteral(parAcmWordNum.Split("-")(0)) & "' "
        ' Modes other than "2" and "3" limit rows to the caller's department. Mode "5" always uses
        ' the budget unit; otherwise the work unit is used when parLoadSortDepFlag is 0, and the
        ' budget unit for any other number. parLoadSortDepFlag is a string compared with the
        ' number 0, so it is converted to a number and non-numeric text raises a cast error.
        If parModFlag <> "2" And parModFlag <> "3" Then
            '檢查執行單位
            If parModFlag = "5" Then
                mySql = mySql _
                    & " And IsNull(V.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & SqlLiteral(parDefDepCode) & "'"
            ElseIf parLoadSortDepFlag = 0 Then 'WorkUnit
                mySql = mySql _
                    & " And IsNull(M.acmWorkUnitNo, '') ='" & SqlLiteral(parDefDepCode) & "'"
            Else
                mySql = mySql _
                    & " And IsNull(V.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & SqlLiteral(parDefDepCode) & "'"
            End If
        Else
            ' Modes "2" and "3" skip the department filter; with the default parShowNotUnitPass of
            ' "0" they see only records whose unit pass flag is already '1'.
            If parShowNotUnitPass = "0" Then
                mySql = mySql _
                  & "  And IsNull(M.acmUnitPassFlag,'0')='1' "
            End If
        End If

        ' No connection or transaction is passed, and no Try surrounds the call, so any exception
        ' it raises goes straight to the caller.
        myPrvTb = MsDbFun.GetDbTable(mySql, Nothing, Nothing, Nothing, -1)
        strMsg = ""
        ' No row means the number is absent in that year or failed the department or pass filter;
        ' the message does not say which.
        If myPrvTb.Rows.Count = 0 Then
            ChkSearchAcmWordNumMsg = "找不到 " & parAcmWordNum & " 該筆資料。"
        Else
            ' Rows are checked in table order and the first acceptable one wins. An empty or
            ' Nothing parDefKidNum accepts row 0 at once; otherwise the kind must match, ignoring
            ' case.
            For i = 0 To myPrvTb.Rows.Count - 1
                If LCase(parDefKidNum) & "" = "" OrElse LCase(myPrvTb.Rows(i)("acmKidNum")) = LCase(parDefKidNum) Then
                    ' The output department follows parLoadSortDepFlag even in mode "5", where the
                    ' query itself filtered by budget unit.
                    If parLoadSortDepFlag = 0 Then 'WorkUnit
                        parSortDepCode = myPrvTb.Rows(i)("acmWorkUnitNo") & ""
                    Else
                        parSortDepCode = myPrvTb.Rows(i)("acmBgtUnitNo") & ""
                    End If
                    ' Months and the pass flag are read from row 0 even when a later row matched.
                    ' The month columns agree across rows, but PassFlag can differ between rows.
                    ' Val turns an empty month into 0, and any pass flag other than "1" is
                    ' reported as "0".
                    parSortMonth = Val(myPrvTb.Rows(0)("acmMonth") & "")
                    parSortMaxMonth = Val(myPrvTb.Rows(0)("acmMaxMonth") & "")
                    parSortMinMonth = Val(myPrvTb.Rows(0)("acmMinMonth") & "")
                    parSortPassFlag = IIf(myPrvTb.Rows(0)("PassFlag") & "" = "1", "1", "0")
                    ChkSearchAcmWordNumMsg = "OK"
                    Exit For
                End If
                ' Reached only when the last row also failed the kind test, so the message names
                ' that last row's kind from actKind; a kind without a name gives an empty 《》.
                If i = myPrvTb.Rows.Count - 1 Then
                    ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《" & myPrvTb.Rows(i)("acmKidName") & "》的資料，請至該單元尋找。"
                End If
            Next
        End If

        If ChkSearchAcmWordNumMsg & "" = "" Then
            ChkSearchAcmWordNumMsg = "OK"
        End If

        Return ChkSearchAcmWordNumMsg

    End Function

    '檢查動支編號 Model1
    Public Shared Function ChkSearchAcmWordNumM1(ByVal parAcmYear As Integer, parAcmWordNum As String, parModFlag As String _
                                          , parDefDepCode As String, parDefKidNum As String, parDefBgtKind As String _
                                          , Optional ByVal parDefBaseKidNum As String = Nothing, Optional ByVal parLoadSortDepFlag As String = "0" _
                                          , Optional ByVal parShowNotUnitPass As String = "0", Optional ByRef parSortDepCode As String = "" _
                                          , Optional ByRef parSortMonth As Integer = 0, Optional ByRef parSortPassFlag As String = "")
        ' Works like ChkSearchAcmWordNumM, but every record sharing the root number is a
        ' candidate, and the work unit may come from an actMainAss assignment. A row is accepted
        ' by the record's own kind against parDefBaseKidNum, while PassFlag summarises child rows
        ' of kind parDefKidNum.
        Dim MsgStr As String = "動支"
        Dim ChkSearchAcmWordNumMsg As String = ""
        ' Splitting on "-" puts the root in element 0; "X-2" gives {"X","2"}.
        Dim myAryStr() As String = parAcmWordNum.Split("-")
        Dim tmpAcmNo1 As Integer = 0
        Dim mySql As String, myPrvTb As DataTable
        Dim i As Integer, strMsg As String

        ' Only with exactly one dash is the second part converted to an Integer: "X-2" gives 2,
        ' while "X" or "X-2-3" leave 0. A non-numeric second part raises a cast error.
        If UBound(myAryStr) = 1 Then tmpAcmNo1 = myAryStr(1)

        ' acmMonth is the latest month among records sharing this row's root, taken with Top 1 and
        ' a descending Order By. acmKidNum just echoes parDefKidNum, and the record's own kind is
        ' returned as acmBaseKidNum. The '--' line is an SQL comment that ends at its vbCrLf;
        ' removing that vbCrLf would turn the following columns into comment text.
        mySql = " Select Distinct " & vbCrLf _
              & "            (Select Top 1 MD.acmMonth " & _
                " From actMain MD " & vbCrLf _
              & "                               Where MD.acmYear= M.acmYear " & vbCrLf _
              & "                                   And IsNull(IsNull(MD.acmTopWordNum, MD.acmSourWordNum), MD.acmWordNum) = IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) " & vbCrLf _
              & "                       Order By MD.acmMonth Desc  " & vbCrLf _
              & "               ) AS acmMonth " & vbCrLf _
              & "               , IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)  As acmWorkUnitNo  " & vbCrLf _
              & "       , IsNull(V.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) AS acmBgtUnitNo " & vbCrLf _
              & "       , IsNull(M.acmBgtKind ,'0') As acmBgtKind " & vbCrLf _
              & "       , M.acmKidNum As acmBaseKidNum" & vbCrLf _
              & "       --, (Select M1.acmKidNum From actMain1 M1 Where M1.acmYear=M.acmYear And M1.acmNo=M.acmNo) As acmKidNum " & vbCrLf _
              & "       , '" & SqlLiteral(parDefKidNum) & "' As acmKidNum " & vbCrLf _
              & "       , (Select Top 1 kidName From actKind Where kidNum=M.acmKidNum ) As acmKidName" & vbCrLf
        ' Each mode takes the smallest flag over the record's actMain1 children. Mode "2" reads
        ' acmPassFlag and "5" or others read acmUnitPassFlag, both only for children of kind
        ' parDefKidNum; mode "3" reads product flags of products tied to a non-zero child of any
        ' kind. A child counts only when its work unit equals the assignment's unit, or when there
        ' is no assignment. With no qualifying child the column is '' rather than '0'.
        If parModFlag = "2" Then
            mySql = mySql _
                  & "                   , IsNull((Select Min(IsNull(M1.acmPassFlag, '0')) From actMain1 M1 Where M1.acmYear=M.acmYear and M1.acmNo=M.acmNo And M1.acmKidNum='" & SqlLiteral(parDefKidNum) & "' And IsNull(MA.assWorkUnitNo, M1.acmWorkUnitNo)=M1.acmWorkUnitNo),'') As PassFlag " & vbCrLf
        ElseIf parModFlag = "3" Then
            mySql = mySql _
                  & "                   , IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Join actMain1 M1 On M1.acmYear=M.acmYear And M1.acmNo=M.acmNo And M1.acmNo1=MP.acmNo1 Where MP.acmYear=M1.acmYear And MP.acmNo=M1.acmNo And IsNull(MP.acmNo1,'0') <>'0'  And IsNull(MA.assWorkUnitNo, M1.acmWorkUnitNo)=M1.acmWorkUnitNo),'') As PassFlag " & vbCrLf
        ElseIf parModFlag = "5" Then
            mySql = mySql _
                  & "                   , IsNull((Select Min(IsNull(M1.acmUnitPassFlag, '0')) From actMain1 M1 Where M1.acmYear=M.acmYear And M1.acmNo=M.acmNo And M1.acmKidNum='" & SqlLiteral(parDefKidNum) & "' And IsNull(MA.assWorkUnitNo, M1.acmWorkUnitNo)=M1.acmWorkUnitNo),'') As PassFlag " & vbCrLf
        Else
            mySql = mySql _
                  & "                   , IsNull((Select Min(IsNull(M1.acmUnitPassFlag, '0')) From actMain1 M1 Where M1.acmYear=M.acmYear And M1.acmNo=M.acmNo And M1.acmKidNum='" & SqlLiteral(parDefKidNum) & "' And IsNull(MA.assWorkUnitNo, M1.acmWorkUnitNo)=M1.acmWorkUnitNo),'') As PassFlag " & vbCrLf
        End If
        ' actMainAss is left joined, so a record with several assignment rows appears once per
        ' assignment, each with its own work unit and PassFlag.
        mySql = mySql _
              & "       From actMain M               Left Join actVisa V On M.acmYear=V.acmYear And M.acmNo=V.acmNo " & vbCrLf _
              & "              Left Join actMainAss MA On MA.acmYear=M.acmYear And MA.acmNo=M.acmNo" & vbCrLf _
              & "       Where  M.acmYear=" & parAcmYear & " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) = '" & SqlLiteral(parAcmWordNum.Split("-")(0)) & "'"

        ' Here mode "5" follows parLoadSortDepFlag like the other modes, and the work-unit test
        ' prefers the assignment's unit over the record's.
        If parModFlag <> "2" And parModFlag <> "3" Then
            '檢查執行單位
            If parLoadSortDepFlag = 0 Then 'WorkUnit
                mySql = mySql _
                    & " And IsNull(IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo), '') ='" & SqlLiteral(parDefDepCode) & "'"
            Else
                mySql = mySql _
                    & " And IsNull(V.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & SqlLiteral(parDefDepCode) & "'"
            End If
        Else
            ' Modes "2" and "3" skip the department filter; by default they also require the main
            ' record's unit pass flag to be '1'.
            If parShowNotUnitPass = "0" Then
                mySql = mySql _
                  & "  And IsNull(M.acmUnitPassFlag,'0')='1' "
            End If
        End If

        myPrvTb = MsDbFun.GetDbTable(mySql, Nothing, Nothing, Nothing, -1)
        strMsg = ""
        If myPrvTb.Rows.Count = 0 Then
            ChkSearchAcmWordNumMsg = "找不到 " & parAcmWordNum & " 該筆資料。"
        Else
            ' The budget kind is tested before the record kind: a non-empty parDefBgtKind that
            ' differs from a row's acmBgtKind stops the scan with a message naming the other
            ' budget unit. If that row's kind is neither '0' nor '1', the message stays empty, and
            ' the final check turns it into "OK".
            For i = 0 To myPrvTb.Rows.Count - 1
                If parDefBgtKind <> "" AndAlso parDefBgtKind <> myPrvTb.Rows(i)("acmBgtKind") Then
                    Select Case myPrvTb.Rows(i)("acmBgtKind")
                        Case "1"
                            ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《以前年度財物請購請示作業》資料，請至該單元尋找。"
                        Case "0"
                            ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《財物請購請示作業》資料，請至該單元尋找。"
                    End Select
                    Exit For
                End If

                ' A row is accepted when parDefBaseKidNum is Nothing or empty, or when it equals
                ' the record's own kind, ignoring case.
                If LCase(parDefBaseKidNum) & "" = "" OrElse LCase(myPrvTb.Rows(i)("acmBaseKidNum")) = LCase(parDefBaseKidNum) Then
                    ' Mode "5" always reports the budget unit, whatever parLoadSortDepFlag says.
                    If parLoadSortDepFlag = 0 AndAlso parModFlag <> "5" Then 'WorkUnit
                        parSortDepCode = myPrvTb.Rows(i)("acmWorkUnitNo") & ""
                    Else
                        parSortDepCode = myPrvTb.Rows(i)("acmBgtUnitNo") & ""
                    End If
                    ' Every row shares the searched root, so row 0 carries the same month as the
                    ' matched row. PassFlag is passed on unchanged from the matched row, so it can
                    ' be '' when no child qualified; the M variant narrows it to "1" or "0"
                    ' instead.
                    parSortMonth = Val(myPrvTb.Rows(0)("acmMonth") & "")
                    parSortPassFlag = myPrvTb.Rows(i)("PassFlag") & ""
                    ChkSearchAcmWordNumMsg = "OK"
                    Exit For
                End If
                ' Only when even the last row was rejected is the caller told which kind of record
                ' holds the number, using that last row's kind name.
                If i = myPrvTb.Rows.Count - 1 Then
                    ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《" & myPrvTb.Rows(i)("acmKidName") & "》的資料，請至該單元尋找。"
                End If
            Next
        End If

        If ChkSearchAcmWordNumMsg & "" = "" Then
            ChkSearchAcmWordNumMsg = "OK"
        End If

        Return ChkSearchAcmWordNumMsg

    End Function

    ''' <summary>
    ''' Looks up records whose acmWordNum equals the whole parAcmWordNum, without splitting at "-",
    ''' and can narrow them to the child parAcmNo1. The pass state comes from the payment rows in
    ''' actPay rather than from the record, and parSortPassFlag ends as "" whenever that state is
    ''' not one clear value.
    ''' </summary>
    Public Shared Function ChkSearchAcmWordNumP(ByVal parAcmYear As Integer, parAcmWordNum As String, parAcmNo1 As Integer, parModFlag As String _
                                          , parDefDepCode As String, parDefKidNum As String, parDefBgtKind As String _
                                          , Optional ByVal parVisaStage As String = "M", Optional ByVal parLoadSortDepFlag As String = "0" _
                                          , Optional ByVal parShowNotUnitPass As String = "0", Optional ByRef parSortDepCode As String = "" _
                                          , Optional ByRef parSortMonth As Integer = 0, Optional ByRef parSortPassFlag As String = "")
        Dim MsgStr As String = "動支"
        Dim ChkSearchAcmWordNumMsg As String
        Dim mySql As String, myPrvTb As DataTable
        Dim i As Integer, strMsg As String

        ' acmMonth is the latest child month, or the main month where a child has none, across the
        ' record's children. When parAcmNo1 is above 0, the filter added next limits this to the
        ' outer row's child.
        mySql = " SELECT Distinct " & vbCrLf _
                & "       ( Select Top 1 IsNull(M1D.acmMonth, MD.acmMonth) From actMain MD " & vbCrLf _
                & "                       Left Join actMain1 M1D On M1D.acmYear=MD.acmYear And M1D.acmNo=MD.acmNo " & vbCrLf _
                & "                   Where MD.acmYear=M.acmYear And MD.acmNo=M.acmNo " & vbCrLf
        If parAcmNo1 > 0 Then
            mySql = mySql _
                & " And M1D.acmNo1=M1.acmNo1  " & vbCrLf
        End If
        ' Work and budget units prefer the child's values, then the main record's; at each level
        ' the budget unit falls back to the work unit.
        mySql = mySql _
                & "                   Order By IsNull(M1D.acmMonth, MD.acmMonth) Desc " & vbCrLf _
                & "       ) AS acmMonth " & vbCrLf _
                & "       , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) AS acmWorkUnitNo, IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) AS acmBgtUnitNo " & vbCrLf
        ' MinPassFlag and MaxPassFlag bound the flags of payments for the same record and child, a
        ' missing child number matching as 0. Modes "2" and "3" read acpPassFlag, and the rest
        ' read acpUnitPassFlag. Equal values mean every payment agrees, and both are NULL when
        ' there is no payment.
        If parModFlag = "2" Or parModFlag = "3" Then
            mySql = mySql _
                  & "       , (Select Min(IsNull(acpPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf _
                  & "              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf _
                  & "          ) As MinPassFlag " & vbCrLf _
                  & "      , (Select Max(IsNull(acpPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf _
                  & "              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf _
                  & "          ) As MaxPassFlag " & vbCrLf
        ElseIf parModFlag = "5" Then
            mySql = mySql _
                  & "       , (Select Min(IsNull(acpUnitPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf _
                  & "              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf _
                  & "          ) As MinPassFlag " & vbCrLf _
                  & "      , (Select Max(IsNull(acpUnitPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf _
                  & "              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf _
                  & "          ) As MaxPassFlag " & vbCrLf
        Else
            mySql = mySql _
                  & "       , (Select Min(IsNull(acpUnitPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf _
                  & "              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf _
                  & "          ) As MinPassFlag " & vbCrLf _
                  & "      , (Select Max(IsNull(acpUnitPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf _
                  & "              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf _
                  & "          ) As MaxPassFlag " & vbCrLf
        End If
        ' The left join to actMain1 gives one row per child, or one row with NULL child fields for
        ' a record without children; the kind and its name prefer the child's kind.
        mySql = mySql _
              & "       , IsNull(M1.acmKidNum, M.acmKidNum) As acmKidNum " & vbCrLf _
              & "       , (Select Top 1 kidName From actKind Where kidNum=IsNull(M1.acmKidNum, M.acmKidNum) ) As acmKidName" & vbCrLf _
              & "       , IsNull(M.acmBgtKind ,'0') As acmBgtKind " & vbCrLf _
              & "   From actMain M                Left Join actMain1 M1 ON M.acmYear = M1.acmYear AND M.acmNo = M1.acmNo " & _
                "           Where M.acmYear=" & parAcmYear & " And  M.acmWordNum = '" & SqlLiteral(parAcmWordNum) & "'" & vbCrLf
        ' A positive parAcmNo1 keeps only that child, which also drops any record without
        ' children.
        If parAcmNo1 > 0 Then
            mySql = mySql _
                  & " And M1.acmNo1=" & parAcmNo1 & vbCrLf
        End If

        ' The department filter applies to modes other than "2" and "3", and the unit-pass
        ' requirement applies only to mode "2", so mode "3" is limited by neither.
        If parModFlag <> "2" And parModFlag <> "3" Then
            '檢查執行單位
            If parLoadSortDepFlag = 0 Then 'WorkUnit
                mySql = mySql _
                    & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ='" & SqlLiteral(parDefDepCode) & "'" & vbCrLf
            Else
                mySql = mySql _
                    & " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & SqlLiteral(parDefDepCode) & "'" & vbCrLf
            End If
        End If
        If parModFlag = "2" Then
            If parShowNotUnitPass = "0" Then
                mySql = mySql _
                      & "  And IsNull(IsNull(M1.acmUnitPassFlag, M.acmUnitPassFlag),'0')='1' " & vbCrLf
            End If
        End If

        myPrvTb = MsDbFun.GetDbTable(mySql, Nothing, Nothing, Nothing, -1)
        strMsg = ""
        If myPrvTb.Rows.Count = 0 Then
            ChkSearchAcmWordNumMsg = "找不到 " & parAcmWordNum & " 該筆資料。"
        Else
            ' Tests run in the same order as in the M1 variant: budget kind first, then record
            ' kind. A row of kind "Other" is never accepted, whatever parDefKidNum is; it only
            ' counts for the fallback message when it is the last row.
            For i = 0 To myPrvTb.Rows.Count - 1
                If parDefBgtKind <> "" AndAlso parDefBgtKind <> myPrvTb.Rows(i)("acmBgtKind") Then
                    Select Case myPrvTb.Rows(i)("acmBgtKind")
                        Case "1"
                            ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《以前年度財物請購請示作業》資料，請至該單元尋找。"
                        Case "0"
                            ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《財物請購請示作業》資料，請至該單元尋找。"
                    End Select
                    Exit For
                End If

                If LCase(myPrvTb.Rows(i)("acmKidNum") & "") <> LCase("Other") Then
                    If LCase(parDefKidNum) & "" = "" OrElse LCase(myPrvTb.Rows(i)("acmKidNum")) = LCase(parDefKidNum) Then
                        If parLoadSortDepFlag = 0 Then 'WorkUnit
                            parSortDepCode = myPrvTb.Rows(i)("acmWorkUnitNo") & ""
                        Else
                            parSortDepCode = myPrvTb.Rows(i)("acmBgtUnitNo") & ""
                        End If
                        parSortMonth = Val(myPrvTb.Rows(0)("acmMonth") & "")
                        ' A pass flag is reported only for a single row whose payments all agree.
                        ' Two rows, mixed payments such as '0' and '1' (Min '0', Max '1'), or no
                        ' payment at all each give "". A single row whose payments are all '1'
                        ' gives "1", and any other agreed value gives "0".
                        If myPrvTb.Rows.Count > 1 Then
                            parSortPassFlag = ""
                        ElseIf myPrvTb.Rows(0)("MinPassFlag") & "" <> myPrvTb.Rows(0)("MaxPassFlag") & "" Then
                            parSortPassFlag = ""
                        ElseIf myPrvTb.Rows(0)("MinPassFlag") & "" = "" Then
                            parSortPassFlag = ""
                        Else
                            parSortPassFlag = IIf(myPrvTb.Rows(0)("MinPassFlag") & "" = "1", "1", "0")
                        End If
                        ChkSearchAcmWordNumMsg = "OK"
                        Exit For
                    End If
                End If
                If i = myPrvTb.Rows.Count - 1 Then
                    ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《" & myPrvTb.Rows(i)("acmKidName") & "》的資料，請至該單元尋找。"
                End If
            Next
        End If

        ' There is no final "OK" default, so a budget-kind mismatch whose kind is neither '0' nor
        ' '1' returns Nothing.
        Return ChkSearchAcmWordNumMsg

    End Function

    ''' <summary>
    ''' Works per visa line: each actVisa line of the main record is paired with the child visa line
    ''' that has the same acvNo, and with that child's actMain1 row. The month, units, kind and pass
    ''' flag come from the child when one exists, and from the main record otherwise.
    ''' </summary>
    Public Shared Function ChkSearchAcmWordNumPV1(ByVal parAcmYear As Integer, parAcmWordNum As String, parModFlag As String _
                                            , parDefDepCode As String, parDefKidNum As String, parDefBgtKind As String _
                                            , Optional ByVal parVisaStage As String = "M", Optional ByVal parLoadSortDepFlag As String = "0" _
                                            , Optional ByVal parShowNotUnitPass As String = "0", Optional ByRef parSortDepCode As String = "" _
                                            , Optional ByRef parSortMonth As Integer = 0, Optional ByRef parSortPassFlag As String = "")
        Dim MsgStr As String = "動支"
        Dim ChkSearchAcmWordNumMsg As String
        Dim mySql As String, myPrvTb As DataTable
        Dim i As Integer, strMsg As String
        Dim tmpStrE As String

        ' The outputs are read from the matched row itself, not from row 0.
        mySql = " Select Distinct " & vbCrLf _
                & "           IsNull(M1.acmMonth, M.acmMonth) AS acmMonth, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) AS acmWorkUnitNo " & vbCrLf _
                & "           , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) AS acmBgtUnitNo " & vbCrLf _
                & "        , IsNull(M.acmBgtKind ,'0') As acmBgtKind " & vbCrLf _
                & "       , IsNull(M1.acmKidNum, M.acmKidNum) As acmKidNum " & vbCrLf _
                & "       , (Select Top 1 kidName From actKind Where kidNum=IsNull(M1.acmKidNum, M.acmKidNum) ) As acmKidName" & vbCrLf _
                & "       , IsNull(M1.acmReadyFlag, M.acmReadyFlag) As acmReadyFlag   " & vbCrLf
        ' Mode "3" takes the smallest product assessment flag of the main record, or '0' when it
        ' has no products. Mode "2" reads the child's pass flag, else the main record's. Other
        ' modes read the unit pass flag the same way, with a '0' default.
        If parModFlag = "3" Then
            mySql = mySql _
                  & "                   , IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0') As PassFlag " & vbCrLf
        ElseIf parModFlag = "2" Then
            mySql = mySql _
                  & "                   , IsNull(M1.acmPassFlag, M.acmPassFlag) As PassFlag " & vbCrLf
        Else
            mySql = mySql _
                  & "                   , IsNull(IsNull(M1.acmUnitPassFlag, M.acmUnitPassFlag),'0') As PassFlag " & vbCrLf
        End If
        ' The inner join to actVisa drops main records that have no visa line. The child row is
        ' found through actVisa1, whose acmNoPrv, when set, names the record that holds the child;
        ' the join on acvNo ties each child visa line to one main visa line.
        mySql = mySql _
              & "       From (actMain M               Join actVisa V On M.acmYear=V.acmYear And M.acmNo=V.acmNo) " & vbCrLf _
              & "              Left Join " & vbCrLf _
              & "                  (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1) " & vbCrLf _
              & "              On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo " & vbCrLf _
              & "       Where M.acmYear=" & parAcmYear & " And M.acmWordNum = '" & SqlLiteral(parAcmWordNum.Split("-")(0)) & "'"

        ' Modes other than "2" and "3" get the department filter. Modes "2" and "3", with the
        ' default parShowNotUnitPass of "0", need a unit pass flag of '1' on the child or, failing
        ' that, on the main record.
        If parModFlag <> "2" And parModFlag <> "3" Then
            '檢查執行單位
            If parLoadSortDepFlag = 0 Then 'WorkUnit
                mySql = mySql _
                    & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ='" & SqlLiteral(parDefDepCode) & "'"
            Else
                mySql = mySql _
                    & " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & SqlLiteral(parDefDepCode) & "'"
            End If
        Else
            If parShowNotUnitPass = "0" Then
                mySql = mySql _
                  & "  And IsNull(IsNull(M1.acmUnitPassFlag, M.acmUnitPassFlag),'0')='1' "
            End If
        End If
        myPrvTb = MsDbFun.GetDbTable(mySql, Nothing, Nothing, Nothing, -1)
        strMsg = ""
        If myPrvTb.Rows.Count = 0 Then
            ChkSearchAcmWordNumMsg = "找不到 " & parAcmWordNum & " 該筆資料。"
        Else
            For i = 0 To myPrvTb.Rows.Count - 1
                If parDefBgtKind <> "" AndAlso parDefBgtKind <> myPrvTb.Rows(i)("acmBgtKind") Then
                    Select Case myPrvTb.Rows(i)("acmBgtKind")
                        Case "1"
                            ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《以前年度財物請購請示作業》資料，請至該單元尋找。"
                        Case "0"
                            ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《財物請購請示作業》資料，請至該單元尋找。"
                    End Select
                    Exit For
                End If

                ' An empty or Nothing parDefKidNum accepts the first row that passed the
                ' budget-kind test.
                If LCase(parDefKidNum) & "" = "" OrElse LCase(myPrvTb.Rows(i)("acmKidNum")) = LCase(parDefKidNum) Then
                    If parLoadSortDepFlag = 0 Then 'WorkUnit
                        parSortDepCode = myPrvTb.Rows(i)("acmWorkUnitNo") & ""
                    Else
                        parSortDepCode = myPrvTb.Rows(i)("acmBgtUnitNo") & ""
                    End If
                    parSortMonth = Val(myPrvTb.Rows(i)("acmMonth") & "")
                    ' The pass flag is narrowed to "1" or "0", so a missing flag reports "0".
                    parSortPassFlag = IIf(myPrvTb.Rows(i)("PassFlag") & "" = "1", "1", "0")
                    ChkSearchAcmWordNumMsg = "OK"
                    Exit For
                End If
                ' The fallback names the unit from a fixed list of kind codes, matched ignoring
                ' case; a code outside the list leaves the name inside 《》 empty.
                If i = myPrvTb.Rows.Count - 1 Then
                    tmpStrE = ""
                    Select Case LCase(myPrvTb.Rows(i)("acmKidNum"))
                        Case LCase("Case")
                            tmpStrE = "一般簽文單元"
                        Case LCase("Case1")
                            tmpStrE = "分局大額簽文單元"
                        Case LCase("Other")
                            tmpStrE = "其他費用報支單元"
                        Case LCase("Prod")
                            tmpStrE = "小額採購單元"
                        Case LCase("Prod1")
                            tmpStrE = "採購簽文單元"
                        Case LCase("Travel")
                            tmpStrE = "出差旅費單元"
                        Case LCase("Strl")
                            tmpStrE = "短差費用單元"
                        Case LCase("Extra")
                            tmpStrE = "值班費用單元"
                    End Select
                    ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《" & tmpStrE & "》的資料，請至該單元尋找。"
                End If
            Next
        End If

        ' This variant also has no "OK" default: a budget-kind mismatch outside '0' and '1'
        ' returns Nothing.
        Return ChkSearchAcmWordNumMsg

    End Function

    Public Shared Function ChkSearchAcmWordNumP1(ByVal parAcmYear As Integer, parAcmWordNum As String, parModFlag As String _
                                          , parDefDepCode As String, parDefKidNum As String, parDefBgtKind As String _
                                          , Optional ByVal parVisaStage As String = "M", Optional ByVal parLoadSortDepFlag As String = "0" _
                                          , Optional ByVal parShowNotUnitPass As String = "0", Optional ByRef parSortDepCode As String = "" _
                                          , Optional ByRef parSortMonth As Integer = 0, Optional ByRef parSortPassFlag As String = "")
        Dim MsgStr As String = "動支"
        Dim ChkSearchAcmWordNumMsg As String
        Dim strMsg As String

        Return ChkSearchAcmWordNumMsg

    End Function

    ''' <summary>
    ''' Left joins actMain1 without visa lines and without Distinct, giving one row per child, or
    ''' one row for a record without children, and makes no budget-kind test.
    ''' </summary>
    Public Shared Function ChkSearchAcmWordNum(ByVal parAcmYear As Integer, parAcmWordNum As String, parModFlag As String _
                                          , parDefDepCode As String, parDefKidNum As String, parDefBgtKind As String _
                                          , Optional ByVal parVisaStage As String = "M", Optional ByVal parLoadSortDepFlag As String = "0" _
                                          , Optional ByVal parShowNotUnitPass As String = "0", Optional ByRef parSortDepCode As String = "" _
                                          , Optional ByRef parSortMonth As Integer = 0, Optional ByRef parSortPassFlag As String = "")
        Dim MsgStr As String = "動支"
        Dim ChkSearchAcmWordNumMsg As String
        Dim mySql As String, myPrvTb As DataTable
        Dim i As Integer, strMsg As String

        mySql = " SELECT " & vbCrLf _
                & "           IsNull(M1.acmMonth, M.acmMonth) AS acmMonth, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) AS acmWorkUnitNo " & vbCrLf _
                & "           , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) AS acmBgtUnitNo " & vbCrLf _
                & "           , IsNull(M.acmBgtKind ,'0') As acmBgtKind " & vbCrLf
        If parModFlag = "3" Then
            mySql = mySql _
                  & "                   , IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0') As PassFlag " & vbCrLf
        ElseIf parModFlag = "2" Then
            mySql = mySql _
                  & "                   , IsNull(M1.acmPassFlag, M.acmPassFlag) As PassFlag " & vbCrLf
        Else
            mySql = mySql _
                  & "                   , IsNull(IsNull(M1.acmUnitPassFlag, M.acmUnitPassFlag),'0') As PassFlag " & vbCrLf
        End If
        mySql = mySql _
                & "                   , IsNull(M1.acmKidNum, M.acmKidNum) As acmKidNum, IsNull(M1.acmReadyFlag, M.acmReadyFlag) As acmReadyFlag   " & vbCrLf _
                & "       From actMain M             LEFT OUTER JOIN actMain1 M1 ON M.acmYear = M1.acmYear AND M.acmNo = M1.acmNo " & _
                    "       Where M.acmYear=" & parAcmYear & " And M.acmWordNum = '" & SqlLiteral(parAcmWordNum.Split("-")(0)) & "'"

        If parModFlag <> "2" And parModFlag <> "3" Then
            '檢查執行單位
            If parLoadSortDepFlag = 0 Then 'WorkUnit
                mySql = mySql _
                    & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ='" & SqlLiteral(parDefDepCode) & "'"
            Else
                mySql = mySql _
                    & " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & SqlLiteral(parDefDepCode) & "'"
            End If
        Else
            If parShowNotUnitPass = "0" Then
                mySql = mySql _
                  & "  And IsNull(IsNull(M1.acmUnitPassFlag, M.acmUnitPassFlag),'0')='1' "
            End If
        End If
        myPrvTb = MsDbFun.GetDbTable(mySql, Nothing, Nothing, Nothing, -1)
        strMsg = ""
        If myPrvTb.Rows.Count = 0 Then
            ChkSearchAcmWordNumMsg = "找不到 " & parAcmWordNum & " 該筆資料。"
        Else
            For i = 0 To myPrvTb.Rows.Count - 1
                ' A row is accepted only when its kind equals parDefKidNum, ignoring case; an
                ' empty parDefKidNum matches only a row whose kind is itself empty.
                If LCase(myPrvTb.Rows(i)("acmKidNum")) = LCase(parDefKidNum) Then
                    If parLoadSortDepFlag = 0 Then 'WorkUnit
                        parSortDepCode = myPrvTb.Rows(i)("acmWorkUnitNo") & ""
                    Else
                        parSortDepCode = myPrvTb.Rows(i)("acmBgtUnitNo") & ""
                    End If
                    parSortMonth = Val(myPrvTb.Rows(i)("acmMonth") & "")
                    parSortPassFlag = IIf(myPrvTb.Rows(i)("PassFlag") & "" = "1", "1", "0")
                    ChkSearchAcmWordNumMsg = "OK"
                    Exit For
                End If
                ' Uses the same fixed code list as ChkSearchAcmWordNumPV1, with strMsg holding the
                ' unit name.
                If i = myPrvTb.Rows.Count - 1 Then
                    strMsg = ""
                    Select Case LCase(myPrvTb.Rows(i)("acmKidNum"))
                        Case LCase("Case")
                            strMsg = "一般簽文單元"
                        Case LCase("Case1")
                            strMsg = "分局大額簽文單元"
                        Case LCase("Other")
                            strMsg = "其他費用報支單元"
                        Case LCase("Prod")
                            strMsg = "小額採購單元"
                        Case LCase("Prod1")
                            strMsg = "採購簽文單元"
                        Case LCase("Travel")
                            strMsg = "出差旅費單元"
                        Case LCase("Strl")
                            strMsg = "短差費用單元"
                        Case LCase("Extra")
                            strMsg = "值班費用單元"
                    End Select
                    ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《" & strMsg & "》的資料，請至該單元尋找。"
                End If
            Next
        End If


        ' Every path above sets the message: no rows, a match, or the fallback at the last row.
        Return ChkSearchAcmWordNumMsg

    End Function

    '檢查動支編號
    Public Shared Function ChkSearchAcmWordNumOld(ByVal parAcmWordNum As String, parModFlag As String _
                                          , parDefDepCode As String, parDefKidNum As String, parDefBgtKind As String _
                                          , Optional ByVal parVisaStage As String = "M", Optional ByVal parLoadSortDepFlag As String = "0" _
                                          , Optional ByVal parShowNotUnitPass As String = "0", Optional ByRef parSortDepCode As String = "" _
                                          , Optional ByRef parSortMonth As Integer = 0, Optional ByRef parSortPassFlag As String = "")
        ' Searches across all years, since no acmYear condition is added. The kind comes from the
        ' main record only, even when child rows exist, and in modes other than "2" and "3" the
        ' pass flag is the main record's unit pass flag.
        Dim MsgStr As String = "動支"
        Dim ChkSearchAcmWordNumMsg As String
        Dim mySql As String, myPrvTb As DataTable
        Dim i As Integer, strMsg As String

        mySql = " SELECT IsNull(M1.acmMonth, M.acmMonth) AS acmMonth, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) AS acmWorkUnitNo " & vbCrLf _
                   & "                   , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) AS acmBgtUnitNo " & vbCrLf _
                   & "                   , IsNull(M.acmBgtKind ,'0') As acmBgtKind " & vbCrLf
        If parModFlag = "3" Then
            mySql = mySql _
                  & "                   , IsNull((Select Min(IsNull(acmProdAssFlag,'0')) From actMainProd MP Where MP.acmYear=M.acmYear And MP.acmNo=M.acmNo),'0') As PassFlag " & vbCrLf
        ElseIf parModFlag = "2" Then
            mySql = mySql _
                  & "                   , IsNull(M1.acmPassFlag, M.acmPassFlag) As PassFlag " & vbCrLf
        Else
            mySql = mySql _
                  & "                   , IsNull(M.acmUnitPassFlag,'0') As PassFlag " & vbCrLf
        End If
        ' The left join gives one row per child, so a record with three children returns three
        ' rows that share the main kind but can differ in month and units.
        mySql = mySql _
              & "                   , M.acmKidNum   " & vbCrLf _
              & "       From actMain M             LEFT OUTER JOIN actMain1 M1 ON M.acmYear = M1.acmYear AND M.acmNo = M1.acmNo " & _
                  "       Where  M.acmWordNum = '" & SqlLiteral(parAcmWordNum.Split("-")(0)) & "'"
        ' The parShowNotUnitPass test here checks only the main record's unit pass flag.
        If parModFlag <> "2" And parModFlag <> "3" Then
            '檢查執行單位
            If parLoadSortDepFlag = 0 Then 'WorkUnit
                mySql = mySql _
                    & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ='" & SqlLiteral(parDefDepCode) & "'"
            Else
                mySql = mySql _
                    & " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) ='" & SqlLiteral(parDefDepCode) & "'"
            End If
        Else
            If parShowNotUnitPass = "0" Then
                mySql = mySql _
                  & "  And IsNull(M.acmUnitPassFlag,'0')='1' "
            End If
        End If
        myPrvTb = MsDbFun.GetDbTable(mySql, Nothing, Nothing, Nothing, -1)
        strMsg = ""
        If myPrvTb.Rows.Count = 0 Then
            ChkSearchAcmWordNumMsg = "找不到 " & parAcmWordNum & " 該筆資料。"
        Else
            For i = 0 To myPrvTb.Rows.Count - 1
                If parDefBgtKind <> "" AndAlso parDefBgtKind <> myPrvTb.Rows(i)("acmBgtKind") Then
                    Select Case myPrvTb.Rows(i)("acmBgtKind")
                        Case "1"
                            ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《以前年度財物請購請示作業》資料，請至該單元尋找。"
                        Case "0"
                            ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《財物請購請示作業》資料，請至該單元尋找。"
                    End Select
                    Exit For
                End If

                ' After the budget-kind test, the row's kind must equal parDefKidNum exactly,
                ' ignoring case; there is no wildcard for an empty value.
                If LCase(myPrvTb.Rows(i)("acmKidNum")) = LCase(parDefKidNum) Then
                    If parLoadSortDepFlag = 0 Then 'WorkUnit
                        parSortDepCode = myPrvTb.Rows(i)("acmWorkUnitNo") & ""
                    Else
                        parSortDepCode = myPrvTb.Rows(i)("acmBgtUnitNo") & ""
                    End If
                    parSortMonth = Val(myPrvTb.Rows(i)("acmMonth") & "")
                    parSortPassFlag = IIf(myPrvTb.Rows(i)("PassFlag") & "" = "1", "1", "0")
                    ChkSearchAcmWordNumMsg = "OK"
                    Exit For
                End If
                ' This list has no entry for "Case1", so such a record is named with an empty 《》.
                If i = myPrvTb.Rows.Count - 1 Then
                    strMsg = ""
                    Select Case LCase(myPrvTb.Rows(i)("acmKidNum"))
                        Case LCase("Case")
                            strMsg = "一般簽文單元"
                        Case LCase("Other")
                            strMsg = "其他費用報支單元"
                        Case LCase("Prod")
                            strMsg = "小額採購單元"
                        Case LCase("Prod1")
                            strMsg = "採購簽文單元"
                        Case LCase("Travel")
                            strMsg = "出差旅費單元"
                        Case LCase("Strl")
                            strMsg = "短差費用單元"
                        Case LCase("Extra")
                            strMsg = "值班費用單元"
                    End Select
                    ChkSearchAcmWordNumMsg = MsgStr & "編號：" & parAcmWordNum & " 是《" & strMsg & "》的資料，請至該單元尋找。"
                End If
            Next
        End If

        Return ChkSearchAcmWordNumMsg

    End Function

    ''' <summary>執行核銷檢查所核銷的資料是否有設定用途別</summary>
    ''' <param name="parAcmYear">分局之受理年度</param>
    ''' <param name="parAcmNo">單位之建檔序號</param>
    ''' <param name="parAcmWordNum">原動支編號-經費計畫(比如110-M-30-8201-10)，但不判斷-經費計畫</param>
    ''' <returns>傳回OK代表成功</returns>
    Public Shared Function ChkPlanOulDataM(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmWordNum As String = Nothing) As String
        ' Checks each visa line of one record. A line must have a plan code, and must have an
        ' outlay code whenever OulDataCnt reports matching accounting codes. All problems are
        ' collected, one per line, and "OK" is returned only when there are none.
        Dim mySql As String, myChkTb As DataTable
        Dim i As Integer
        Dim ErrMsg As String = ""

        ' OulDataCnt counts actAccCode rows whose version is the line's outlay year, whose plan
        ' code matches, and whose accOutlayCode is a prefix of the line's outlay code, because
        ' LIKE accOutlayCode + '%' matches any value that starts with it; for example an outlay
        ' code 'AB' counts an entry 'A'. The 1=1 term lets every later condition start with And.
        mySql = " Select acvPlanCode, acvOutlayCode " & vbCrLf & _
                "       , (Select COUNT(*) From actAccCode A Where A.accCodeVer = V.acvOutlayYear  " & vbCrLf & _
                "           And A.accPlancode=V.acvPlancode AND V.acvOutlayCode Like a.accOutlayCode +'%'" & vbCrLf & _
                "        )   AS OulDataCnt" & vbCrLf & _
                "           From actVisa V " & vbCrLf & _
                "           Where 1=1 And V.acmYear=" & parAcmYear & " And V.acmNo=" & parAcmNo & vbCrLf
        ' In VB string comparison Nothing equals "", so an empty parAcmWordNum also skips this
        ' filter. The filter keeps the lines only if the record's root number equals the whole
        ' parAcmWordNum, dash parts included; a different root yields no rows and therefore "OK".
        If parAcmWordNum <> Nothing Then
            mySql = mySql _
                & " And acmNo In ( " & vbCrLf & _
                  "                  Select acmNo From actMain M " & vbCrLf & _
                  "                          Where M.acmYear = V.acmYear " & vbCrLf & _
                  "                          And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='" & SqlLiteral(parAcmWordNum) & "'" & vbCrLf & _
                  "              )"
        End If
        ' Ordering by acmNo and acvNo fixes the line position quoted in the messages.
        mySql = mySql & " Order By acmNo, acvNo "
        myChkTb = MsDbFun.GetDbTable(mySql, Nothing, Nothing, Nothing, -1)

        ErrMsg = ""
        If myChkTb.Rows.Count > 0 Then
            For i = 0 To myChkTb.Rows.Count - 1
                If myChkTb.Rows(i)("acvPlanCode") & "" = "" Then
                    If ErrMsg <> "" Then ErrMsg &= vbCrLf
                    ErrMsg &= "第" & i + 1 & "筆明細的計畫尚未設定，無法審核。請先設定計畫科目。"
                End If

                If myChkTb.Rows(i)("acvOutlayCode") & "" = "" And Val(myChkTb.Rows(i)("OulDataCnt") & "") > 0 Then
                    If ErrMsg <> "" Then ErrMsg &= vbCrLf
                    ErrMsg &= "第" & i + 1 & "筆明細的用途別尚未設定，無法審核。請先設定用途別。"
                End If
            Next
        End If

        If ErrMsg = "" Then ErrMsg = "OK"
        Return ErrMsg
    End Function

    ''' <summary>取得核銷計畫最後一筆執行單位</summary>
    ''' <param name="parAcmYear">分局之受理年度</param>
    ''' <param name="parAcmWordNum">原動支編號-核銷計畫</param>
    ''' <returns>傳回核銷計畫最後一筆執行單位</returns>
    Public Shared Function GetM1AcmWorkUnitNoData(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String) As String
        ' Builds a key from each row's root number, a dash and the child number (0 when the record
        ' has no child), and compares it with parAcmWordNum. Root "R" with child 2 matches "R-2",
        ' and a record without children matches "R-0". The query has no Order By, so when several
        ' rows match it fixes no order among them.
        Dim mySql As String
        Dim myRtnStr As String

        mySql = " Select " & vbCrLf &
                "       M1.acmWorkUnitNo  " & vbCrLf &
                "   From actMain M Left Join actMain1 M1 On M1.acmYear=M.acmYear And M1.acmNo=M.acmNo   " & vbCrLf &
                "   Where  M.acmYear=" & parAcmYear & " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) + '-'+ convert(varchar, IsNull(M1.acmNo1,0))= '" & SqlLiteral(parAcmWordNum) & "'" & vbCrLf

        myRtnStr = MsDbFun.GetDbVal(mySql, Nothing, Nothing, Nothing, -1)
        Return myRtnStr
    End Function

    ''' <summary> 20190611 依 acmNoPrv 更新 actVisa 中的 acmNoPrv</summary>
    ''' <param name="parAcmYear">分局之受理年度</param>
    ''' <param name="parAcmNo">單位之建檔序號</param>
    ''' <returns>傳回Y代表成功</returns>
    Public Shared Function UpdateAcmNoPrvInActVisa(ByVal parAcmYear As Integer, ByVal parAcmNo As String, parAcmWordNum As String _
                                          , Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing _
                                          , Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String

        ' Points actVisa.acmNoPrv of one record at the first main record whose root number equals
        ' parAcmWordNum. Without parSqlCm a new command runs on the caller's connection and
        ' transaction, or on its own connection.
        Dim mySql As String, ErrMsg As String

        ' NullIf turns empty top and source numbers into NULL before the fallback, so a record
        ' with acmTopWordNum '' and acmSourWordNum 'S' has root 'S' here, while the IsNull chains
        ' elsewhere in this class would give ''. Every visa line of the record is updated. Top 1
        ' has no Order By, and when nothing matches the subquery yields NULL, so acmNoPrv becomes
        ' NULL.
        mySql = "   Update actVisa Set acmNoPrv=(Select Top 1 acmNo From actMain M Where M.acmYear=" & parAcmYear & " And IsNull(IsNull(NullIF(M.acmTopWordNum, ''), NullIF(M.acmSourWordNum, '')), M.acmWordNum)=@parAcmWordNum)" & vbCrLf _
              & "           Where acmYear=" & parAcmYear & " And acmNo=@parAcmNo"

        ' A command passed in by the caller is reused, so its earlier parameters are cleared
        ' before these are added.
        If parSqlCm Is Nothing Then parSqlCm = New SqlCommand
        parSqlCm.CommandText = mySql
        parSqlCm.Parameters.Clear()
        ' AddWithValue takes the SQL type from the .NET value, so parAcmNo, a String, is sent as
        ' text and converted by SQL Server when it is compared with acmNo.
        parSqlCm.Parameters.AddWithValue("@parAcmWordNum", parAcmWordNum)
        parSqlCm.Parameters.AddWithValue("@parAcmNo", parAcmNo)

        ' Exceptions are rethrown to the caller, so "Y" is returned only after the update has run.
        Try
            MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans, -1)
            ErrMsg = "Y"
        Catch ex As Exception
            Throw ex
        End Try

        Return ErrMsg
    End Function

    '呼叫自動審核fun
    Public Shared Function AutoPassVisa(ByVal parAcmYear As Integer, parAcmWordNum As String, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer _
                                        , Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parPassDate As String = Nothing _
                                        , Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parCn As SqlConnection = Nothing _
                                        , Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
        ' Sets or reverts the automatic pass mark on a record. If at least one matching payment is
        ' passed, the flags become '1' with the marker user '(核銷代審)' and the pass date; otherwise
        ' only flags carrying that marker are cleared. The updates are joined with ';' and sent as
        ' one batch on the caller's connection and transaction.
        Dim mySql As String, PassCnt As Integer, AcmPassFlag As String, strSql As String

        ' The converted date is later placed in the SQL without quotes, so it must already be a
        ' SQL expression.
        parPassDate = WebDateFun.StrToDateSQL(parPassDate, 0)

        '檢查可否自動通過
        If parAcpPayNo1 > 0 Then
            ' With a payment sub-number, the count covers passed actPay1 rows of the record and
            ' payment number, matched to actPayVisa1 through acmNoPrv when set. parAcpPayNo1 only
            ' selects this branch and is not part of the condition, and the payment year is taken
            ' to equal parAcmYear.
            mySql = " Select Count(acpPassFlag) As PassCnt " & vbCrLf _
                  & "               From actPay1 P1 " & vbCrLf _
                  & "                   Join actPayVisa1 PV1 On P1.acmYear=PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) And P1.acpPayYear =PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo And P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf _
                  & "               Where P1.acmYear=" & parAcmYear & " And P1.acmNo=" & parAcmNo & " And IsNull(P1.acpPayYear,0)=" & parAcmYear & " And IsNull(P1.acpPayNo,0)=" & parAcpPayNo & vbCrLf _
                  & "                   And IsNull(P1.acpPassFlag,'0')='1' "
        Else
            ' Without a sub-number, passed actPay rows of the record and child are counted, with a
            ' missing child number counting as 0, so parAcmNo1 of 0 selects payments not tied to
            ' any child.
            mySql = " Select Count(P.acpPassFlag) As PassCnt " & vbCrLf _
                      & "               From actPay P " & vbCrLf _
                      & "                   Join actPayVisa PV On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear =PV.acpPayYear And P.acpPayNo=PV.acpPayNo" & vbCrLf _
                      & "               Where P.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNo & " And IsNull(P.acmNo1,0)=" & parAcmNo1 & vbCrLf _
                      & "                   And IsNull(P.acpPassFlag,'0')='1' "
        End If
        ' The count is read through parCn and parSqlTrans, the same connection and transaction the
        ' batch below uses.
        PassCnt = MsDbFun.GetDbVal(mySql, Nothing, parCn, parSqlTrans, -1)

        ' For example, one passed payment gives PassCnt 1 and flag "1", while none gives "0".
        AcmPassFlag = "0"
        If PassCnt > 0 Then AcmPassFlag = "1"

        '將最後一筆明細復原
        strSql = ""
        ' The payment update touches only a payment that is an automatic prepayment, or that has a
        ' visa line flagged as a prepayment.
        If parAcpPayNo1 > 0 Then
            If strSql <> "" Then strSql &= ";"

            strSql = strSql _
                   & " Update actPay Set acpPassFlag='" & AcmPassFlag & "', acpPassUser=" & IIf(AcmPassFlag = "0", "Null", "'(核銷代審)'") & ", acpPassDTime=getdate() " & vbCrLf _
                   & " , acpPassDate= " & IIf(AcmPassFlag = "1", parPassDate, "Null") & vbCrLf

            strSql = strSql _
                   & "      Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & vbCrLf _
                   & "          And acpPayYear=" & parAcmYear & " And acpPayNo=" & parAcpPayNo & vbCrLf _
                   & "          And (IsNull(acpAutoPrePayFlag,'0') = '1' " & vbCrLf _
                   & "          OR (SELECT COUNT(*) FROM actPayVisa" & vbCrLf _
                   & "                    Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & vbCrLf _
                   & "                    And acpPayYear=" & parAcmYear & " And acpPayNo=" & parAcpPayNo & vbCrLf _
                   & "                    And acvPrePayFlag = '1'" & vbCrLf _
                   & "             )>0 )"

            ' Clearing reverts only rows passed under the marker user, so manual approvals stay.
            ' Setting touches only rows not yet passed, so an existing pass keeps its user and
            ' date. The child and main updates below follow the same rule.
            If AcmPassFlag = "0" Then
                strSql = strSql _
                       & " And acpPassUser='(核銷代審)' And IsNull(acpPassFlag,'0')='1'  "
            Else
                strSql = strSql _
                       & " And IsNull(acpPassFlag,'0')='0'"
            End If
        End If
        '將最後一個。子支出動支單也一併復原
        If parAcmNo1 > 0 Then
            ' The child record parAcmNo1 is updated only when it is given.
            If strSql <> "" Then strSql &= ";"
            strSql = strSql _
                   & " Update actMain1 Set acmPassFlag='" & AcmPassFlag & "', acmPassUser=" & IIf(AcmPassFlag = "0", "Null", "'(核銷代審)'") & ", acmPassDTime=getdate() " & vbCrLf _
                   & " , acmPassDate= " & IIf(AcmPassFlag = "1", parPassDate, "Null") & vbCrLf
            strSql = strSql _
                   & " Where actMain1.acmYear=" & parAcmYear & " And actMain1.acmNo=" & parAcmNo & " And actMain1.acmNo1=" & parAcmNo1
            If AcmPassFlag = "0" Then
                strSql = strSql _
                       & " And actMain1.acmPassUser='(核銷代審)' And IsNull(actMain1.acmPassFlag,'0')='1'"
            Else
                strSql = strSql _
                       & " And IsNull(actMain1.acmPassFlag,'0')='0'"
            End If
        End If

        '將動支單復原
        If strSql <> "" Then strSql &= ";"
        ' The main update covers every record in the year that shares the root number
        ' parAcmWordNum, not only parAcmNo.
        strSql = strSql _
               & " Update actMain Set acmPassFlag='" & AcmPassFlag & "', acmPassUser=" & IIf(AcmPassFlag = "0", "Null", "'(核銷代審)'") & ", acmPassDTime=getdate() " & vbCrLf _
               & " , acmPassDate= " & IIf(AcmPassFlag = "1", parPassDate, "Null") & vbCrLf
        strSql = strSql _
                & " Where actMain.acmYear=" & parAcmYear
        strSql = strSql _
                & " And acmNo In (Select acmNo From actMain MD Where MD.acmYear=" & parAcmYear & " And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)='" & SqlLiteral(parAcmWordNum) & "')"
        If AcmPassFlag = "0" Then
            strSql = strSql _
                   & " And actMain.acmPassUser='(核銷代審)' And IsNull(actMain.acmPassFlag,'0')='1'"
        Else
            strSql = strSql _
                   & " And IsNull(actMain.acmPassFlag,'0')='0'"
        End If
        ' All statements go out in one call and run in the order built: payment, then child, then
        ' main records.
        MsDbFun.GetDbExec(strSql, Nothing, parCn, parSqlTrans, -1)
        Return "Y"
    End Function

    ''' <summary>
    ''' Doubles each apostrophe so the value can sit inside a quoted SQL literal, turning a'b into
    ''' a''b; Nothing becomes an empty string through the &amp; "" concatenation.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal parValue As String) As String
        Return (parValue & "").Replace("'", "''")
    End Function
End Class
