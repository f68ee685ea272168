' Assigns document numbers and sub numbers for actMain records, and reads actMain rows filtered by
' work kind. GetNewWordNum first asks GetOldWordNum for a number that an earlier matching record
' already carries. If none is found, it falls back to the yearly maximum plus one.
' GetKindAutoActMainDT and VisaGetKindAutoActMainDT build the select, join and order fragments and
' clear some filters for each work kind. They pass these to GetKindActMainDT, which turns the work
' kind into flags for GetActMainDT. Every method passes its optional connection and transaction
' down to MsDbFun, so all the queries can run inside one caller-owned transaction.
Imports System.Data.SqlClient
Imports ToolsFun
Imports DB.CarryOver.DAT
Imports System.Web

Partial Public Class BudgetDT


    '###################################################################################################-----Start---#####
    '取得新的文號(當請領單位不為空時，才查詢流水號)
    Public Shared Function GetNewWordNum(ByVal acmWorkUserNo As String, ByVal acmKidNum As String, _
                                        Optional ByVal acmMonth As Int32 = 0, Optional ByVal acdTrlDate As String = Nothing, _
                                         Optional ByVal acmMarkDateStr As String = Nothing, _
                                        Optional ByVal acmYear As Integer = 0, Optional ByVal acmNo As Integer = 0, _
                                        Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As String
        ' A year of zero or less is replaced by the value WebDateFun.GetWorkCYear returns. The
        ' same defaulting is done in every method here that takes a year.
        If acmYear <= 0 Then acmYear = WebDateFun.GetWorkCYear(acmYear)

        Dim NewWordNum As String
        ' In VB an empty string equals Nothing. So if either argument is Nothing or "", the lookup
        ' is skipped and NewWordNum stays Nothing.
        If acmWorkUserNo <> Nothing AndAlso acmKidNum <> Nothing Then '預算類別(不為預算業務者)
            '取得舊的文號
            NewWordNum = GetOldWordNum(acmWorkUserNo, acmKidNum, acmMonth, acdTrlDate, acmMarkDateStr, acmYear, acmNo, Conn, Transaction)
        End If
        ' This is true both when no lookup ran and when GetOldWordNum returned "", so either case
        ' leads to a brand-new number.
        If NewWordNum = Nothing Then '取要新的文號
            ' Calls the Integer overload below; its result is converted to String for this
            ' function's return value.
            Return GetNewWordNum(acmYear, Conn, Transaction)
        Else
            Return NewWordNum
        End If
    End Function

#Region "待刪除"
    ''' <summary>
    ''' Works out the next number as the yearly maximum plus one. Only rows with acmBgtKind null or
    ''' '0' are counted, and user and kind are not considered.
    ''' </summary>
    Public Shared Function GetNewWordNum(Optional ByVal acmYear As Integer = 0 _
                                       , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As Integer
        If acmYear <= 0 Then acmYear = WebDateFun.GetWorkCYear(acmYear)

        ' MAX is taken over the numbers cast to int, so the text form of the number does not
        ' affect the ordering.
        Dim acmWordNum As Integer = StrFun.atoi(MsDbFun.GetDbVal("SELECT MAX(CAST(acmWordNum as int)) FROM actMain A WHERE ISNULL(acmBgtKind,'0')='0' And acmYear=" & acmYear, Conn:=Conn, Transaction:=Transaction))
        ' A result of 0 means the year has no number yet, so numbering starts from the year's base
        ' value.
        If acmWordNum = 0 Then
            ' Example: for year 95 the base is 9500000, so the first number is 9500001. This
            ' leaves room for 99999 numbers before reaching year 96's base.
            acmWordNum = acmYear * 100000
        End If
        Return acmWordNum + 1
    End Function

    ''' <summary>
    ''' Asks MsDbFun.ChkExistNo whether the number is already present in actMain for the year. An
    ''' empty number returns "" at once, without any query.
    ''' </summary>
    Public Shared Function ChkExistWordNum(ByVal acmWordNum As String _
                                        , Optional ByVal acmWordNumSubNo As Integer = -1 _
                                        , Optional ByVal Not_acmNo As Integer = 0 _
                                        , Optional ByVal acmYear As Integer = 0 _
                                        , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing)

        If acmWordNum = Nothing Then Return ""

        If acmYear <= 0 Then acmYear = WebDateFun.GetWorkCYear(acmYear)

        Dim TableKey As String = "", TableVKeyVal As String = ""
        ' A sub number of zero or more takes precedence. Only when no sub number is given and
        ' Not_acmNo is positive is the check limited to the number that record Not_acmNo holds.
        If acmWordNumSubNo >= 0 Then
            TableVKeyVal = "acmWordNumSubNo=" & acmWordNumSubNo
        ElseIf Not_acmNo > 0 Then
            '檢查文號是被另案所使用--2.再核准重新計價處理(修改)
            TableKey = "acmWordNum IN (SELECT acmWordNum FROM actMain WHERE acmYear=" & acmYear & " AND acmNo=" & Not_acmNo & ")"
        End If
        Return MsDbFun.ChkExistNo("actMain", "acmWordNum", acmWordNum, "acmYear", acmYear, TableVKeyVal, "acmNo", Not_acmNo, TableKey, Conn:=Conn, Transaction:=Transaction)
    End Function
#End Region

    '取得舊的文號
    Public Shared Function GetOldWordNum(ByVal acmWorkUserNo As String, ByVal acmKidNum As String, _
                          Optional ByVal acmMonth As Int32 = 0, Optional ByVal acdTrlDate As String = Nothing, Optional ByVal acmMarkDateStr As String = Nothing, _
                          Optional ByVal acmYear As Integer = 0, _
                          Optional ByVal Not_acmNo As Integer = 0, _
                          Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As String

        If acmYear <= 0 Then acmYear = WebDateFun.GetWorkCYear(acmYear)

        Dim SQLstr As String

        Dim OldWordNum As Object
        ' Picks a number to reuse. It must be the same year, user and kind, and not final
        ' (acmFinalKind other than '1'). The LEFT JOIN with P.acmNo IS NULL keeps only records
        ' that have no actPay row whose acpPayKind is other than '1'. Single quotes are doubled so
        ' the text values stay inside their SQL literals.
        SQLstr = "SELECT TOP 1 A.acmWordNum FROM actMain A " _
            & " LEFT JOIN actPay P ON A.acmYear=P.acmYear AND A.acmNo=P.acmNo AND P.acpPayKind<>'1' " _
            & " WHERE A.acmYear=" & acmYear _
            & " AND A.acmWorkUserNo='" & Replace(acmWorkUserNo, "'", "''") & "'" _
            & " AND A.acmKidNum='" & Replace(acmKidNum, "'", "''") & "'" _
            & " AND ISNULL(A.acmFinalKind,'0')<>'1'" _
            & " AND P.acmNo IS NULL "

        ' The month is added as a condition only when it is positive; otherwise records of any
        ' month qualify.
        If acmMonth > 0 Then
            SQLstr &= " AND A.acmMonth=" & acmMonth
        End If

        ' When a valid travel date is given, only records whose actDtlTrl has a date one day
        ' earlier match. This lets a trip continue on the previous day's number. The date is
        ' placed into the SQL in the current culture's default date format. Without a travel date,
        ' only records with sub number null or 0 qualify.
        If acdTrlDate <> Nothing AndAlso IsDate(acdTrlDate) Then
            SQLstr &= " AND A.acmNo IN (SELECT acmNo FROM actDtlTrl WHERE acmYear=" & acmYear _
                    & " AND acdTrlDate='" & DateAdd(DateInterval.Day, -1, CDate(acdTrlDate)) & "')"
        Else
            SQLstr &= " AND ISNULL(A.acmWordNumSubNo,0)=0 "
        End If

        ' Leaves out the record being edited, so it cannot find its own number.
        If Not_acmNo > 0 Then
            SQLstr &= " AND A.acmNo<>" & Not_acmNo
        End If

        ' The default cutoff is year/month, or just the year. Example: year 95, month 8 gives
        ' "95/8", and year 95 with no month gives "95". The cutoff is then converted by
        ' WebDateFun.StrToDate.
        If acmMarkDateStr = Nothing Then
            If acmMonth > 0 Then
                acmMarkDateStr = acmYear & "/" & acmMonth
            Else
                acmMarkDateStr = acmYear
            End If
        End If
        ' A null acmMarkDate becomes '', so records with no mark date also pass the cutoff.
        SQLstr &= " AND ISNULL(A.acmMarkDate,'')<='" & WebDateFun.StrToDate(acmMarkDateStr) & "'"

        ' With TOP 1, this order picks the record with the latest mark date, and among equal dates
        ' the highest number.
        SQLstr &= " ORDER BY A.acmMarkDate DESC ,A.acmWordNum DESC "
        OldWordNum = MsDbFun.GetDbVal(SQLstr, Conn:=Conn, Transaction:=Transaction)

        ' "" is the fallback for a missing value. GetNewWordNum treats "" as meaning no reusable
        ' number.
        Return StrFun.GetDef(OldWordNum, "")
    End Function

    '取得流水號
    Public Shared Function GetNewWordNumSubNo(ByVal acmWordNum As String _
                                        , Optional ByVal acmYear As Integer = 0 _
                                        , Optional ByVal Not_acmNo As Integer = 0 _
                                        , Optional ByVal acmKidNum As String = Nothing _
                                        , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As Integer
        If acmYear <= 0 Then acmYear = WebDateFun.GetWorkCYear(acmYear)

        Dim acmWordNumSubNo As Integer
        ' Null sub numbers count as -1. Examples: no matching rows gives ISNULL(NULL,-1)+1 = 0;
        ' existing sub numbers 0 and 2 give 3; rows whose sub numbers are all null give 0.
        Dim SQLstr As String = "SELECT ISNULL(MAX(ISNULL(acmWordNumSubNo,-1)),-1)+1" _
            & " FROM actMain A" _
            & " WHERE acmYear=" & acmYear _
            & " AND acmWordNum='" & Replace(acmWordNum, "'", "''") & "'"

        ' Leaves out the record being edited, so its own sub number does not count toward the
        ' maximum.
        If Not_acmNo > 0 Then
            SQLstr &= " AND acmNo<>" & Not_acmNo
        End If

        ' When a kind is given, sub numbers are counted only among records of that kind under the
        ' same number.
        If acmKidNum <> Nothing Then
            SQLstr &= " AND acmKidNum='" & Replace(acmKidNum, "'", "''") & "'"
        End If

        ' GetDbVal returns an Object, which is converted to Integer on assignment.
        acmWordNumSubNo = MsDbFun.GetDbVal(SQLstr, Conn:=Conn, Transaction:=Transaction)
        Return acmWordNumSubNo
    End Function
    '###################################################################################################-----End---#####

    Public Overloads Shared Function GetActMainDT(Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmKidNum As String = Nothing, Optional ByVal acmMonth As Integer = Nothing _
                                           , Optional ByVal PayFlag As Integer = 0, Optional ByVal FinalFlag As Integer = 0, Optional ByVal OkFlag As Integer = 0, Optional ByVal NoSubFlag As Boolean = False _
                                           , Optional ByVal WorkYear As Integer = 0, Optional ByVal EMonth As Integer = 0, Optional ByVal SMonth As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamCode As String = Nothing _
                                           , Optional ByVal RepayKind As String = Nothing, Optional ByVal PayKind As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal JoinTable As String = Nothing _
                                           , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal WordNum As String = Nothing) As DataTable

        ' All filtering is put together by Budget.GetActMainSQL. This method only runs the result
        ' as a DataTable on the given connection and transaction.
        Dim SQLstr As String = Budget.GetActMainSQL(acmWorkUserNo, acmKidNum, acmMonth _
                                      , PayFlag, FinalFlag, OkFlag, NoSubFlag _
                                      , WorkYear, EMonth, SMonth, DepCode, TeamCode _
                                      , RepayKind, PayKind _
                                      , SelectField, Filter, JoinTable, WordNum)

        Return MsDbFun.GetDbTable(SQLstr, Conn:=Conn, Transaction:=Transaction)

    End Function

    Public Overloads Shared Function GetKindActMainDT(ByVal WorkKind As WorkKindType, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmKidNum As String = Nothing, Optional ByVal acmMonth As Integer = Nothing _
                                           , Optional ByVal WorkYear As Integer = 0, Optional ByVal EMonth As Integer = 0, Optional ByVal SMonth As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamCode As String = Nothing _
                                           , Optional ByVal RepayKind As String = Nothing, Optional ByVal PayKind As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal JoinTable As String = Nothing _
                                           , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As DataTable

        ' Flags start at 0 and False. A work kind not listed below is passed on with all zero
        ' flags.
        Dim PayFlag As Integer = Nothing, FinalFlag As Integer = Nothing, OkFlag As Integer = Nothing, NoSubFlag As Boolean = Nothing
        Select Case WorkKind
            Case WorkKindType.出納
                ' Each Case sets all four flags together. Kinds that share a Case get identical
                ' filtering in GetActMainDT.
                PayFlag = 1 : FinalFlag = 1 : OkFlag = 11 : NoSubFlag = False
            Case WorkKindType.稅別轉帳_明細維護, WorkKindType.稅別轉帳_昭儀
                PayFlag = 1 : FinalFlag = 1 : OkFlag = 1 : NoSubFlag = False
            Case WorkKindType.一般轉帳, WorkKindType.內部轉帳
                PayFlag = 1 : FinalFlag = 1 : OkFlag = 0 : NoSubFlag = False
            Case WorkKindType.會計作業, WorkKindType.經費整批入帳
                PayFlag = 0 : FinalFlag = 0 : OkFlag = 0 : NoSubFlag = False
            Case WorkKindType.匯入銀行扣繳資料
                PayFlag = 2 : FinalFlag = 1 : OkFlag = 1 : NoSubFlag = True
            Case WorkKindType.傳送銀行扣繳資料
                PayFlag = 2 : FinalFlag = 1 : OkFlag = 0 : NoSubFlag = True
            Case WorkKindType.扣押, WorkKindType.挪借
                PayFlag = 2 : FinalFlag = 1 : OkFlag = 0 : NoSubFlag = True '產生媒體檔扣押金額
            Case WorkKindType.籌備處結報, WorkKindType.採購單, WorkKindType.扣繳
                PayFlag = 0 : FinalFlag = 1 : OkFlag = 0 : NoSubFlag = False
            Case WorkKindType.資產管理
                PayFlag = 0 : FinalFlag = 0 : OkFlag = 0 : NoSubFlag = False
            Case WorkKindType.退還押金處理, WorkKindType.退還押金處理_轉帳, WorkKindType.退還押金簽收
                PayFlag = 2 : FinalFlag = 1 : OkFlag = 0 : NoSubFlag = True '產生媒體檔扣押金額
            Case WorkKindType.扣押匯入公庫
                PayFlag = 2 : FinalFlag = 0 : OkFlag = 0 : NoSubFlag = True
        End Select

        ' WordNum is not passed here, so GetActMainDT gets its default Nothing.
        Return GetActMainDT(acmWorkUserNo, acmKidNum, acmMonth _
                                       , PayFlag, FinalFlag, OkFlag, NoSubFlag _
                                       , WorkYear, EMonth, SMonth, DepCode, TeamCode _
                                       , RepayKind, PayKind _
                                       , SelectField, Filter, JoinTable _
                                       , Conn, Transaction)

    End Function

    Public Overloads Shared Function GetKindAutoActMainDT(ByVal WorkKind As WorkKindType, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmKidNum As String = Nothing, Optional ByVal acmMonth As Integer = Nothing _
                                           , Optional ByVal WorkYear As Integer = 0, Optional ByVal EMonth As Integer = 0, Optional ByVal SMonth As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamCode As String = Nothing _
                                           , Optional ByVal RepayKind As String = Nothing, Optional ByVal PayKind As String = Nothing _
                                           , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As Object

        Dim SelectField As String, JoinTable As String, Filter As String
        ' The budget unit falls back to the work unit, then the mark unit, then ''. DISTINCT
        ' applies to the whole row, including A.*.
        SelectField = "DISTINCT ISNULL(ISNULL(ISNULL(A.acmBgtUnitNo, A.acmWorkUnitNo), A.acmMarkUnitNo), '') AS acmBgtUnitNo,A.*"
        ' Although it is passed as Filter, this fragment is an ORDER BY clause: newest number
        ' first, then highest sub number.
        Filter = " ORDER BY A.acmWordNum DESC,A.acmWordNumSubNo DESC"
        ' StrComp with CompareMethod.Text ignores case, so "travel" also matches. A Nothing kind
        ' compares as "" and does not match. For other kinds, JoinTable stays Nothing.
        If Strings.StrComp(acmKidNum, "TRAVEL", CompareMethod.Text) = 0 Then
            SelectField &= ",T.acmTrlAddr, T.acmTrlMemo, T.acmTrlNextFlag, T.acmTrlAirFlag, T.acmTrlStayFlag, T.acmTrlStaySDate, T.acmTrlStayEDate"
            JoinTable = " LEFT OUTER JOIN actMainTrl T ON A.acmYear=T.acmYear AND A.acmNo=T.acmNo "
        End If

        '=============================================================================================
        Select Case WorkKind
            ' For these kinds the user filter is cleared, so rows from every user are returned.
            ' Kinds not listed keep the caller's user, department and team.
            Case WorkKindType.稅別轉帳_明細維護, WorkKindType.一般轉帳, WorkKindType.經費整批入帳 _
                , WorkKindType.傳送銀行扣繳資料, WorkKindType.挪借
                acmWorkUserNo = ""
            Case WorkKindType.採購單, WorkKindType.退還押金處理_轉帳
                acmWorkUserNo = ""
            ' These kinds also drop the department and team filters.
            Case WorkKindType.扣繳, WorkKindType.資產管理 _
                , WorkKindType.退還押金簽收, WorkKindType.扣押匯入公庫
                acmWorkUserNo = ""
                DepCode = ""
                TeamCode = ""
        End Select

        ' The month filter is dropped only while a user number remains. A user cleared to ""
        ' equals Nothing, so the month is kept for the kinds above.
        If acmWorkUserNo <> Nothing Then
            acmMonth = Nothing
        End If

        Return GetKindActMainDT(WorkKind, acmWorkUserNo, acmKidNum, acmMonth _
                                       , WorkYear, EMonth, SMonth, DepCode, TeamCode _
                                       , RepayKind, PayKind _
                                       , SelectField, Filter, JoinTable _
                                       , Conn, Transaction)
    End Function

    '950831 預算系統店門用
    Public Shared Function VisaGetKindAutoActMainDT(ByVal WorkKind As WorkKindType, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmKidNum As String = Nothing, Optional ByVal acmMonth As Integer = Nothing _
                                           , Optional ByVal WorkYear As Integer = 0, Optional ByVal EMonth As Integer = 0, Optional ByVal SMonth As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamCode As String = Nothing _
                                           , Optional ByVal RepayKind As String = Nothing, Optional ByVal PayKind As String = Nothing _
                                           , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing)

        Dim SelectField As String, JoinTable As String, Filter As String

        ' For travel, Code is a blank column, so both branches return the same leading columns.
        ' DepName and StaffName come from lookups on the department and staff tables. The travel
        ' detail columns come from the left-joined actMainTrl.
        If Strings.StrComp(acmKidNum, "TRAVEL", CompareMethod.Text) = 0 Then
            SelectField = "DISTINCT '' as Code,ISNULL(ISNULL(ISNULL(A.acmBgtUnitNo, A.acmWorkUnitNo), A.acmMarkUnitNo), '') AS acmBgtUnitNo,A.*"
            SelectField &= " , IsNull((Select 部門名稱 From 部門名稱 Where 部門代碼=  ISNULL(ISNULL(A.acmBgtUnitNo, A.acmWorkUnitNo), A.acmMarkUnitNo) ),'') as DepName  "
            SelectField &= " , IsNull((Select 員工姓名 From 員工基本資料 Where 員工代碼= ISNULL(A.acmMarkUserNo,'')),'') as StaffName  "
            SelectField &= ",T.acmTrlAddr, T.acmTrlMemo, T.acmTrlNextFlag, T.acmTrlAirFlag, T.acmTrlStayFlag, T.acmTrlStaySDate, T.acmTrlStayEDate"
            JoinTable = " LEFT OUTER JOIN actMainTrl T ON A.acmYear=T.acmYear AND A.acmNo=T.acmNo "
            Filter = " ORDER BY A.acmYear DESC,A.acmPassFlag,A.acmMonth DESC,A.acmWorkUnitNo,A.acmWorkUnitSubNo,A.acmWorkRankNo,A.acmWorkUserNo,A.acmWordNum DESC,A.acmWordNumSubNo DESC"
        Else
            ' Code joins the first plan code, outlay year and outlay code found in actVisa for the
            ' record, separated by commas. It is '' when the record has no actVisa row.
            SelectField = "DISTINCT ISNULL((SELECT TOP 1 Y.acvPlanCode +','+ LTRIM(Y.acvOutlayYear) +','+ Y.acvOutlayCode FROM actVisa Y WHERE Y.acmYear=A.acmYear AND Y.acmNo=A.acmNo ORDER BY Y.acvPlanCode,Y.acvOutlayYear,Y.acvOutlayCode),'') as Code"
            SelectField &= ",ISNULL(ISNULL(ISNULL(A.acmBgtUnitNo, A.acmWorkUnitNo), A.acmMarkUnitNo), '') AS acmBgtUnitNo,A.*"
            SelectField &= " , IsNull((Select 部門名稱 From 部門名稱 Where 部門代碼= ISNULL(ISNULL(A.acmBgtUnitNo, A.acmWorkUnitNo), A.acmMarkUnitNo) ),'') as DepName  "
            SelectField &= " , IsNull((Select 員工姓名 From 員工基本資料 Where 員工代碼= ISNULL(A.acmMarkUserNo,'')),'') as StaffName  "
            ' The ordinal 1 sorts by the first selected column, Code. The travel branch has no
            ' such term.
            Filter = " ORDER BY A.acmYear DESC,A.acmPassFlag,A.acmMonth DESC,A.acmWorkUnitNo,A.acmWorkUnitSubNo,1,A.acmWorkRankNo,A.acmWorkUserNo,A.acmWordNum DESC,A.acmWordNumSubNo DESC"
        End If

        ' Clears the same filters for the same work kinds as GetKindAutoActMainDT.
        Select Case WorkKind
            Case WorkKindType.稅別轉帳_明細維護, WorkKindType.一般轉帳, WorkKindType.經費整批入帳 _
               , WorkKindType.傳送銀行扣繳資料, WorkKindType.挪借
                acmWorkUserNo = ""
            Case WorkKindType.採購單, WorkKindType.退還押金處理_轉帳
                acmWorkUserNo = ""
            Case WorkKindType.扣繳, WorkKindType.資產管理 _
                , WorkKindType.退還押金簽收, WorkKindType.扣押匯入公庫
                acmWorkUserNo = ""
                DepCode = ""
                TeamCode = ""

        End Select

        ' As in GetKindAutoActMainDT, the month is ignored whenever a user number is still set.
        If acmWorkUserNo <> Nothing Then
            acmMonth = Nothing
        End If

        Return GetKindActMainDT(WorkKind, acmWorkUserNo, acmKidNum, acmMonth _
                                       , WorkYear, EMonth, SMonth, DepCode, TeamCode _
                                       , RepayKind, PayKind _
                                       , SelectField, Filter, JoinTable _
                                       , Conn, Transaction)

    End Function

End Class
