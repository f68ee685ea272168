' Inserts one row into the actMain table from a long list of mostly optional values, through the
' single shared function InsertActMainData of the BaseAct partial class. The function builds a
' fixed parameterised INSERT and binds the values. Blank strings, zero amounts and zero counts
' become SQL NULL for most columns, and the approval and unit-approval columns are derived from
' their flags. A flag returned by BaseFun.ChecMSDbCon decides who finishes the work: when True,
' this function commits or rolls back parTrans and disposes the command and connection itself;
' when False, the caller's transaction is left open and errors are rethrown. The result is "Y" on
' success and "N" on a handled failure.
Imports MyDBTools.BaseDb
Imports MyDBTools.BaseDb.TableBase

Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports ToolsFun

Partial Public Class BaseAct

    ''' <summary>
    ''' Only the first six values are required; each optional default is what the binding code below
    ''' reads as "no value": Nothing for text, 0 for most numbers, and -1 for the unit approval
    ''' amount. parSqlCm is used directly for the statement, so it must be a usable command.
    ''' parAcmCreateDTime, parAcmModifyDTime, parAcmModifyUser and parAcmPassDTime are accepted but
    ''' not read anywhere in the body.
    ''' </summary>
    Public Shared Function InsertActMainData(parAcmYear As Integer, parAcmNo As Integer, parAcmKidNum As String _
                                    , parAcmMonth As Integer, parAcmDay As Integer, parAcmDate As String _
                                    , Optional parAcmBgtKind As String = Nothing, Optional parAcmBgtYear As Integer = 0, Optional parAcmBgtMonth As Integer = 0 _
                                    , Optional parAcmBgtAcmNo As Integer = 0, Optional parAcmBgtUnitNo As String = Nothing, Optional parAcmBgtUnitSubNo As String = Nothing _
                                    , Optional parAcmWord As String = Nothing, Optional parAcmWordNum As String = Nothing, Optional parAcmWordNumSubNo As Integer = 0 _
                                    , Optional parAcmSourWordNum As String = Nothing, Optional parAcmTopWordNum As String = Nothing, Optional parAcmMarkDate As String = Nothing _
                                    , Optional parAcmTeaCode As String = Nothing, Optional parAcmMarkUnitNo As String = Nothing, Optional parAcmMarkUnitSubNo As String = Nothing _
                                    , Optional parAcmMarkUserNo As String = Nothing, Optional parAcmWorkUnitNo As String = Nothing, Optional parAcmWorkUnitSubNo As String = Nothing _
                                    , Optional parAcmWorkUserNo As String = Nothing, Optional parAcmWorkRankNo As String = Nothing, Optional parAcmWorkLevelNo As String = Nothing _
                                    , Optional parAcmWorkLevelName As String = Nothing, Optional parAcmWorkRankKind As String = Nothing, Optional parAcmWorkLevelKind As String = Nothing _
                                    , Optional parAcmWorkMapNo As String = Nothing, Optional parAcmMoney As Double = 0, Optional parAcmMemo As String = Nothing _
                                    , Optional parAcmSubMemo As String = Nothing, Optional parAcmBillCnt As Integer = 0, Optional parAcmRepayKind As String = Nothing _
                                    , Optional parAcmDtlMoney As Double = 0, Optional parAcmProdLevelKind As String = Nothing, Optional parAcmProdVisaKind As String = Nothing _
                                    , Optional parAcmProdKind As String = Nothing, Optional parAcmPayName As String = Nothing, Optional parAcmPayReMoney As Double = 0 _
                                    , Optional parAcmPayReMemo As String = Nothing, Optional parAcmCreateDTime As String = Nothing, Optional parAcmCreateUser As String = Nothing _
                                    , Optional parAcmModifyDTime As String = Nothing, Optional parAcmModifyUser As String = Nothing, Optional parAcmPassFlag As String = Nothing _
                                    , Optional parAcmPassDate As String = Nothing, Optional parAcmPassDTime As String = Nothing, Optional parAcmPassUser As String = Nothing _
                                    , Optional parAcmFinalKind As String = Nothing, Optional parAcmFinalDate As String = Nothing, Optional parAcmSubsidyCode As String = Nothing _
                                    , Optional parAcmPassMoney As Double = 0, Optional parAcmPassMemo As String = Nothing _
                                    , Optional parAcmEmpNo As String = Nothing _
                                    , Optional parAcmUnitPassFlag As String = Nothing, Optional parAcmUnitPassMemo As String = Nothing, Optional parAcmUnitPassDate As String = Nothing _
                                    , Optional parAcmUnitPassUser As String = Nothing, Optional parAcmUnitPassMoney As Double = -1 _
                                    , Optional parSqlCm As SqlCommand = Nothing, Optional parTrans As SqlTransaction = Nothing, Optional parCn As SqlConnection = Nothing _
                                    , Optional parAcmEtcPayMent As String = Nothing, Optional parAcmAutoPrePayFlag As String = Nothing _
                                    , Optional parAcmReadyFlag As String = Nothing, Optional parAcmProdDepCode As String = Nothing, Optional parAcmVisaKindCode As String = Nothing _
                                    , Optional parAcmProdMethodCode As String = Nothing, Optional parAcmUserModifyDTime As String = Nothing _
                                    , Optional parAcmAutoBidFlag As String = Nothing, Optional parAcmPayHour As Integer = 0, Optional parAcmReturnDate As String = Nothing _
                                    , Optional parAcmBaseItemsKindCode As String = Nothing, Optional parAcmPrePayDate As String = Nothing _
                                    , Optional parAcmRequireDepCode As String = Nothing, Optional parAcmRequireUserName As String = Nothing _
                                    , Optional parAcmCateGrpFlag As String = Nothing, Optional parAcmRequireDate As String = Nothing _
                                    , Optional parAcmSelfProdFlag As String = Nothing, Optional parAcmReserveFlag As String = Nothing _
                                    , Optional parAcmReserveWordNum As String = Nothing, Optional parAcmActKind As String = Nothing, Optional parAcmPayeeNo As String = Nothing _
                                    , Optional parAcmExt As String = Nothing, Optional parAcmFimPK As String = Nothing, Optional parAcmFormName As String = Nothing _
                                    , Optional parAcmAddInMisFlag As String = Nothing, Optional parBPMAccount As String = Nothing, Optional parBPMDisplayName As String = Nothing _
                                    ) As String
        ' Every path that returns normally overwrites this with "Y" or "N"; the other paths end in
        ' an exception.
        InsertActMainData = Nothing
        ' True means this call owns the end of the work: it commits or rolls back, then disposes
        ' and closes below. False means the caller's command and transaction are used as they are
        ' and are left for the caller to finish.
        Dim vIsInTransData As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim mySql As String = Nothing

        ' Columns and VALUES placeholders pair up by position, so a new column must go in the same
        ' place in both lists and also get a parameter below. Parameters are bound by name, so the
        ' .Add calls need not follow this order; acmPayeeNo, for example, is added early but
        ' listed near the end.
        mySql =
           " Insert Into actMain ( 
                                  acmYear , acmNo , acmKidNum 
                               , acmMonth , acmDay , acmBgtKind 
                               , acmBgtYear , acmBgtMonth , acmBgtAcmNo 
                               , acmBgtUnitNo , acmBgtUnitSubNo , acmWord 
                               , acmWordNum , acmWordNumSubNo , acmSourWordNum 
                               , acmTopWordNum , acmMarkDate , acmTeaCode 
                               , acmMarkUnitNo , acmMarkUnitSubNo , acmMarkUserNo 
                              , acmWorkUnitNo , acmWorkUnitSubNo , acmWorkUserNo 
                              , acmWorkRankNo , acmWorkLevelNo , acmWorkLevelName 
                              , acmWorkRankKind , acmWorkLevelKind , acmWorkMapNo 
                              , acmMoney , acmMemo , acmSubMemo 
                              , acmBillCnt , acmRepayKind , acmDtlMoney 
                              , acmProdLevelKind , acmProdVisaKind , acmProdKind 
                              , acmPayName , acmPayReMoney , acmPayReMemo 
                              , acmCreateDTime , acmCreateUser , acmModifyDTime 
                              , acmModifyUser , acmPassFlag , acmPassDate 
                              , acmPassDTime , acmPassUser , acmFinalKind 
                              , acmFinalDate , acmSubsidyCode 
                              , acmPassMoney, acmPassMemo 
                              , acmEmpNo 
                              , acmUnitPassFlag, acmUnitPassMemo, acmUnitPassDate, acmUnitPassUser, acmUnitPassMoney 
                               , acmDate 
                              , acmEtcPayMent, acmAutoPrePayFlag, acmReadyFlag, acmProdDepCode  
                               , acmVisaKindCode, acmProdMethodCode, acmUserModifyDTime   
                               , acmAutoBidFlag, acmPayHour, acmReturnDate, acmBaseItemsKindCode  
                               , acmPrePayDate, acmRequireDepCode, acmRequireUserName 
                               , acmCateGrpFlag, acmRequireDate  
                               , acmSelfProdFlag, acmReserveFlag, acmReserveWordNum 
                               , acmActKind, acmPayeeNo, acmExt, acmFimPK, acmFormName, acmAddInMisFlag, BPMAccount, BPMDisplayName 
                ) Values (
                              @paracmYear , @paracmNo , @paracmKidNum 
                              , @paracmMonth , @paracmDay , @paracmBgtKind 
                              , @paracmBgtYear , @paracmBgtMonth , @paracmBgtAcmNo 
                              , @paracmBgtUnitNo , @paracmBgtUnitSubNo , @paracmWord 
                              , @paracmWordNum , @paracmWordNumSubNo , @paracmSourWordNum 
                              , @paracmTopWordNum , @paracmMarkDate , @paracmTeaCode 
                              , @paracmMarkUnitNo , @paracmMarkUnitSubNo , @paracmMarkUserNo 
                              , @paracmWorkUnitNo , @paracmWorkUnitSubNo , @paracmWorkUserNo 
                              , @paracmWorkRankNo , @paracmWorkLevelNo , @paracmWorkLevelName 
                              , @paracmWorkRankKind , @paracmWorkLevelKind , @paracmWorkMapNo 
                              , @paracmMoney , @paracmMemo , @paracmSubMemo 
                              , @paracmBillCnt , @paracmRepayKind , @paracmDtlMoney 
                              , @paracmProdLevelKind , @paracmProdVisaKind , @paracmProdKind 
                              , @paracmPayName , @paracmPayReMoney , @paracmPayReMemo 
                              , @paracmCreateDTime , @paracmCreateUser , @paracmModifyDTime 
                              , @paracmModifyUser , @paracmPassFlag , @paracmPassDate 
                              , @paracmPassDTime , @paracmPassUser , @paracmFinalKind 
                              , @paracmFinalDate , @paracmSubsidyCode 
                              , @parAcmPassMoney, @parAcmPassMemo  
                              , @parAcmEmpNo 
                              , @parAcmUnitPassFlag, @parAcmUnitPassMemo, @parAcmUnitPassDate, @parAcmUnitPassUser, @parAcmUnitPassMoney 
                               , @parAcmDate 
                               , @parAcmEtcPayMent, @parAcmAutoPrePayFlag, @parAcmReadyFlag, @parAcmProdDepCode  
                               , @parAcmVisaKindCode,  @parAcmProdMethodCode, @parAcmUserModifyDTime 
                               , @paracmAutoBidFlag, @parAcmPayHour, @parAcmReturnDate, @paracmBaseItemsKindCode  
                               , @parAcmPrePayDate, @parAcmRequireDepCode, @parAcmRequireUserName 
                               , @parAcmCateGrpFlag, @parAcmRequireDate 
                               , @parAcmSelfProdFlag, @parAcmReserveFlag, @parAcmReserveWordNum 
                               , @parAcmActKind, @parAcmPayeeNo, @parAcmExt, @parAcmFimPK, @parAcmFormName, @parAcmAddInMisFlag, @parBPMAccount, @parBPMDisplayName 
                            )"
        ' The appended spaces only pad the text and do not change the statement.
        mySql = mySql & "                          "

        With parSqlCm
            Try
                With .Parameters
                    ' Year, number, month and day have no NULL mapping, so a 0 passed here is
                    ' stored as 0.
                    .Add(New SqlParameter("@paracmYear", parAcmYear))
                    .Add(New SqlParameter("@paracmNo", parAcmNo))
                    ' Joining with "" turns Nothing into "", so Nothing and an empty string both
                    ' become NULL. A string of spaces is kept here, unlike in the Trim checks
                    ' further down.
                    .Add(New SqlParameter("@paracmKidNum", IIf(parAcmKidNum & "" = "", DBNull.Value, parAcmKidNum)))
                    .Add(New SqlParameter("@paracmMonth", parAcmMonth))
                    .Add(New SqlParameter("@paracmDay", parAcmDay))
                    .Add(New SqlParameter("@paracmBgtKind", IIf(parAcmBgtKind & "" = "", DBNull.Value, parAcmBgtKind)))
                    ' The Integer is turned into text and read back with Val, so only 0 (the
                    ' default) becomes NULL; a budget year of 2 or -1 is stored unchanged.
                    .Add(New SqlParameter("@paracmBgtYear", IIf(Val(parAcmBgtYear & "") = 0, SqlInt32.Null, parAcmBgtYear)))
                    .Add(New SqlParameter("@paracmBgtMonth", IIf(Val(parAcmBgtMonth & "") = 0, SqlInt32.Null, parAcmBgtMonth)))
                    ' As with the year and month above, a budget number of 0 is stored as NULL.
                    .Add(New SqlParameter("@paracmBgtAcmNo", IIf(Val(parAcmBgtAcmNo & "") = 0, SqlInt32.Null, parAcmBgtAcmNo)))
                    .Add(New SqlParameter("@paracmBgtUnitNo", IIf(parAcmBgtUnitNo & "" = "", DBNull.Value, parAcmBgtUnitNo)))
                    .Add(New SqlParameter("@paracmBgtUnitSubNo", IIf(parAcmBgtUnitSubNo & "" = "", DBNull.Value, parAcmBgtUnitSubNo)))
                    .Add(New SqlParameter("@paracmWord", IIf(parAcmWord & "" = "", DBNull.Value, parAcmWord)))
                    .Add(New SqlParameter("@paracmWordNum", IIf(parAcmWordNum & "" = "", DBNull.Value, parAcmWordNum)))
                    ' An Integer joined with "" is never empty, so a sub number of 0 is stored
                    ' as 0.
                    .Add(New SqlParameter("@paracmWordNumSubNo", IIf(parAcmWordNumSubNo & "" = "", DBNull.Value, parAcmWordNumSubNo)))
                    .Add(New SqlParameter("@paracmSourWordNum", IIf(parAcmSourWordNum & "" = "", DBNull.Value, parAcmSourWordNum)))
                    .Add(New SqlParameter("@paracmTopWordNum", IIf(parAcmTopWordNum & "" = "", DBNull.Value, parAcmTopWordNum)))
                    ' The mark date goes through WebDateFun.StrToDate, and NULL is stored when
                    ' that returns an empty value. vmydate is reused for the later converted
                    ' dates, and each use reassigns it first.
                    Dim vmydate As String = WebDateFun.StrToDate(parAcmMarkDate, 0)
                    .Add(New SqlParameter("@paracmMarkDate", IIf(vmydate & "" = "", DBNull.Value, vmydate)))
                    .Add(New SqlParameter("@paracmTeaCode", IIf(parAcmTeaCode & "" = "", DBNull.Value, parAcmTeaCode)))
                    .Add(New SqlParameter("@paracmMarkUnitNo", IIf(parAcmMarkUnitNo & "" = "", DBNull.Value, parAcmMarkUnitNo)))
                    .Add(New SqlParameter("@paracmMarkUnitSubNo", IIf(parAcmMarkUnitSubNo & "" = "", DBNull.Value, parAcmMarkUnitSubNo)))
                    .Add(New SqlParameter("@paracmMarkUserNo", IIf(parAcmMarkUserNo & "" = "", DBNull.Value, parAcmMarkUserNo)))
                    .Add(New SqlParameter("@paracmWorkUnitNo", IIf(parAcmWorkUnitNo & "" = "", DBNull.Value, parAcmWorkUnitNo)))
                    .Add(New SqlParameter("@paracmWorkUnitSubNo", IIf(parAcmWorkUnitSubNo & "" = "", DBNull.Value, parAcmWorkUnitSubNo)))
                    .Add(New SqlParameter("@paracmWorkUserNo", IIf(parAcmWorkUserNo & "" = "", DBNull.Value, parAcmWorkUserNo)))
                    ' From here most text columns are trimmed only for the blank test: "  "
                    ' becomes NULL, while " A " is stored with its spaces.
                    .Add(New SqlParameter("@paracmWorkRankNo", IIf(Trim(parAcmWorkRankNo & "") = "", DBNull.Value, parAcmWorkRankNo)))
                    .Add(New SqlParameter("@paracmWorkLevelNo", IIf(Trim(parAcmWorkLevelNo & "") = "", DBNull.Value, parAcmWorkLevelNo)))
                    .Add(New SqlParameter("@paracmWorkLevelName", IIf(Trim(parAcmWorkLevelName & "") = "", DBNull.Value, parAcmWorkLevelName)))
                    .Add(New SqlParameter("@paracmWorkRankKind", IIf(Trim(parAcmWorkRankKind & "") = "", DBNull.Value, parAcmWorkRankKind)))
                    .Add(New SqlParameter("@paracmWorkLevelKind", IIf(Trim(parAcmWorkLevelKind & "") = "", DBNull.Value, parAcmWorkLevelKind)))
                    .Add(New SqlParameter("@paracmWorkMapNo", IIf(Trim(parAcmWorkMapNo & "") = "", DBNull.Value, parAcmWorkMapNo)))
                    ' Amounts use 0 as "no value", so a real zero amount is written as NULL while
                    ' negative amounts pass through. The detail amount and repay amount below
                    ' follow the same rule.
                    .Add(New SqlParameter("@paracmMoney", IIf(parAcmMoney = 0, SqlMoney.Null, parAcmMoney)))
                    .Add(New SqlParameter("@paracmMemo", IIf(Trim(parAcmMemo & "") = "", DBNull.Value, parAcmMemo)))
                    .Add(New SqlParameter("@paracmSubMemo", IIf(Trim(parAcmSubMemo & "") = "", DBNull.Value, parAcmSubMemo)))
                    ' A bill count of 0 is stored as NULL, the same as when no count is given.
                    .Add(New SqlParameter("@paracmBillCnt", IIf(parAcmBillCnt = 0, SqlInt32.Null, parAcmBillCnt)))
                    .Add(New SqlParameter("@paracmRepayKind", IIf(Trim(parAcmRepayKind & "") = "", DBNull.Value, parAcmRepayKind)))
                    .Add(New SqlParameter("@paracmDtlMoney", IIf(parAcmDtlMoney = 0, SqlMoney.Null, parAcmDtlMoney)))
                    .Add(New SqlParameter("@paracmProdLevelKind", IIf(Trim(parAcmProdLevelKind & "") = "", DBNull.Value, parAcmProdLevelKind)))
                    .Add(New SqlParameter("@paracmProdVisaKind", IIf(Trim(parAcmProdVisaKind & "") = "", DBNull.Value, parAcmProdVisaKind)))
                    .Add(New SqlParameter("@paracmProdKind", IIf(Trim(parAcmProdKind & "") = "", DBNull.Value, parAcmProdKind)))
                    .Add(New SqlParameter("@paracmPayName", IIf(Trim(parAcmPayName & "") = "", DBNull.Value, parAcmPayName)))
                    .Add(New SqlParameter("@parAcmPayeeNo", IIf(Trim(parAcmPayeeNo & "") = "", DBNull.Value, parAcmPayeeNo)))
                    .Add(New SqlParameter("@paracmPayReMoney", IIf(parAcmPayReMoney = 0, SqlMoney.Null, parAcmPayReMoney)))
                    .Add(New SqlParameter("@paracmPayReMemo", IIf(Trim(parAcmPayReMemo & "") = "", DBNull.Value, parAcmPayReMemo)))
                    '修正原VB6問題
                    .Add(New SqlParameter("@paracmCreateDTime", IIf(Trim(parAcmCreateUser & "") = "", DBNull.Value, DateTime.Now)))
                    .Add(New SqlParameter("@paracmCreateUser", IIf(Trim(parAcmCreateUser & "") = "", DBNull.Value, parAcmCreateUser)))
                    '修正原VB6問題
                    .Add(New SqlParameter("@paracmModifyDTime", IIf(Trim(parAcmCreateUser & "") = "", DBNull.Value, DateTime.Now)))
                    .Add(New SqlParameter("@paracmModifyUser", IIf(Trim(parAcmCreateUser & "") = "", DBNull.Value, parAcmCreateUser)))
                    .Add(New SqlParameter("@paracmPassFlag", IIf(Trim(parAcmPassFlag & "") = "", DBNull.Value, parAcmPassFlag)))
                    ' The flag is trimmed for this test, so " 1" counts as approved, although
                    ' column acmPassFlag stores the untrimmed value. Any other value, blank
                    ' included, takes the Else path and discards the pass date, user, money and
                    ' memo that were passed.
                    If Trim(parAcmPassFlag & "") = "1" Then
                        vmydate = WebDateFun.StrToDate(parAcmPassDate, 0)
                        ' The outer flag test always holds inside this branch. The passed date
                        ' goes through StrToDate, and when that gives an empty value the date
                        ' falls back to today as text in yyyy/MM/dd form.
                        .Add(New SqlParameter("@paracmPassDate", IIf(Trim(parAcmPassFlag & "") = "1", IIf(vmydate & "" = "", Format(Date.Today, "yyyy/MM/dd"), vmydate), DBNull.Value)))
                        ' The pass time is always the current time as yyyy/MM/dd HH:mm:ss text,
                        ' whatever was passed.
                        .Add(New SqlParameter("@paracmPassDTime", IIf(Trim(parAcmPassFlag & "") = "1", Format(DateTime.Now, "yyyy/MM/dd HH:mm:ss"), DBNull.Value)))
                        ' Only Nothing becomes NULL here. This test uses Is Nothing rather than
                        ' the blank check, so an empty string is stored as an empty string.
                        .Add(New SqlParameter("@paracmPassUser", IIf(Trim(parAcmPassFlag & "") = "1", IIf(parAcmPassUser Is Nothing, DBNull.Value, parAcmPassUser), DBNull.Value)))
                        ' Val converts the Double through text. 0 becomes NULL, and any other
                        ' amount is stored as the Val result.
                        .Add(New SqlParameter("@parAcmPassMoney", IIf(Val(parAcmPassMoney) = 0, SqlMoney.Null, Val(parAcmPassMoney))))
                        .Add(New SqlParameter("@parAcmPassMemo", IIf(parAcmPassMemo & "" = "", DBNull.Value, parAcmPassMemo)))
                    Else
                        ' All five approval parameters must still be added on this path, because
                        ' the INSERT names every placeholder and a missing one fails the
                        ' statement.
                        .Add(New SqlParameter("@paracmPassDate", DBNull.Value))
                        .Add(New SqlParameter("@paracmPassDTime", DBNull.Value))
                        .Add(New SqlParameter("@paracmPassUser", DBNull.Value))
                        .Add(New SqlParameter("@parAcmPassMoney", SqlMoney.Null))
                        .Add(New SqlParameter("@parAcmPassMemo", DBNull.Value))
                    End If
                    ' Comparing a String with Nothing by <> treats Nothing as an empty string, so
                    ' Nothing and "" both give NULL. The flag itself is stored whatever its value,
                    ' even when it is not "1".
                    .Add(New SqlParameter("@parAcmUnitPassFlag", IIf(parAcmUnitPassFlag <> Nothing, parAcmUnitPassFlag, DBNull.Value)))
                    ' Unlike the approval flag, this test is not trimmed, so only exactly "1"
                    ' keeps the unit approval memo, date, user and money. Any other flag, " 1"
                    ' included, stores NULL for all four.
                    If parAcmUnitPassFlag & "" = "1" Then
                        .Add(New SqlParameter("@parAcmUnitPassMemo", IIf(parAcmUnitPassMemo <> Nothing, parAcmUnitPassMemo, DBNull.Value)))
                        ' The unit approval date is passed through as text without StrToDate,
                        ' unlike the mark, return, prepay and require dates.
                        .Add(New SqlParameter("@parAcmUnitPassDate", IIf(parAcmUnitPassDate <> Nothing, parAcmUnitPassDate, DBNull.Value)))
                        .Add(New SqlParameter("@parAcmUnitPassUser", IIf(parAcmUnitPassUser <> Nothing, parAcmUnitPassUser, DBNull.Value)))
                        ' This amount uses -1 as "no value" instead of 0. With the default -1 it
                        ' is NULL; 0 is stored as 0 and 0.5 as 0.5; any value below -1 is also
                        ' NULL.
                        .Add(New SqlParameter("@parAcmUnitPassMoney", IIf(parAcmUnitPassMoney > -1, parAcmUnitPassMoney, SqlMoney.Null)))
                    Else
                        .Add(New SqlParameter("@parAcmUnitPassMemo", DBNull.Value))
                        .Add(New SqlParameter("@parAcmUnitPassDate", DBNull.Value))
                        .Add(New SqlParameter("@parAcmUnitPassUser", DBNull.Value))
                        .Add(New SqlParameter("@parAcmUnitPassMoney", SqlMoney.Null))
                    End If
                    .Add(New SqlParameter("@paracmFinalKind", IIf(Trim(parAcmFinalKind & "") = "", DBNull.Value, parAcmFinalKind)))
                    ' The final date is passed as text without StrToDate, so it reaches SQL Server
                    ' in whatever form the caller gives.
                    .Add(New SqlParameter("@paracmFinalDate", IIf(Trim(parAcmFinalDate & "") = "", DBNull.Value, parAcmFinalDate)))
                    .Add(New SqlParameter("@parAcmSubsidyCode", IIf(Trim(parAcmSubsidyCode & "") = "", DBNull.Value, parAcmSubsidyCode)))
                    .Add(New SqlParameter("@parAcmEmpNo", IIf(Trim(parAcmEmpNo & "") = "", DBNull.Value, parAcmEmpNo)))
                    ' Although parAcmDate is a required argument, a blank or all-space value is
                    ' still stored as NULL, and it is not run through StrToDate.
                    .Add(New SqlParameter("@parAcmDate", IIf(Trim(parAcmDate & "") = "", DBNull.Value, parAcmDate)))
                    .Add(New SqlParameter("@parAcmEtcPayMent", IIf(Trim(parAcmEtcPayMent & "") = "", DBNull.Value, parAcmEtcPayMent)))
                    .Add(New SqlParameter("@parAcmAutoPrePayFlag", IIf(Trim(parAcmAutoPrePayFlag & "") = "", DBNull.Value, parAcmAutoPrePayFlag)))
                    .Add(New SqlParameter("@parAcmReadyFlag", IIf(Trim(parAcmReadyFlag & "") = "", DBNull.Value, parAcmReadyFlag)))
                    .Add(New SqlParameter("@parAcmProdDepCode", IIf(Trim(parAcmProdDepCode & "") = "", DBNull.Value, parAcmProdDepCode)))
                    .Add(New SqlParameter("@parAcmVisaKindCode", IIf(Trim(parAcmVisaKindCode & "") = "", DBNull.Value, parAcmVisaKindCode)))
                    .Add(New SqlParameter("@parAcmProdMethodCode", IIf(Trim(parAcmProdMethodCode & "") = "", DBNull.Value, parAcmProdMethodCode)))
                    .Add(New SqlParameter("@parAcmUserModifyDTime", IIf(Trim(parAcmUserModifyDTime & "") = "", DBNull.Value, parAcmUserModifyDTime)))
                    .Add(New SqlParameter("@parAcmAutoBidFlag", IIf(Trim(parAcmAutoBidFlag & "") = "", DBNull.Value, parAcmAutoBidFlag)))
                    ' Hours use > 0 as the test, so both 0 and negative values are stored as NULL.
                    .Add(New SqlParameter("@parAcmPayHour", IIf(parAcmPayHour > 0, parAcmPayHour, DBNull.Value)))
                    ' Return, prepay and require dates follow the mark-date pattern: they are
                    ' converted by StrToDate and stored as NULL when the result is empty.
                    vmydate = WebDateFun.StrToDate(parAcmReturnDate, 0)
                    .Add(New SqlParameter("@parAcmReturnDate", IIf(vmydate & "" = "", DBNull.Value, vmydate)))
                    .Add(New SqlParameter("@paracmBaseItemsKindCode", IIf(Trim(parAcmBaseItemsKindCode & "") = "", DBNull.Value, parAcmBaseItemsKindCode)))
                    vmydate = WebDateFun.StrToDate(parAcmPrePayDate, 0)
                    .Add(New SqlParameter("@parAcmPrePayDate", IIf(vmydate & "" = "", DBNull.Value, vmydate)))
                    .Add(New SqlParameter("@parAcmRequireDepCode", IIf(Trim(parAcmRequireDepCode & "") = "", DBNull.Value, parAcmRequireDepCode)))
                    .Add(New SqlParameter("@parAcmRequireUserName", IIf(Trim(parAcmRequireUserName & "") = "", DBNull.Value, parAcmRequireUserName)))
                    .Add(New SqlParameter("@parAcmCateGrpFlag", IIf(Trim(parAcmCateGrpFlag & "") = "", DBNull.Value, parAcmCateGrpFlag)))
                    vmydate = WebDateFun.StrToDate(parAcmRequireDate, 0)
                    .Add(New SqlParameter("@parAcmRequireDate", IIf(vmydate & "" = "", DBNull.Value, vmydate)))
                    .Add(New SqlParameter("@parAcmSelfProdFlag", IIf(Trim(parAcmSelfProdFlag & "") = "", DBNull.Value, parAcmSelfProdFlag)))
                    .Add(New SqlParameter("@parAcmReserveFlag", IIf(Trim(parAcmReserveFlag & "") = "", DBNull.Value, parAcmReserveFlag)))
                    .Add(New SqlParameter("@parAcmReserveWordNum", IIf(Trim(parAcmReserveWordNum & "") = "", DBNull.Value, parAcmReserveWordNum)))
                    .Add(New SqlParameter("@parAcmActKind", IIf(Trim(parAcmActKind & "") = "", DBNull.Value, parAcmActKind)))
                    .Add(New SqlParameter("@parAcmExt", IIf(Trim(parAcmExt & "") = "", DBNull.Value, parAcmExt)))
                    .Add(New SqlParameter("@parAcmFimPK", IIf(Trim(parAcmFimPK & "") = "", DBNull.Value, parAcmFimPK)))
                    ' The last four text values use the plain blank test without Trim, so a value
                    ' made only of spaces is stored as it is.
                    .Add(New SqlParameter("@parAcmFormName", IIf(parAcmFormName & "" = "", DBNull.Value, parAcmFormName)))
                    .Add(New SqlParameter("@parAcmAddInMisFlag", IIf(parAcmAddInMisFlag & "" = "", DBNull.Value, parAcmAddInMisFlag)))
                    .Add(New SqlParameter("@parBPMAccount", IIf(parBPMAccount & "" = "", DBNull.Value, parBPMAccount)))
                    .Add(New SqlParameter("@parBPMDisplayName", IIf(parBPMDisplayName & "" = "", DBNull.Value, parBPMDisplayName)))
                End With
                ' CommandText is set only after every parameter is in place. ExecuteNonQuery runs
                ' on whatever connection and transaction parSqlCm already carries.
                .CommandText = mySql
                .ExecuteNonQuery()
                ' Clearing lets the same command be reused for the caller's next statement without
                ' duplicate parameter names. This line is reached only when the insert succeeded.
                .Parameters.Clear()
                ' Commit happens only when this call owns the transaction; otherwise the new row
                ' stays uncommitted until the caller commits or rolls back.
                If vIsInTransData = True Then
                    parTrans.Commit()
                End If
                InsertActMainData = "Y"
            Catch ex As Exception
                ' In owner mode, a failure is rolled back, its message is shown with
                ' WebMsgFun.Show, and the call reports "N", so the caller gets no exception.
                If vIsInTransData = True Then
                    parTrans.Rollback()
                    WebMsgFun.Show(ex.Message)
                Else
                    ' Without ownership, the exception goes to the caller, who must roll back its
                    ' own transaction; the "N" below is not reached on this path.
                    Throw ex
                End If
                InsertActMainData = "N"
            Finally
                ' In owner mode, the command and connection are disposed and closed here after
                ' both success and failure, so the caller must not use them after this returns. In
                ' the other mode they stay open for the caller.
                If vIsInTransData = True Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function


End Class
