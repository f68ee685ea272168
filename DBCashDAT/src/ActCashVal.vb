Imports System.Data.SqlClient
Imports MyLib

Imports ToolsFun
Imports MyDBTools

Imports BL.BaseClass.Tools.StrUtility
Imports BL.Act.BIZ
Imports BL.BaseClass.Tools.DateUtility

Imports DB.DetailTables
Imports DB.ActData

Public Class ActCashVal

    ''' <summary>
    ''' Forwards all arguments to ActCashSql.GetCashInSqlValSql and runs the returned text as a
    ''' plain string. parInitalFlag defaults to "0".
    ''' </summary>
    Public Shared Function GetCashInVal(ByVal parCinYear As Integer, Optional ByVal parCinDate As String = Nothing, Optional ByVal parInitalFlag As String = "0", Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parCsCode As String = Nothing) As DataTable
        Dim StrCmd As String = ActCashSql.GetCashInSqlValSql(parCinYear, parCinDate, parInitalFlag, parSelectTxt, parWhereTxt, parOrderTxt, parCreateUser, parCsCode)
        Return MsDbFun.GetDbTable(StrCmd)
    End Function


    ''' <summary>
    ''' Returns how many actPayVisa rows of the year already appear in cashDtl1 for the same year.
    ''' This shows whether a pay list has been built, whatever batch it belongs to.
    ''' </summary>
    Public Shared Function CheckPVInCashTableCnt(ByVal parAcmYear As Integer, Optional ByVal parAcmTopWordNum As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing) As Integer
        '2014.05.12：不應於XX批號中判斷，只需單純判斷是否已建立清單，否則若於批號變更時，會有問題。
        Dim strCmd As String = " Select count(*) From actPayVisa PV Where PV.acmYear = " & parAcmYear & vbCrLf
        ' Matches the voucher on acmTopWordNum, falling back to acmSourWordNum and then
        ' acmWordNum. This lets a voucher be found through whichever number it carries.
        If parAcmTopWordNum <> Nothing Then
            strCmd += " And PV.acmNo In (Select acmNo From actMain M Where M.acmYear=PV.acmYear And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)=@parAcmTopWordNum)" & vbCrLf
        End If
        If parAcmWordNum <> Nothing Then
            strCmd += " And PV.acmNo In (Select acmNo From actMain M Where M.acmYear=PV.acmYear And acmWordNum =@parAcmWordNum)" & vbCrLf
        End If
        ' The EXISTS checks the whole composite key: acmNo/acvNo at three levels, the pay year and
        ' number, and acvSubNo. A row counts only when all of them match.
        strCmd += " And Exists (Select * From cashDtl1 CD1 Where CD1.csmYear=" & parAcmYear & vbCrLf &
                                                  "                           And CD1.acmYear = PV.acmYear And CD1.acmNo = PV.acmNo And CD1.acvNo = PV.acvNo " & vbCrLf &
                                                  "                           And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 " & vbCrLf &
                                                  "                           And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=pv.acvNo2 " & vbCrLf &
                                                  "                           And CD1.acpPayYear=PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo= PV.acvSubNo  " & vbCrLf &
                                                  "              ) " & vbCrLf
        Dim MyCom As New SqlCommand
        MyCom.CommandText = strCmd
        ' These parameters are added under the same conditions that appended their clauses above.
        If parAcmTopWordNum <> Nothing Then MyCom.Parameters.AddWithValue("@parAcmTopWordNum", parAcmTopWordNum)
        If parAcmWordNum <> Nothing Then MyCom.Parameters.AddWithValue("@parAcmWordNum", parAcmWordNum)
        ' count(*) always returns exactly one row, so Rows(0)(0) is present even when nothing
        ' matches, and the result is then 0.
        Return CInt(MsDbFun.GetDbTable(MyCom).Rows(0)(0))
    End Function
End Class
