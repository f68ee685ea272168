Imports System.Data
Imports MyDBTools.DbConnSet
Imports System.Data.SqlClient
Imports ToolsFun

''' <summary>
''' Builds SQL Server query text for payment records, their visa allocation lines and the detail
''' batches under them, and runs that text to return DataTables. Each *Sql function builds one
''' statement by concatenation. It starts with a fixed select list and joins, then adds an
''' And-filter for each argument that differs from its "no filter" sentinel. Next comes a where
''' fragment supplied by the caller, then either the caller's Order By text or a default sort. Most
''' *DT functions forward their arguments to the matching *Sql function and pass the text to
''' MsDbFun.GetDbTable, some with the caller's connection and transaction; GetAllPayNo1ValDT builds
''' its text inline. String arguments become quoted literals with single quotes doubled, integers
''' are concatenated as digits, and parWhereTxt and parOrderTxt are appended verbatim. The class
''' keeps no state, so its functions can be called in any order.
''' </summary>
Public Class DQL

    ''' <summary>
    ''' Builds the text with GetActPaySql from the same filters and hands it to MsDbFun.GetDbTable
    ''' together with the caller's connection and transaction.
    ''' </summary>
    Public Shared Function GetActPayDT(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmKidNum As String = Nothing, Optional parSMonth As Integer = 0, Optional parEMonth As Integer = 0, Optional parAcvPrePayFlag As String = "1", Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parSqlCn As SqlConnection = Nothing) As DataTable
        Return MsDbFun.GetDbTable(GetActPaySql(parAcmYear, parAcmNoPrv, parAcmNo1, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcpPayMonth, parWorkDepCode, parBgtDepCode, parAcmWordNum, parAcmKidNum, parSMonth, parEMonth, parAcvPrePayFlag, parWhereTxt, parOrderTxt), Nothing, parSqlCn, parSqlTrans)
    End Function
    ''' <summary>
    ''' Same as GetActPayDT but goes through GetActPaySql2, which also takes parAcmKidNumNot, a
    ''' comma-separated list of kid numbers whose records are excluded.
    ''' </summary>
    Public Shared Function GetActPayDT2(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmKidNum As String = Nothing, Optional parAcmKidNumNot As String = Nothing, Optional parSMonth As Integer = 0, Optional parEMonth As Integer = 0, Optional parAcvPrePayFlag As String = "1", Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parSqlCn As SqlConnection = Nothing) As DataTable
        Return MsDbFun.GetDbTable(GetActPaySql2(parAcmYear, parAcmNoPrv, parAcmNo1, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcpPayMonth, parWorkDepCode, parBgtDepCode, parAcmWordNum, parAcmKidNum, parAcmKidNumNot, parSMonth, parEMonth, parAcvPrePayFlag, parWhereTxt, parOrderTxt), Nothing, parSqlCn, parSqlTrans)
    End Function

    ''' <summary>
    ''' Returns one row per distinct pay record of year parAcmYear that has at least one actPayVisa
    ''' line with the requested prepay flag. Integer key filters treat 0 as "any" and month filters
    ''' use only positive values. String filters are skipped when Nothing or empty, because VB
    ''' treats "" as equal to Nothing. parWhereTxt is appended after a Where that already exists, so
    ''' it must begin with " And ".
    ''' </summary>
    Public Shared Function GetActPaySql(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmKidNum As String = Nothing, Optional parSMonth As Integer = 0, Optional parEMonth As Integer = 0, Optional parAcvPrePayFlag As String = "1", Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        ' The statement is built in stages: fixed select and joins, an optional detail join,
        ' filters, caller fragment, then sorting.
        Dim strSQL As String

        ' For each actMain field, IsNull prefers the actMain1 sub-record and falls back to the
        ' main record, and acmMemo prefers the pay's own memo first. acpModifyUser is the most
        ' recent modifier among the pay's actPay1 rows by acpModifyDTime, falling back to the
        ' pay's own value. The inner join links visa lines through IsNull(PV.acmNoPrv, PV.acmNo),
        ' so a line carrying acmNoPrv attaches to the pay filed under that number. A pay with
        ' several matching visa lines yields identical rows, which Distinct collapses.
        strSQL = " Select Distinct P.acmYear, P.acmNo, IsNull(P.acmNo1,0) As acmNo1, P.acpPayNo, P.acpMoney, P.acpMemo, P.acpSubMemo " & vbCrLf &
                 "       , IsNull((Select Top 1 P1D.acpModifyUser From actPay1 P1D Where P1D.acmYear=P.acmYear And P1D.acmNo=P.acmNo And P1D.acpPayYear =P.acpPayYear And P1D.acpPayNo=P.acpPayNo Order By acpModifyDTime Desc), P.acpModifyUser) As acpModifyUser " & vbCrLf &
                 "       , P.acpPayYear, P.acpMarkDate " &
                 "       , M.acmWordNum, M.acmWordNumSubNo, IsNull(M1.acmMarkDate, M.acmMarkDate) As acmMarkDate " &
                 "       , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo, IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo " & vbCrLf &
                 "       , M.acmBgtKind " & vbCrLf &
                 "       , IsNull(M1.acmMoney, M.acmMoney) as acmMoney " & vbCrLf &
                 "       , IsNull(P.acpMemo, IsNull(M1.acmMemo, M.acmMemo)) as acmMemo " & vbCrLf &
                 "       , IsNull(M1.acmProdKind, M.acmProdKind) As acmProdKind, IsNull(M1.acmProdVisaKind, M.acmProdVisaKind) As acmProdVisaKind " & vbCrLf &
                 "       , IsNull(M1.acmProdLevelKind, M.acmProdLevelKind) As acmProdLevelKind, IsNull(M1.acmProdKind, M.acmProdKind) As acmProdKind " & vbCrLf &
                 "       , WD.dptName As WorkDepName " & vbCrLf &
                 "       , IsNull(M1.acmEmpNo, M.acmEmpNo) As acmEmpNo " & vbCrLf &
                 "           From actPay P " & vbCrLf &
                 "               Join actPayVisa PV On  P.acmYear= " & parAcmYear & " And (IsNull(PV.acvPrePayFlag,'0')= '" & Replace(parAcvPrePayFlag, "'", "''") & "' Or IsNull(acpAutoPrePayFlag,'0') <>'0' ) " & vbCrLf &
                 "                                   And P.acmYear = PV.acmYear " & vbCrLf &
                 "                                   And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf &
                 "                                   And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo " & vbCrLf

        ' A left join keeps a pay that has no actMain row; its M columns are then Null and the
        ' IsNull fallbacks see only M1.
        strSQL = strSQL & " Left Join actMain M On M.acmYear=P.acmYear And M.acmNo=P.acmNo  " & vbCrLf

        ' acmNo1 values of Null and 0 are treated as equal on both sides. A pay with no sub number
        ' therefore matches an actMain1 row whose acmNo1 is Null or 0.
        strSQL = strSQL & " Left Join actMain1 M1 On  M1.acmYear=P.acmYear and M1.acmNo=P.acmNo And IsNulL(M1.acmNo1,0)=IsNull(P.acmNo1,0)  " & vbCrLf

        ' Appending an empty string turns Nothing into "", so the IndexOf calls below never run on
        ' a null reference. The later "<> Nothing" test still treats "" as absent.
        parWhereTxt = parWhereTxt & ""
        ' The detail join is added only when some text names the PV1 or P1 aliases, which lets
        ' callers filter on detail columns through parWhereTxt. IndexOf > 0 needs the alias after
        ' the first character; for example, " And P1.acpPassFlag='1'" matches at index 5. The
        ' select list built so far names neither alias (P1D is a different alias), so parWhereTxt
        ' decides.
        If parWhereTxt.IndexOf("PV1.") > 0 OrElse parWhereTxt.IndexOf("P1.") > 0 OrElse strSQL.IndexOf("PV1.") > 0 OrElse strSQL.IndexOf("P1.") > 0 Then
            ' This joins on the full visa-line key. A visa line without detail rows survives with
            ' PV1 and P1 Null. A line with several detail rows repeats the pay row, and Distinct
            ' merges the copies because no PV1 or P1 column is selected.
            strSQL = strSQL & "  Left Join (  " & vbCrLf &
                              "              actPayVisa1 PV1 join actPay1 P1 On PV1.acmYear=" & parAcmYear & " And P1.acmYear=" & parAcmYear & vbCrLf &
                              "                          And P1.acmYear=PV1.acmYear and P1.acmNo =IsNull(PV1.acmNoPrv, PV1.acmNo)  " & vbCrLf &
                              "                          And P1.acpPayYear =PV1.acpPayYear and P1.acpPayNo=PV1.acpPayNo and P1.acpPayNo1=PV1.acpPayNo1  " & vbCrLf &
                              "              ) On  " & vbCrLf &
                              "                  PV.acmYear = PV1.acmYear And PV.acmNo = PV1.acmNo And PV.acvNo = PV1.acvNo " & vbCrLf &
                              "              And PV.acmNo1 = PV1.acmNo1 And PV.acvNo1 = PV1.acvNo1 " & vbCrLf &
                              "              And PV.acmNo2 = PV1.acmNo2 And PV.acvNo2 = PV1.acvNo2 " & vbCrLf &
                              "              And PV.acpPayYear = PV1.acpPayYear And PV.acpPayNo = PV1.acpPayNo And PV.acvSubNo = PV1.acvSubNo  " & vbCrLf
        End If

        ' Looks up the department name from the effective work unit. The Where repeats the flag
        ' test without the acpAutoPrePayFlag alternative used in the join. A pay is therefore kept
        ' only through visa lines whose flag, with Null read as '0', equals parAcvPrePayFlag.
        strSQL = strSQL &
                     " Left Join codDepartName WD On WD.dptCode = IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)   " & vbCrLf &
                     "   Where IsNull(PV.acvPrePayFlag,'0')= '" & Replace(parAcvPrePayFlag, "'", "''") & "' And P.acmYear= " & parAcmYear & vbCrLf

        ' Zero means no filter for the four key numbers. parAcmNoPrv is compared with P.acmNo, the
        ' number that visa lines reach through acmNoPrv.
        If parAcmNoPrv <> 0 Then strSQL = strSQL & " And P.acmNo=" & parAcmNoPrv & vbCrLf
        ' Null sub numbers are read as 0 here, but 0 also means "no filter". This argument can
        ' therefore only pick positive sub numbers.
        If parAcmNo1 <> 0 Then strSQL = strSQL & " And IsNull(P.acmNo1,0) =" & parAcmNo1 & vbCrLf
        If parAcpPayYear <> 0 Then strSQL = strSQL & " and P.acpPayYear=" & parAcpPayYear & vbCrLf
        If parAcpPayNo <> 0 Then strSQL = strSQL & " And P.acpPayNo=" & parAcpPayNo & vbCrLf

        ' A Null pay month is read as 0. It fails any positive exact value or lower bound but
        ' passes an upper bound alone. Example: parSMonth 3 with parEMonth 6 keeps months 3
        ' through 6.
        If parAcpPayMonth > 0 Then strSQL = strSQL & " And IsNull(P.acpPayMonth, 0)=" & parAcpPayMonth & vbCrLf
        If parSMonth > 0 Then strSQL = strSQL & " And IsNull(P.acpPayMonth, 0)>=" & parSMonth & vbCrLf
        If parEMonth > 0 Then strSQL = strSQL & " And IsNull(P.acpPayMonth, 0)<=" & parEMonth & vbCrLf

        ' Both Nothing and "" skip this filter. The work unit compared is the actMain1 value when
        ' present, else the actMain value.
        If parWorkDepCode <> Nothing Then strSQL = strSQL & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)='" & Replace(parWorkDepCode, "'", "''") & "'" & vbCrLf
        ' The budget department is resolved in this order: the sub-record's budget unit, its work
        ' unit, the main record's budget unit, then the main record's work unit.
        If parBgtDepCode <> Nothing Then strSQL = strSQL & " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))='" & Replace(parBgtDepCode, "'", "''") & "'" & vbCrLf

        ' This clause ends without a line break, so a parWhereTxt that follows must bring its own
        ' leading space.
        If parAcmKidNum <> Nothing Then strSQL = strSQL & " And IsNull(M1.acmKidNum, M.acmKidNum) ='" & Replace(parAcmKidNum, "'", "''") & "'"

        ' Appended verbatim after the built conditions and not escaped here. It must start with a
        ' connective such as " And " and contain valid quoted SQL.
        If parWhereTxt <> Nothing Then strSQL = strSQL & parWhereTxt

        strSQL = strSQL & " Order By "

        ' Caller text replaces the default sort entirely; an empty string counts as Nothing and
        ' falls back to the default.
        If parOrderTxt <> Nothing Then
            strSQL = strSQL & parOrderTxt
        Else
            ' The default sort is descending on word number, then case number, sub number (Null as
            ' 0) and pay number.
            strSQL = strSQL & " M.acmWordNum Desc, P.acmNo Desc, IsNull(P.acmNo1,0) Desc, P.acpPayNo Desc "
        End If

        Return strSQL
    End Function
    ''' <summary>
    ''' Produces the same statement as GetActPaySql with one extra step: parAcmKidNumNot excludes
    ''' records whose effective kid number appears in its comma-separated list.
    ''' </summary>
    Public Shared Function GetActPaySql2(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmKidNum As String = Nothing, Optional parAcmKidNumNot As String = Nothing, Optional parSMonth As Integer = 0, Optional parEMonth As Integer = 0, Optional parAcvPrePayFlag As String = "1", Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        Dim strSQL As String

        strSQL = " Select Distinct P.acmYear, P.acmNo, IsNull(P.acmNo1,0) As acmNo1, P.acpPayNo, P.acpMoney, P.acpMemo, P.acpSubMemo " & vbCrLf &
                 "       , IsNull((Select Top 1 P1D.acpModifyUser From actPay1 P1D Where P1D.acmYear=P.acmYear And P1D.acmNo=P.acmNo And P1D.acpPayYear =P.acpPayYear And P1D.acpPayNo=P.acpPayNo Order By acpModifyDTime Desc), P.acpModifyUser) As acpModifyUser " & vbCrLf &
                 "       , P.acpPayYear, P.acpMarkDate " &
                 "       , M.acmWordNum, M.acmWordNumSubNo, IsNull(M1.acmMarkDate, M.acmMarkDate) As acmMarkDate " &
                 "       , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo, IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo " & vbCrLf &
                 "       , M.acmBgtKind " & vbCrLf &
                 "       , IsNull(M1.acmMoney, M.acmMoney) as acmMoney " & vbCrLf &
                 "       , IsNull(P.acpMemo, IsNull(M1.acmMemo, M.acmMemo)) as acmMemo " & vbCrLf &
                 "       , IsNull(M1.acmProdKind, M.acmProdKind) As acmProdKind, IsNull(M1.acmProdVisaKind, M.acmProdVisaKind) As acmProdVisaKind " & vbCrLf &
                 "       , IsNull(M1.acmProdLevelKind, M.acmProdLevelKind) As acmProdLevelKind, IsNull(M1.acmProdKind, M.acmProdKind) As acmProdKind " & vbCrLf &
                 "       , WD.dptName As WorkDepName " & vbCrLf &
                 "       , IsNull(M1.acmEmpNo, M.acmEmpNo) As acmEmpNo " & vbCrLf &
                 "           From actPay P " & vbCrLf &
                 "               Join actPayVisa PV On  P.acmYear= " & parAcmYear & " And (IsNull(PV.acvPrePayFlag,'0')= '" & Replace(parAcvPrePayFlag, "'", "''") & "' Or IsNull(acpAutoPrePayFlag,'0') <>'0' ) " & vbCrLf &
                 "                                   And P.acmYear = PV.acmYear " & vbCrLf &
                 "                                   And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf &
                 "                                   And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo " & vbCrLf

        strSQL = strSQL & " Left Join actMain M On M.acmYear=P.acmYear And M.acmNo=P.acmNo  " & vbCrLf

        strSQL = strSQL & " Left Join actMain1 M1 On  M1.acmYear=P.acmYear and M1.acmNo=P.acmNo And IsNulL(M1.acmNo1,0)=IsNull(P.acmNo1,0)  " & vbCrLf

        parWhereTxt = parWhereTxt & ""
        ' The detail join is added by the same alias test as in GetActPaySql, so parWhereTxt can
        ' filter on PV1 or P1 columns here too.
        If parWhereTxt.IndexOf("PV1.") > 0 OrElse parWhereTxt.IndexOf("P1.") > 0 OrElse strSQL.IndexOf("PV1.") > 0 OrElse strSQL.IndexOf("P1.") > 0 Then
            strSQL = strSQL & "  Left Join (  " & vbCrLf &
                              "              actPayVisa1 PV1 join actPay1 P1 On PV1.acmYear=" & parAcmYear & " And P1.acmYear=" & parAcmYear & vbCrLf &
                              "                          And P1.acmYear=PV1.acmYear and P1.acmNo =IsNull(PV1.acmNoPrv, PV1.acmNo)  " & vbCrLf &
                              "                          And P1.acpPayYear =PV1.acpPayYear and P1.acpPayNo=PV1.acpPayNo and P1.acpPayNo1=PV1.acpPayNo1  " & vbCrLf &
                              "              ) On  " & vbCrLf &
                              "                  PV.acmYear = PV1.acmYear And PV.acmNo = PV1.acmNo And PV.acvNo = PV1.acvNo " & vbCrLf &
                              "              And PV.acmNo1 = PV1.acmNo1 And PV.acvNo1 = PV1.acvNo1 " & vbCrLf &
                              "              And PV.acmNo2 = PV1.acmNo2 And PV.acvNo2 = PV1.acvNo2 " & vbCrLf &
                              "              And PV.acpPayYear = PV1.acpPayYear And PV.acpPayNo = PV1.acpPayNo And PV.acvSubNo = PV1.acvSubNo  " & vbCrLf
        End If

        strSQL = strSQL &
                     " Left Join codDepartName WD On WD.dptCode = IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)   " & vbCrLf &
                     "   Where IsNull(PV.acvPrePayFlag,'0')= '" & Replace(parAcvPrePayFlag, "'", "''") & "' And P.acmYear= " & parAcmYear & vbCrLf

        ' Key filters again treat 0 as "any"; month, department and kid number filters below
        ' follow GetActPaySql exactly.
        If parAcmNoPrv <> 0 Then strSQL = strSQL & " And P.acmNo=" & parAcmNoPrv & vbCrLf
        If parAcmNo1 <> 0 Then strSQL = strSQL & " And IsNull(P.acmNo1,0) =" & parAcmNo1 & vbCrLf
        If parAcpPayYear <> 0 Then strSQL = strSQL & " and P.acpPayYear=" & parAcpPayYear & vbCrLf
        If parAcpPayNo <> 0 Then strSQL = strSQL & " And P.acpPayNo=" & parAcpPayNo & vbCrLf

        If parAcpPayMonth > 0 Then strSQL = strSQL & " And IsNull(P.acpPayMonth, 0)=" & parAcpPayMonth & vbCrLf
        If parSMonth > 0 Then strSQL = strSQL & " And IsNull(P.acpPayMonth, 0)>=" & parSMonth & vbCrLf
        If parEMonth > 0 Then strSQL = strSQL & " And IsNull(P.acpPayMonth, 0)<=" & parEMonth & vbCrLf

        If parWorkDepCode <> Nothing Then strSQL = strSQL & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)='" & Replace(parWorkDepCode, "'", "''") & "'" & vbCrLf
        If parBgtDepCode <> Nothing Then strSQL = strSQL & " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))='" & Replace(parBgtDepCode, "'", "''") & "'" & vbCrLf

        ' This equality filter can be combined with the exclusion list below; both read
        ' IsNull(M1.acmKidNum, M.acmKidNum).
        If parAcmKidNum <> Nothing Then strSQL = strSQL & " And IsNull(M1.acmKidNum, M.acmKidNum) ='" & Replace(parAcmKidNum, "'", "''") & "'"
        If parAcmKidNumNot <> Nothing Then
            ' Turns the list into quoted SQL literals. Quotes are doubled first, then each comma
            ' becomes quote-comma-quote, and the whole is wrapped in quotes. Example: A,B'C
            ' becomes 'A','B''C'. Spaces around commas are kept, so "A, B" yields ' B' with a
            ' leading space.
            parAcmKidNumNot = "'" & Replace(parAcmKidNumNot, "'", "''").Replace(",", "','") & "'"
            ' Null kid numbers are read as '' before NOT IN, so records without one stay in the
            ' result; a bare Null would make NOT IN unknown and drop them. The exception is a list
            ' with an empty item: "A," becomes 'A','' and excludes those records.
            strSQL = strSQL & " And   IsNull(IsNull(M1.acmKidNum,M.acmKidNum),'') " &
                     " NOT IN   (" & parAcmKidNumNot & ")"
        End If
        ' The NOT IN clause ends without a separator, so the fragment needs its own leading space.
        If parWhereTxt <> Nothing Then strSQL = strSQL & parWhereTxt

        strSQL = strSQL & " Order By "

        If parOrderTxt <> Nothing Then
            strSQL = strSQL & parOrderTxt
        Else
            ' Same default descending sort as GetActPaySql.
            strSQL = strSQL & " M.acmWordNum Desc, P.acmNo Desc, IsNull(P.acmNo1,0) Desc, P.acpPayNo Desc "
        End If

        Return strSQL
    End Function


    ''' <summary>
    ''' Returns one row per actPayVisa line of year parAcmYear, with its pay header, code-table
    ''' names and computed amounts. The key filters here use -1 as "no filter", so 0 is a real value
    ''' to match. parAcpPayNo1 does not filter rows; it selects which detail batch TotalPayThisTime
    ''' adds up.
    ''' </summary>
    Public Shared Function GetActPayVisaSql(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = -1, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcpPayYear As Integer = -1, Optional ByVal parAcpPayNo As Integer = -1, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvPrePayFlag As String = "1", Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parAcmKindNum As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        ' acvBgtDepCode falls back from the line's own department to acpBgtUnitNo, then
        ' acpMarkUnitNo, and acvBgtDepName looks up that same code. acvBgtYear and acvBgtMonth
        ' take the most specific value from actVisa2, actVisa1 and actVisa for the line's visa,
        ' falling back to the actMain year or month.
        Dim strSQL As String

        ' VisaMoneyLeft is acvMoney minus the sum of acvMoney plus acvAdjustMoney over the
        ' actPayVisa1 rows sharing the line's full key; no rows counts as 0. Example: 1000 with
        ' rows (300, -20) and (200, 0) gives 1000 - 480 = 520. TotalPayThisTime is the same sum
        ' limited to batch parAcpPayNo1 and stays Null when that batch has no rows. The inner join
        ' to actPay drops lines without a pay header.
        strSQL = " Select PV.acmYear, PV.acmNo, PV.acpPayYear, PV.acpPayNo, PV.acvNo, PV.acmNo1 " &
                 "       , PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acvSubNo, PV.acvPlanCode " &
                 "       , PV.acvOutlayYear, PV.acvOutlayCode, PV.acvBgtSourceCode, PV.acvAccKind " & vbCrLf &
                 "       , PV.acvBizCode, PV.acvPrePayFlag, PV.acvVisaMoney, PV.acvMoney " & vbCrLf &
                 "       , PV.acvDateMemo, PV.acvMemo, PV.acvFinalKind, PV.acvFinalDate " & vbCrLf &
                 "       , PV.acvAdjustMoney, PV.acvTranID, PV.acvTranBNo, PV.acvTranDTime " & vbCrLf &
                 "       , PV.acvTranUser, PV.acvExchNo, PV.acvPassMoney, PV.acvPassAdjustMoney " & vbCrLf &
                 "       , PV.inspect, PV.acmNoPrv " & vbCrLf &
                 "       , K.accKindName, BO.orgName, PN.plnPlanName As PlanName, O.oulOutlayName As OulName, BZ.bizName  " & vbCrLf &
                 "       , IsNull(PV.acvBgtDepCode,IsNull(acpBgtUnitNo, acpMarkUnitNo)) As acvBgtDepCode " & vbCrLf &
                 "       , (Select dptName From codDepartName Where dptCode=IsNull(PV.acvBgtDepCode, IsNull(acpBgtUnitNo, acpMarkUnitNo)) ) As acvBgtDepName " & vbCrLf &
                 "       , ( Select Top 1 IsNull(IsNull(IsNull(V2.acvBgtYear, V1.acvBgtYear), V.acvBgtYear), M.acmYear) As acvBgtYear  " & vbCrLf &
                 "                From  actVisa V Left Join actVisa1 V1 On V.acmYear=V1.acmYear  And V.acmNo=V1.acmNo And V.acvNo=V1.acvNo " & vbCrLf &
                 "                                   Left Join actVisa2 V2 On V2.acmYear=IsNull(V1.acmYear, V.acmYear) And V2.acmNo=IsNull(V1.acmNo, V.acmNo) And V2.acvNo=IsNull(V1.acvNo, V.acvNo) " & vbCrLf &
                 "                                                           And V2.acmNo1=IsNull(V1.acmNo1, 0) And V2.acvNo1=IsNull(V1.acvNo1,0)" & vbCrLf &
                 "                           Left Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo " & vbCrLf &
                 "                   Where V.acmYear=PV.acmYear And V.acmNo=PV.acmNo And V.acvNo=PV.acvNo " & vbCrLf &
                 "                       ) As acvBgtYear " & vbCrLf &
                 "       , ( Select Top 1 IsNull(IsNull(IsNull(V2.acvBgtMonth, V1.acvBgtMonth), V.acvBgtMonth), M.acmMonth) As acvBgtMonth  " & vbCrLf &
                 "                From  actVisa V Left Join actVisa1 V1 On V.acmYear=V1.acmYear  And V.acmNo=V1.acmNo And V.acvNo=V1.acvNo " & vbCrLf &
                 "                                   Left Join actVisa2 V2 On V2.acmYear=IsNull(V1.acmYear, V.acmYear) And V2.acmNo=IsNull(V1.acmNo, V.acmNo) And V2.acvNo=IsNull(V1.acvNo, V.acvNo) " & vbCrLf &
                 "                                                           And V2.acmNo1=IsNull(V1.acmNo1, 0) And V2.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf &
                 "                           Left Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo " & vbCrLf &
                 "                       Where V.acmYear=PV.acmYear And V.acmNo=PV.acmNo And V.acvNo=PV.acvNo " & vbCrLf &
                 "                       ) As acvBgtMonth " & vbCrLf &
                 "       , PV.acvMoney - IsNull((Select sum( IsNull(acvMoney,0) + IsNull(acvadjustMoney,0) ) From actPayVisa1 PV1D " & vbCrLf &
                 "                                   Where PV1D.acmYear=PV.acmYear And PV1D.acmNo=PV.acmNo And PV1D.acvNo=PV.acvNo " & vbCrLf &
                 "                                      And PV1D.acmNo1=PV.acmNo1 And PV1D.acvNo1=PV.acvNo1    " & vbCrLf &
                 "                                      And PV1D.acmNo2=PV.acmNo2 And PV1D.acvNo2=PV.acvNo2    " & vbCrLf &
                 "                                      And PV1D.acpPayYear=PV.acpPayYear And PV1D.acpPayNo=PV.acpPayNo  And PV1D.acvSubNo=PV.acvSubNo),0)  " & vbCrLf &
                 "               As VisaMoneyLeft " & vbCrLf &
                 "       , ( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actPayVisa1 PV1D Where PV1D.acmYear=PV.acmYear And PV1D.acmNo=PV.acmNo And PV1D.acvNo=PV.acvNo " &
                 "                                   And PV1D.acmNo1=PV.acmNo1 And PV1D.acvNo1=PV.acvNo1  " & vbCrLf &
                 "                                   And PV1D.acmNo2=PV.acmNo2 And PV1D.acvNo2=PV.acvNo2 " & vbCrLf &
                 "                                   And PV1D.acpPayYear=PV.acpPayYear And PV1D.acpPayNo=PV.acpPayNo  " & vbCrLf &
                 "                                   And PV1D.acvSubNo =PV.acvSubNo And PV1D.acpPayNo1=" & parAcpPayNo1 & vbCrLf &
                 "                   ) As TotalPayThisTime " & vbCrLf &
                 "       , ( " & vbCrLf &
                 "           Select BD.dptName As BgtDepName From actMain M " & vbCrLf &
                 "                                   Left Join actMain1 M1 On M.acmYear=M1.acmYear And M.acmNo=M1.acmNo " & vbCrLf &
                 "                                   Left Join codDepartName BD On BD.dptCode = IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M1.acmBgtUnitNo,M.acmWorkUnitNo)) " & vbCrLf &
                 "                       Where IsNull(M1.acmYear, M.acmYear)=PV.acmYear And PV.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf &
                 "                                   And PV.acmNo1=IsNull(M1.acmNo1,0)  " & vbCrLf &
                 "           )  As BgtDepName " & vbCrLf &
                 "       , ( " & vbCrLf &
                 "           Select IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M1.acmBgtUnitNo,M.acmWorkUnitNo)) As acmBgtUnitNo From actMain M " & vbCrLf &
                 "                                   Left Join actMain1 M1 On M.acmYear=M1.acmYear And M.acmNo=M1.acmNo " & vbCrLf &
                 "                       Where IsNull(M1.acmYear, M.acmYear)=PV.acmYear And PV.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf &
                 "                                   And PV.acmNo1=IsNull(M1.acmNo1,0)  " & vbCrLf &
                 "           )  As acmBgtUnitNo " & vbCrLf &
                 "           From actPayVisa PV " & vbCrLf &
                 "               Join actPay P On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear = PV.acpPayYear And P.acpPayNo=PV.acpPayNo " & vbCrLf

        ' Code-name lookups are left joins, so an unknown code gives a Null name instead of
        ' dropping the line. Null codes are read as '' before matching.
        strSQL = strSQL & " Left Join codAccKindName K On   IsNull(PV.acvAccKind, '') = K.accKind    " & vbCrLf

        strSQL = strSQL & " Left Join codBgtOrigin BO On   IsNull(PV.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf
        ' Plan names are versioned: the code must match within the version given by the line's
        ' acvOutlayYear.
        strSQL = strSQL & " Left Join codPlanCode PN On   IsNull( PV.acvPlanCode,'') = PN.plnPlanCode   And IsNull(PV.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf
        ' This lookup compares the raw columns with no IsNull, so a Null outlay code or year finds
        ' no name.
        strSQL = strSQL & " Left Join codOutlayCode O On  PV.acvOutlayCode = O.oulOutlayCode   And PV.acvOutlayYear = O.codCodeVer   " & vbCrLf
        ' Business names use the same acvOutlayYear version key as plan names.
        strSQL = strSQL & " Left Join codBizName BZ On  IsNull(PV.acvBizCode,'' ) = BZ.BizCode  And IsNull(PV.acvOutlayYear, '') = BZ.codCodeVer    " & vbCrLf

        strSQL = strSQL &
            "   Where  PV.acmYear= " & parAcmYear & vbCrLf

        ' Here -1 skips the filter. The number is matched through IsNull(PV.acmNoPrv, PV.acmNo),
        ' the same link used for the actPay join. Passing 0 adds "=0".
        If parAcmNoPrv > -1 Then strSQL = strSQL & " And IsNull(PV.acmNoPrv, PV.acmNo)=" & parAcmNoPrv & vbCrLf
        ' A Null sub number counts as 0, so passing 0 selects the lines of the main record.
        If parAcmNo1 > -1 Then strSQL = strSQL & " And IsNull(PV.acmNo1,0) =" & parAcmNo1 & vbCrLf
        If parAcpPayYear > -1 Then strSQL = strSQL & " And PV.acpPayYear=" & parAcpPayYear & vbCrLf
        If parAcpPayNo > -1 Then strSQL = strSQL & " And PV.acpPayNo=" & parAcpPayNo & vbCrLf

        ' The last filter line ends with a line break, so the fragment only needs to begin with
        ' "And".
        If parWhereTxt <> Nothing Then strSQL = strSQL & parWhereTxt

        strSQL = strSQL & " Order By "

        If parOrderTxt <> Nothing Then
            strSQL = strSQL & parOrderTxt
        Else
            ' Sorts by the first select column, acmYear; within one year the row order is not
            ' defined.
            strSQL = strSQL & " 1 "
        End If
        Return strSQL

    End Function

    ''' <summary>
    ''' Forwards every argument to GetActPayVisaSql and passes only the resulting text to
    ''' GetDbTable, with no caller connection or transaction.
    ''' </summary>
    Public Shared Function GetActPayVisaDT(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = -1, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcpPayYear As Integer = -1, Optional ByVal parAcpPayNo As Integer = -1, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvPrePayFlag As String = "1", Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parAcmKindNum As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim strSQL As String = GetActPayVisaSql(parAcmYear, parAcmNoPrv, parAcmNo1, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcvPrePayFlag, parAcpPayMonth, parWorkDepCode, parBgtDepCode, parAcmKindNum, parAcmWordNum, parWhereTxt, parOrderTxt)
        Return MsDbFun.GetDbTable(strSQL)
    End Function

    ''' <summary>
    ''' Builds the text with GetActPay1Sql and forwards the caller's connection and transaction to
    ''' GetDbTable.
    ''' </summary>
    Public Shared Function GetActPay1DT(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmKidNum As String = Nothing, Optional parSMonth As Integer = 0, Optional parEMonth As Integer = 0, Optional parAcvPrePayFlag As String = "1", Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional parSqlCm As SqlCommand = Nothing, Optional parSqlTrans As SqlTransaction = Nothing, Optional parSqlCn As SqlConnection = Nothing) As DataTable
        Return MsDbFun.GetDbTable(GetActPay1Sql(parAcmYear, parAcmNoPrv, parAcmNo1, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcpPayMonth, parWorkDepCode, parBgtDepCode, parAcmWordNum, parAcmKidNum, parSMonth, parEMonth, parAcvPrePayFlag, parWhereTxt, parOrderTxt), Nothing, parSqlCn, parSqlTrans)
    End Function
    ''' <summary>
    ''' Returns the distinct actPay1 detail rows, with all their columns, for year parAcmYear. The
    ''' pay and main tables are joined so the kid number filter and caller fragments can refer to
    ''' them. Positive values filter and 0 means any.
    ''' </summary>
    Public Shared Function GetActPay1Sql(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmKidNum As String = Nothing, Optional parSMonth As Integer = 0, Optional parEMonth As Integer = 0, Optional parAcvPrePayFlag As String = "1", Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' actMain joins only when the pay has no sub number (Null or 0), and actMain1 joins on the
        ' matching sub number. IsNull(M1.acmKidNum, M.acmKidNum) therefore reads whichever record
        ' applies. All joins are left joins, so detail rows without a header are kept.
        Dim strSQL As String = " Select Distinct P1.* " & vbCrLf &
                               "           From actPay1 P1 " & vbCrLf &
                               "       Left Join actPay P On P1.acmYear =P.acmYear And P1.acmNo=P.acmNo And P1.acpPayYear=P.acpPayYear And P1.acpPayNo=P.acpPayNo" & vbCrLf &
                               "       Left Join actMain M On M.acmYear=P.acmYear And M.acmNo=P.acmNo And IsNull(P.acmNo1,0)=0 " & vbCrLf &
                               "       Left Join actMain1 M1 On  M1.acmYear=P.acmYear and M1.acmNo=P.acmNo And IsNulL(M1.acmNo1,0)=IsNull(P.acmNo1,0)  " & vbCrLf &
                               "       Where  P1.acmYear= " & parAcmYear & vbCrLf

        ' Matched directly on the detail row's acmNo, not through acmNoPrv.
        If parAcmNoPrv > 0 Then strSQL = strSQL & " And P1.acmNo=" & parAcmNoPrv & vbCrLf
        If parAcpPayYear > 0 Then strSQL = strSQL & " and P1.acpPayYear=" & parAcpPayYear & vbCrLf
        If parAcpPayNo > 0 Then strSQL = strSQL & " And P1.acpPayNo=" & parAcpPayNo & vbCrLf
        ' A positive parAcpPayNo1 narrows the result to one detail batch.
        If parAcpPayNo1 > 0 Then strSQL = strSQL & " And P1.acpPayNo1=" & parAcpPayNo1 & vbCrLf

        ' Month bounds compare the detail row's own acpPayMonth, with Null read as 0.
        If parAcpPayMonth > 0 Then strSQL = strSQL & " And IsNull(P1.acpPayMonth, 0)=" & parAcpPayMonth & vbCrLf
        If parSMonth > 0 Then strSQL = strSQL & " And IsNull(P1.acpPayMonth, 0)>=" & parSMonth & vbCrLf
        If parEMonth > 0 Then strSQL = strSQL & " And IsNull(P1.acpPayMonth, 0)<=" & parEMonth & vbCrLf

        ' This clause ends without a line break, so a parWhereTxt that follows needs a leading
        ' space.
        If parAcmKidNum <> Nothing Then strSQL = strSQL & " And IsNull(M1.acmKidNum, M.acmKidNum) ='" & Replace(parAcmKidNum, "'", "''") & "'"

        If parWhereTxt <> Nothing Then strSQL = strSQL & parWhereTxt

        strSQL = strSQL & " Order By "

        If parOrderTxt <> Nothing Then
            strSQL = strSQL & parOrderTxt
        Else
            ' The default sort is ascending by batch number, e.g. 1, 2, 3.
            strSQL = strSQL & "  P1.acpPayNo1 "
        End If

        Return strSQL
    End Function

    ''' <summary>
    ''' Returns actPayVisa1 detail lines of year parAcmYear with their actPay1 batch, pass status
    ''' and code names. parAcmNoPrv and parAcpPayNo filter when positive. parAcmNo1 and parAcpPayNo1
    ''' filter when not -1, so 0 is a matchable sub or batch number.
    ''' </summary>
    Public Shared Function GetActPayVisa1Sql(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = -1, Optional ByVal parAcvPrePayFlag As String = "1", Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        ' The lines starting with "--" are SQL comments inside the text. Each must keep its
        ' trailing vbCrLf, or the columns that follow would be commented out as well.
        Dim strSQL As String

        ' For acmYear up to 104 the exchange numbers come from acvExchNo and acvExchNo1, and for
        ' later years from acvWExchNo and acvWExchNo1. Both come back under the older names, as ''
        ' when Null. EditFlag is '1' only when the year's transfer batch number and exchange
        ' number are both non-empty. Example: a year 105 line with acvWExchNo Null gets '0'.
        ' acpProdVisaKind reads the actMain1 row with the line's sub number, falling back to
        ' actMain's value when that is Null.
        strSQL = " Select        PV1.acmYear, PV1.acmNo, PV1.acpPayYear, PV1.acpPayNo, PV1.acvNo  " & vbCrLf &
                  "           , PV1.acmNo1, PV1.acvNo1, PV1.acmNo2, PV1.acvNo2, PV1.acvSubNo   " & vbCrLf &
                  "           , PV1.acpPayNo1, PV1.acvSubNo1, PV1.acvPlanCode, PV1.acvOutlayYear   " & vbCrLf &
                  "           , PV1.acvOutlayCode, PV1.acvBgtSourceCode, PV1.acvAccKind, PV1.acvBizCode  " & vbCrLf &
                  "           , PV1.acvPrePayFlag, PV1.acvVisaMoney, PV1.acvMoney, PV1.acvMemo  " & vbCrLf &
                  "           , PV1.acvFinalKind, PV1.acvFinalDate, PV1.acvAdjustMoney, PV1.acvRePayNo  " & vbCrLf &
                  "           , PV1.acvTranID, PV1.acvTranBNo, PV1.acvTranDTime, PV1.acvTranUser  " & vbCrLf &
                  "           --20160118 [mdf]:因配合105年CGBA上線GBC系統之調整,傳票號碼原為 actPayVisa1 資料表 acvExchNo 改取 acvWExchNo 欄位 " & vbCrLf &
                  "           -- 20160125 [mdf]:承上,改為 acmYear 104年度 以前 取acvExchNo ,其餘取 acvWExchNo 欄位 " & vbCrLf &
                  "           --, PV1.acvExchNo, PV1.acvTranID1, PV1.acvExchNo1, PV1.acvPassMoney   " & vbCrLf &
                  "           --, PV1.acvWExchNo as acvExchNo , PV1.acvTranID1, PV1.acvExchNo1, PV1.acvPassMoney   " & vbCrLf &
                  "           , ISNULL(CASE WHEN PV1.acmYear<=104 THEN PV1.acvExchNo ELSE PV1.acvWExchNo END,'') as acvExchNo , PV1.acvTranID1, ISNULL(CASE WHEN PV1.acmYear<=104 THEN PV1.acvExchNo1 ELSE PV1.acvWExchNo1 END,'') as acvExchNo1, PV1.acvPassMoney   " & vbCrLf &
                  "           , PV1.acvPassAdjustMoney, PV1.inspect, PV1.acmNoPrv     " & vbCrLf &
                  "           , PV1.acvBgtDepCode, (Select dptName From codDepartName Where dptCode=PV1.acvBgtDepCode ) As acvBgtDepName " & vbCrLf &
                  "           , P1.acpPassUser, P1.acpPassMoney, P1.acpPassDate, P1.acpPassFlag, P1.acpPassMemo, P1.acpPassBat  " & _
                  "           , PN.plnPlanName As PlanName, O.oulOutlayName As OulName  " & vbCrLf &
                  "           , K.accKindName, BO.orgName, BZ.bizName " & vbCrLf &
                  "          --20160118 [mdf]:因配合105年CGBA上線GBC系統之調整,傳票號碼原為 actPayVisa1 資料表 acvExchNo欄位 改取 acvWExchNo 欄位,acvTranBNo 改取 acvWTranBNo 欄位 " & vbCrLf &
                  "          -- 20160125 [mdf]:承上,改為 acmYear 104年度 以前 取acvExchNo ,其餘取 acvWExchNo 欄位 " & vbCrLf &
                  "          --, ( Case When IsNull(PV1.acvTranBNo,'')='' Or IsNull(PV1.acvExchNo,'')='' Then '0' Else '1' End ) As EditFlag  " & vbCrLf &
                  "          --, ( Case When IsNull(PV1.acvWTranBNo,'')='' Or IsNull(PV1.acvWExchNo,'')='' Then '0' Else '1' End ) As EditFlag  " & vbCrLf &
                  "           , ( Case When IsNull(CASE WHEN PV1.acmYear<=104 THEN PV1.acvTranBNo ELSE PV1.acvWTranBNo END,'')='' Or IsNull( CASE WHEN PV1.acmYear<=104 THEN PV1.acvExchNo ELSE PV1.acvWExchNo END,'')='' Then '0' Else '1' End ) As EditFlag    " & vbCrLf &
                  "           , P1.acpMarkDate, P1.acpMoney, P1.acpGroupNo, P1.acpMemo, P1.acpPassFlag, P1.acpPassDate   " & vbCrLf &
                  "           , (Select top 1 IsNull(MD1.acmProdVisaKind, MD.acmProdVisaKind) From actMain MD left join actMain1 MD1 On MD.acmYear=PV1.acmYear And MD.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) And MD.acmYear=MD1.acmYear and MD.acmNo=MD1.acmNo Where MD1.acmNo1=PV1.acmNo1) As acpProdVisaKind " & vbCrLf &
                  "           , ( Select IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0) From actPayVisa PVD Where PVD.acmYear=PV1.acmYear And PVD.acmNo=PV1.acmNo And PVD.acvNo =PV1.acvNo " & vbCrLf &
                  "                                   And PVD.acmNo1=PV1.acmNo1 And PVD.acvNo1 =PV1.acvNo1 " & vbCrLf &
                  "                                   And PVD.acmNo2=PV1.acmNo2 And PVD.acvNo2 =PV1.acvNo2 " & vbCrLf &
                  "                                   And PVD.acpPayYear=PV1.acpPayYear And PVD.acpPayNo=PV1.acpPayNo  " & vbCrLf &
                  "                                   And PVD.acvSubNo =PV1.acvSubNo )    " & vbCrLf &
                  "          - ( Select IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0) From actPayVisa PVD Where PVD.acmYear=PV1.acmYear And PVD.acmNo=PV1.acmNo And PVD.acvNo =PV1.acvNo " & vbCrLf &
                  "                                   And PVD.acmNo1=PV1.acmNo1 And PVD.acvNo1 =PV1.acvNo1 " & vbCrLf &
                  "                                   And PVD.acmNo2=PV1.acmNo2 And PVD.acvNo2 =PV1.acvNo2 " & vbCrLf &
                  "                                   And PVD.acpPayYear=PV1.acpPayYear And PVD.acpPayNo=PV1.acpPayNo  " & vbCrLf &
                  "                                   And PVD.acvSubNo =PV1.acvSubNo ) As VisaMoneyLeft " & vbCrLf &
                  "   From actPayVisa1 PV1  " & vbCrLf &
                  "           Join actPay1 P1 On P1.acmYear=PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) And P1.acpPayYear =PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo And P1.acpPayNo1=PV1.acpPayNo1 " & vbCrLf

        ' Code-name lookups are left joins keyed on the detail line's own codes, so unknown codes
        ' give Null names.
        strSQL = strSQL & " Left Join codAccKindName K On IsNull(PV1.acvAccKind, '') = K.accKind    " & vbCrLf

        strSQL = strSQL & " Left Join codBgtOrigin BO On IsNull(PV1.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf
        strSQL = strSQL & " Left Join codPlanCode PN On IsNull( PV1.acvPlanCode,'') = PN.plnPlanCode   And IsNull(PV1.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf
        ' Compares raw outlay code and year, so Null values find no name.
        strSQL = strSQL & " Left Join codOutlayCode O On PV1.acvOutlayCode = O.oulOutlayCode   And PV1.acvOutlayYear = O.codCodeVer   " & vbCrLf
        strSQL = strSQL & " Left Join codBizName BZ On IsNull(PV1.acvBizCode,'') = BZ.BizCode  And IsNull(PV1.acvOutlayYear, '') = BZ.codCodeVer    " & vbCrLf

        strSQL = strSQL &
            "   Where  PV1.acmYear= " & parAcmYear & vbCrLf

        ' A positive value matches the line's acmNoPrv when set, else its acmNo.
        If parAcmNoPrv > 0 Then strSQL = strSQL & " And IsNull(PV1.acmNoPrv, PV1.acmNo)=" & parAcmNoPrv & vbCrLf
        ' -1 skips this filter; 0 selects lines whose sub number is Null or 0.
        If parAcmNo1 > -1 Then strSQL = strSQL & " And IsNull(PV1.acmNo1,0) =" & parAcmNo1 & vbCrLf
        If parAcpPayNo > 0 Then strSQL = strSQL & " And PV1.acpPayNo=" & parAcpPayNo & vbCrLf
        ' -1 skips this filter; any other value, including 0, selects that batch.
        If parAcpPayNo1 > -1 Then strSQL = strSQL & " And PV1.acpPayNo1=" & parAcpPayNo1 & vbCrLf

        If parWhereTxt <> Nothing Then strSQL = strSQL & parWhereTxt

        strSQL = strSQL & " Order By "

        If parOrderTxt <> Nothing Then
            strSQL = strSQL & parOrderTxt
        Else
            ' Sorts by the first select column, acmYear.
            strSQL = strSQL & " 1 "
        End If
        Return strSQL

    End Function
    ''' <summary>
    ''' Its parAcpPayNo1 default is 0 rather than the builder's -1, so through this wrapper only
    ''' batch 0 is returned unless another batch is given.
    ''' </summary>
    Public Shared Function GetActPayVisa1DT(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvPrePayFlag As String = "1", Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim strSQL As String = GetActPayVisa1Sql(parAcmYear, parAcmNoPrv, parAcmNo1, parAcpPayNo, parAcpPayNo1, parAcvPrePayFlag, parAcpPayMonth, parWorkDepCode, parAcmWordNum, parWhereTxt, parOrderTxt)
        Return MsDbFun.GetDbTable(strSQL)
    End Function
    ''' <summary>
    ''' Lists actPayVisa1GBA lines for one year and one pay number, with plan, outlay, account kind
    ''' and budget origin names. Both parAcmYear and paracmNoPrv are required; the pay number is
    ''' matched through IsNull(acmNoPrv, acmNo).
    ''' </summary>
    Public Shared Function GetActPayVisa1GBASql(ByVal parAcmYear As Integer, ByVal paracmNoPrv As Integer, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        Dim strSQL As String

        strSQL = " Select PVG1.acmYear, PVG1.acmNo, PVG1.acpPayYear, PVG1.acpPayNo " & vbCrLf &
                 "           , PVG1.acvNo, PVG1.acmNo1, PVG1.acvNo1, PVG1.acmNo2, PVG1.acvNo2 " & vbCrLf &
                 "           , PVG1.acvSubNo, PVG1.acpPayNo1, PVG1.acvSubNo1, PVG1.acvPlanCode " & vbCrLf &
                 "           , PVG1.acvOutlayYear, PVG1.acvOutlayCode, PVG1.acvBgtSourceCode " & vbCrLf &
                 "           , PVG1.acvAccKind, PVG1.acvPrePayFlag, PVG1.acmNoPrv " & vbCrLf &
                 "           , PN.plnPlanName As PlanName, O.oulOutlayName As OulName  " & vbCrLf &
                 "          , K.accKindName, BO.orgName" &
                 "        FROM             actPayVisa1GBA PVG1 " & vbCrLf

        ' These lookups are left joins as in the other builders, so lines with unknown codes are
        ' kept with Null names.
        strSQL = strSQL & " Left Join codAccKindName K On IsNull(PVG1.acvAccKind, '') = K.accKind    " & vbCrLf

        strSQL = strSQL & " Left Join codBgtOrigin BO On IsNull(PVG1.acvBgtSourceCode, '') = BO.orgCode  " & vbCrLf
        strSQL = strSQL & " Left Join codPlanCode PN On IsNull( PVG1.acvPlanCode,'') = PN.plnPlanCode   And IsNull(PVG1.acvOutlayYear,'') = PN.codCodeVer   " & vbCrLf
        strSQL = strSQL & " Left Join codOutlayCode O On PVG1.acvOutlayCode = O.oulOutlayCode   And PVG1.acvOutlayYear = O.codCodeVer   " & vbCrLf
        ' "1=1" lets every later condition, including parWhereTxt, begin uniformly with " And ".
        strSQL = strSQL & " Where 1=1 And PVG1.acmYear=" & parAcmYear &
                    " And IsNull(PVG1.acmNoPrv, PVG1.acmNo)=" & paracmNoPrv & vbCrLf


        If parWhereTxt <> Nothing Then strSQL = strSQL & parWhereTxt
        strSQL = strSQL & " Order By "

        If parOrderTxt <> Nothing Then
            strSQL = strSQL & parOrderTxt
        Else
            ' The default sort groups lines by effective pay number, then by their own acmNo.
            strSQL = strSQL & " IsNull( PVG1.acmNoPrv, PVG1.acmNo),  PVG1.acmNo "
        End If
        Return strSQL

    End Function
    ''' <summary>
    ''' Forwards every argument to GetActPayVisa1GBASql and passes only the text to GetDbTable.
    ''' </summary>
    Public Shared Function GetActPayVisa1GBADT(ByVal parAcmYear As Integer, ByVal paracmNoPrv As Integer, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim strSQL As String = GetActPayVisa1GBASql(parAcmYear, paracmNoPrv, parAcmNo1, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcmNo, parWhereTxt, parOrderTxt)
        Return MsDbFun.GetDbTable(strSQL)
    End Function

    ''' <summary>
    ''' Lists the acpPayNo1 batch numbers of one pay, highest first, so row 0 holds the largest
    ''' existing batch. acmNo and acpPayYear arrive as strings and are compared as quoted literals
    ''' with quotes doubled.
    ''' </summary>
    Public Shared Function GetAllPayNo1ValDT(ByVal parAcmYear As Integer, ByVal parAcmNo As String, ByVal parAcpPayYear As String, ByVal parAcpPayNo As Integer, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable

        Dim strSQL As String

        ' A Null acpPayKind counts as '0', so rows of kind Null or '0' are listed and all other
        ' kinds are skipped.
        strSQL = " Select acpPayNo1 From actPay1 P1 " & vbCrLf &
                 " Where P1.acmYear =  " & parAcmYear & vbCrLf &
                 "   And P1.acmNo= '" & Replace(parAcmNo, "'", "''") & "'" & vbCrLf &
                 "   And P1.acpPayYear= '" & Replace(parAcpPayYear, "'", "''") & "'" & vbCrLf &
                 "   And P1.acpPayNo= " & parAcpPayNo & vbCrLf &
                 "   And IsNull(P1.acpPayKind,'0')='0' " & vbCrLf
        ' A positive parAcpPayNo1 reduces the result to that batch, giving an empty table when the
        ' batch does not exist.
        If parAcpPayNo1 > 0 Then strSQL = strSQL & " And P1.acpPayNo1=" & parAcpPayNo1
        strSQL = strSQL & " Order By acpPayNo1 Desc "

        ' Runs the text on the caller's connection and transaction when given.
        Return MsDbFun.GetDbTable(strSQL, Nothing, parCn, parTrans)
    End Function
End Class
