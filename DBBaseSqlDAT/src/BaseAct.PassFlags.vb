Imports System.Data.SqlClient
Imports ToolsFun

Partial Public Class BaseAct

    ''' <summary>
    ''' Builds the whole query as text and returns the table from MsDbFun.GetDbTable on parCn, which
    ''' may be Nothing. Every filter argument goes unchanged to GetAllVisaSql, and for some stage
    ''' flags also to BaseActVisaMore.GetAllVisaMoreSql. This method adds only the outer wrapping,
    ''' the optional union and the Order By.
    ''' </summary>
    Public Shared Function GetAllVisaDT(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = -1, Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcpPayYear As Integer = -1, Optional ByVal parAcpPayNo As Integer = -1, Optional ByVal parAcpPayNo1 As Integer = -1, Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parAcmMonth As Integer = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As Integer = -1, Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing, Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parOulYear As Integer = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parBgtSourceCode As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing, Optional ByVal parAccKindCode As String = Nothing, Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvMoney As Double = Nothing, Optional ByVal parAcvPrePayFlag As String = Nothing, Optional ByVal parAcvBgtYear As Integer = Nothing, Optional ByVal parAcvBgtMonth As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parVisaStageFlag As String = "0", Optional ByVal parBaseAcmKidNum As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parAcmReadyFlag As String = Nothing) As DataTable
        Dim aryWhere As String

        ' The first builder's query becomes derived table VS inside the outer derived table DS.
        ' Select Distinct * over DS then drops rows that are identical in every column, including
        ' duplicates that the Union All below lets through. parAcmReadyFlag reaches only this
        ' first builder; the second one is given Nothing.
        aryWhere = "Select Distinct * 
               From ( Select * From (  
" & GetAllVisaSql(parAcmYear, parAcmNoPrv, parAcmNo, parAcmNo1, parAcmNo2, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcmKidNum _
        , parAcmMonth, parAcmWordNum, parAcmPassFlag, parSMonth, parEMonth _
        , parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parOulYear, parPlanCode, parOulCode, parBgtSourceCode _
        , parAcvBizCode, parAccKindCode, parAcvMemo, parAcvMoney, parAcvPrePayFlag, parAcvBgtYear, parAcvBgtMonth _
        , parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, parBaseAcmKidNum, parAcmReadyFlag) & vbCrLf & ") VS " & vbCrLf

        ' Only the text before the first "-" of the stage flag is read, through Val. For example
        ' "31-2" gives 31 and "2" gives 2, so both add the union, while "1" or "12" do not. A
        ' non-numeric leading part gives 0, which adds nothing.
        If (Val(parVisaStageFlag.Split("-")(0)) >= 30 And Val(parVisaStageFlag.Split("-")(0)) <= 33) Or (Val(parVisaStageFlag.Split("-")(0)) = 3) Or (Val(parVisaStageFlag.Split("-")(0)) = 2) Then
            ' The outer query selects * across the Union All. Both builders must therefore return
            ' the same number of columns, in compatible types and in the same order.
            aryWhere &= " Union All Select * From ( " & vbCrLf & BaseActVisaMore.GetAllVisaMoreSql(parAcmYear, parAcmNoPrv, parAcmNo, parAcmNo1, parAcmNo2, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcmKidNum _
                , parAcmMonth, parAcmWordNum, parAcmPassFlag, parSMonth, parEMonth _
                , parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parOulYear, parPlanCode, parOulCode, parBgtSourceCode _
                , parAcvBizCode, parAccKindCode, parAcvMemo, parAcvMoney, parAcvPrePayFlag, parAcvBgtYear, parAcvBgtMonth _
                , parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, parBaseAcmKidNum, Nothing) & vbCrLf & ") VM " & vbCrLf
        End If
        ' This closes DS, the derived table opened right after Select Distinct *, whether or not
        ' the union was added.
        aryWhere &= ") DS " & vbCrLf

        aryWhere &= " Order By  " & vbCrLf
        ' VB treats a Nothing string as equal to "", so an empty order text also falls to the
        ' default ordering. Any order text that is given is appended as is and must be a valid
        ' Order By list over DS's columns.
        If parOrderTxt <> Nothing Then
            aryWhere &= parOrderTxt
        Else
            ' This keeps up to the first two characters of the flag, unlike the split on "-"
            ' above. "31-2" gives "31", but "3-1" gives "3-", which matches no case and falls to
            ' Case Else. The default flag "0" orders by year, then word number and number
            ' descending.
            Select Case Left(parVisaStageFlag, 2)
                Case "0"
                    aryWhere &= " acmYear, acmWordNum Desc, acmNo Desc "
                Case "1"
                    aryWhere &= " acmYear, acmWordNum Desc, acmNo Desc "
                Case "2"
                    aryWhere &= " acmYear, acmWordNum Desc, acmNo, acmNo1 Desc "
                Case "3"
                    aryWhere &= " acmYear, acmWordNum Desc, acmNo, acmNo1 Desc "
                Case "11"
                    aryWhere &= " acmYear, acmWordNum Desc, acmNo, acmNo1 Desc "
                Case "12"
                    aryWhere &= " acmYear, acmWordNum Desc, acmNo, acmNo1, acmNo2, acpPayNo  Desc "
                Case "30"
                    aryWhere &= " acmNo, acvNo "
                Case "31"
                    aryWhere &= " acmNo, acvNo "
                Case "32"
                    aryWhere &= " acmNo, acvNo "
                Case "33"
                    aryWhere &= " acmNo, acvNo "
                Case "41"
                    aryWhere &= " acmNo, acvNo "
                Case "42"
                    aryWhere &= " acmNo, acvNo "
                Case Else
                    ' Order By 1 sorts by the first column of DS, whichever column the builders
                    ' put first.
                    aryWhere &= " 1 "
            End Select
        End If

        Return MsDbFun.GetDbTable(aryWhere, Nothing, parCn, Nothing, -1)

    End Function

#Region "UpdateSecrearyFlag()"
    ''' <summary>
    ''' Writes the assessment flag, user, date, time, memo and money to actMainProd, then stamps the
    ''' modify user and time on actMain. Both statements run as one batch on the same command and
    ''' transaction. The method returns "Y", or "N" when it owns the transaction, and otherwise lets
    ''' the error propagate.
    ''' </summary>
    Public Shared Function UpdateSecrearyFlag(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcmPassFlag As String _
                                              , Optional ByVal parAcmPassUser As String = Nothing, Optional ByVal parAcmProdAssDate As String = Nothing, Optional ByVal parAcmProdAssMoney As Double = -1 _
                                              , Optional ByVal parAcmProdAssMemo As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing _
                                              , Optional ByVal parTrans As SqlTransaction = Nothing _
                                              , Optional ByVal parAcmPassDTime As String = Nothing) As String
        Dim aryWhere As String

        aryWhere = " Update actMainProd Set acmProdAssFlag =@parAcmPassFlag  "
        aryWhere &= "  , acmProdAssUser=@parAcmProdAssUser, acmProdAssDate =@parAcmProdAssDate " & vbCrLf _
                    & "  , acmProdAssDTime=@parAcmProdAssDTime, acmProdAssMemo=@parAcmProdAssMemo " & vbCrLf _
                    & "  , acmProdAssMoney=@parAcmProdAssMoney  "

        ' Because of IsNull, a parAcmNo1 of 0 also matches rows whose acmNo1 is NULL. For example,
        ' year 2023, number 15 and sub number 0 matches rows with acmNo1 0 or NULL.
        aryWhere &= " Where acmYear=@parAcmYear  And acmNo=@parAcmNo  And IsNull(acmNo1,0) = @parAcmNo1 "
        ' This second statement filters actMain only by year and number, so every actMain row with
        ' that key is stamped. It reuses @parAcmProdAssDTime, so both tables get the same
        ' timestamp.
        aryWhere &= ";
         Update actMain Set acmModifyUser=@parAcmModifyUser,  acmModifyDTime=@parAcmProdAssDTime 
   Where acmYear=@parAcmYear  And acmNo=@parAcmNo "
        ' LocalTrans decides, below, whether this method commits or rolls back, shows the error or
        ' rethrows it, and disposes of the command and connection.
        Dim LocalTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        With parSqlCm
            .CommandText = aryWhere
            .CommandType = CommandType.Text
            ' The command may have been used before within the caller's transaction, so earlier
            ' parameters are removed. Otherwise duplicate names would break the batch.
            .Parameters.Clear()

            With .Parameters
                ' A Nothing flag is sent as an empty string, not NULL.
                .Add(New SqlParameter("@parAcmPassFlag", If(parAcmPassFlag, "")))
                ' The test uses <> Nothing, so an empty user is stored as NULL, the same as an
                ' omitted one.
                .Add(New SqlParameter("@parAcmProdAssUser", IIf(parAcmPassUser <> Nothing, parAcmPassUser, DBNull.Value)))
                ' When no date is given, today's date with no time part is stored, not NULL.
                .Add(New SqlParameter("@parAcmProdAssDate", IIf(parAcmProdAssDate <> Nothing, parAcmProdAssDate, DateTime.Today.Date)))
                ' A given time is sent as text and left for SQL Server to convert. Otherwise the
                ' current local time is used.
                If parAcmPassDTime <> Nothing Then
                    .Add(New SqlParameter("@parAcmProdAssDTime", parAcmPassDTime))
                Else
                    .Add(New SqlParameter("@parAcmProdAssDTime", Now))
                End If
                ' The modify user is the pass user with the literal "-(代)" removed, so "A-(代)" is
                ' stored as "A" on actMain. The unchanged text goes to acmProdAssUser.
                .Add(New SqlParameter("@parAcmModifyUser", IIf(parAcmPassUser <> Nothing, Replace(parAcmPassUser, "-(代)", ""), DBNull.Value)))
                .Add(New SqlParameter("@parAcmProdAssMemo", IIf(parAcmProdAssMemo <> Nothing, parAcmProdAssMemo, DBNull.Value)))
                ' Any amount of -1 or less, including the default, is stored as NULL. Anything
                ' greater is stored as given, so 0 is saved as 0 and -0.5 as -0.5.
                .Add(New SqlParameter("@parAcmProdAssMoney", IIf(parAcmProdAssMoney > -1, parAcmProdAssMoney, SqlTypes.SqlMoney.Null)))
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
            End With

            Try
                ' GetDbVal runs both statements, and its returned value is not used. Success is
                ' judged only by the absence of an exception.
                MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)

                If LocalTrans Then
                    parTrans.Commit()
                End If
                Return "Y"
            Catch ex As System.Exception
                If LocalTrans Then
                    parTrans.Rollback()
                    WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
                ' This is reached only when LocalTrans is True, because the other branch has
                ' already thrown.
                Return "N"
            Finally
                ' Disposal happens only in local mode. A caller's command and connection stay
                ' usable for its later steps.
                If LocalTrans Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function
#End Region
#Region "UpdateAccPassFlag()"
    '... 更新會計審核狀態-主管批准 2019-12-10
    Public Shared Function UpdateAccPassFlag(ByVal parTableName As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                              , ByVal parAcmPassFlag As String, Optional ByVal parAcmPassDate As String = Nothing _
                                              , Optional ByVal parAcmPassUser As String = Nothing, Optional ByVal parAcmPassMoney As Double = -1 _
                                              , Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcmPassMemo As String = Nothing _
                                              , Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing _
                                              , Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parAcmPassDTime As String = Nothing) As String
        Dim aryWhere As String

        ' The table name is joined into the text, so it must name a table that has every acm pass
        ' and modify column listed here. Unlike the other two update methods, the pass user is
        ' written to acmModifyUser unchanged, with no "-(代)" removal.
        aryWhere = " Update " & parTableName & "  Set acmPassFlag =@parAcmPassFlag  " & vbCrLf _
                & "               , acmPassDate =@parAcmPassDate , acmPassDTime=@parAcmPassDTime,  acmPassUser=@parAcmPassUser  " & vbCrLf _
                & "               , acmPassMoney=@parAcmpassMoney, acmPassMemo =@parAcmPassMemo   " & vbCrLf _
                & "               , acmModifyUser=@parAcmPassUser,  acmModifyDTime=@parAcmPassDTime " & vbCrLf

        aryWhere &= " Where acmYear=@parAcmYear  And acmNo=@parAcmNo "
        ' A sub number below 0, such as the default -1, adds no filter, so every row with that
        ' year and number is updated. A value of 0 adds acmNo1 = 0, which does not match rows
        ' where acmNo1 is NULL.
        If parAcmNo1 > -1 Then
            aryWhere &= "And acmNo1=@parAcmNo1 "
        End If
        If parAcmNo2 > -1 Then
            aryWhere &= "And acmNo2=@parAcmNo2 "
        End If

        Dim LocalTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        With parSqlCm
            .CommandText = aryWhere
            .CommandType = CommandType.Text
            ' The connection is set explicitly here, after ChecMSDbCon has run.
            .Connection = parCn

            With .Parameters
                .Clear()
                .Add(New SqlParameter("@parAcmPassFlag", If(parAcmPassFlag, "")))
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))

                If parAcmPassDTime <> Nothing Then
                    .Add(New SqlParameter("@parAcmPassDTime", parAcmPassDTime))
                Else
                    .Add(New SqlParameter("@parAcmPassDTime", Date.Now))
                End If
                ' This uses IsNot Nothing, so an empty user is stored as an empty string. The date
                ' and memo use <> Nothing, so an empty value for either of them becomes NULL.
                .Add(New SqlParameter("@parAcmPassUser", IIf(parAcmPassUser IsNot Nothing, parAcmPassUser, DBNull.Value)))
                .Add(New SqlParameter("@parAcmPassDate", IIf(parAcmPassDate <> Nothing, parAcmPassDate, DBNull.Value)))
                ' Only exactly -1 becomes NULL. For example -2 is stored as -2, and 0 is stored as
                ' 0.
                .Add(New SqlParameter("@parAcmpassMoney", IIf(parAcmPassMoney = -1, SqlTypes.SqlMoney.Null, parAcmPassMoney)))
                .Add(New SqlParameter("@parAcmPassMemo", IIf(parAcmPassMemo <> Nothing, parAcmPassMemo, DBNull.Value)))
                ' These must use the same tests as the Where clauses above. A clause without its
                ' parameter, or a parameter without its clause, makes the statement fail or
                ' change.
                If parAcmNo1 > -1 Then
                    .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                End If
                If parAcmNo2 > -1 Then
                    .Add(New SqlParameter("@parAcmNo2", parAcmNo2))
                End If

            End With

            Try
                MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)

                If LocalTrans Then
                    parTrans.Commit()
                End If
                Return "Y"
            Catch ex As System.Exception
                If LocalTrans Then
                    parTrans.Rollback()
                    WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
                Return "N"
            Finally
                If LocalTrans Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function
#End Region
#Region "UpdateAcmUnitPassFlag()"
    '... 更新會計單位審核狀態-單位審核 2020-04-16
    Public Shared Function UpdateAcmUnitPassFlag(ByVal parTableName As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                              , ByVal parAcmUnitPassFlag As String, Optional ByVal parAcmUnitPassDate As String = Nothing _
                                               , Optional ByVal parAcmUnitPassUser As String = Nothing, Optional ByVal parAcmUnitPassMoney As Double = 0 _
                                               , Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcmUnitPassMemo As String = Nothing _
                                               , Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing _
                                               , Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parAcmUnitPassDTime As String = Nothing) As String
        Dim aryWhere As String

        ' This has the same shape as UpdateAccPassFlag but writes the unit-pass columns. The
        ' default amount here is 0, and only -1 becomes NULL, so an omitted amount is stored as 0.
        aryWhere = " Update " & parTableName & "  Set acmUnitPassFlag =@parAcmUnitPassFlag  " & vbCrLf _
                & "               , acmUnitPassDate =@parAcmUnitPassDate , acmUnitPassDTime=@parAcmUnitPassDTime,  acmUnitPassUser=@parAcmUnitPassUser   " & vbCrLf _
                & "               , AcmUnitPassMoney=@parAcmUnitPassMoney, acmUnitPassMemo =@parAcmUnitPassMemo " & vbCrLf _
                & "               , acmModifyUser=@parAcmModifyUser,  acmModifyDTime=@parAcmUnitPassDTime " & vbCrLf

        aryWhere &= " Where acmYear=@parAcmYear  And acmNo=@parAcmNo "
        ' As in UpdateAccPassFlag, a sub number below 0 widens the update to every acmNo1 and
        ' acmNo2 under the year and number.
        If parAcmNo1 > -1 Then
            aryWhere &= "And acmNo1=@parAcmNo1 "
        End If
        If parAcmNo2 > -1 Then
            aryWhere &= "And acmNo2=@parAcmNo2 "
        End If

        Dim LocalTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        With parSqlCm
            .CommandText = aryWhere
            .CommandType = CommandType.Text
            .Connection = parCn

            With .Parameters
                .Clear()
                .Add(New SqlParameter("@parAcmUnitPassFlag", If(parAcmUnitPassFlag, "")))
                If parAcmUnitPassDTime <> Nothing Then
                    .Add(New SqlParameter("@parAcmUnitPassDTime", parAcmUnitPassDTime))
                Else
                    .Add(New SqlParameter("@parAcmUnitPassDTime", Date.Now))
                End If
                .Add(New SqlParameter("@parAcmUnitPassUser", IIf(parAcmUnitPassUser IsNot Nothing, parAcmUnitPassUser, DBNull.Value)))
                .Add(New SqlParameter("@parAcmUnitPassDate", IIf(parAcmUnitPassDate <> Nothing, parAcmUnitPassDate, DBNull.Value)))
                ' The modify user drops the literal "-(代)" from the unit-pass user, while
                ' acmUnitPassUser keeps the full text.
                .Add(New SqlParameter("@parAcmModifyUser", IIf(parAcmUnitPassUser IsNot Nothing, Replace(parAcmUnitPassUser, "-(代)", ""), DBNull.Value)))
                .Add(New SqlParameter("@parAcmUnitPassMoney", IIf(parAcmUnitPassMoney = -1, SqlTypes.SqlMoney.Null, parAcmUnitPassMoney)))
                .Add(New SqlParameter("@parAcmUnitPassMemo", IIf(parAcmUnitPassMemo <> Nothing, parAcmUnitPassMemo, DBNull.Value)))
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                If parAcmNo1 > -1 Then
                    .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                End If
                If parAcmNo2 > -1 Then
                    .Add(New SqlParameter("@parAcmNo2", parAcmNo2))
                End If

            End With

            Try
                ' Success is judged only by the absence of an exception. The number of updated
                ' rows is not checked, so a key that matches nothing still returns "Y".
                MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)

                If LocalTrans Then
                    parTrans.Commit()
                End If
                Return "Y"
            Catch ex As System.Exception
                If LocalTrans Then
                    parTrans.Rollback()
                    WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
                Return "N"
            Finally
                If LocalTrans Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function
#End Region
    Public Shared Function CheckCloseFlag(ByVal parAcmWordNum As String) As String

    End Function
    '送產品核定====================================================
    Public Overloads Function GetProdQuotationDT(ByVal parAcmYear As Integer,
                                                Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As String = Nothing,
                                        Optional ByVal parAcmKidNum As String = "Prod",
                                        Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing,
                                        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim aryWhere As String

        ' The main query joins each actMain row of the given kind and year to its actVisa rows by
        ' year and number. The kind and year are placed directly in the text.
        aryWhere = " Select  
           M.acmYear, M.acmNo, M.acmMarkDate, X.acmWordNum, M.acmWorkUnitNo 
           , X.acmMoney, M.acmMemo, M.acmModifyUser   
       From actMain M Join actVisa V On M.acmKidNum='" & parAcmKidNum & "' And M.acmYear=" & parAcmYear & "
                           And M.acmYear=V.acmYear And M.acmNo=V.acmNo 
"
        ' Subquery X groups actMain rows by a word number that comes from acmTopWordNum, else
        ' acmSourWordNum, else acmWordNum. NULLIF turns empty strings into NULL so they fall
        ' through. For example, a top of '' and a source of 'B' give 'B'. X then sums acmMoney per
        ' group and year.
        aryWhere &= " Join (  
                 SELECT  
                                      IsNull(IsNull     (NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')) , acmWordNum) AS acmWordNum  
                                   , Z.acmYear, Sum(Z.acmMoney) as acmMoney    
                         FROM actMain Z    
                         Where  Z.acmYear = " & parAcmYear & "
"
        If parAcmPassFlag > -1 Then
            aryWhere &= " And IsNull(acmPassFlag,'0') ='" & parAcmPassFlag & "'" & vbCrLf
        End If
        If parAcmKidNum <> "" Then
            aryWhere &= " And Z.acmKidNum ='" & parAcmKidNum & "'" & vbCrLf
        End If

        If parAcmKidNum <> Nothing Then
            aryWhere &= " And Z.acmKidNum ='" & parAcmKidNum & "'" & vbCrLf
        End If
        ' The Group By must repeat the full expression, because SQL Server does not allow grouping
        ' by the column alias. The join back on word number and year gives each main row its
        ' group's total as X.acmMoney.
        aryWhere &= "                          GROUP BY   IsNull(IsNull(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear 
          ) X On    
                      X.acmWordNum = M.acmWordNum  
            AND X.acmyear = M.acmYear      "



        Dim aryWhere1 As String


        aryWhere1 = " Select  
           M1.acmYear, M1.acmNo, M1.acmMarkDate, M.acmWordNum, M1.acmWorkUnitNo 
           , M1.acmMomey, M1.acmMemo, M1.acmModifyUser  
       From 
               actMain1 M1 Join actVisa1 V1 On M1.acmKidNum='" & parAcmKidNum & "' And M1.acmYear=" & parAcmYear & "
                           And M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1 
               Left Join actMain M On M.acmYear =M1.acmYear And M.acmNo=M1.acmNo  
               Left Join actVisa V On V1.acmYear =V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo  
       Where 1=1 
"
        If parAcmPassFlag > -1 Then
            aryWhere &= " And IsNull(M1.acmPassFlag,'0') ='" & parAcmPassFlag & "'" & vbCrLf
        End If

    End Function

End Class
