' Writes one row into the actMain2 table through a single shared function of the partial BaseAct
' class, binding every value as a named SqlClient parameter. It takes an optional command,
' transaction and connection, and the flag returned by BaseFun.ChecMSDbCon decides the rest of the
' flow. When the flag is True, this function commits or rolls back, then disposes the command and
' closes the connection itself. When it is False, it leaves all three to the caller and rethrows
' any error. Blank text, zero numbers and unset optional arguments become database NULLs, and the
' result is "Y" on success or "N" after a rolled-back failure.
Imports System
Imports System.Web
Imports System.HttpCookie
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Text.StringBuilder

Imports ToolsFun.CookieFun
Imports ToolsFun.ExportExcelFun
Imports ToolsFun.HtmlFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebMsgFun

Imports DB.BaseSql.DS
Imports MyDBTools


Partial Public Class BaseAct


#Region "Start 營造廠"


#Region "Insert"

    ''' <summary>
    ''' Insert 作業資料主檔
    ''' </summary>
    Public Shared Function InsertActMain2Data(ByVal parAcmYear As Integer, _
                                 ByVal parAcmNo As Integer, _
                                 ByVal parAcmNo1 As Integer, _
                                 ByVal parAcmNo2 As Integer, _
                                 ByVal parAcmMonth As Integer, _
                                 ByVal parAcmDay As Integer, _
                                 ByVal parAcmDate As String, _
                                 Optional ByVal parAcmMarkDate As String = Nothing, _
                                 Optional ByVal parAcmTeaCode As String = Nothing, _
                                 Optional ByVal parAcmMarkUnitNo As String = Nothing, _
                                 Optional ByVal parAcmMarkUnitSubNo As String = Nothing, _
                                 Optional ByVal parAcmMarkUserNo As String = Nothing, _
                                 Optional ByVal parAcmMoney As Double = 0, _
                                 Optional ByVal parAcmMemo As String = Nothing, _
                                 Optional ByVal parAcmCreateDTime As String = Nothing, _
                                 Optional ByVal parAcmCreateUser As String = Nothing, _
                                 Optional ByVal parAcmModifyDTime As String = Nothing, _
                                 Optional ByVal parAcmModifyUser As String = Nothing, _
                                 Optional ByVal parAcmPassFlag As String = Nothing, _
                                 Optional ByVal parAcmPassDate As String = Nothing, _
                                 Optional ByVal parAcmPassDTime As String = Nothing, _
                                 Optional ByVal parAcmPassUser As String = Nothing, _
                                 Optional ByVal parAcmProdCaseNum As String = Nothing, _
                                 Optional ByVal parAcmProdCaseName As String = Nothing, _
                                 Optional ByVal parAcmProdCaseDate As String = Nothing, _
                                 Optional ByVal parAcmProdCaseVDate As String = Nothing, _
                                 Optional ByVal paracmProdCaseSDate As String = Nothing, _
                                 Optional ByVal paracmProdCaseEDate As String = Nothing, _
                                 Optional ByVal parAcmProdCaseKind As String = Nothing, _
                                 Optional ByVal parAcmPayName As String = Nothing, _
                                 Optional ByVal parAcmSubsidyCode As String = Nothing, _
                                 Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                 Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing, _
                                 Optional ByVal parCn As SqlClient.SqlConnection = Nothing, _
                                 Optional ByVal parAcmProdNumBidNo As Integer = 0, _
                                 Optional ByVal parAcmSubMemo As String = Nothing _
                                 ) As String

        '檢查 Open Connection 
        Dim blnUseTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        Dim strSql As String

        ' The statement names 33 columns, and each value is bound by its parameter name, so the
        ' order of the Add calls below need not follow this column list. Every name here still
        ' needs a matching Add, or SQL Server rejects the insert.
        strSql = " Insert Into actMain2 ( " & _
                     "  acmYear, " & _
                     "  acmNo, " & _
                     "  acmNo1, " & _
                     "  acmNo2 , " & _
                     "  acmMonth, " & _
                     "  acmDay, " & _
                     "  acmMarkDate , " & _
                     "  acmTeaCode, " & _
                     "  acmMarkUnitNo , " & _
                     "  acmMarkUnitSubNo, " & _
                     "  acmMarkUserNo, " & _
                     "  acmMoney, " & _
                     "  acmMemo , " & _
                     "  acmCreateDTime, " & _
                     "  acmCreateUser, " & _
                     "  acmModifyDTime, " & _
                     "  acmModifyUser , " & _
                     "  acmPassFlag, " & _
                     "  acmPassDate, " & _
                     "  acmPassDTime, " & _
                     "  acmPassUser, " & _
                     "  acmProdCaseKind  , " & _
                     "  acmProdCaseNum, " & _
                     "  acmProdCaseName , " & _
                     "  acmProdCaseDate, " & _
                     "  acmProdCaseVDate , " & _
                     "  acmProdCaseSDate, " & _
                     "  acmProdCaseEDate, " & _
                     "  acmPayName , " & _
                     "  acmSubsidyCode, " & _
                     "  acmDate, " & _
                     "  acmProdNumBidNo , " & _
                     "  acmSubMemo " & vbCrLf & _
                     ") Values ( " & _
                     "  @paracmYear, " & _
                     "  @paracmNo, " & _
                     "  @paracmNo1, " & _
                     "  @paracmNo2 , " & _
                     "  @paracmMonth, " & _
                     "  @paracmDay, " & _
                     "  @paracmMarkDate  , " & _
                     "  @paracmTeaCode, " & _
                     "  @paracmMarkUnitNo , " & _
                     "  @paracmMarkUnitSubNo, " & _
                     "  @paracmMarkUserNo, " & _
                     "  @paracmMoney, " & _
                     "  @paracmMemo , " & _
                     "  @paracmCreateDTime, " & _
                     "  @paracmCreateUser, " & _
                     "  @paracmModifyDTime, " & _
                     "  @paracmModifyUser , " & _
                     "  @paracmPassFlag, " & _
                     "  @paracmPassDate, " & _
                     "  @paracmPassDTime, " & _
                     "  @paracmPassUser, " & _
                     "  @paracmProdCaseKind , " & _
                     "  @paracmProdCaseNum, " & _
                     "  @paracmProdCaseName , " & _
                     "  @paracmProdCaseDate, " & _
                     "  @paracmProdCaseVDate , " & _
                     "  @paracmProdCaseSDate, " & _
                     "  @paracmProdCaseEDate, " & _
                     "  @paracmPayName , " & _
                     "  @parAcmSubsidyCode, " & _
                     "  @parAcmDate, " & _
                     "  @parAcmProdNumBidNo , " & _
                     "  @parAcmSubMemo " & vbCrLf & _
                     ")"

        ' The caller's command object is used directly, so the parameters added below go into its
        ' own collection until they are cleared after the insert.
        Dim sqlCm As SqlClient.SqlCommand = parSqlCm

        Try

            With sqlCm.Parameters
                ' parDate holds each converted date string in turn and is reassigned before every
                ' date parameter, so one date never carries into the next.
                Dim parDate As String

                ' The six integer key parts are required arguments and are always sent as values,
                ' never as NULL.
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))                   '流水號
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlParameter("@paracmNo2", parAcmNo2))
                .Add(New SqlParameter("@paracmMonth", parAcmMonth))
                .Add(New SqlParameter("@paracmDay", parAcmDay))

                ' The mark date goes through StrToDate with no blank check first; an empty
                ' conversion result is stored as NULL.
                parDate = StrToDate(parAcmMarkDate, 0)
                .Add(New SqlParameter("@paracmMarkDate", IIf(parDate = "", DBNull.Value, parDate)))   '登錄日期
                ' In VB a Nothing string compares equal to "", so an omitted optional text
                ' argument and an empty string both become DBNull here and in the similar lines
                ' below. IIf returns Object, which lets one expression yield either DBNull or the
                ' string.
                .Add(New SqlParameter("@paracmTeaCode", IIf(parAcmTeaCode = "", DBNull.Value, parAcmTeaCode)))            '未知---教師代碼  
                .Add(New SqlParameter("@paracmMarkUnitNo", IIf(parAcmMarkUnitNo = "", DBNull.Value, parAcmMarkUnitNo)))            '登錄單位編號()
                .Add(New SqlParameter("@paracmMarkUnitSubNo", IIf(parAcmMarkUnitSubNo = "", DBNull.Value, parAcmMarkUnitSubNo)))            '登錄單位分層編號(tbcActUnit 的acuSubNo) 
                .Add(New SqlParameter("@paracmMarkUserNo", IIf(parAcmMarkUserNo = "", DBNull.Value, parAcmMarkUserNo)))            '登錄人員編號
                ' Zero means not given: parAcmMoney = 0 stores NULL while 1500.5 stores 1500.5, so
                ' a real zero amount cannot be written through this function.
                .Add(New SqlParameter("@paracmMoney", IIf(parAcmMoney = 0, SqlTypes.SqlMoney.Null, parAcmMoney)))            '作業總經費
                ' Trim treats Nothing as "", so a memo of only spaces is stored as NULL, while a
                ' non-blank memo keeps its original spacing.
                .Add(New SqlParameter("@paracmMemo", IIf(Trim(parAcmMemo) = "", DBNull.Value, parAcmMemo)))            '備註 
                ' All four create and modify stamps are driven by parAcmCreateUser. With a user
                ' such as "A01", both times get Date.Now and both user columns get "A01"; with a
                ' blank user, all four are NULL.
                .Add(New SqlParameter("@paracmCreateDTime", IIf(Trim(parAcmCreateUser) = "", DBNull.Value, Date.Now)))            '新增 - 日期時間 
                .Add(New SqlParameter("@paracmCreateUser", IIf(Trim(parAcmCreateUser) = "", DBNull.Value, parAcmCreateUser)))            '新增 - 人員
                .Add(New SqlParameter("@paracmModifyDTime", IIf(Trim(parAcmCreateUser) = "", DBNull.Value, Date.Now)))           '異動 - 日期時間  
                .Add(New SqlParameter("@paracmModifyUser", IIf(Trim(parAcmCreateUser) = "", DBNull.Value, parAcmCreateUser)))            '異動 - 人員 
                .Add(New SqlParameter("@paracmPassFlag", IIf(Trim(parAcmPassFlag) = "", DBNull.Value, parAcmPassFlag)))            '結報
                ' The pass date is written only when the trimmed flag is exactly "1". Flag "1"
                ' with an empty date stores today as yyyy/MM/dd, flag "1" with a given date stores
                ' that text unchanged, and flag "0" stores NULL even if a date is passed.
                .Add(New SqlParameter("@paracmPassDate", IIf(Trim(parAcmPassFlag) = "1", IIf(parAcmPassDate = "", Format(DateTime.Today, "yyyy/MM/dd"), parAcmPassDate), DBNull.Value)))            '結報日期
                ' A pass time that is not given is stored as the current date and time.
                .Add(New SqlParameter("@paracmPassDTime", IIf(Trim(parAcmPassFlag) = "1", IIf(parAcmPassDTime & "" = "", DateTime.Now, parAcmPassDTime), DBNull.Value)))          '新增 - 日期時間   
                ' The pass user needs flag "1" and a value that is not Nothing. An empty string
                ' passes the Nothing test and is stored as "", unlike most other text fields here.
                .Add(New SqlParameter("@paracmPassUser", IIf(Trim(parAcmPassFlag) = "1" AndAlso parAcmPassUser IsNot Nothing, parAcmPassUser, DBNull.Value)))            '新增 - 人員 
                .Add(New SqlParameter("@paracmProdCaseNum", IIf(parAcmProdCaseNum = "", DBNull.Value, parAcmProdCaseNum)))            '產業合作案編號
                .Add(New SqlParameter("@paracmProdCaseName", IIf(parAcmProdCaseName = "", DBNull.Value, parAcmProdCaseName)))                    '產學計畫案名稱
                ' Each project date is trimmed and checked first, so StrToDate only sees non-blank
                ' text. Blank or whitespace-only input becomes "" and is then stored as NULL.
                parDate = If(Trim(parAcmProdCaseDate) <> "", StrToDate(parAcmProdCaseDate, 0), "")                                                  '產業合作技術處開具合作同意函日期
                .Add(New SqlParameter("@paracmProdCaseDate", IIf(parDate = "", DBNull.Value, parDate)))                                        '產業合作技術處開具合作同意函日期
                parDate = If(Trim(parAcmProdCaseVDate) <> "", StrToDate(parAcmProdCaseVDate, 0), "")
                .Add(New SqlParameter("@paracmProdCaseVDate", IIf(parDate = "", DBNull.Value, parDate)))            '作業結案日期
                parDate = If(Trim(paracmProdCaseSDate) <> "", StrToDate(paracmProdCaseSDate, 0), "")
                .Add(New SqlParameter("@paracmProdCaseSDate", IIf(parDate = "", DBNull.Value, parDate)))        '專案起日期
                parDate = If(Trim(paracmProdCaseEDate) <> "", StrToDate(paracmProdCaseEDate, 0), "")
                .Add(New SqlParameter("@paracmProdCaseEDate", IIf(parDate = "", DBNull.Value, parDate)))        '專案迄日期
                ' The kind is never NULL: exactly "1" stores "1", and anything else, including
                ' Nothing or " 1", stores "0".
                .Add(New SqlParameter("@paracmProdCaseKind", IIf(parAcmProdCaseKind = "1", "1", "0")))            '核定案別
                .Add(New SqlParameter("@paracmPayName", IIf(Trim(parAcmPayName) = "", DBNull.Value, parAcmPayName)))        '付款人名稱
                .Add(New SqlParameter("@parAcmSubsidyCode", IIf(Trim(parAcmSubsidyCode) = "", DBNull.Value, parAcmSubsidyCode)))        '補助項目代碼
                ' acmDate is stored as given, without StrToDate conversion; only a blank value is
                ' turned into NULL.
                .Add(New SqlParameter("@parAcmDate", IIf(Trim(parAcmDate) = "", DBNull.Value, parAcmDate)))
                ' A bid number of 0 (not given) is stored as NULL.
                .Add(New SqlParameter("@parAcmProdNumBidNo", IIf(parAcmProdNumBidNo <> 0, parAcmProdNumBidNo, SqlTypes.SqlChars.Null)))
                ' The sub memo is not trimmed: Nothing and "" store NULL, while a value of only
                ' spaces is stored as is.
                .Add(New SqlParameter("@parAcmSubMemo", IIf(parAcmSubMemo <> "", parAcmSubMemo, SqlTypes.SqlChars.Null)))

            End With
            With sqlCm
                ' CommandText is set after the parameters are added; both must be in place before
                ' ExecuteNonQuery runs.
                .CommandText = strSql

                ' The affected-row count is discarded, so success is judged only by the absence of
                ' an exception.
                .ExecuteNonQuery()  'Insert


                ' Clearing removes these 33 parameter names from the caller's command, so it can
                ' carry another statement's parameters afterwards.
                .Parameters.Clear()

            End With

            '檢查是否需要 Commit
            If blnUseTrans Then
                ' The commit happens only when the ChecMSDbCon flag is True; with False, nothing
                ' is committed here and the caller decides.
                parTrans.Commit()
            End If

            ' "Y" is returned only after the insert and any commit succeed; the Finally block
            ' still runs before control goes back.
            Return "Y"

        Catch ex As Exception
            ' On failure with the flag True, the insert is rolled back and the message is shown
            ' through WebMsgFun instead of raised, so the caller sees only the "N" result.
            If blnUseTrans Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                '不是我開的 Open Connection ==> 丟出例外
                Throw ex
            End If
            ' "N" is reached only on the flag-True path, since the other branch leaves by
            ' throwing.
            Return "N"
        Finally
            '檢查我是否已經關閉過 Open Connection
            If blnUseTrans Then
                ' With the flag True, the command and connection are disposed even after success,
                ' so the caller must not use them after this call. With False, they remain the
                ' caller's to close.
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try

    End Function

#End Region

#End Region

End Class
