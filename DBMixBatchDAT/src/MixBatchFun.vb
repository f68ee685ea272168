' Issues and checks yearly batch numbers held in the vw_MixBatchNum view. The generators read the
' year's highest numeric mixWordNum and add one, optionally putting the year in front and
' zero-padding to the BatchNumLen setting. The check routines loop: while ChkExistMixWordNum
' reports the current number as present, they take a fresh one from GetNewMixBatchNo and, if
' asked, write it back to the record's row. They throw after a fixed retry limit. The connection
' and transaction are passed to every query so the read and the write-back can share one
' transaction.
Imports MyDBTools
Imports System.Data.SqlClient
Imports MyWebTools
Imports MyExtensionsTools

Public Class MixBatchFun

    ''' <summary>
    ''' Concatenates parTxt parCnt times. A count of zero or less yields an empty string, which
    ''' GetNewMixBatchNo relies on when BatchNumLen is 1, so the first number becomes just 1.
    ''' </summary>
    Private Shared Function RepeateString(ByVal parTxt As String, ByVal parCnt As Integer) As String
        Dim vTxt As String = ""
        For i As Integer = 1 To parCnt
            vTxt &= parTxt
        Next
        Return vTxt

    End Function

    Public Shared Function GetNewMixBatchNo(ByVal parMixYear As Integer, Optional ByVal parWithYearFlag As Boolean = False, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim vSql As String
        Dim vMaxNum As String
        Dim vNewNum As String
        Dim vMixWordNumLen As Integer
        Dim ivNum As Integer
        Dim vRightNum As Integer

        vSql = "SELECT MAX(CAST(mixWordNum As int)) From vw_MixBatchNum A WHERE mixYear=" & parMixYear
        ' Appending an empty string turns the scalar into text, so an absent maximum can be tested
        ' as empty below.
        vMaxNum = DBSQLTool.GetDBVal(vSql, , parSqlCn, parSqlTrans) & ""

        '******
        vMixWordNumLen = ConfigTool.GetAppSettingVal("BatchNumLen").ToMyInteger
        '******

        If vMaxNum = "" Then
            vMaxNum = ConfigTool.GetAppSettingVal("BatchNumStartValue").ToString
            If vMaxNum = "" Then
                If vMixWordNumLen > 0 Then
                    ' Builds the first counter. With a length of 4, three zeros plus 1 give 0001,
                    ' and Right trims it to the configured width.
                    vNewNum = Right(RepeateString("0", vMixWordNumLen - 1) & "1", vMixWordNumLen)
                Else
                    vNewNum = "1"
                End If

                If parWithYearFlag Then
                    vMaxNum = CStr(parMixYear) & vNewNum
                Else
                    vMaxNum = vNewNum
                End If
            Else
                '無連續號遞增處理

                If parWithYearFlag Then
                    ' The start value has one added before the year goes in front, so year 112
                    ' with a start value of 500 gives 112501. No padding is applied on this path.
                    vMaxNum = CStr(parMixYear) & (CDbl(vMaxNum) + 1)
                Else
                    vMaxNum = CDbl(vMaxNum) + 1
                End If
            End If
            Return vMaxNum
        Else
            '連續號遞增處理
            If parWithYearFlag Then
                Dim vYear As Integer
                Dim vNum As String

                ' Assumes the stored maximum begins with a three-character year. For 1120042 with
                ' length 4, the year is 112 and the rest, 0042, becomes 43. That is padded back to
                ' 0043, giving 1120043.
                vYear = Left(vMaxNum, 3)
                vRightNum = CDbl((Right(vMaxNum, Len(vMaxNum) - 3))) + 1
                If vMixWordNumLen > 0 Then
                    vNum = Right(RepeateString("0", vMixWordNumLen) & CStr(vRightNum), vMixWordNumLen)
                Else
                    vNum = CStr(vRightNum)
                End If

                Return CStr(vYear) & vNum
            Else
                ' Without the year flag, the maximum plus one is returned unpadded, converted from
                ' the Double to a string.
                Return CDbl(vMaxNum) + 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Simpler variant that ignores the configuration settings. It seeds an empty year with 000,
    ''' behind the year when the flag is set.
    ''' </summary>
    Public Shared Function GetNewMixBatchNoV1(ByVal parMixYear As Integer, Optional ByVal parWithYearFlag As Boolean = False, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As String
        Dim vSql As String
        Dim vMaxNum As String

        vSql = "SELECT MAX(CAST(mixWordNum As int)) From vw_MixBatchNum A WHERE mixYear=" & parMixYear
        vMaxNum = DBSQLTool.GetDBVal(vSql, , Conn, Transaction) & ""
        If vMaxNum = "" Then
            If parWithYearFlag Then
                vMaxNum = CStr(parMixYear) & "000"
            Else
                vMaxNum = "000"
            End If
        End If
        If parWithYearFlag Then
            ' Val adds one to the whole string, so the year and the counter form one number:
            ' 112000 becomes 112001.
            Return Format(Val(vMaxNum) + 1, "0#####")
        Else
            Return Format(Val(vMaxNum) + 1, "00#")
        End If


    End Function

    Public Shared Function ChkMixWordNum(ByRef parMixWordNum As String, ByVal parMixYear As Integer, Optional ByVal parMixNo As Integer = 0, Optional ByVal AutoSaveFlag As Boolean = True, Optional ByVal parWithYearFlag As Boolean = False, Optional ByRef parCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As String
        Dim VcurNum As Integer = 0
        Dim vWordNum As String
        Dim vSql As String

        ' ChkExistMixWordNum returns an empty string, not Nothing, for an empty number. An empty
        ' parMixWordNum therefore also enters the loop and gets a new number.
        While ChkExistMixWordNum(parMixWordNum, parMixNo, parMixYear, parCn, parTrans) IsNot Nothing
            VcurNum += 1
            ' Caps retries at 100, so a generator that keeps returning a taken number cannot loop
            ' forever.
            If VcurNum > 100 Then
                Throw New Exception("無法自動編立" & parMixYear & "年度(" & parMixNo & ")差旅批號!!(" & parMixWordNum & ")")
            End If
            vWordNum = parMixWordNum
            parMixWordNum = GetNewMixBatchNo(parMixYear, parWithYearFlag, parCn, parTrans)
            If AutoSaveFlag Then
                ' Writes the new number to the record identified by year and parMixNo, on the
                ' caller's connection and transaction.
                vSql = "UPDATE actPayeeMain SET aceWordNum='" & parMixWordNum & "' WHERE aceYear=" & parMixYear & " AND aceNo=" & parMixNo
                DBSQLTool.GetDBVal(vSql, , parCn, parTrans)
            End If

        End While

        ' Returns how many replacements were made, 0 when the original was free, converted to the
        ' declared String type.
        Return VcurNum
    End Function

    Public Shared Function ChkExistMixWordNum(ByVal parMixWordNum As String, Optional ByVal Not_mixNo As Integer = 0, Optional ByVal parMixYear As Integer = 0, Optional ByRef parCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As Object
        Dim vWhere_No As String
        Dim vWhere As String

        If parMixWordNum = Nothing Then Return ""

        ' A missing or non-positive year falls back to the session's default year.
        If parMixYear <= 0 Then
            parMixYear = MySessionTools.SessionManager.Default_Year
        End If

        vWhere_No = ""
        vWhere = ""

        ' When a record number is given, builds a clause matching that record's own numbers. It is
        ' passed to ChkExistNo together with mixNo and the plain filter.
        If Not_mixNo > 0 Then
            vWhere_No = " mixWordNum IN (SELECT mixWordNum FROM vw_MixBatchNum WHERE mixYear=" & parMixYear & " AND mixNo=" & Not_mixNo & ")"
        End If

        Return ToolsFun.MsDbFun.ChkExistNo("vw_MixBatchNum", "mixWordNum", parMixWordNum, "mixYear", CStr(parMixYear), vWhere, "mixNo", CStr(Not_mixNo), vWhere_No, parCn, parTrans)

    End Function

    Public Shared Function ChkCsmBatchNo(ByRef parMixWordNum As String, ByVal parMixYear As Integer, Optional ByVal parMixNo As Integer = 0, Optional ByVal AutoSaveFlag As Boolean = True, Optional ByVal parWithYearFlag As Boolean = False, Optional ByRef parCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As String
        Dim VcurNum As Integer = 0
        Dim vWordNum As String
        Dim vSql As String

        While ChkExistMixWordNum(parMixWordNum, parMixNo, parMixYear, parCn, parTrans) IsNot Nothing
            VcurNum += 1
            ' Same as ChkMixWordNum, except the retry limit is 10 and the new number goes to
            ' cashMain2.csmBatchNo.
            If VcurNum > 10 Then
                Throw New Exception("無法自動編立" & parMixYear & "年度(" & parMixNo & ")差旅批號!!(" & parMixWordNum & ")")
            End If
            vWordNum = parMixWordNum
            parMixWordNum = GetNewMixBatchNo(parMixYear, parWithYearFlag, parCn, parTrans)
            If AutoSaveFlag Then
                vSql = "UPDATE cashMain2 SET csmBatchNo='" & parMixWordNum & "' WHERE csmYear=" & parMixYear & " AND csmNo=" & parMixNo
                DBSQLTool.GetDBVal(vSql, , parCn, parTrans)
            End If

        End While

        Return VcurNum
    End Function

    Public Shared Function ChkAceWordNum(ByRef parMixWordNum As String, ByVal parMixYear As Integer, Optional ByVal parMixNo As Integer = 0, Optional ByVal AutoSaveFlag As Boolean = True, Optional ByVal parWithYearFlag As Boolean = False, Optional ByRef parCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As String
        Dim VcurNum As Integer = 0
        Dim vWordNum As String
        Dim vSql As String

        ' Behaves exactly like ChkMixWordNum, including the 100-try limit and the actPayeeMain
        ' update.
        While ChkExistMixWordNum(parMixWordNum, parMixNo, parMixYear, parCn, parTrans) IsNot Nothing
            VcurNum += 1
            If VcurNum > 100 Then
                Throw New Exception("無法自動編立" & parMixYear & "年度(" & parMixNo & ")差旅批號!!(" & parMixWordNum & ")")
            End If
            vWordNum = parMixWordNum
            parMixWordNum = GetNewMixBatchNo(parMixYear, parWithYearFlag, parCn, parTrans)
            If AutoSaveFlag Then
                vSql = "UPDATE actPayeeMain SET aceWordNum='" & parMixWordNum & "' WHERE aceYear=" & parMixYear & " AND aceNo=" & parMixNo
                DBSQLTool.GetDBVal(vSql, , parCn, parTrans)
            End If

        End While

        Return VcurNum
    End Function

End Class
