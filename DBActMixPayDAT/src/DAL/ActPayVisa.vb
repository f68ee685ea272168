' Reads and writes rows of the ActPayVisa table through parameterised SQL. The Get...Sql functions
' only assemble statement text with @par placeholders. The data methods fill a ParameterCollection
' from TableDBParameter values and hand text and parameters to CheckConnection or
' CreateSqlCommand, then run them with the DBSQLTool helpers. Ten integer columns, acmYear through
' acvSubNo, act as the row key for updates, key-only selects and next-number lookups, and a key
' argument of 0 there means "not given". Every data method takes an optional command, connection
' and transaction by reference, so several calls can share one transaction; the write methods
' commit, roll back and close only what they opened themselves.
Option Explicit On 

Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Exception
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports DB.ActMixPay.DAT.DataModule.actPayVisa
Imports DB.ActMixPay.DAT.DataModule
Imports MyDataTableTool.DataTableTool
Imports MyDataTableTool.DataColumnTool

Imports MyAutoUpdateDBData.EnumClass
Imports MyEnumTools.DataBaseEnumTool


Namespace DAL
	''' <summary>
	''' Holds no fields and every member is Shared, so the only state carried between calls is the
	''' command, connection and transaction passed by reference.
	''' </summary>
	Public Class ActPayVisa
		#Region "(All)Function GetSql"
		#Region "Function GetDeleteSql(5)"
		''' <summary>
		''' Returns a delete that can remove several rows at once, because it matches on year,
		''' acmNoPrv falling back to acmNo, pay year and acpPayNoPrv rather than on the ten-column
		''' key. The text carries only placeholders; DeleteData binds the four values.
		''' </summary>
		Public Shared Function GetDeleteSql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer) As String
			Dim vSql As String

			vSql = " Delete From " & " " & "ActPayVisa" & vbCrLf
			' 1=1 lets each following condition start with And.
			vSql &= " Where 1=1 " & vbCrLf
			vSql = vSql & " And acmYear = @parAcmYear" & vbCrLf
			' IsNull uses acmNoPrv when it has a value and acmNo only when acmNoPrv is NULL. With
			' @parAcmNo = 7, a row with acmNoPrv NULL and acmNo 7 is deleted, while a row with
			' acmNoPrv 3 and acmNo 7 is kept and would need @parAcmNo = 3.
			vSql = vSql & " And IsNull(acmNoPrv, acmNo) = @parAcmNo" & vbCrLf
			vSql = vSql & " And acpPayYear = @parAcpPayYear" & vbCrLf
			' acpPayNo plays no part here, so rows that share acpPayNoPrv but differ in acpPayNo
			' are removed together.
			vSql = vSql & " And acpPayNoPrv = @parAcpPayNoPrv" & vbCrLf
			Return vSql
		End Function
		#End Region
		#Region "Function GetEditSql"
		Public Shared Function GetEditSql() As String
			Dim vSql As String
			vSql = " Update " & "ActPayVisa" & " Set " & vbCrLf
			' Key columns are set like any other column, so a row whose key does not change simply
			' gets the same key values written back.
			vSql = vSql & "               acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf
			vSql = vSql & ", acpPayYear = @paracpPayYear, acpPayNo = @paracpPayNo " & vbCrLf
			vSql = vSql & ", acvNo = @paracvNo, acmNo1 = @paracmNo1 " & vbCrLf
			vSql = vSql & ", acvNo1 = @paracvNo1, acmNo2 = @paracmNo2 " & vbCrLf
			vSql = vSql & ", acvNo2 = @paracvNo2, acvSubNo = @paracvSubNo " & vbCrLf
			vSql = vSql & ", acmNoPrv = @paracmNoPrv, acvPlanCode = @paracvPlanCode " & vbCrLf
			vSql = vSql & ", acvOutlayYear = @paracvOutlayYear, acvOutlayCode = @paracvOutlayCode " & vbCrLf
			vSql = vSql & ", acvBgtSourceCode = @paracvBgtSourceCode, acvAccKind = @paracvAccKind " & vbCrLf
			vSql = vSql & ", acvBizCode = @paracvBizCode, acvPrePayFlag = @paracvPrePayFlag " & vbCrLf
			vSql = vSql & ", acvVisaMoney = @paracvVisaMoney, acvMoney = @paracvMoney " & vbCrLf
			vSql = vSql & ", acvDateMemo = @paracvDateMemo, acvMemo = @paracvMemo " & vbCrLf
			vSql = vSql & ", acvFinalKind = @paracvFinalKind, acvFinalDate = @paracvFinalDate " & vbCrLf
			vSql = vSql & ", acvAdjustMoney = @paracvAdjustMoney, acvTranID = @paracvTranID " & vbCrLf
			vSql = vSql & ", acvTranBNo = @paracvTranBNo, acvTranDTime = @paracvTranDTime " & vbCrLf
			vSql = vSql & ", acvTranUser = @paracvTranUser, acvExchNo = @paracvExchNo " & vbCrLf
			vSql = vSql & ", acvPassMoney = @paracvPassMoney, acvPassAdjustMoney = @paracvPassAdjustMoney " & vbCrLf
			vSql = vSql & ", inspect = @parinspect, FK_VisaNo = @parFK_VisaNo " & vbCrLf
			vSql = vSql & ", FK_DetailNo = @parFK_DetailNo, acvBgtDepCode = @paracvBgtDepCode " & vbCrLf
			vSql = vSql & ", acvAccPayFlag = @paracvAccPayFlag, acvAccPayDate = @paracvAccPayDate " & vbCrLf
			vSql = vSql & ", acvPlanCateCode = @paracvPlanCateCode, acvCostKind = @paracvCostKind " & vbCrLf
			vSql = vSql & ", acvWTranID = @paracvWTranID, acvWTranBNo = @paracvWTranBNo " & vbCrLf
			vSql = vSql & ", acvWTranDTime = @paracvWTranDTime, acvWTranUser = @paracvWTranUser " & vbCrLf
			vSql = vSql & ", acvWExchNo = @paracvWExchNo, acvBgtKindSet = @paracvBgtKindSet " & vbCrLf
			vSql = vSql & ", acvAutoTRFlag = @paracvAutoTRFlag, acvDesc = @paracvDesc " & vbCrLf
			vSql = vSql & ", acvPlanCodePN = @paracvPlanCodePN, acvOutlayCodePN = @paracvOutlayCodePN " & vbCrLf
			vSql = vSql & ", acpPayNoPrv = @paracpPayNoPrv, acvNextYearFlag = @paracvNextYearFlag " & vbCrLf
			vSql = vSql & ", acvPrePayKind = @paracvPrePayKind, acvMixPayGrpNo = @paracvMixPayGrpNo " & vbCrLf
			' The Where list uses only the Old placeholders. UpdateData fills each with the new
			' key value when no old value is passed, so the statement then updates the row in
			' place.
			vSql = vSql & "                    Where 1=1 " & vbCrLf
			vSql = vSql & "                And acmYear = @parOldacmYear" & vbCrLf
			vSql = vSql & "                And acmNo = @parOldacmNo" & vbCrLf
			vSql = vSql & "                And acpPayYear = @parOldacpPayYear" & vbCrLf
			vSql = vSql & "                And acpPayNo = @parOldacpPayNo" & vbCrLf
			vSql = vSql & "                And acvNo = @parOldacvNo" & vbCrLf
			vSql = vSql & "                And acmNo1 = @parOldacmNo1" & vbCrLf
			vSql = vSql & "                And acvNo1 = @parOldacvNo1" & vbCrLf
			vSql = vSql & "                And acmNo2 = @parOldacmNo2" & vbCrLf
			vSql = vSql & "                And acvNo2 = @parOldacvNo2" & vbCrLf
			vSql = vSql & "                And acvSubNo = @parOldacvSubNo" & vbCrLf
			Return vSql
		End Function
		#End Region
		#Region "Function GetInsertSql"
		''' <summary>
		''' Returns an insert for the ActPayVisa columns. The column list and the Values list are in
		''' the same order, three per line, so a new column must be added at the same position in
		''' both lists and get a matching parameter in InsertData.
		''' </summary>
		Public Shared Function GetInsertSql() As String
			Dim vSql As String
			vSql = " Insert Into " & "ActPayVisa" & " ( " & vbCrLf
			vSql = vSql & "acmYear , acmNo , acpPayYear" & vbCrLf
			vSql = vSql & " , acpPayNo , acvNo , acmNo1" & vbCrLf
			vSql = vSql & " , acvNo1 , acmNo2 , acvNo2" & vbCrLf
			vSql = vSql & " , acvSubNo , acmNoPrv , acvPlanCode" & vbCrLf
			vSql = vSql & " , acvOutlayYear , acvOutlayCode , acvBgtSourceCode" & vbCrLf
			vSql = vSql & " , acvAccKind , acvBizCode , acvPrePayFlag" & vbCrLf
			vSql = vSql & " , acvVisaMoney , acvMoney , acvDateMemo" & vbCrLf
			vSql = vSql & " , acvMemo , acvFinalKind , acvFinalDate" & vbCrLf
			vSql = vSql & " , acvAdjustMoney , acvTranID , acvTranBNo" & vbCrLf
			vSql = vSql & " , acvTranDTime , acvTranUser , acvExchNo" & vbCrLf
			vSql = vSql & " , acvPassMoney , acvPassAdjustMoney , inspect" & vbCrLf
			vSql = vSql & " , FK_VisaNo , FK_DetailNo , acvBgtDepCode" & vbCrLf
			vSql = vSql & " , acvAccPayFlag , acvAccPayDate , acvPlanCateCode" & vbCrLf
			vSql = vSql & " , acvCostKind , acvWTranID , acvWTranBNo" & vbCrLf
			vSql = vSql & " , acvWTranDTime , acvWTranUser , acvWExchNo" & vbCrLf
			vSql = vSql & " , acvBgtKindSet , acvAutoTRFlag , acvDesc" & vbCrLf
			vSql = vSql & " , acvPlanCodePN , acvOutlayCodePN , acpPayNoPrv" & vbCrLf
			vSql = vSql & " , acvNextYearFlag , acvPrePayKind , acvMixPayGrpNo" & vbCrLf
			vSql = vSql & "                                  ) Values (" & vbCrLf
			vSql = vSql & "@paracmYear , @paracmNo , @paracpPayYear" & vbCrLf
			vSql = vSql & " , @paracpPayNo , @paracvNo , @paracmNo1" & vbCrLf
			vSql = vSql & " , @paracvNo1 , @paracmNo2 , @paracvNo2" & vbCrLf
			vSql = vSql & " , @paracvSubNo , @paracmNoPrv , @paracvPlanCode" & vbCrLf
			vSql = vSql & " , @paracvOutlayYear , @paracvOutlayCode , @paracvBgtSourceCode" & vbCrLf
			vSql = vSql & " , @paracvAccKind , @paracvBizCode , @paracvPrePayFlag" & vbCrLf
			vSql = vSql & " , @paracvVisaMoney , @paracvMoney , @paracvDateMemo" & vbCrLf
			vSql = vSql & " , @paracvMemo , @paracvFinalKind , @paracvFinalDate" & vbCrLf
			vSql = vSql & " , @paracvAdjustMoney , @paracvTranID , @paracvTranBNo" & vbCrLf
			vSql = vSql & " , @paracvTranDTime , @paracvTranUser , @paracvExchNo" & vbCrLf
			vSql = vSql & " , @paracvPassMoney , @paracvPassAdjustMoney , @parinspect" & vbCrLf
			vSql = vSql & " , @parFK_VisaNo , @parFK_DetailNo , @paracvBgtDepCode" & vbCrLf
			vSql = vSql & " , @paracvAccPayFlag , @paracvAccPayDate , @paracvPlanCateCode" & vbCrLf
			vSql = vSql & " , @paracvCostKind , @paracvWTranID , @paracvWTranBNo" & vbCrLf
			vSql = vSql & " , @paracvWTranDTime , @paracvWTranUser , @paracvWExchNo" & vbCrLf
			vSql = vSql & " , @paracvBgtKindSet , @paracvAutoTRFlag , @paracvDesc" & vbCrLf
			vSql = vSql & " , @paracvPlanCodePN , @paracvOutlayCodePN , @paracpPayNoPrv" & vbCrLf
			vSql = vSql & " , @paracvNextYearFlag , @paracvPrePayKind , @paracvMixPayGrpNo" & vbCrLf
			vSql = vSql & "                            )"

			Return vSql
		End Function
		#End Region
		#Region "Function GetSelectSql"
		Public Shared Function GetSelectSql(
								   Optional ByVal paracmYear As Integer = 0,
								   Optional ByVal paracmNo As Integer = 0,
								   Optional ByVal paracpPayYear As Integer = 0,
								   Optional ByVal paracpPayNo As Integer = 0,
								   Optional ByVal paracvNo As Integer = 0,
								   Optional ByVal paracmNo1 As Integer = 0,
								   Optional ByVal paracvNo1 As Integer = 0,
								   Optional ByVal paracmNo2 As Integer = 0,
								   Optional ByVal paracvNo2 As Integer = 0,
								   Optional ByVal paracvSubNo As Integer = 0,
								   Optional ByVal parSelectTxt As String = Nothing,
								   Optional ByVal parWhereTxt As String = Nothing,
								   Optional ByVal parOrderTxt As String = Nothing
								   ) As String
			Dim vSql As String
			' VB string comparison treats Nothing as "", so both Nothing and "" fall back to
			' Select *. A supplied text must be a full select clause without From, such as "
			' Select acvNo, acvMoney", because the From clause is appended next.
			If parSelectTxt <> Nothing Then
				vSql = parSelectTxt
			Else
				vSql = " Select * "
			End If
			vSql = vSql & " " & " From " & " " & "ActPayVisa" & vbCrLf
			vSql = vSql & "                                Where 1=1 " & vbCrLf

			' Only values above 0 add a condition; 0 and negative values leave that column
			' unfiltered. The condition pieces carry no line break and each begins with a space,
			' so they join on one line.
			If paracmYear > 0 Then
				vSql = vSql & " And acmYear =  @paracmYear"
			End If
			If paracmNo > 0 Then
				vSql = vSql & " And acmNo =  @paracmNo"
			End If
			If paracpPayYear > 0 Then
				vSql = vSql & " And acpPayYear =  @paracpPayYear"
			End If
			If paracpPayNo > 0 Then
				vSql = vSql & " And acpPayNo =  @paracpPayNo"
			End If
			If paracvNo > 0 Then
				vSql = vSql & " And acvNo =  @paracvNo"
			End If
			If paracmNo1 > 0 Then
				vSql = vSql & " And acmNo1 =  @paracmNo1"
			End If
			If paracvNo1 > 0 Then
				vSql = vSql & " And acvNo1 =  @paracvNo1"
			End If
			If paracmNo2 > 0 Then
				vSql = vSql & " And acmNo2 =  @paracmNo2"
			End If
			If paracvNo2 > 0 Then
				vSql = vSql & " And acvNo2 =  @paracvNo2"
			End If
			If paracvSubNo > 0 Then
				vSql = vSql & " And acvSubNo =  @paracvSubNo"
			End If

			' parWhereTxt is joined straight after the last condition with no space or And added,
			' so it must start with both, as in " And acvMoney > 0". Any placeholder it uses needs
			' its parameter passed in parParams by the caller.
			If parWhereTxt <> Nothing Then
				vSql = vSql & parWhereTxt
			End If

			' Order By is always written, so parOrderTxt must hold only the column list, without
			' the keywords.
			vSql = vSql & " " & " Order By " & " "
			If parOrderTxt <> Nothing Then
				vSql = vSql & parOrderTxt
			Else
				' Ordering by 1 sorts on the first column of the select list and keeps the
				' statement valid when no order is given.
				vSql = vSql & " " & " 1 " & " "
			End If

			Return vSql
		End Function
		#End Region
		#End Region
		#Region "(All)Function Definition"
		''' <summary>
		''' Name given to the DataTables these methods build; AutoUpdateDataToDBSrv reads a table's
		''' TableName, so the name travels with the table into that write.
		''' </summary>
		Public Shared ReadOnly Property TableName() As String
			Get
				Return "actPayVisa"
			End Get
		End Property
		#Region "Function UpdateData(32)"
		''' <summary>
		''' Updates one row, found by the old key, to the given key and values, and returns "Y" when
		''' no exception is raised. Every non-key column is written on each call and omitted
		''' optional arguments are sent as 0 or Nothing, so to change one column the caller must
		''' pass the current values of all the others. The old-key arguments are needed only when
		''' the key itself changes.
		''' </summary>
		Public Overloads Shared Function UpdateData(
						   ByVal parAcmYear As Integer,
						   ByVal parAcmNo As Integer,
						   ByVal parAcpPayYear As Integer,
						   ByVal parAcpPayNo As Integer,
						   ByVal parAcvNo As Integer,
						   ByVal parAcmNo1 As Integer,
						   ByVal parAcvNo1 As Integer,
						   ByVal parAcmNo2 As Integer,
						   ByVal parAcvNo2 As Integer,
						   ByVal parAcvSubNo As Integer,
						   Optional ByVal parAcmNoPrv As Integer = 0,
						   Optional ByVal parAcvPlanCode As String = Nothing,
						   Optional ByVal parAcvOutlayYear As Integer = 0,
						   Optional ByVal parAcvOutlayCode As String = Nothing,
						   Optional ByVal parAcvBgtSourceCode As String = Nothing,
						   Optional ByVal parAcvAccKind As String = Nothing,
						   Optional ByVal parAcvBizCode As String = Nothing,
						   Optional ByVal parAcvPrePayFlag As String = Nothing,
						   Optional ByVal parAcvVisaMoney As Double = 0,
						   Optional ByVal parAcvMoney As Double = 0,
						   Optional ByVal parAcvDateMemo As String = Nothing,
						   Optional ByVal parAcvMemo As String = Nothing,
						   Optional ByVal parAcvFinalKind As String = Nothing,
						   Optional ByVal parAcvFinalDate As String = Nothing,
						   Optional ByVal parAcvAdjustMoney As Double = 0,
						   Optional ByVal parAcvTranID As String = Nothing,
						   Optional ByVal parAcvTranBNo As String = Nothing,
						   Optional ByVal parAcvTranDTime As String = Nothing,
						   Optional ByVal parAcvTranUser As String = Nothing,
						   Optional ByVal parAcvExchNo As String = Nothing,
						   Optional ByVal parAcvPassMoney As Double = 0,
						   Optional ByVal parAcvPassAdjustMoney As Double = 0,
						   Optional ByVal parInspect As String = Nothing,
						   Optional ByVal parFK_VisaNo As Integer = 0,
						   Optional ByVal parFK_DetailNo As Integer = 0,
						   Optional ByVal parAcvBgtDepCode As String = Nothing,
						   Optional ByVal parAcvAccPayFlag As String = Nothing,
						   Optional ByVal parAcvAccPayDate As String = Nothing,
						   Optional ByVal parAcvPlanCateCode As String = Nothing,
						   Optional ByVal parAcvCostKind As String = Nothing,
						   Optional ByVal parAcvWTranID As String = Nothing,
						   Optional ByVal parAcvWTranBNo As String = Nothing,
						   Optional ByVal parAcvWTranDTime As String = Nothing,
						   Optional ByVal parAcvWTranUser As String = Nothing,
						   Optional ByVal parAcvWExchNo As String = Nothing,
						   Optional ByVal parAcvBgtKindSet As String = Nothing,
						   Optional ByVal parAcvAutoTRFlag As String = Nothing,
						   Optional ByVal parAcvDesc As String = Nothing,
						   Optional ByVal parAcvPlanCodePN As String = Nothing,
						   Optional ByVal parAcvOutlayCodePN As String = Nothing,
						   Optional ByVal parAcpPayNoPrv As Integer = 0,
						   Optional ByVal parAcvNextYearFlag As String = Nothing,
						   Optional ByVal parAcvPrePayKind As String = Nothing,
						   Optional ByVal parAcvMixPayGrpNo As Integer = 0,
						   Optional ByVal parOldAcmYear As Integer = 0,
						   Optional ByVal parOldAcmNo As Integer = 0,
						   Optional ByVal parOldAcpPayYear As Integer = 0,
						   Optional ByVal parOldAcpPayNo As Integer = 0,
						   Optional ByVal parOldAcvNo As Integer = 0,
						   Optional ByVal parOldAcmNo1 As Integer = 0,
						   Optional ByVal parOldAcvNo1 As Integer = 0,
						   Optional ByVal parOldAcmNo2 As Integer = 0,
						   Optional ByVal parOldAcvNo2 As Integer = 0,
						   Optional ByVal parOldAcvSubNo As Integer = 0,
						   Optional ByRef parSqlCm As SqlCommand = Nothing,
						   Optional ByRef parSqlCn As SqlConnection = Nothing,
						   Optional ByRef parSqlTrans As SqlTransaction = Nothing
								) As String
			' One parameter is added for each placeholder in GetEditSql, the ten Old key values
			' included.
			Dim vParams As New ParameterCollection
			Dim vFlagNewConnection As Boolean
			vParams.Add(TableDBParameter.acmYear(parAcmYear))
			' IIf tests the old value against Nothing, which for Integer is 0, so 0 means "same as
			' the new key". Example: parAcvSubNo 2 with parOldAcvSubNo 1 moves the row with
			' acvSubNo 1 to 2; with parOldAcvSubNo left at 0 the row with acvSubNo 2 is updated in
			' place. A stored key part of 0 therefore cannot be named as the old value. CInt
			' converts the Object that IIf returns.
			vParams.Add(TableDBParameter.OldacmYear(CInt(IIf(parOldAcmYear <> Nothing, parOldAcmYear, parAcmYear))))
			vParams.Add(TableDBParameter.acmNo(parAcmNo))
			vParams.Add(TableDBParameter.OldacmNo(CInt(IIf(parOldAcmNo <> Nothing, parOldAcmNo, parAcmNo))))
			vParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
			vParams.Add(TableDBParameter.OldacpPayYear(CInt(IIf(parOldAcpPayYear <> Nothing, parOldAcpPayYear, parAcpPayYear))))
			vParams.Add(TableDBParameter.acpPayNo(parAcpPayNo))
			vParams.Add(TableDBParameter.OldacpPayNo(CInt(IIf(parOldAcpPayNo <> Nothing, parOldAcpPayNo, parAcpPayNo))))
			vParams.Add(TableDBParameter.acvNo(parAcvNo))
			vParams.Add(TableDBParameter.OldacvNo(CInt(IIf(parOldAcvNo <> Nothing, parOldAcvNo, parAcvNo))))
			vParams.Add(TableDBParameter.acmNo1(parAcmNo1))
			vParams.Add(TableDBParameter.OldacmNo1(CInt(IIf(parOldAcmNo1 <> Nothing, parOldAcmNo1, parAcmNo1))))
			vParams.Add(TableDBParameter.acvNo1(parAcvNo1))
			vParams.Add(TableDBParameter.OldacvNo1(CInt(IIf(parOldAcvNo1 <> Nothing, parOldAcvNo1, parAcvNo1))))
			vParams.Add(TableDBParameter.acmNo2(parAcmNo2))
			vParams.Add(TableDBParameter.OldacmNo2(CInt(IIf(parOldAcmNo2 <> Nothing, parOldAcmNo2, parAcmNo2))))
			vParams.Add(TableDBParameter.acvNo2(parAcvNo2))
			vParams.Add(TableDBParameter.OldacvNo2(CInt(IIf(parOldAcvNo2 <> Nothing, parOldAcvNo2, parAcvNo2))))
			vParams.Add(TableDBParameter.acvSubNo(parAcvSubNo))
			vParams.Add(TableDBParameter.OldacvSubNo(CInt(IIf(parOldAcvSubNo <> Nothing, parOldAcvSubNo, parAcvSubNo))))
			' From here the non-key values are bound as given, defaults included, since every one
			' of them appears in the Set list.
			vParams.Add(TableDBParameter.acmNoPrv(parAcmNoPrv))
			vParams.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
			vParams.Add(TableDBParameter.acvOutlayYear(parAcvOutlayYear))
			vParams.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
			vParams.Add(TableDBParameter.acvBgtSourceCode(parAcvBgtSourceCode))
			vParams.Add(TableDBParameter.acvAccKind(parAcvAccKind))
			vParams.Add(TableDBParameter.acvBizCode(parAcvBizCode))
			vParams.Add(TableDBParameter.acvPrePayFlag(parAcvPrePayFlag))
			vParams.Add(TableDBParameter.acvVisaMoney(parAcvVisaMoney))
			vParams.Add(TableDBParameter.acvMoney(parAcvMoney))
			vParams.Add(TableDBParameter.acvDateMemo(parAcvDateMemo))
			vParams.Add(TableDBParameter.acvMemo(parAcvMemo))
			vParams.Add(TableDBParameter.acvFinalKind(parAcvFinalKind))
			vParams.Add(TableDBParameter.acvFinalDate(parAcvFinalDate))
			vParams.Add(TableDBParameter.acvAdjustMoney(parAcvAdjustMoney))
			vParams.Add(TableDBParameter.acvTranID(parAcvTranID))
			vParams.Add(TableDBParameter.acvTranBNo(parAcvTranBNo))
			vParams.Add(TableDBParameter.acvTranDTime(parAcvTranDTime))
			vParams.Add(TableDBParameter.acvTranUser(parAcvTranUser))
			vParams.Add(TableDBParameter.acvExchNo(parAcvExchNo))
			vParams.Add(TableDBParameter.acvPassMoney(parAcvPassMoney))
			vParams.Add(TableDBParameter.acvPassAdjustMoney(parAcvPassAdjustMoney))
			vParams.Add(TableDBParameter.inspect(parInspect))
			vParams.Add(TableDBParameter.FK_VisaNo(parFK_VisaNo))
			vParams.Add(TableDBParameter.FK_DetailNo(parFK_DetailNo))
			vParams.Add(TableDBParameter.acvBgtDepCode(parAcvBgtDepCode))
			vParams.Add(TableDBParameter.acvAccPayFlag(parAcvAccPayFlag))
			vParams.Add(TableDBParameter.acvAccPayDate(parAcvAccPayDate))
			vParams.Add(TableDBParameter.acvPlanCateCode(parAcvPlanCateCode))
			vParams.Add(TableDBParameter.acvCostKind(parAcvCostKind))
			vParams.Add(TableDBParameter.acvWTranID(parAcvWTranID))
			vParams.Add(TableDBParameter.acvWTranBNo(parAcvWTranBNo))
			vParams.Add(TableDBParameter.acvWTranDTime(parAcvWTranDTime))
			vParams.Add(TableDBParameter.acvWTranUser(parAcvWTranUser))
			vParams.Add(TableDBParameter.acvWExchNo(parAcvWExchNo))
			vParams.Add(TableDBParameter.acvBgtKindSet(parAcvBgtKindSet))
			vParams.Add(TableDBParameter.acvAutoTRFlag(parAcvAutoTRFlag))
			vParams.Add(TableDBParameter.acvDesc(parAcvDesc))
			vParams.Add(TableDBParameter.acvPlanCodePN(parAcvPlanCodePN))
			vParams.Add(TableDBParameter.acvOutlayCodePN(parAcvOutlayCodePN))
			vParams.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
			vParams.Add(TableDBParameter.acvNextYearFlag(parAcvNextYearFlag))
			vParams.Add(TableDBParameter.acvPrePayKind(parAcvPrePayKind))
			vParams.Add(TableDBParameter.acvMixPayGrpNo(parAcvMixPayGrpNo))

			' CheckConnection receives command, transaction and connection by reference, with the
			' parameters and the update text, and returns True when this call owns the connection.
			' The Commit, Rollback and Dispose steps below need parSqlTrans and parSqlCn to be set
			' whenever it returns True.
			vFlagNewConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vParams, GetEditSql)
			Try
				' GetDBVal runs the prepared command; its result is not kept, and success is
				' judged only by the absence of an exception.
				GetDBVal(parSqlCm)

				' Commits only a transaction this call started; with a caller-supplied transaction
				' the caller decides when to commit, so several writes can be grouped.
				If vFlagNewConnection Then
					parSqlTrans.Commit()
				End If

				Return "Y"
			Catch ex As Exception
				' Rolls back only its own transaction and then rethrows; a caller-owned
				' transaction is left for the caller to roll back.
				If vFlagNewConnection Then
					parSqlTrans.Rollback()
				End If
				Throw ex
			Finally
				' Disposes the command and closes the connection only when this call created them,
				' so shared objects stay usable for the caller's next statement.
				If vFlagNewConnection Then
					parSqlCm.Dispose()
					parSqlCn.Close()
					parSqlCn.Dispose()
				End If
			End Try
		End Function
		#End Region
		#Region "Function InsertData(30)"
		''' <summary>
		''' Inserts one row with the ten key values and the optional column values, returning "Y"
		''' when no exception is raised. Omitted optional arguments are inserted as 0 or as whatever
		''' TableDBParameter makes of Nothing. Command, connection and transaction follow the same
		''' ownership rules as in UpdateData.
		''' </summary>
		Public Overloads Shared Function InsertData(
						   ByVal parAcmYear As Integer,
						   ByVal parAcmNo As Integer,
						   ByVal parAcpPayYear As Integer,
						   ByVal parAcpPayNo As Integer,
						   ByVal parAcvNo As Integer,
						   ByVal parAcmNo1 As Integer,
						   ByVal parAcvNo1 As Integer,
						   ByVal parAcmNo2 As Integer,
						   ByVal parAcvNo2 As Integer,
						   ByVal parAcvSubNo As Integer,
						   Optional ByVal parAcmNoPrv As Integer = 0,
						   Optional ByVal parAcvPlanCode As String = Nothing,
						   Optional ByVal parAcvOutlayYear As Integer = 0,
						   Optional ByVal parAcvOutlayCode As String = Nothing,
						   Optional ByVal parAcvBgtSourceCode As String = Nothing,
						   Optional ByVal parAcvAccKind As String = Nothing,
						   Optional ByVal parAcvBizCode As String = Nothing,
						   Optional ByVal parAcvPrePayFlag As String = Nothing,
						   Optional ByVal parAcvVisaMoney As Double = 0,
						   Optional ByVal parAcvMoney As Double = 0,
						   Optional ByVal parAcvDateMemo As String = Nothing,
						   Optional ByVal parAcvMemo As String = Nothing,
						   Optional ByVal parAcvFinalKind As String = Nothing,
						   Optional ByVal parAcvFinalDate As String = Nothing,
						   Optional ByVal parAcvAdjustMoney As Double = 0,
						   Optional ByVal parAcvTranID As String = Nothing,
						   Optional ByVal parAcvTranBNo As String = Nothing,
						   Optional ByVal parAcvTranDTime As String = Nothing,
						   Optional ByVal parAcvTranUser As String = Nothing,
						   Optional ByVal parAcvExchNo As String = Nothing,
						   Optional ByVal parAcvPassMoney As Double = 0,
						   Optional ByVal parAcvPassAdjustMoney As Double = 0,
						   Optional ByVal parInspect As String = Nothing,
						   Optional ByVal parFK_VisaNo As Integer = 0,
						   Optional ByVal parFK_DetailNo As Integer = 0,
						   Optional ByVal parAcvBgtDepCode As String = Nothing,
						   Optional ByVal parAcvAccPayFlag As String = Nothing,
						   Optional ByVal parAcvAccPayDate As String = Nothing,
						   Optional ByVal parAcvPlanCateCode As String = Nothing,
						   Optional ByVal parAcvCostKind As String = Nothing,
						   Optional ByVal parAcvWTranID As String = Nothing,
						   Optional ByVal parAcvWTranBNo As String = Nothing,
						   Optional ByVal parAcvWTranDTime As String = Nothing,
						   Optional ByVal parAcvWTranUser As String = Nothing,
						   Optional ByVal parAcvWExchNo As String = Nothing,
						   Optional ByVal parAcvBgtKindSet As String = Nothing,
						   Optional ByVal parAcvAutoTRFlag As String = Nothing,
						   Optional ByVal parAcvDesc As String = Nothing,
						   Optional ByVal parAcvPlanCodePN As String = Nothing,
						   Optional ByVal parAcvOutlayCodePN As String = Nothing,
						   Optional ByVal parAcpPayNoPrv As Integer = 0,
						   Optional ByVal parAcvNextYearFlag As String = Nothing,
						   Optional ByVal parAcvPrePayKind As String = Nothing,
						   Optional ByVal parAcvMixPayGrpNo As Integer = 0,
						   Optional ByRef parSqlCm As SqlCommand = Nothing,
						   Optional ByRef parSqlCn As SqlConnection = Nothing,
						   Optional ByRef parSqlTrans As SqlTransaction = Nothing
								) As String
			Dim vParams As New ParameterCollection
			Dim vFlagNewConnection As Boolean
			' One parameter per column of GetInsertSql; no Old key parameters are needed because
			' the insert has no Where clause.
			vParams.Add(TableDBParameter.acmYear(parAcmYear))
			vParams.Add(TableDBParameter.acmNo(parAcmNo))
			vParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
			vParams.Add(TableDBParameter.acpPayNo(parAcpPayNo))
			vParams.Add(TableDBParameter.acvNo(parAcvNo))
			vParams.Add(TableDBParameter.acmNo1(parAcmNo1))
			vParams.Add(TableDBParameter.acvNo1(parAcvNo1))
			vParams.Add(TableDBParameter.acmNo2(parAcmNo2))
			vParams.Add(TableDBParameter.acvNo2(parAcvNo2))
			vParams.Add(TableDBParameter.acvSubNo(parAcvSubNo))
			vParams.Add(TableDBParameter.acmNoPrv(parAcmNoPrv))
			vParams.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
			vParams.Add(TableDBParameter.acvOutlayYear(parAcvOutlayYear))
			vParams.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
			vParams.Add(TableDBParameter.acvBgtSourceCode(parAcvBgtSourceCode))
			vParams.Add(TableDBParameter.acvAccKind(parAcvAccKind))
			vParams.Add(TableDBParameter.acvBizCode(parAcvBizCode))
			vParams.Add(TableDBParameter.acvPrePayFlag(parAcvPrePayFlag))
			vParams.Add(TableDBParameter.acvVisaMoney(parAcvVisaMoney))
			vParams.Add(TableDBParameter.acvMoney(parAcvMoney))
			vParams.Add(TableDBParameter.acvDateMemo(parAcvDateMemo))
			vParams.Add(TableDBParameter.acvMemo(parAcvMemo))
			vParams.Add(TableDBParameter.acvFinalKind(parAcvFinalKind))
			vParams.Add(TableDBParameter.acvFinalDate(parAcvFinalDate))
			vParams.Add(TableDBParameter.acvAdjustMoney(parAcvAdjustMoney))
			vParams.Add(TableDBParameter.acvTranID(parAcvTranID))
			vParams.Add(TableDBParameter.acvTranBNo(parAcvTranBNo))
			vParams.Add(TableDBParameter.acvTranDTime(parAcvTranDTime))
			vParams.Add(TableDBParameter.acvTranUser(parAcvTranUser))
			vParams.Add(TableDBParameter.acvExchNo(parAcvExchNo))
			vParams.Add(TableDBParameter.acvPassMoney(parAcvPassMoney))
			vParams.Add(TableDBParameter.acvPassAdjustMoney(parAcvPassAdjustMoney))
			vParams.Add(TableDBParameter.inspect(parInspect))
			vParams.Add(TableDBParameter.FK_VisaNo(parFK_VisaNo))
			vParams.Add(TableDBParameter.FK_DetailNo(parFK_DetailNo))
			vParams.Add(TableDBParameter.acvBgtDepCode(parAcvBgtDepCode))
			vParams.Add(TableDBParameter.acvAccPayFlag(parAcvAccPayFlag))
			vParams.Add(TableDBParameter.acvAccPayDate(parAcvAccPayDate))
			vParams.Add(TableDBParameter.acvPlanCateCode(parAcvPlanCateCode))
			vParams.Add(TableDBParameter.acvCostKind(parAcvCostKind))
			vParams.Add(TableDBParameter.acvWTranID(parAcvWTranID))
			vParams.Add(TableDBParameter.acvWTranBNo(parAcvWTranBNo))
			vParams.Add(TableDBParameter.acvWTranDTime(parAcvWTranDTime))
			vParams.Add(TableDBParameter.acvWTranUser(parAcvWTranUser))
			vParams.Add(TableDBParameter.acvWExchNo(parAcvWExchNo))
			vParams.Add(TableDBParameter.acvBgtKindSet(parAcvBgtKindSet))
			vParams.Add(TableDBParameter.acvAutoTRFlag(parAcvAutoTRFlag))
			vParams.Add(TableDBParameter.acvDesc(parAcvDesc))
			vParams.Add(TableDBParameter.acvPlanCodePN(parAcvPlanCodePN))
			vParams.Add(TableDBParameter.acvOutlayCodePN(parAcvOutlayCodePN))
			vParams.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
			vParams.Add(TableDBParameter.acvNextYearFlag(parAcvNextYearFlag))
			vParams.Add(TableDBParameter.acvPrePayKind(parAcvPrePayKind))
			vParams.Add(TableDBParameter.acvMixPayGrpNo(parAcvMixPayGrpNo))

			' Same commit, rollback and cleanup flow as UpdateData, run with the insert text.
			vFlagNewConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vParams, GetInsertSql)
			Try
				GetDBVal(parSqlCm)

				If vFlagNewConnection Then
					parSqlTrans.Commit()
				End If

				Return "Y"
			Catch ex As Exception
				If vFlagNewConnection Then
					parSqlTrans.Rollback()
				End If
				Throw ex
			Finally
				If vFlagNewConnection Then
					parSqlCm.Dispose()
					parSqlCn.Close()
					parSqlCn.Dispose()
				End If
			End Try
		End Function
		#End Region
		#Region "Function DeleteData(9)"
		''' <summary>
		''' Deletes every row matched by GetDeleteSql for the four values and returns "Y" when no
		''' exception is raised. The connection ownership rules are those of UpdateData.
		''' </summary>
		Public Overloads Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer, Optional ByRef parSqlCm As SqlCommand = Nothing, _
						   Optional ByRef parSqlCn As SqlConnection = Nothing, _
						   Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
			Dim vParams As New ParameterCollection
			Dim vFlagNewConnection As Boolean
			' Four parameters are bound, one per value the delete filters on; acpPayNoPrv is bound
			' here, not acpPayNo.
			vParams.Add(TableDBParameter.acmYear(parAcmYear))
			vParams.Add(TableDBParameter.acmNo(parAcmNo))
			vParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
			vParams.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))

			vFlagNewConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vParams, GetDeleteSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv))
			Try
				' The delete runs through GetDBExec, while the insert and update run through
				' GetDBVal.
				GetDBExec(parSqlCm)

				If vFlagNewConnection Then
					parSqlTrans.Commit()
				End If

				Return "Y"
			Catch ex As Exception
				If vFlagNewConnection Then
					parSqlTrans.Rollback()
				End If
				Throw ex
			Finally
				If vFlagNewConnection Then
					parSqlCm.Dispose()
					parSqlCn.Close()
					parSqlCn.Dispose()
				End If
			End Try
		End Function
		#End Region
		#End Region
		#Region "(Select)Function GetSelectData"
		#Region "Function GetSelectData(13)"
		''' <summary>
		''' Returns the rows chosen by the nonzero key arguments and the optional select, where and
		''' order texts, as a DataTable named TableName. Its steps match GetSelectDT's.
		''' </summary>
		Public Overloads Shared Function GetSelectData(
						   Optional ByVal parAcmYear As Integer = 0,
						   Optional ByVal parAcmNo As Integer = 0,
						   Optional ByVal parAcpPayYear As Integer = 0,
						   Optional ByVal parAcpPayNo As Integer = 0,
						   Optional ByVal parAcvNo As Integer = 0,
						   Optional ByVal parAcmNo1 As Integer = 0,
						   Optional ByVal parAcvNo1 As Integer = 0,
						   Optional ByVal parAcmNo2 As Integer = 0,
						   Optional ByVal parAcvNo2 As Integer = 0,
						   Optional ByVal parAcvSubNo As Integer = 0,
						   Optional ByVal parSelectTxt As String = Nothing,
						   Optional ByVal parWhereTxt As String = Nothing,
						   Optional ByVal parOrderTxt As String = Nothing,
						   Optional ByRef parParams As ParameterCollection = Nothing,
						   Optional ByRef parSqlCm As SqlCommand = Nothing,
						   Optional ByRef parSqlCn As SqlConnection = Nothing,
						   Optional ByRef parSqlTrans As SqlTransaction = Nothing
					 ) As DataTable
			' A collection passed by the caller is used as is, so the key parameters are added to
			' that same object; passing it again with the same keys adds them a second time. Extra
			' parameters the caller put there serve placeholders in parWhereTxt.
			Dim vParams As ParameterCollection = parParams
			If vParams Is Nothing Then vParams = New ParameterCollection
			' Each key parameter is bound only when its argument is nonzero; zero keys add neither
			' a parameter nor a condition.
			If parAcmYear <> Nothing Then
				vParams.Add(TableDBParameter.acmYear(parAcmYear))
			End If
			If parAcmNo <> Nothing Then
				vParams.Add(TableDBParameter.acmNo(parAcmNo))
			End If
			If parAcpPayYear <> Nothing Then
				vParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
			End If
			If parAcpPayNo <> Nothing Then
				vParams.Add(TableDBParameter.acpPayNo(parAcpPayNo))
			End If
			If parAcvNo <> Nothing Then
				vParams.Add(TableDBParameter.acvNo(parAcvNo))
			End If
			If parAcmNo1 <> Nothing Then
				vParams.Add(TableDBParameter.acmNo1(parAcmNo1))
			End If
			If parAcvNo1 <> Nothing Then
				vParams.Add(TableDBParameter.acvNo1(parAcvNo1))
			End If
			If parAcmNo2 <> Nothing Then
				vParams.Add(TableDBParameter.acmNo2(parAcmNo2))
			End If
			If parAcvNo2 <> Nothing Then
				vParams.Add(TableDBParameter.acvNo2(parAcvNo2))
			End If
			If parAcvSubNo <> Nothing Then
				vParams.Add(TableDBParameter.acvSubNo(parAcvSubNo))
			End If
			' Without a transaction, the Finally block closes parSqlCn even when the caller
			' supplied it, so a caller that wants a connection kept open across reads must also
			' pass a transaction.
			Try
				' The built text and parameters go to CreateSqlCommand together with the caller's
				' command, connection and transaction, and GetDBTable runs the result.
				Dim vDT As DataTable = GetDBTable(CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, parSelectTxt, parWhereTxt, parOrderTxt), vParams, parSqlCm, parSqlCn, parSqlTrans))
				' The name set here is what a later AutoUpdateDataToDBSrv call passes on as the
				' table name.
				vDT.TableName = TableName
				Return vDT
			Catch ex As Exception
				Throw ex
			Finally
				' A connection that holds the caller's transaction stays open for the caller.
				If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
			End Try
		End Function
		#End Region
		#End Region
		#Region "(GetDT)Function"
		#Region "Function GetSelectDT(13)"
		Public Overloads Shared Function GetSelectDT(
						   Optional ByVal parAcmYear As Integer = 0,
						   Optional ByVal parAcmNo As Integer = 0,
						   Optional ByVal parAcpPayYear As Integer = 0,
						   Optional ByVal parAcpPayNo As Integer = 0,
						   Optional ByVal parAcvNo As Integer = 0,
						   Optional ByVal parAcmNo1 As Integer = 0,
						   Optional ByVal parAcvNo1 As Integer = 0,
						   Optional ByVal parAcmNo2 As Integer = 0,
						   Optional ByVal parAcvNo2 As Integer = 0,
						   Optional ByVal parAcvSubNo As Integer = 0,
						   Optional ByVal parSelectTxt As String = Nothing,
						   Optional ByVal parWhereTxt As String = Nothing,
						   Optional ByVal parOrderTxt As String = Nothing,
						   Optional ByRef parParams As ParameterCollection = Nothing,
						   Optional ByRef parSqlCm As SqlCommand = Nothing,
						   Optional ByRef parSqlCn As SqlConnection = Nothing,
						   Optional ByRef parSqlTrans As SqlTransaction = Nothing
					 ) As DataTable
			Dim vParams As ParameterCollection = parParams
			If vParams Is Nothing Then vParams = New ParameterCollection
			If parAcmYear <> Nothing Then
				vParams.Add(TableDBParameter.acmYear(parAcmYear))
			End If
			If parAcmNo <> Nothing Then
				vParams.Add(TableDBParameter.acmNo(parAcmNo))
			End If
			If parAcpPayYear <> Nothing Then
				vParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
			End If
			If parAcpPayNo <> Nothing Then
				vParams.Add(TableDBParameter.acpPayNo(parAcpPayNo))
			End If
			If parAcvNo <> Nothing Then
				vParams.Add(TableDBParameter.acvNo(parAcvNo))
			End If
			If parAcmNo1 <> Nothing Then
				vParams.Add(TableDBParameter.acmNo1(parAcmNo1))
			End If
			If parAcvNo1 <> Nothing Then
				vParams.Add(TableDBParameter.acvNo1(parAcvNo1))
			End If
			If parAcmNo2 <> Nothing Then
				vParams.Add(TableDBParameter.acmNo2(parAcmNo2))
			End If
			If parAcvNo2 <> Nothing Then
				vParams.Add(TableDBParameter.acvNo2(parAcvNo2))
			End If
			If parAcvSubNo <> Nothing Then
				vParams.Add(TableDBParameter.acvSubNo(parAcvSubNo))
			End If
			Try
				Dim vDT As DataTable = GetDBTable(CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, parSelectTxt, parWhereTxt, parOrderTxt), vParams, parSqlCm, parSqlCn, parSqlTrans))
				vDT.TableName = TableName
				Return vDT
			Catch ex As Exception
				Throw ex
			Finally
				' A connection that holds the caller's transaction stays open for the caller.
				If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
			End Try
		End Function
		#End Region
		#Region "Function GetEmptyDT(0)"
		''' <summary>
		''' Returns the column layout of ActPayVisa with no rows. And 1=2 is never true, so the
		''' query still reaches the database but only the schema comes back, with column types taken
		''' from the database rather than all strings.
		''' </summary>
		Public Overloads Shared Function GetEmptyDT() As DataTable
			Return GetSelectDT(parWhereTxt:=" And 1=2 ")
		End Function
		''' <summary>
		''' Builds an empty table without running any SQL, with every column typed as string and an
		''' Old copy of each key column that GetEmptyDT lacks. The Old columns mirror UpdateData's
		''' parOld... arguments, so one row can hold both the current key and a new key as text.
		''' </summary>
		Public Overloads Shared Function GetEmptyDTByStringType() As DataTable
			Dim vDT As New DataTable
			vDT.Columns.Add(GetNewDataColumnObj("acmYear", DataColumnDataType.TypeString))
			' Each key column is followed directly by its Old twin, ten pairs in all.
			vDT.Columns.Add(GetNewDataColumnObj("OldacmYear", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acmNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("OldacmNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acpPayYear", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("OldacpPayYear", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acpPayNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("OldacpPayNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("OldacvNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acmNo1", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("OldacmNo1", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvNo1", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("OldacvNo1", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acmNo2", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("OldacmNo2", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvNo2", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("OldacvNo2", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvSubNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("OldacvSubNo", DataColumnDataType.TypeString))
			' After the key pairs come the other columns, in the same order as the column list of
			' GetInsertSql.
			vDT.Columns.Add(GetNewDataColumnObj("acmNoPrv", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvPlanCode", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvOutlayYear", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvOutlayCode", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvBgtSourceCode", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvAccKind", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvBizCode", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvPrePayFlag", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvVisaMoney", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvMoney", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvDateMemo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvMemo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvFinalKind", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvFinalDate", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvAdjustMoney", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvTranID", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvTranBNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvTranDTime", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvTranUser", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvExchNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvPassMoney", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvPassAdjustMoney", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("inspect", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("FK_VisaNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("FK_DetailNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvBgtDepCode", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvAccPayFlag", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvAccPayDate", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvPlanCateCode", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvCostKind", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvWTranID", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvWTranBNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvWTranDTime", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvWTranUser", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvWExchNo", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvBgtKindSet", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvAutoTRFlag", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvDesc", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvPlanCodePN", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvOutlayCodePN", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acpPayNoPrv", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvNextYearFlag", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvPrePayKind", DataColumnDataType.TypeString))
			vDT.Columns.Add(GetNewDataColumnObj("acvMixPayGrpNo", DataColumnDataType.TypeString))
			' Named like the query results, so AutoUpdateDataToDBSrv receives the same table name
			' from this table.
			vDT.TableName = TableName
			Return vDT
		End Function
		#End Region
		#Region "Function GetPrimaryKeyDataDT(13)"
		''' <summary>
		''' Works like GetSelectDT, but the select list is fixed to the ten key columns and
		''' parSelectTxt is ignored, so only key values come back for the rows the filters choose.
		''' The same rule for closing the connection applies.
		''' </summary>
		Public Shared Function GetPrimaryKeyDataDT(
						   Optional ByVal parAcmYear As Integer = 0,
						   Optional ByVal parAcmNo As Integer = 0,
						   Optional ByVal parAcpPayYear As Integer = 0,
						   Optional ByVal parAcpPayNo As Integer = 0,
						   Optional ByVal parAcvNo As Integer = 0,
						   Optional ByVal parAcmNo1 As Integer = 0,
						   Optional ByVal parAcvNo1 As Integer = 0,
						   Optional ByVal parAcmNo2 As Integer = 0,
						   Optional ByVal parAcvNo2 As Integer = 0,
						   Optional ByVal parAcvSubNo As Integer = 0,
						   Optional ByVal parSelectTxt As String = Nothing,
						   Optional ByVal parWhereTxt As String = Nothing,
						   Optional ByVal parOrderTxt As String = Nothing,
						   Optional ByRef parParams As ParameterCollection = Nothing,
						   Optional ByRef parSqlCm As SqlCommand = Nothing,
						   Optional ByRef parSqlCn As SqlConnection = Nothing,
						   Optional ByRef parSqlTrans As SqlTransaction = Nothing
					 ) As DataTable
			Dim vParams As ParameterCollection = parParams
			If vParams Is Nothing Then vParams = New ParameterCollection
			Dim vSelectTxt As String
			If parAcmYear <> Nothing Then
				vParams.Add(TableDBParameter.acmYear(parAcmYear))
			End If
			If parAcmNo <> Nothing Then
				vParams.Add(TableDBParameter.acmNo(parAcmNo))
			End If
			If parAcpPayYear <> Nothing Then
				vParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
			End If
			If parAcpPayNo <> Nothing Then
				vParams.Add(TableDBParameter.acpPayNo(parAcpPayNo))
			End If
			If parAcvNo <> Nothing Then
				vParams.Add(TableDBParameter.acvNo(parAcvNo))
			End If
			If parAcmNo1 <> Nothing Then
				vParams.Add(TableDBParameter.acmNo1(parAcmNo1))
			End If
			If parAcvNo1 <> Nothing Then
				vParams.Add(TableDBParameter.acvNo1(parAcvNo1))
			End If
			If parAcmNo2 <> Nothing Then
				vParams.Add(TableDBParameter.acmNo2(parAcmNo2))
			End If
			If parAcvNo2 <> Nothing Then
				vParams.Add(TableDBParameter.acvNo2(parAcvNo2))
			End If
			If parAcvSubNo <> Nothing Then
				vParams.Add(TableDBParameter.acvSubNo(parAcvSubNo))
			End If
			vSelectTxt = " Select acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo"
			Try
				Dim vDT As DataTable = GetDBTable(CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, vSelectTxt, parWhereTxt, parOrderTxt), vParams, parSqlCm, parSqlCn, parSqlTrans))
				vDT.TableName = TableName
				Return vDT
			Catch ex As Exception
				Throw ex
			Finally
				' A connection that holds the caller's transaction stays open for the caller.
				If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
			End Try
		End Function
		#End Region
		#Region "Function GetPrimaryKeyEmptyDT(0)"
		''' <summary>
		''' Builds an empty table holding only the ten key columns as Int32, named through
		''' TablePKColName, without running any SQL. No TableName is set, so a caller passing it to
		''' AutoUpdateDataToDBSrv must name it first.
		''' </summary>
		Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
			Dim vDT As New DataTable
			Dim vdataColumn As DataColumn

			vdataColumn = New DataColumn
			vdataColumn.ColumnName = TablePKColName.acmYear
			vdataColumn.DataType = Type.GetType("System.Int32")
			vDT.Columns.Add(vdataColumn)
			vdataColumn = New DataColumn
			vdataColumn.ColumnName = TablePKColName.acmNo
			vdataColumn.DataType = Type.GetType("System.Int32")
			vDT.Columns.Add(vdataColumn)
			vdataColumn = New DataColumn
			vdataColumn.ColumnName = TablePKColName.acpPayYear
			vdataColumn.DataType = Type.GetType("System.Int32")
			vDT.Columns.Add(vdataColumn)
			vdataColumn = New DataColumn
			vdataColumn.ColumnName = TablePKColName.acpPayNo
			vdataColumn.DataType = Type.GetType("System.Int32")
			vDT.Columns.Add(vdataColumn)
			vdataColumn = New DataColumn
			vdataColumn.ColumnName = TablePKColName.acvNo
			vdataColumn.DataType = Type.GetType("System.Int32")
			vDT.Columns.Add(vdataColumn)
			vdataColumn = New DataColumn
			vdataColumn.ColumnName = TablePKColName.acmNo1
			vdataColumn.DataType = Type.GetType("System.Int32")
			vDT.Columns.Add(vdataColumn)
			vdataColumn = New DataColumn
			vdataColumn.ColumnName = TablePKColName.acvNo1
			vdataColumn.DataType = Type.GetType("System.Int32")
			vDT.Columns.Add(vdataColumn)
			vdataColumn = New DataColumn
			vdataColumn.ColumnName = TablePKColName.acmNo2
			vdataColumn.DataType = Type.GetType("System.Int32")
			vDT.Columns.Add(vdataColumn)
			vdataColumn = New DataColumn
			vdataColumn.ColumnName = TablePKColName.acvNo2
			vdataColumn.DataType = Type.GetType("System.Int32")
			vDT.Columns.Add(vdataColumn)
			vdataColumn = New DataColumn
			vdataColumn.ColumnName = TablePKColName.acvSubNo
			vdataColumn.DataType = Type.GetType("System.Int32")
			vDT.Columns.Add(vdataColumn)
			Return vDT
		End Function
		#End Region
		#End Region
		#Region "Function GetMaxPKCode(11)"
		''' <summary>
		''' Returns the next value for a key column: nonzero key arguments narrow the rows, and each
		''' zero one becomes a Max column whose value plus 1 is returned as a string. Example: all
		''' keys given except parAcvSubNo, with stored acvSubNo values 1 and 3, gives "4"; with no
		''' matching rows Max is NULL and the result is "1".
		''' </summary>
		Public Shared Function GetMaxPKCode(
							Optional ByVal parAcmYear As Integer = 0,
							Optional ByVal parAcmNo As Integer = 0,
							Optional ByVal parAcpPayYear As Integer = 0,
							Optional ByVal parAcpPayNo As Integer = 0,
							Optional ByVal parAcvNo As Integer = 0,
							Optional ByVal parAcmNo1 As Integer = 0,
							Optional ByVal parAcvNo1 As Integer = 0,
							Optional ByVal parAcmNo2 As Integer = 0,
							Optional ByVal parAcvNo2 As Integer = 0,
							Optional ByVal parAcvSubNo As Integer = 0,
							Optional ByRef parSqlCm As SqlCommand = Nothing,
							Optional ByRef parSqlCn As SqlConnection = Nothing,
							Optional ByRef parSqlTrans As SqlTransaction = Nothing
								) As String
			Dim vParams As New ParameterCollection
			Dim vSelectTxt As String = Nothing
			If parAcmYear <> Nothing Then
				vParams.Add(TableDBParameter.acmYear(parAcmYear))
			End If
			If parAcmNo <> Nothing Then
				vParams.Add(TableDBParameter.acmNo(parAcmNo))
			End If
			If parAcpPayYear <> Nothing Then
				vParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
			End If
			If parAcpPayNo <> Nothing Then
				vParams.Add(TableDBParameter.acpPayNo(parAcpPayNo))
			End If
			If parAcvNo <> Nothing Then
				vParams.Add(TableDBParameter.acvNo(parAcvNo))
			End If
			If parAcmNo1 <> Nothing Then
				vParams.Add(TableDBParameter.acmNo1(parAcmNo1))
			End If
			If parAcvNo1 <> Nothing Then
				vParams.Add(TableDBParameter.acvNo1(parAcvNo1))
			End If
			If parAcmNo2 <> Nothing Then
				vParams.Add(TableDBParameter.acmNo2(parAcmNo2))
			End If
			If parAcvNo2 <> Nothing Then
				vParams.Add(TableDBParameter.acvNo2(parAcvNo2))
			End If
			If parAcvSubNo <> Nothing Then
				vParams.Add(TableDBParameter.acvSubNo(parAcvSubNo))
			End If
			' A zero argument marks the key to be numbered. At least one key must be zero, or the
			' select list stays empty and the statement has no columns.
			If parAcmYear = Nothing Then
				' vSelectTxt starts as Nothing, which compares equal to "", so no comma comes
				' before the first Max column and later ones get one. With parAcvNo2 and
				' parAcvSubNo both zero the list is Max(acvNo2) As acvNo2, Max(acvSubNo) As
				' acvSubNo, in key order.
				If vSelectTxt <> Nothing Then vSelectTxt = vSelectTxt & ", "
				vSelectTxt = vSelectTxt & "Max(acmYear) As acmYear"
			End If
			If parAcmNo = Nothing Then
				If vSelectTxt <> Nothing Then vSelectTxt = vSelectTxt & ", "
				vSelectTxt = vSelectTxt & "Max(acmNo) As acmNo"
			End If
			If parAcpPayYear = Nothing Then
				If vSelectTxt <> Nothing Then vSelectTxt = vSelectTxt & ", "
				vSelectTxt = vSelectTxt & "Max(acpPayYear) As acpPayYear"
			End If
			If parAcpPayNo = Nothing Then
				If vSelectTxt <> Nothing Then vSelectTxt = vSelectTxt & ", "
				vSelectTxt = vSelectTxt & "Max(acpPayNo) As acpPayNo"
			End If
			If parAcvNo = Nothing Then
				If vSelectTxt <> Nothing Then vSelectTxt = vSelectTxt & ", "
				vSelectTxt = vSelectTxt & "Max(acvNo) As acvNo"
			End If
			If parAcmNo1 = Nothing Then
				If vSelectTxt <> Nothing Then vSelectTxt = vSelectTxt & ", "
				vSelectTxt = vSelectTxt & "Max(acmNo1) As acmNo1"
			End If
			If parAcvNo1 = Nothing Then
				If vSelectTxt <> Nothing Then vSelectTxt = vSelectTxt & ", "
				vSelectTxt = vSelectTxt & "Max(acvNo1) As acvNo1"
			End If
			If parAcmNo2 = Nothing Then
				If vSelectTxt <> Nothing Then vSelectTxt = vSelectTxt & ", "
				vSelectTxt = vSelectTxt & "Max(acmNo2) As acmNo2"
			End If
			If parAcvNo2 = Nothing Then
				If vSelectTxt <> Nothing Then vSelectTxt = vSelectTxt & ", "
				vSelectTxt = vSelectTxt & "Max(acvNo2) As acvNo2"
			End If
			If parAcvSubNo = Nothing Then
				If vSelectTxt <> Nothing Then vSelectTxt = vSelectTxt & ", "
				vSelectTxt = vSelectTxt & "Max(acvSubNo) As acvSubNo"
			End If
			' Select is prefixed only after the list is complete, so the comma logic above never
			' has to skip the keyword.
			vSelectTxt = " Select " & vSelectTxt
			Try
				' Like the select methods, this passes the caller's command, connection and
				' transaction, so the maximum is read inside the caller's transaction.
				Dim vMaxValue As String = GetDBVal(CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, vSelectTxt, Nothing, Nothing), vParams, parSqlCm, parSqlCn, parSqlTrans)) & ""
				' Concatenating with "" turns a NULL or Nothing result into "", which stands for
				' no matching rows and starts numbering at 1.
				If vMaxValue = "" Then
					vMaxValue = "1"
				ElseIf IsNumeric(vMaxValue) Then
					' CDbl then + 1 handles any numeric text, so "3" becomes "4". A non-numeric
					' value makes CDbl throw, and that error reaches the caller through the Catch
					' below.
					vMaxValue = CStr(CDbl(vMaxValue) + 1)
				Else
					vMaxValue = CStr(CDbl(vMaxValue) + 1)
				End If
				Return vMaxValue
			Catch ex As Exception
				Throw ex
			End Try
		End Function
		#End Region
		#Region "Function GetSelectDataForDDL(13)"
		''' <summary>
		''' Returns only the ten key columns for the chosen rows through GetSelectDT, so the table
		''' is named TableName and the connection is closed on the same terms as there.
		''' </summary>
		Public Overloads Shared Function GetSelectDataForDDL(
						   Optional ByVal parAcmYear As Integer = 0,
						   Optional ByVal parAcmNo As Integer = 0,
						   Optional ByVal parAcpPayYear As Integer = 0,
						   Optional ByVal parAcpPayNo As Integer = 0,
						   Optional ByVal parAcvNo As Integer = 0,
						   Optional ByVal parAcmNo1 As Integer = 0,
						   Optional ByVal parAcvNo1 As Integer = 0,
						   Optional ByVal parAcmNo2 As Integer = 0,
						   Optional ByVal parAcvNo2 As Integer = 0,
						   Optional ByVal parAcvSubNo As Integer = 0,
						   Optional ByVal parSelectTxt As String = Nothing,
						   Optional ByVal parWhereTxt As String = Nothing,
						   Optional ByVal parOrderTxt As String = Nothing,
						   Optional ByRef parParams As ParameterCollection = Nothing,
						   Optional ByRef parSqlCm As SqlCommand = Nothing,
						   Optional ByRef parSqlCn As SqlConnection = Nothing,
						   Optional ByRef parSqlTrans As SqlTransaction = Nothing
					 ) As DataTable
			Dim vSelectTxt As String
			' Any parSelectTxt is replaced by the ten key columns. The where, order, parameter and
			' connection arguments are passed on to GetSelectDT.
			vSelectTxt = " Select acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo"
			Try
				Return GetSelectDT(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, vSelectTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
			Catch ex As Exception
				Throw ex
			End Try
		End Function
		#End Region
		#Region "Sub AutoUpdateDataToDBSrv(4)"
		''' <summary>
		''' Writes the rows of parDT through MyAutoUpdateDBData.SqlDmlPreparation, with
		''' parSqlDMLType choosing the kind of statement. The target name comes from
		''' parDT.TableName, not from this class, so the table must be named before the call.
		''' </summary>
		Public Overloads Shared Sub AutoUpdateDataToDBSrv(
					ByRef parDT As DataTable _
				, ByVal parSqlDMLType As SqlDMLType _
				, Optional ByRef parSqlCm As SqlCommand = Nothing _
				, Optional ByRef parSqlCn As SqlConnection = Nothing _
				, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
						)
			' This CheckConnection takes only the transaction and connection; a True result marks
			' both as owned by this call, which then commits or rolls back and closes them.
			Dim vFlagNewConnection As Boolean = CheckConnection(parSqlTrans, parSqlCn)
			Try
				' Every property is set before UpdateData, which does the writing with the given
				' connection and transaction.
				With New MyAutoUpdateDBData.SqlDmlPreparation
					.DataSource = parDT
					.SqlCn = parSqlCn
					.SqlTrans = parSqlTrans
					.SetSqlDMLType = parSqlDMLType
					.TableName = parDT.TableName
					.UpdateData()
				End With

				' Commit follows UpdateData, so an owned transaction covers the writing of the
				' whole table and is rolled back as a unit on any error.
				If vFlagNewConnection = True Then
					parSqlTrans.Commit()
				End If
			Catch ex As Exception
				If vFlagNewConnection = True Then
					parSqlTrans.Rollback()
				End If
				Throw ex
			Finally
				' Unlike the insert and update methods, which dispose the command, this cleanup
				' closes the connection and disposes the transaction.
				If vFlagNewConnection = True Then
					CloseCn(parSqlCn)
					parSqlTrans.Dispose()
				End If
			End Try
		End Sub
		''' <summary>
		''' Writes every table of parDS with the same statement type, in the order of parDS.Tables,
		''' by calling the DataTable overload for each one.
		''' </summary>
		Public Overloads Shared Sub AutoUpdateDataToDBSrv(
					ByRef parDS As DataSet _
				, ByVal parSqlDMLType As SqlDMLType _
				, Optional ByRef parSqlCm As SqlCommand = Nothing _
				, Optional ByRef parSqlCn As SqlConnection = Nothing _
				, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
						)
			' The connection and transaction are settled once, before the loop, so all tables go
			' through them; when this call owns them, one Commit or Rollback below covers every
			' table.
			Dim vFlagNewConnection As Boolean = CheckConnection(parSqlTrans, parSqlCn)
			Try
				For Each vDT As DataTable In parDS.Tables
					' Passing the shared parSqlCn and parSqlTrans keeps each table inside the
					' outer transaction; Nothing is passed for the command.
					AutoUpdateDataToDBSrv(vDT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
				Next

				If vFlagNewConnection = True Then
					parSqlTrans.Commit()
				End If
			Catch ex As Exception
				If vFlagNewConnection = True Then
					parSqlTrans.Rollback()
				End If
				Throw ex
			Finally
				If vFlagNewConnection = True Then
					CloseCn(parSqlCn)
					parSqlTrans.Dispose()
				End If
			End Try
		End Sub
		#End Region
	End Class
End Namespace
