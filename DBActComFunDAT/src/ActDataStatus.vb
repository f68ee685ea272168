' Decides whether a payment record may still be changed. ChkActDataInCash turns the row count from
' GetPayDataInCashCnt into a refusal message, or an empty string when no rows match, so callers
' read an empty result as permission. ChkPayDataPassStatus separately reads the highest pass flag
' among matching payment rows.
Imports System.Data.SqlClient

Imports ToolsFun.MsDbFun
Public Class ActDataStatus
    Public Shared Function ChkActDataInCash(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                            , ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer _
                                            , Optional ByVal parUserLevel As Integer = 9) As String
        Dim tInCashCnt As Integer = GetPayDataInCashCnt(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo)
        If tInCashCnt > 0 Then
            ' The message says the record was already taken by petty cash or a batch request and
            ' may not be changed.
            Return "本筆核銷資料，已被零用金領用或整批請撥，不允許異動!!"
        Else
            Return ""
        End If
    End Function

    Public Shared Function GetPayDataInCashCnt(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer) As Integer
        Dim tSql As String
        ' The record number is matched against acmNoPrv when it is set, otherwise against acmNo,
        ' in both cashDtl and cashDtl1.
        tSql = " Select acmYear, acmNoPrv, acpPayYear, acpPayNo " & vbCrLf _
             & "           From cashDtl CD " & vbCrLf _
             & "       Where CD.acmYear=" & parAcmYear & " And IsNull(CD.acmNoPrv, CD.acmNo)=" & parAcmNo & vbCrLf _
             & "           And CD.acpPayYear=" & parAcpPayYear & " And CD.acpPayNo=" & parAcpPayNo & vbCrLf
        ' Union drops duplicate rows, so identical matches in both tables count once.
        tSql += " Union " & vbCrLf _
             & " Select  acmYear, acmNoPrv, acpPayYear, acpPayNo  " & vbCrLf _
             & "           From cashDtl1 CD " & vbCrLf _
             & "       Where CD.acmYear=" & parAcmYear & " And  IsNull(CD.acmNoPrv, CD.acmNo)=" & parAcmNo & vbCrLf _
             & "           And CD.acpPayYear=" & parAcpPayYear & " And CD.acpPayNo=" & parAcpPayNo & vbCrLf
        Dim tCnntion As SqlConnection = Nothing
        Dim tTransaction As SqlTransaction = Nothing
        Dim tDt As DataTable = ToolsFun.MsDbFun.GetDbTable(tSql, , tCnntion, tTransaction)
        Return tDt.Rows.Count
    End Function

    Public Shared Function ChkPayDataPassStatus(ByVal parAcmYear As Integer, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmNo1 As Integer = 0) As String
        Dim tSql As String
        ' A null pass flag counts as '0' and a null acmNo1 as 0, so the default parAcmNo1 of 0
        ' matches rows without one.
        tSql = " Select Max(IsNull(acpPassFlag,'0')) From actPay P Where P.acmYear= " & parAcmYear & " And IsNull(P.acmNo1,0)=" & parAcmNo1
        tSql &= " And IsNull(P.acmAutoPrePayFlag ,'0')='0' "
        If parAcmNo > 0 Then
            tSql &= " And P.acmNo=" & parAcmNo
        End If
        ' In Visual Basic an empty string equals Nothing, so an empty word number also skips this
        ' filter; single quotes are doubled for the SQL literal.
        If parAcmWordNum <> Nothing Then
            tSql &= " And acmNo In ( Select acmNo From actMain MD Where MD.acmYear=P.acmYear And MD.acmWordNum='" & parAcmWordNum.Replace("'", "''") & "')"
        End If
        ' Appending an empty string returns a missing value, such as Max over no rows, as an empty
        ' string.
        Return GetDbVal(tSql) & ""     'acpPassFlag
    End Function

End Class
