' Keeps the relActTrlData link table, which ties an absence number to a payment key built from six
' accounting numbers, together with a plan code and an outlay code looked up from the payment visa
' tables. Both methods build the same colon-joined key and run the same lookup, which takes one of
' two queries depending on whether parAcpPayNoPrv is positive. UpdateRelActTrlData replaces the
' link row for an absence and key, and GetAbsenceNo reads back the absence number stored for a
' key. The optional connection and transaction are handed unchanged to the GetDBTable and
' GetDBExec helpers, so callers can run these steps inside their own transaction.
Imports MyDBTools
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports System.Data.SqlClient

Public Class relActTrlDataFun
    ''' <summary>
    ''' Removes the relActTrlData row for this absence and payment key, then inserts a new one when
    ''' parAddDataFlag is True. The plan and outlay codes come from the first matching payment visa
    ''' row.
    ''' </summary>
    Public Shared Sub UpdateRelActTrlData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                          ByVal parAcmNo1 As Integer,
                                          ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer,
                                          ByVal parAcpPayNoPrv As Integer,
                                          ByVal parAbsenceNo As String,
                                          ByVal parAddDataFlag As Boolean,
                                          Optional ByVal parSqlCn As SqlConnection = Nothing,
                                          Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        ' The key joins all six numbers with colons. For example, 1, 25, 0, 1, 3, 0 gives
        ' "1:25:0:1:3:0". Because both parAcpPayNo and parAcpPayNoPrv are in the key, two calls
        ' that differ only in one of them write separate rows.
        Dim vActKeys As String = parAcmYear & ":" & parAcmNo & ":" & parAcmNo1 &
                                 ":" & parAcpPayYear & ":" & parAcpPayNo & ":" & parAcpPayNoPrv
        Dim vSqlString As String = ""
        Dim vAcvPlanCode As String = ""
        Dim vAcvOutlayCode As String = ""
        Dim vParams As MyDBTools.DBBaseTool.ParameterCollection
        Dim vTemp As DataTable
        ' A positive previous payment number makes the lookup match on acpPayNoPrv across two
        ' tables. Otherwise it matches on acpPayNo in actPayVisa alone.
        If (parAcpPayNoPrv > 0) Then
            Dim vSqlStr As String = ""
            ' UNION ALL gathers matches from actPayVisa and actPayVisa1, and the outer DISTINCT
            ' folds repeated code pairs into one. The acmNo1 condition sits after the SQL line
            ' comment marker, so rows for every acmNo1 value match here. IsNull lets a row match
            ' on acmNoPrv when that is set, and on acmNo otherwise.
            vSqlStr = " Select DISTINCT 
       * 
   FROM  
       (  
           Select acvPlanCode, acvOutlayCode From actPayVisa 
           Where acmYear=@parAcmYear   
           		And IsNull(acmNoPrv, acmNo)=@parAcmNo --And acmNo1=@parAcmNo1   
           		And acpPayYear=@parAcpPayYear And acpPayNoPrv=@parAcpPayNoPrv  
               UNION ALL  
           Select acvPlanCode, acvOutlayCode From actPayVisa1  
           Where acmYear=@parAcmYear  
           		And IsNull(acmNoPrv, acmNo)=@parAcmNo --And acmNo1=@parAcmNo1   
           		And acpPayYear=@parAcpPayYear And acpPayNoPrv=@parAcpPayNoPrv 
       ) DS 
"
            vParams = New ParameterCollection
            vParams.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
            vParams.Add(GetSqlParameter("@parAcmNo1", parAcmNo1, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcpPayNoPrv", parAcpPayNoPrv, SqlDbType.SmallInt))
            vTemp = GetDBTable(vSqlStr, vParams, parSqlCn, parSqlTrans)
            ' If no visa row matches, both codes stay as empty strings and are still written by
            ' the insert below.
            If (vTemp.Rows.Count > 0) Then
                ' Only the first row is used. When several distinct code pairs match, the query
                ' has no ORDER BY, so which pair is taken is not fixed.
                vAcvPlanCode = vTemp.Rows(0).Item("acvPlanCode")
                vAcvOutlayCode = vTemp.Rows(0).Item("acvOutlayCode")
            End If
        Else
            Dim vSqlStr As String = ""
            ' This branch filters on acmNo1 and acpPayNo and reads only actPayVisa.
            vSqlStr = " Select acvPlanCode, acvOutlayCode From actPayVisa Where acmYear=@parAcmYear  
                       And IsNull(acmNoPrv, acmNo)=@parAcmNo And acmNo1=@parAcmNo1 
                       And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo "

            vParams = New ParameterCollection
            vParams.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
            vParams.Add(GetSqlParameter("@parAcmNo1", parAcmNo1, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcpPayNo", parAcpPayNo, SqlDbType.SmallInt))
            vTemp = GetDBTable(vSqlStr, vParams, parSqlCn, parSqlTrans)
            If (vTemp.Rows.Count > 0) Then
                vAcvPlanCode = vTemp.Rows(0).Item("acvPlanCode")
                vAcvOutlayCode = vTemp.Rows(0).Item("acvOutlayCode")
            End If
        End If
        ' A fresh collection holds just the four parameters that the delete and insert statements
        ' refer to.
        vParams = New ParameterCollection
        vParams.Add(GetSqlParameter("@parAbsenceNo", parAbsenceNo, SqlDbType.VarChar))
        vParams.Add(GetSqlParameter("@parActKeys", vActKeys, SqlDbType.VarChar))
        vParams.Add(GetSqlParameter("@parAcvPlanCode", vAcvPlanCode, SqlDbType.VarChar))
        vParams.Add(GetSqlParameter("@parAcvOutlayCode", vAcvOutlayCode, SqlDbType.VarChar))

        ' Deleting first keeps at most one row per absence and key when the method is called
        ' again. With parAddDataFlag False, the call only removes the link.
        vSqlString = " Delete From relActTrlData Where [Absence_No]=@parAbsenceNo And [ActKeys]=@parActKeys 
"
        If (parAddDataFlag) Then
            ' The insert is appended with a semicolon, so the delete and the insert go to the
            ' server as one batch in a single GetDBExec call.
            vSqlString &= "; Insert Into relActTrlData([Absence_No], [ActKeys], [acvPlanCode], [acvOutlayCode])
                   Values (@parAbsenceNo, @parActKeys, @parAcvPlanCode, @parAcvOutlayCode)"
        End If

        GetDBExec(vSqlString, vParams, parSqlCn, parSqlTrans)
    End Sub

    ''' <summary>
    ''' Returns the Absence_No stored for the key built from the six numbers, or an empty string
    ''' when no link row exists.
    ''' </summary>
    Public Shared Function GetAbsenceNo(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                          ByVal parAcmNo1 As Integer,
                                          ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer,
                                          ByVal parAcpPayNoPrv As Integer,
                                          Optional ByVal parSqlCn As SqlConnection = Nothing,
                                          Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        ' The key is built exactly as in UpdateRelActTrlData, so the same six numbers find the row
        ' that method wrote.
        Dim vActKeys As String = parAcmYear & ":" & parAcmNo & ":" & parAcmNo1 &
                                 ":" & parAcpPayYear & ":" & parAcpPayNo & ":" & parAcpPayNoPrv
        Dim vSqlString As String = ""
        Dim vAcvPlanCode As String = ""
        Dim vAcvOutlayCode As String = "'"
        Dim vParams As MyDBTools.DBBaseTool.ParameterCollection
        Dim vTemp As DataTable
        ' This is the same two-way visa lookup as in UpdateRelActTrlData: previous payment number
        ' across both tables when positive, otherwise payment number in actPayVisa.
        If (parAcpPayNoPrv > 0) Then
            Dim vSqlStr As String = ""
            vSqlStr = " Select DISTINCT 
       * 
   FROM  
       (  
           Select acvPlanCode, acvOutlayCode From actPayVisa 
           Where acmYear=@parAcmYear   
           		And IsNull(acmNoPrv, acmNo)=@parAcmNo --And acmNo1=@parAcmNo1   
           		And acpPayYear=@parAcpPayYear And acpPayNoPrv=@parAcpPayNoPrv  
               UNION ALL  
           Select acvPlanCode, acvOutlayCode From actPayVisa1  
           Where acmYear=@parAcmYear  
           		And IsNull(acmNoPrv, acmNo)=@parAcmNo --And acmNo1=@parAcmNo1   
           		And acpPayYear=@parAcpPayYear And acpPayNoPrv=@parAcpPayNoPrv 
       ) DS 
"

            vParams = New ParameterCollection
            vParams.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
            vParams.Add(GetSqlParameter("@parAcmNo1", parAcmNo1, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcpPayNoPrv", parAcpPayNoPrv, SqlDbType.SmallInt))
            vTemp = GetDBTable(vSqlStr, vParams, parSqlCn, parSqlTrans)
            If (vTemp.Rows.Count > 0) Then
                vAcvPlanCode = vTemp.Rows(0).Item("acvPlanCode")
                vAcvOutlayCode = vTemp.Rows(0).Item("acvOutlayCode")
            End If
        Else
            Dim vSqlStr As String = ""
            vSqlStr = " Select acvPlanCode, acvOutlayCode From actPayVisa Where acmYear=@parAcmYear  
                       And IsNull(acmNoPrv, acmNo)=@parAcmNo And acmNo1=@parAcmNo1 
                       And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo "

            vParams = New ParameterCollection
            vParams.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
            vParams.Add(GetSqlParameter("@parAcmNo1", parAcmNo1, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
            vParams.Add(GetSqlParameter("@parAcpPayNo", parAcpPayNo, SqlDbType.SmallInt))
            vTemp = GetDBTable(vSqlStr, vParams, parSqlCn, parSqlTrans)
            If (vTemp.Rows.Count > 0) Then
                vAcvPlanCode = vTemp.Rows(0).Item("acvPlanCode")
                vAcvOutlayCode = vTemp.Rows(0).Item("acvOutlayCode")
            End If
        End If
        vParams = New ParameterCollection
        vParams.Add(GetSqlParameter("@parActKeys", vActKeys, SqlDbType.VarChar))
        vParams.Add(GetSqlParameter("@parAcvPlanCode", vAcvPlanCode, SqlDbType.VarChar))
        vParams.Add(GetSqlParameter("@parAcvOutlayCode", vAcvOutlayCode, SqlDbType.VarChar))

        ' Only ActKeys filters the rows, so a link written under any absence number for this key
        ' is found.
        vSqlString = " Select Absence_No From relActTrlData Where [ActKeys]=@parActKeys 

"
        vTemp = GetDBTable(vSqlString, vParams, parSqlCn, parSqlTrans)
        ' If more than one absence is linked to the key, the first returned row wins. Without an
        ' ORDER BY, which row that is depends on the server.
        If (vTemp.Rows.Count > 0) Then
            Return vTemp.Rows(0).Item("Absence_No").ToString
        Else
            ' An empty string means no link row exists for the key.
            Return ""
        End If

    End Function
End Class
