' Updates one row of actMain, picked by acmYear and acmNo, from the arguments of EditActMainData,
' and reports "Y" on success or "N" on a handled failure. The method first builds the UPDATE text.
' It then binds one SqlParameter per value, turning empty strings, zero numbers and blank text
' into database NULL, and runs the command through MsDbFun.GetDbVal. The flag returned by
' BaseFun.ChecMSDbCon decides whether this call commits, rolls back, shows the error and disposes
' the command and connection, or leaves all of that to the caller and rethrows.
Imports System.Data.SqlClient
Imports System.Web
Imports ToolsFun
Imports MyDBTools.DBImplement
Imports MyDBTools.DB

Partial Public Class BaseAct

    ''' <summary>
    ''' 挑選主檔資料=>修改資料
    ''' </summary>
    Public Shared Function EditActMainData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer , parAcmKidNum As String, ByVal parAcmMonth As Integer, parAcmDay As Integer, ByVal parAcmDate As String _
                                           , Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parAcmBgtYear As Integer = Nothing _
                                                 , Optional ByVal parAcmBgtMonth As Integer = Nothing, Optional ByVal parAcmBgtAcmNo As Integer = Nothing _
                                                 , Optional ByVal parAcmBgtUnitNo As String = Nothing, Optional ByVal parAcmBgtUnitSubNo As String = Nothing _
                                                 , Optional ByVal parAcmWord As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing _
                                                 , Optional ByVal parAcmWordNumSubNo As Integer = Nothing _
                                                 , Optional ByVal parAcmSourWordNum As String = Nothing, Optional ByVal parAcmTopWordNum As String = Nothing _
                                                 , Optional ByVal parAcmMarkDate As String = Nothing, Optional ByVal parAcmTeaCode As String = Nothing _
                                                 , Optional ByVal parAcmMarkUnitNo As String = Nothing, Optional ByVal parAcmMarkUnitSubNo As String = Nothing _
                                                 , Optional ByVal parAcmMarkUserNo As String = Nothing, Optional ByVal parAcmWorkUnitNo As String = Nothing _
                                                 , Optional ByVal parAcmWorkUnitSubNo As String = Nothing, Optional ByVal parAcmWorkUserNo As String = Nothing _
                                                 , Optional ByVal parAcmWorkRankNo As String = Nothing, Optional ByVal parAcmWorkLevelNo As String = Nothing _
                                                 , Optional ByVal parAcmWorkLevelName As String = Nothing, Optional ByVal parAcmWorkRankKind As String = Nothing _
                                                 , Optional ByVal parAcmWorkLevelKind As String = Nothing, Optional ByVal parAcmWorkMapNo As String = Nothing _
                                                 , Optional ByVal parAcmMoney As Double = Nothing, Optional ByVal parAcmMemo As String = Nothing, Optional ByVal parAcmSubMemo As String = Nothing _
                                                 , Optional ByVal parAcmBillCnt As Integer = Nothing, Optional ByVal parAcmRepayKind As String = Nothing, Optional ByVal parAcmDtlMoney As Double = Nothing _
                                                 , Optional ByVal parAcmProdLevelKind As String = Nothing, Optional ByVal parAcmProdVisaKind As String = Nothing _
                                                 , Optional ByVal parAcmProdKind As String = Nothing, Optional ByVal parAcmPayName As String = Nothing _
                                                 , Optional ByVal parAcmPayReMoney As Double = Nothing _
                                                 , Optional ByVal parAcmPayReMemo As String = Nothing _
                                                 , Optional ByVal parAcmCreateDTime As String = Nothing, Optional ByVal parAcmCreateUser As String = Nothing _
                                                 , Optional ByVal parAcmModifyDTime As String = Nothing, Optional ByVal parAcmModifyUser As String = Nothing _
                                                 , Optional ByVal parAcmPassFlag As String = Nothing, Optional ByVal parAcmPassDate As String = Nothing _
                                                 , Optional ByVal parAcmPassDTime As String = Nothing, Optional ByVal parAcmPassUser As String = Nothing _
                                                 , Optional ByVal parAcmFinalKind As String = Nothing, Optional ByVal parAcmFinalDate As String = Nothing _
                                                 , Optional ByVal parAcmSubsidyCode As String = Nothing, Optional ByVal parAcmPassMoney As Double = Nothing _
                                                 , Optional ByVal parAcmPassMemo As String = Nothing , Optional ByVal parAcmEmpNo As String = Nothing _
                                                 , Optional ByVal parAcmUnitPassFlag As String = Nothing, Optional ByVal parAcmUnitPassMemo As String = Nothing _
                                                 , Optional ByVal parAcmUnitPassDate As String = Nothing _
                                                 , Optional ByVal parAcmUnitPassUser As String = Nothing, Optional ByVal parAcmUnitPassMoney As Double = -1.0 _
                                                 , Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, _
                                                 Optional ByVal parCn As SqlConnection = Nothing, _
                                                 Optional ByVal parAcmEtcPayMent As String = Nothing, Optional ByVal parAcmAutoPrePayFlag As String = Nothing, _
                                                 Optional ByVal parAcmReadyFlag As String = Nothing, _
                                                 Optional ByVal parAcmProdDepCode As String = Nothing, Optional ByVal parAcmVisaKindCode As String = Nothing, Optional ByVal parAcmProdMethodCode As String = Nothing, Optional ByVal parAcmUserModifyDTime As String = Nothing, _
                                                 Optional ByVal parAcmAutoBidFlag As String = Nothing, Optional ByVal parAcmPayHour As Int32 = Nothing, _
                                                 Optional ByVal parAcmReturnDate As String = Nothing, Optional ByVal parAcmBaseItemsKindCode As String = Nothing, _
                                                 Optional ByVal parAcmPrePayDate As String = Nothing, _
                                                 Optional ByVal parAcmRequireDepCode As String = Nothing, Optional ByVal parAcmRequireUserName As String = Nothing, _
                                                 Optional ByVal parAcmCateGrpFlag As String = Nothing, Optional ByVal parAcmRequireDate As String = Nothing, Optional ByVal parAcmSelfProdFlag As String = Nothing, _
                                                 Optional ByVal parAcmReserveFlag As String = Nothing, Optional ByVal parAcmReserveWordNum As String = Nothing, Optional ByVal parAcmActKind As String = Nothing, Optional ByVal parAcmPayeeNo As String = Nothing, Optional ByVal parAcmExt As String = Nothing, Optional parAcmFimPK As String = Nothing, Optional parAcmFormName As String = Nothing, Optional parAcmAddInMisFlag As String = Nothing, Optional ByVal parBPMAccount As String = Nothing, Optional ByVal parBPMDisplayName As String = Nothing) As String

        ' When this is True, the Try block below owns the transaction and connection: it commits
        ' or rolls back, shows the error text and disposes everything in Finally. When False, the
        ' caller keeps the transaction and connection open, and any exception is thrown back to
        ' the caller.
        Dim _tmpDB As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim strSql As String
        ' Every column listed in the SET clause is overwritten on every call, and unsupplied
        ' optional arguments arrive as NULL. A caller editing one field must therefore pass the
        ' current values of all the others, or they will be cleared.
        strSql = " Update actMain Set " & vbCrLf
        ' This padding line adds only whitespace to the SQL text. The first real assignment
        ' follows without a leading comma, so each later line can start with one.
        strSql += "                                      " & vbCrLf

        strSql += "                                       acmKidNum = @paracmKidNum , acmMonth = @paracmMonth " & vbCrLf
        strSql += "                                      , acmDay = @paracmDay , acmBgtKind = @paracmBgtKind " & vbCrLf
        strSql += "                                      , acmBgtYear = @paracmBgtYear , acmBgtMonth = @paracmBgtMonth " & vbCrLf
        strSql += "                                      , acmBgtAcmNo = @paracmBgtAcmNo , acmBgtUnitNo = @paracmBgtUnitNo " & vbCrLf
        strSql += "                                      , acmBgtUnitSubNo = @paracmBgtUnitSubNo , acmWord = @paracmWord " & vbCrLf
        strSql += "                                      , acmWordNum = @paracmWordNum , acmWordNumSubNo = @paracmWordNumSubNo " & vbCrLf
        strSql += "                                      , acmSourWordNum = @paracmSourWordNum , acmTopWordNum = @paracmTopWordNum " & vbCrLf
        strSql += "                                      , acmMarkDate = @paracmMarkDate  " & vbCrLf
        strSql += "                                      , acmWorkUnitNo = @paracmWorkUnitNo " & vbCrLf
        strSql += "                                      , acmWorkUnitSubNo = @paracmWorkUnitSubNo , acmWorkUserNo = @paracmWorkUserNo " & vbCrLf
        strSql += "                                      , acmWorkRankNo = @paracmWorkRankNo , acmWorkLevelNo = @paracmWorkLevelNo " & vbCrLf
        strSql += "                                      , acmWorkLevelName = @paracmWorkLevelName , acmWorkRankKind = @paracmWorkRankKind " & vbCrLf
        strSql += "                                      , acmWorkLevelKind = @paracmWorkLevelKind , acmWorkMapNo = @paracmWorkMapNo " & vbCrLf
        strSql += "                                      , acmMoney = @paracmMoney , acmMemo = @paracmMemo " & vbCrLf
        strSql += "                                      , acmSubMemo = @paracmSubMemo , acmBillCnt = @paracmBillCnt " & vbCrLf
        strSql += "                                      , acmRepayKind = @paracmRepayKind , acmDtlMoney = @paracmDtlMoney " & vbCrLf
        strSql += "                                      , acmProdLevelKind = @paracmProdLevelKind , acmProdVisaKind = @paracmProdVisaKind " & vbCrLf
        strSql += "                                      , acmProdKind = @paracmProdKind , acmPayName = @paracmPayName " & vbCrLf
        strSql += "                                      , acmPayReMoney = @paracmPayReMoney , acmPayReMemo = @paracmPayReMemo " & vbCrLf
        ' acmModifyDTime is bound further down to DateTime.Now, so the parAcmModifyDTime argument
        ' never reaches this column.
        strSql += "                                      , acmModifyDTime = @paracmModifyDTime , acmModifyUser = @paracmModifyUser " & vbCrLf
        strSql += "                                      , acmFinalKind = @paracmFinalKind , acmFinalDate = @paracmFinalDate " & vbCrLf
        strSql += "                                      , acmSubsidyCode = @paracmSubsidyCode " & vbCrLf
        strSql += "                                      , acmEmpNo=@parAcmEmpNo " & vbCrLf
        strSql += "                                      , acmUnitPassFlag = @parAcmUnitPassFlag,acmUnitPassMemo= @parAcmUnitPassMemo  " & vbCrLf
        strSql += "                                      , acmUnitPassDate= @parAcmUnitPassDate, acmUnitPassUser=@parAcmUnitPassUser  " & vbCrLf
        strSql += "                                      , acmUnitPassMoney=@parAcmUnitPassMoney " & vbCrLf
        ' acmDate is bound straight from parAcmDate after a blank check. Unlike the mark, return,
        ' prepay and require dates, it is not passed through WebDateFun.StrToDate.
        strSql += "                                       , acmDate =@parAcmDate " & vbCrLf

        strSql += "                                       , acmEtcPayMent= @parAcmEtcPayMent,  acmAutoPrePayFlag = @parAcmAutoPrePayFlag " & vbCrLf
        strSql += "                                        , acmReadyFlag =@parAcmReadyFlag, acmProdDepCode = @parAcmProdDepCode  " & vbCrLf
        strSql += "                                        , acmVisaKindCode=@parAcmVisaKindCode, acmProdMethodCode =@parAcmProdMethodCode  " & vbCrLf
        ' The user's own edit time changes only when the row's stored acmCreateUser equals the
        ' modifying user. For example, creator A editing writes @parAcmUserModifyDTime, while user
        ' B editing keeps the old value. If parAcmModifyUser is blank, it binds as NULL, the
        ' comparison is never true, and the column stays unchanged.
        strSql += "                                        , acmUserModifyDTime= (Case When acmCreateUser=@parAcmModifyUser Then @parAcmUserModifyDTime Else acmUserModifyDTime End) " & vbCrLf
        strSql += "                                       , acmAutoBidFlag=@parAcmAutoBidFlag, acmPayHour=@paracmPayHour, acmReturnDate=@paracmReturnDate" & vbCrLf
        strSql += "                                       , acmBaseItemsKindCode=@paracmBaseItemsKindCode, acmPrePayDate=@parAcmPrePayDate  " & vbCrLf
        strSql += "                                       , acmRequireDepCode=@parAcmRequireDepCode,   acmRequireUserName=@parAcmRequireUserName  " & vbCrLf
        strSql += "                                       , acmCateGrpFlag=@parAcmCateGrpFlag, acmRequireDate=@parAcmRequireDate " & vbCrLf
        strSql += "                                       , acmSelfProdFlag=@parAcmSelfProdFlag, acmReserveFlag=@parAcmReserveFlag, acmReserveWordNum=@parAcmReserveWordNum  " & vbCrLf
        strSql += "                                       , acmActKind =@parAcmActKind , acmPayeeNo=@parAcmPayeeNo ,acmExt=@parAcmExt , acmFimPK=@parAcmFimPK, acmFormName=@parAcmFormName, acmAddInMisFlag=@parAcmAddInMisFlag, BPMAccount=@parBPMAccount, BPMDisplayName=@parBPMDisplayName  " & vbCrLf

        ' For a String, "<> Nothing" means "not empty", so the four pass columns join the SET
        ' clause only when a pass flag is given. With no flag, the stored pass values are left as
        ' they are. With a flag such as "0", those columns are rewritten, and the Else branch
        ' further down makes them NULL.
        If parAcmPassFlag <> Nothing Then
            strSql += "                                      , acmPassFlag = @paracmPassFlag , acmPassDate = @paracmPassDate " & vbCrLf
            strSql += "                                      , acmPassDTime = @paracmPassDTime , acmPassUser = @paracmPassUser " & vbCrLf
        End If

        ' "1=1" lets the key conditions be appended as uniform "And" clauses. Together, acmYear
        ' and acmNo pick the single row that is updated.
        strSql += "                  Where 1=1 " & vbCrLf
        strSql += "                     And acmYear = @paracmYear And acmNo = @parAcmNo " & vbCrLf

        ' Parameters are added to the caller's command before the Try block. On success they are
        ' removed again, so a shared command can be reused for the next statement.
        With parSqlCm
            .Parameters.Add(New SqlParameter("@paracmYear", parAcmYear))
            .Parameters.Add(New SqlParameter("@paracmNo", parAcmNo))
            ' In Visual Basic, a String that is Nothing compares equal to "", so both a missing
            ' and an empty argument bind as DBNull.Value here. The same holds for every IIf(... =
            ' "", DBNull.Value, ...) below.
            .Parameters.Add(New SqlParameter("@paracmKidNum", IIf(parAcmKidNum = "", DBNull.Value, parAcmKidNum)))

            .Parameters.Add(New SqlParameter("@paracmMonth", parAcmMonth))
            .Parameters.Add(New SqlParameter("@paracmDay", parAcmDay))
            .Parameters.Add(New SqlParameter("@paracmBgtKind", IIf(parAcmBgtKind = "", DBNull.Value, parAcmBgtKind)))
            ' An Integer optional defaulting to Nothing is 0, so 0 is the "not given" marker for
            ' the budget year, month and number. Val turns the value into a number, and 0 becomes
            ' a typed SQL NULL. For example, 0 binds as NULL and 113 binds as 113.
            .Parameters.Add(New SqlParameter("@paracmBgtYear", IIf(Val(parAcmBgtYear) = 0, SqlTypes.SqlInt32.Null, parAcmBgtYear)))
            .Parameters.Add(New SqlParameter("@paracmBgtMonth", IIf(Val(parAcmBgtMonth) = 0, SqlTypes.SqlInt32.Null, parAcmBgtMonth)))
            .Parameters.Add(New SqlParameter("@paracmBgtAcmNo", IIf(Val(parAcmBgtAcmNo) = 0, SqlTypes.SqlInt32.Null, parAcmBgtAcmNo)))
            .Parameters.Add(New SqlParameter("@paracmBgtUnitNo", IIf(parAcmBgtUnitNo = "", DBNull.Value, parAcmBgtUnitNo)))
            .Parameters.Add(New SqlParameter("@paracmBgtUnitSubNo", IIf(parAcmBgtUnitSubNo = "", DBNull.Value, parAcmBgtUnitSubNo)))
            .Parameters.Add(New SqlParameter("@paracmWord", IIf(parAcmWord = "", DBNull.Value, parAcmWord)))
            .Parameters.Add(New SqlParameter("@paracmWordNum", IIf(parAcmWordNum = "", DBNull.Value, parAcmWordNum)))
            ' Unlike the budget numbers, a 0 here is written as 0, because CStr of an Integer is
            ' never an empty string. The DBNull branch is never taken for this parameter.
            .Parameters.Add(New SqlParameter("@paracmWordNumSubNo", IIf(CStr(parAcmWordNumSubNo) = "", DBNull.Value, parAcmWordNumSubNo)))
            .Parameters.Add(New SqlParameter("@paracmSourWordNum", IIf(parAcmSourWordNum = "", DBNull.Value, parAcmSourWordNum)))
            .Parameters.Add(New SqlParameter("@paracmTopWordNum", IIf(parAcmTopWordNum = "", DBNull.Value, parAcmTopWordNum)))
            ' The mark date goes through WebDateFun.StrToDate with argument 0. Whatever that
            ' returns, an empty result is stored as NULL. The same pattern is used for the return,
            ' prepay and require dates.
            Dim tmpMarkDate As String = WebDateFun.StrToDate(parAcmMarkDate, 0)
            .Parameters.Add(New SqlParameter("@paracmMarkDate", IIf(tmpMarkDate = "", DBNull.Value, tmpMarkDate)))

            .Parameters.Add(New SqlParameter("@paracmTeaCode", IIf(parAcmTeaCode = "", DBNull.Value, parAcmTeaCode)))

            .Parameters.Add(New SqlParameter("@paracmMarkUnitNo", IIf(parAcmMarkUnitNo = "", DBNull.Value, parAcmMarkUnitNo)))
            .Parameters.Add(New SqlParameter("@paracmMarkUnitSubNo", IIf(parAcmMarkUnitSubNo = "", DBNull.Value, parAcmMarkUnitSubNo)))
            .Parameters.Add(New SqlParameter("@paracmMarkUserNo", IIf(parAcmMarkUserNo = "", DBNull.Value, parAcmMarkUserNo)))

            .Parameters.Add(New SqlParameter("@paracmWorkUnitNo", IIf(parAcmWorkUnitNo = "", DBNull.Value, parAcmWorkUnitNo)))
            .Parameters.Add(New SqlParameter("@paracmWorkUnitSubNo", IIf(parAcmWorkUnitSubNo = "", DBNull.Value, parAcmWorkUnitSubNo)))
            .Parameters.Add(New SqlParameter("@paracmWorkUserNo", IIf(parAcmWorkUserNo = "", DBNull.Value, parAcmWorkUserNo)))

            ' Trim makes a whitespace-only value count as empty, so "  " binds as NULL. A value
            ' with surrounding spaces that is not blank is stored untrimmed. Trim of Nothing gives
            ' "", so missing arguments also become NULL.
            .Parameters.Add(New SqlParameter("@paracmWorkRankNo", IIf(Trim(parAcmWorkRankNo) = "", DBNull.Value, parAcmWorkRankNo)))
            .Parameters.Add(New SqlParameter("@paracmWorkLevelNo", IIf(Trim(parAcmWorkLevelNo) = "", DBNull.Value, parAcmWorkLevelNo)))
            .Parameters.Add(New SqlParameter("@paracmWorkLevelName", IIf(Trim(parAcmWorkLevelName) = "", DBNull.Value, parAcmWorkLevelName)))
            .Parameters.Add(New SqlParameter("@paracmWorkRankKind", IIf(Trim(parAcmWorkRankKind) = "", DBNull.Value, parAcmWorkRankKind)))
            .Parameters.Add(New SqlParameter("@paracmWorkLevelKind", IIf(Trim(parAcmWorkLevelKind) = "", DBNull.Value, parAcmWorkLevelKind)))
            .Parameters.Add(New SqlParameter("@paracmWorkMapNo", IIf(Trim(parAcmWorkMapNo) = "", DBNull.Value, parAcmWorkMapNo)))

            ' Money arguments default to 0, and a 0 amount is stored as SqlMoney.Null rather than
            ' as zero. Negative amounts pass through unchanged. acmDtlMoney and acmPayReMoney
            ' follow the same rule.
            .Parameters.Add(New SqlParameter("@paracmMoney", IIf(parAcmMoney = 0, SqlTypes.SqlMoney.Null, parAcmMoney)))
            .Parameters.Add(New SqlParameter("@paracmMemo", IIf(Trim(parAcmMemo) = "", DBNull.Value, parAcmMemo)))
            .Parameters.Add(New SqlParameter("@paracmSubMemo", IIf(Trim(parAcmSubMemo) = "", DBNull.Value, parAcmSubMemo)))
            ' A bill count of 0 becomes SqlInt32.Null, so a real count of zero cannot be stored
            ' through this method.
            .Parameters.Add(New SqlParameter("@paracmBillCnt", IIf(parAcmBillCnt = 0, SqlTypes.SqlInt32.Null, parAcmBillCnt)))
            .Parameters.Add(New SqlParameter("@paracmRepayKind", IIf(Trim(parAcmRepayKind) = "", DBNull.Value, parAcmRepayKind)))
            .Parameters.Add(New SqlParameter("@paracmDtlMoney", IIf(parAcmDtlMoney = 0, SqlTypes.SqlMoney.Null, parAcmDtlMoney)))
            .Parameters.Add(New SqlParameter("@paracmProdLevelKind", IIf(Trim(parAcmProdLevelKind) = "", DBNull.Value, parAcmProdLevelKind)))
            .Parameters.Add(New SqlParameter("@paracmProdVisaKind", IIf(Trim(parAcmProdVisaKind) = "", DBNull.Value, parAcmProdVisaKind)))
            .Parameters.Add(New SqlParameter("@paracmProdKind", IIf(Trim(parAcmProdKind) = "", DBNull.Value, parAcmProdKind)))
            .Parameters.Add(New SqlParameter("@paracmPayName", IIf(Trim(parAcmPayName) = "", DBNull.Value, parAcmPayName)))
            .Parameters.Add(New SqlParameter("@parAcmPayeeNo", IIf(Trim(parAcmPayeeNo) = "", DBNull.Value, parAcmPayeeNo)))
            .Parameters.Add(New SqlParameter("@parAcmExt", IIf(Trim(parAcmExt) = "", DBNull.Value, parAcmExt)))
            .Parameters.Add(New SqlParameter("@parAcmFimPK", IIf(Trim(parAcmFimPK) = "", DBNull.Value, parAcmFimPK)))
            .Parameters.Add(New SqlParameter("@parAcmFormName", IIf(Trim(parAcmFormName) = "", DBNull.Value, parAcmFormName)))

            .Parameters.Add(New SqlParameter("@parAcmAddInMisFlag", IIf(Trim(parAcmAddInMisFlag) = "", DBNull.Value, parAcmAddInMisFlag)))

            .Parameters.Add(New SqlParameter("@parBPMAccount", IIf(Trim(parBPMAccount) = "", DBNull.Value, parBPMAccount)))
            .Parameters.Add(New SqlParameter("@parBPMDisplayName", IIf(Trim(parBPMDisplayName) = "", DBNull.Value, parBPMDisplayName)))


            .Parameters.Add(New SqlParameter("@paracmPayReMoney", IIf(parAcmPayReMoney = 0, SqlTypes.SqlMoney.Null, parAcmPayReMoney)))
            .Parameters.Add(New SqlParameter("@paracmPayReMemo", IIf(Trim(parAcmPayReMemo) = "", DBNull.Value, parAcmPayReMemo)))

            ' The modify time always comes from the local clock at call time, not from any
            ' argument.
            .Parameters.Add(New SqlParameter("@paracmModifyDTime", DateTime.Now))
            ' When parAcmModifyUser is blank, it binds as NULL. That also stops the CASE
            ' expression for acmUserModifyDTime from ever matching.
            .Parameters.Add(New SqlParameter("@paracmModifyUser", IIf(Trim(parAcmModifyUser) = "", DBNull.Value, parAcmModifyUser)))

            ' This is bound on every call, but it only matters when the pass columns were put into
            ' the SET clause above. A whitespace-only flag such as " " includes those columns yet
            ' binds NULL here, and then takes the Else branch below.
            .Parameters.Add(New SqlParameter("@paracmPassFlag", IIf(Trim(parAcmPassFlag) = "", DBNull.Value, parAcmPassFlag)))

            ' Only the exact flag "1", after trimming, records an approval. Any other non-empty
            ' flag, such as "0", clears the pass date, time and user to NULL. The SQL text refers
            ' to these parameters only when the pass columns were included.
            If Trim(parAcmPassFlag) = "1" Then
                tmpMarkDate = WebDateFun.StrToDate(parAcmPassDate, 0)
                ' When the flag is "1" and the converted pass date is empty, today's date is used,
                ' formatted as yyyy/MM/dd. For example, a blank parAcmPassDate binds as the
                ' current day, while a date that converts to a non-empty string is used as
                ' returned.
                .Parameters.Add(New SqlParameter("@paracmPassDate", IIf(Trim(parAcmPassFlag) = "1", IIf(tmpMarkDate = "", Format(Date.Today, "yyyy/MM/dd"), tmpMarkDate), DBNull.Value)))
                ' acmPassDTime takes the local clock date and time at call time.
                .Parameters.Add(New SqlParameter("@paracmPassDTime", IIf(Trim(parAcmPassFlag) = "1", DateTime.Now, DBNull.Value)))
                ' The pass user is bound as given. Unlike most fields, it has no blank-to-NULL
                ' check here.
                .Parameters.Add(New SqlParameter("@paracmPassUser", IIf(Trim(parAcmPassFlag) = "1", parAcmPassUser, DBNull.Value)))
                .Parameters.Add(New SqlParameter("@parAcmPassMoney", IIf(Val(parAcmPassMoney) = 0, SqlTypes.SqlMoney.Null, Val(parAcmPassMoney))))
                .Parameters.Add(New SqlParameter("@parAcmPassMemo", IIf(parAcmPassMemo = "", DBNull.Value, parAcmPassMemo)))
            Else
                ' The DBNull values here keep every pass parameter defined even when no approval
                ' is recorded. This matters because the SQL may still name them when a non-"1"
                ' flag was supplied.
                .Parameters.Add(New SqlParameter("@paracmPassDate", DBNull.Value))
                .Parameters.Add(New SqlParameter("@paracmPassDTime", DBNull.Value))
                .Parameters.Add(New SqlParameter("@paracmPassUser", DBNull.Value))
                .Parameters.Add(New SqlParameter("@parAcmPassMoney", SqlTypes.SqlMoney.Null))
                .Parameters.Add(New SqlParameter("@parAcmPassMemo", DBNull.Value))
            End If

            ' The unit-pass columns are always in the SET clause. Omitting parAcmUnitPassFlag
            ' therefore clears the flag and all four related columns to NULL.
            .Parameters.Add(New SqlParameter("@parAcmUnitPassFlag", IIf(parAcmUnitPassFlag <> Nothing, parAcmUnitPassFlag, DBNull.Value)))
            ' Concatenating with "" turns Nothing into "", so a missing flag safely fails this
            ' test instead of needing a separate null check.
            If (parAcmUnitPassFlag & "") = "1" Then
                .Parameters.Add(New SqlParameter("@parAcmUnitPassMemo", IIf(parAcmUnitPassMemo <> Nothing, parAcmUnitPassMemo, DBNull.Value)))
                .Parameters.Add(New SqlParameter("@parAcmUnitPassDate", IIf(parAcmUnitPassDate <> Nothing, parAcmUnitPassDate, DBNull.Value)))
                .Parameters.Add(New SqlParameter("@parAcmUnitPassUser", IIf(parAcmUnitPassUser <> Nothing, parAcmUnitPassUser, DBNull.Value)))
                ' Unit-pass money defaults to -1.0, and only values above -1 are kept. For
                ' example, 0 binds as 0, -1 binds as NULL and 250.5 binds as 250.5. This differs
                ' from the other money fields, where 0 means NULL.
                .Parameters.Add(New SqlParameter("@parAcmUnitPassMoney", IIf(parAcmUnitPassMoney > -1, parAcmUnitPassMoney, SqlTypes.SqlMoney.Null)))
            Else
                ' Any flag other than "1", including a missing one, writes NULL to the unit-pass
                ' memo, date, user and money, whatever values were passed in.
                .Parameters.Add(New SqlParameter("@parAcmUnitPassMemo", DBNull.Value))
                .Parameters.Add(New SqlParameter("@parAcmUnitPassDate", DBNull.Value))
                .Parameters.Add(New SqlParameter("@parAcmUnitPassUser", DBNull.Value))
                .Parameters.Add(New SqlParameter("@parAcmUnitPassMoney", SqlTypes.SqlMoney.Null))

            End If

            .Parameters.Add(New SqlParameter("@paracmFinalKind", IIf(Trim(parAcmFinalKind) = "", DBNull.Value, parAcmFinalKind)))
            ' The final date is stored as the raw trimmed-check string, without
            ' WebDateFun.StrToDate conversion.
            .Parameters.Add(New SqlParameter("@paracmFinalDate", IIf(Trim(parAcmFinalDate) = "", DBNull.Value, parAcmFinalDate)))
            .Parameters.Add(New SqlParameter("@parAcmSubsidyCode", IIf(Trim(parAcmSubsidyCode) = "", DBNull.Value, parAcmSubsidyCode)))

            .Parameters.Add(New SqlParameter("@parAcmEmpNo", IIf(Trim(parAcmEmpNo) = "", DBNull.Value, parAcmEmpNo)))

            .Parameters.Add(New SqlParameter("@parAcmDate", IIf(Trim(parAcmDate) = "", DBNull.Value, parAcmDate)))
            .Parameters.Add(New SqlParameter("@parAcmEtcPayMent", IIf(Trim(parAcmEtcPayMent) = "", DBNull.Value, parAcmEtcPayMent)))
            .Parameters.Add(New SqlParameter("@parAcmAutoPrePayFlag", IIf(Trim(parAcmAutoPrePayFlag) = "", DBNull.Value, parAcmAutoPrePayFlag)))
            .Parameters.Add(New SqlParameter("@parAcmReadyFlag", IIf(Trim(parAcmReadyFlag) = "", DBNull.Value, parAcmReadyFlag)))

            .Parameters.Add(New SqlParameter("@parAcmProdDepCode", IIf(Trim(parAcmProdDepCode) = "", DBNull.Value, parAcmProdDepCode)))
            .Parameters.Add(New SqlParameter("@parAcmVisaKindCode", IIf(Trim(parAcmVisaKindCode) = "", DBNull.Value, parAcmVisaKindCode)))
            .Parameters.Add(New SqlParameter("@parAcmProdMethodCode", IIf(Trim(parAcmProdMethodCode) = "", DBNull.Value, parAcmProdMethodCode)))
            ' This value is written only when the CASE in the SET clause finds the modifier is the
            ' row's creator. Otherwise the bound value is ignored.
            .Parameters.Add(New SqlParameter("@parAcmUserModifyDTime", IIf(Trim(parAcmUserModifyDTime) = "", DBNull.Value, parAcmUserModifyDTime)))
            .Parameters.Add(New SqlParameter("@parAcmAutoBidFlag", IIf(Trim(parAcmAutoBidFlag) = "", DBNull.Value, parAcmAutoBidFlag)))

            ' Pay hours of 0 or less, including the default Nothing (0), bind as DBNull.Value.
            ' Only positive hours are stored.
            .Parameters.Add(New SqlParameter("@parAcmPayHour", IIf(parAcmPayHour > 0, parAcmPayHour, DBNull.Value)))
            Dim tmpReturnDate As String = WebDateFun.StrToDate(parAcmReturnDate, 0)
            .Parameters.Add(New SqlParameter("@parAcmReturnDate", IIf(tmpReturnDate = "", DBNull.Value, tmpReturnDate)))
            .Parameters.Add(New SqlParameter("@paracmBaseItemsKindCode", IIf(Trim(parAcmBaseItemsKindCode) = "", DBNull.Value, parAcmBaseItemsKindCode)))

            Dim tmpPrePayDate As String = WebDateFun.StrToDate(parAcmPrePayDate, 0)
            .Parameters.Add(New SqlParameter("@parAcmPrePayDate", IIf(tmpPrePayDate = "", DBNull.Value, tmpPrePayDate)))

            .Parameters.Add(New SqlParameter("@parAcmRequireDepCode", IIf(Trim(parAcmRequireDepCode) = "", DBNull.Value, parAcmRequireDepCode)))


            .Parameters.Add(New SqlParameter("@parAcmRequireUserName", IIf(Trim(parAcmRequireUserName) = "", DBNull.Value, parAcmRequireUserName)))
            .Parameters.Add(New SqlParameter("@parAcmCateGrpFlag", IIf(Trim(parAcmCateGrpFlag) = "", DBNull.Value, parAcmCateGrpFlag)))

            Dim tmpRequireDate As String = WebDateFun.StrToDate(parAcmRequireDate, 0)
            .Parameters.Add(New SqlParameter("@parAcmRequireDate", IIf(tmpRequireDate = "", DBNull.Value, tmpRequireDate)))

            .Parameters.Add(New SqlParameter("@parAcmSelfProdFlag", IIf(Trim(parAcmSelfProdFlag) = "", DBNull.Value, parAcmSelfProdFlag)))
            .Parameters.Add(New SqlParameter("@parAcmReserveFlag", IIf(Trim(parAcmReserveFlag) = "", DBNull.Value, parAcmReserveFlag)))
            .Parameters.Add(New SqlParameter("@parAcmReserveWordNum", IIf(Trim(parAcmReserveWordNum) = "", DBNull.Value, parAcmReserveWordNum)))
            .Parameters.Add(New SqlParameter("@parAcmActKind", IIf(Trim(parAcmActKind) = "", DBNull.Value, parAcmActKind)))
        End With

        Try
            ' The SQL text is attached only after all parameters are bound. The command text and
            ' the parameter set therefore describe the same statement when it runs.
            parSqlCm.CommandText = strSql
            ' MsDbFun.GetDbVal runs the UPDATE on the prepared command. Its return value is not
            ' used, so this method does not report how many rows changed: a key that matches no
            ' row still returns "Y".
            MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            ' Clearing happens only on success. If an exception reaches the Catch, the added
            ' parameters remain on a caller-owned command.
            parSqlCm.Parameters.Clear()
            ' This call commits only when it owns the transaction. Otherwise the caller decides
            ' when to commit, and "Y" only means the statement ran without error.
            If _tmpDB = True Then parTrans.Commit()
            EditActMainData = "Y"
        Catch err As Exception
            ' On a failure this call owns, it rolls back first and then shows the exception
            ' message through WebMsgFun.Show. It returns "N" instead of throwing.
            If _tmpDB = True Then
                parTrans.Rollback()
                WebMsgFun.Show(err.Message)
            Else
                ' When the caller owns the transaction, nothing is rolled back here. The exception
                ' goes back to the caller, so the "N" assignment below is not reached on this
                ' path.
                Throw err
            End If
            EditActMainData = "N"
        Finally
            ' Disposal in Finally runs on both success and failure, but only for a command and
            ' connection this call owns. A caller-owned connection stays open for further
            ' statements in the same transaction.
            If _tmpDB = True Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Function

End Class
