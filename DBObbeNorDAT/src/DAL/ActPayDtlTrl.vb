' Builds and runs the SQL for the ActPayDtlTrl table. Shared functions return Delete, Update,
' Insert and Select text with @-placeholders. The data methods fill a ParameterCollection, mostly
' through TableDBParameter, and pass it with that text to DBSQLTool, returning "Y" or a DataTable.
' The write methods commit, roll back and dispose only when DBSQLTool.CheckConnection returns
' True. GetSelectData, GetSelectDT and GetPrimaryKeyDataDT close the connection only when no
' transaction was passed in. Key arguments of 0 count as not given, because an Optional Integer
' defaulting to Nothing is 0.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports DB.ObbeNor.DAT.DataModule.actPayDtlTrl

Namespace DAL
Public Class ActPayDtlTrl

#Region "Properities"

    ''' <summary>
    ''' The select methods and GetEmptyDTByStringType copy this value into DataTable.TableName.
    ''' AutoUpdateDataToDBSrv hands DataTable.TableName to SqlDmlPreparation as its target, so a
    ''' table read here and later saved goes back to the table of this name. The statement texts
    ''' below spell the table name themselves and do not read this property, so renaming the table
    ''' means changing both.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "actPayDtlTrl"
        End Get
    End Property

#End Region

#Region "Function & Sub"

    ''' <summary>
    ''' Returns the text that DeleteData runs. The condition is not the four-column key used by the
    ''' edit and select text. It removes every row that shares one acmYear, acmNo, acmNo1,
    ''' acpPayYear and acpPayNo, which can be many detail rows at once. Example: with acmYear 9,
    ''' acmNo 12, acmNo1 0, acpPayYear 9 and acpPayNo 3, all rows holding those five values are
    ''' deleted, whatever their acpTrlNo, acmTrlNo and acdNo.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Dim tmpStr As String = ""

        ' Each piece ends with vbNewLine so the statement reaches the server split over readable
        ' lines; the line breaks and padding spaces do not change its meaning.
        tmpStr &= " Delete From  ActPayDtlTrl" & vbNewLine
        ' Where 1=1 is always true. It lets every condition below, and in the other text builders,
        ' start with And without checking whether it is the first one.
        tmpStr &= " Where 1=1 " & vbNewLine

        tmpStr &= " And acmYear = @paracmYear" & vbNewLine
        tmpStr &= " And acmNo=@parAcmNo " & vbNewLine
        ' IsNull maps a NULL acmNo1 to 0, so passing 0 for parAcmNo1 removes rows whose acmNo1 is
        ' NULL as well as rows whose acmNo1 is 0.
        tmpStr &= " And IsNull(acmNo1,0)=@parAcmNo1 " & vbNewLine
        tmpStr &= " And acpPayYear=@parAcpPayYear " & vbNewLine
        tmpStr &= " And acpPayNo=@parAcpPayNo " & vbNewLine

        Return tmpStr
    End Function
    ''' <summary>
    ''' Returns the text that DeleteMixPayData runs. It differs from GetDeleteSql in two places: the
    ''' last condition is on acpPayNoPrv instead of acpPayNo, and acmNo1 is compared directly,
    ''' without IsNull.
    ''' </summary>
    Public Shared Function GetDeleteMixPaySql() As String
        Dim tmpStr As String = ""

        tmpStr &= " Delete From  ActPayDtlTrl" & vbNewLine
        tmpStr &= " Where 1=1 " & vbNewLine

        tmpStr &= " And acmYear = @paracmYear" & vbNewLine
        tmpStr &= " And acmNo=@parAcmNo " & vbNewLine
        ' With no IsNull here, a row whose acmNo1 is NULL compares as unknown and is never deleted
        ' by this text, even when parAcmNo1 is 0; only rows whose acmNo1 equals the value match.
        tmpStr &= " And acmNo1=@parAcmNo1 " & vbNewLine
        tmpStr &= " And acpPayYear=@parAcpPayYear " & vbNewLine
        ' Rows are chosen by acpPayNoPrv, the column that the insert and edit texts fill from
        ' parAcpPayNoPrv, rather than by acpPayNo.
        tmpStr &= " And acpPayNoPrv =@parAcpPayNoPrv " & vbNewLine
        Return tmpStr
    End Function
    Public Shared Function GetEditSql() As String
        Dim tmpStr As String = ""

        tmpStr &= " Update ActPayDtlTrl Set " & vbNewLine
        ' The key columns acmYear, acpTrlNo, acmTrlNo and acdNo come first in the Set list and
        ' take the new values; the Where clause below uses the old ones.
        tmpStr &= "               acmYear = @paracmYear, acpTrlNo = @paracpTrlNo " & vbNewLine
        tmpStr &= ", acmTrlNo = @paracmTrlNo, acdNo = @paracdNo " & vbNewLine
        tmpStr &= ", acdTrlDate = @paracdTrlDate, acdTrlEDate = @paracdTrlEDate " & vbNewLine
        tmpStr &= ", acdTrlAM = @paracdTrlAM, acdTrlPM = @paracdTrlPM " & vbNewLine
        tmpStr &= ", acdTrlSTime = @paracdTrlSTime, acdTrlETime = @paracdTrlETime " & vbNewLine
        tmpStr &= ", acdTrlAddrS = @paracdTrlAddrS, acdTrlAddrE = @paracdTrlAddrE " & vbNewLine
        tmpStr &= ", acdTrlOrgName = @paracdTrlOrgName, acmTrlRankCode = @paracmTrlRankCode " & vbNewLine
        tmpStr &= ", acmTrlArmyRankCode = @paracmTrlArmyRankCode, acmTrlEmpID = @paracmTrlEmpID " & vbNewLine
        tmpStr &= ", acmTrlEmpName = @paracmTrlEmpName, acmTrlEmpNo = @paracmTrlEmpNo " & vbNewLine
        tmpStr &= ", acdHolidayFlag = @paracdHolidayFlag, acdEmpBankAcc = @paracdEmpBankAcc " & vbNewLine
        tmpStr &= ", acmTrlAirFlag = @paracmTrlAirFlag, acpTrlStayFlag = @paracpTrlStayFlag " & vbNewLine
        tmpStr &= ", acmTrlThsrcFlag = @paracmTrlThsrcFlag, acdTrlAirCrnCode = @paracdTrlAirCrnCode " & vbNewLine
        tmpStr &= ", acdTrlTAirCrnMoney = @paracdTrlTAirCrnMoney, acdTrlTAir = @paracdTrlTAir " & vbNewLine
        tmpStr &= ", acdTrlTBoatsCrnCode = @paracdTrlTBoatsCrnCode, acdTrlTBoatsCrnMoney = @paracdTrlTBoatsCrnMoney " & vbNewLine
        tmpStr &= ", acdTrlTBoats = @paracdTrlTBoats, acdTrlTRailCrnCode = @paracdTrlTRailCrnCode " & vbNewLine
        tmpStr &= ", acdTrlTRailCrnMoney = @paracdTrlTRailCrnMoney, acdTrlTRail = @paracdTrlTRail " & vbNewLine
        tmpStr &= ", acdTrlTCarCrnCode = @paracdTrlTCarCrnCode, acdTrlTCarCrnMoney = @paracdTrlTCarCrnMoney " & vbNewLine
        tmpStr &= ", acdTrlTCar = @paracdTrlTCar, acdTrlThsrcCrnCode = @paracdTrlThsrcCrnCode " & vbNewLine
        tmpStr &= ", acdTrlThsrcCrnMoney = @paracdTrlThsrcCrnMoney, acdTrlThsrc = @paracdTrlThsrc " & vbNewLine
        tmpStr &= ", acdTrlTrafficCrnCode = @paracdTrlTrafficCrnCode, acdTrlTrafficCrnMoney = @paracdTrlTrafficCrnMoney " & vbNewLine
        tmpStr &= ", acdTrlTraffic = @paracdTrlTraffic, acdTrlStayCrnCode = @paracdTrlStayCrnCode " & vbNewLine
        tmpStr &= ", acdTrlStayCrnMoney = @paracdTrlStayCrnMoney, acdTrlStay = @paracdTrlStay " & vbNewLine
        tmpStr &= ", acdTrlFMisceCrnCode = @paracdTrlFMisceCrnCode, acdTrlFMisceCrnMoney = @paracdTrlFMisceCrnMoney " & vbNewLine
        tmpStr &= ", acdTrlFMisce = @paracdTrlFMisce, acdTrlAllowanceCrnCode = @paracdTrlAllowanceCrnCode " & vbNewLine
        tmpStr &= ", acdTrlAllowanceCrnMoney = @paracdTrlAllowanceCrnMoney, acdTrlAllowance = @paracdTrlAllowance " & vbNewLine
        tmpStr &= ", acdTrlLivingCostCrnCode = @paracdTrlLivingCostCrnCode, acdTrlLivingCostCrnMoney = @paracdTrlLivingCostCrnMoney " & vbNewLine
        tmpStr &= ", acdTrlLivingCostRate = @paracdTrlLivingCostRate, acdTrlLivingCost = @paracdTrlLivingCost " & vbNewLine
        tmpStr &= ", acdTrlFAgencyCrnCode = @paracdTrlFAgencyCrnCode, acdTrlFAgencyCrnMoney = @paracdTrlFAgencyCrnMoney " & vbNewLine
        tmpStr &= ", acdTrlFAgency = @paracdTrlFAgency, acdTrlFInsuranceCrnCode = @paracdTrlFInsuranceCrnCode " & vbNewLine
        tmpStr &= ", acdTrlFInsuranceCrnMoney = @paracdTrlFInsuranceCrnMoney, acdTrlFInsurance = @paracdTrlFInsurance " & vbNewLine
        tmpStr &= ", acdTrlFAssignCrnCode = @paracdTrlFAssignCrnCode, acdTrlFAssignCrnMoney = @paracdTrlFAssignCrnMoney " & vbNewLine
        tmpStr &= ", acdTrlFAssign = @paracdTrlFAssign, acdTrlFEntertainCrnCode = @paracdTrlFEntertainCrnCode " & vbNewLine
        tmpStr &= ", acdTrlFEntertainCrnMoney = @paracdTrlFEntertainCrnMoney, acdTrlFEntertain = @paracdTrlFEntertain " & vbNewLine
        tmpStr &= ", acdTrlFOtherCrnCode = @paracdTrlFOtherCrnCode, acdTrlFOtherCrnMoney = @paracdTrlFOtherCrnMoney " & vbNewLine
        tmpStr &= ", acdTrlFOther = @paracdTrlFOther, acdTrlFmKind = @paracdTrlFmKind " & vbNewLine
        tmpStr &= ", acdTrlFmMeal = @paracdTrlFmMeal, acdTrlFmKm = @paracdTrlFmKm " & vbNewLine
        tmpStr &= ", acdTrlPayCnt = @paracdTrlPayCnt, acdMoney = @paracdMoney " & vbNewLine
        tmpStr &= ", acdPassMoney = @paracdPassMoney, acdMemo = @paracdMemo " & vbNewLine
        tmpStr &= ", acdTrlSubMemo = @paracdTrlSubMemo, acdTrlCloseFlag = @paracdTrlCloseFlag " & vbNewLine
        ' The acmNo, acvNo, acpPayYear, acpPayNo and related link numbers are also overwritten by
        ' each update. UpdateData fills them from Integer arguments that default to 0, so leaving
        ' one out writes 0 into the row.
        tmpStr &= ", acmNo = @paracmNo, acvNo = @paracvNo " & vbNewLine
        tmpStr &= ", acmNo1 = @paracmNo1, acvNo1 = @paracvNo1 " & vbNewLine
        tmpStr &= ", acpPayYear = @paracpPayYear, acpPayNo = @paracpPayNo " & vbNewLine
        tmpStr &= ", acvSubNo = @paracvSubNo, acpPayNo1 = @paracpPayNo1 " & vbNewLine
        tmpStr &= ", acvSubNo1 = @paracvSubNo1, acmNoPrv = @paracmNoPrv, acpPayNoPrv = @paracpPayNoPrv " & vbNewLine
        ' The row is found by the old values of the four key columns. UpdateData supplies the
        ' @parOld... parameters and falls back to the new key values when no old value is given,
        ' so a plain update matches the row whose key equals the new key.
        tmpStr &= "                    Where 1=1 " & vbNewLine
        tmpStr &= "                And acmYear = @parOldacmYear" & vbNewLine
        tmpStr &= "                And acpTrlNo = @parOldacpTrlNo" & vbNewLine
        tmpStr &= "                And acmTrlNo = @parOldacmTrlNo" & vbNewLine
        tmpStr &= "                And acdNo = @parOldacdNo" & vbNewLine

        Return tmpStr
    End Function

    Public Shared Function GetInsertSql() As String
        Dim tmpStr As String = ""

        tmpStr &= " Insert Into ActPayDtlTrl ( " & vbNewLine
        tmpStr &= "acmYear , acpTrlNo , acmTrlNo" & vbNewLine
        tmpStr &= " , acdNo , acdTrlDate , acdTrlEDate" & vbNewLine
        tmpStr &= " , acdTrlAM , acdTrlPM , acdTrlSTime" & vbNewLine
        tmpStr &= " , acdTrlETime , acdTrlAddrS , acdTrlAddrE" & vbNewLine
        tmpStr &= " , acdTrlOrgName , acmTrlRankCode , acmTrlArmyRankCode" & vbNewLine
        tmpStr &= " , acmTrlEmpID , acmTrlEmpName , acmTrlEmpNo" & vbNewLine
        tmpStr &= " , acdHolidayFlag , acdEmpBankAcc , acmTrlAirFlag" & vbNewLine
        tmpStr &= " , acpTrlStayFlag , acmTrlThsrcFlag , acdTrlAirCrnCode" & vbNewLine
        tmpStr &= " , acdTrlTAirCrnMoney , acdTrlTAir , acdTrlTBoatsCrnCode" & vbNewLine
        tmpStr &= " , acdTrlTBoatsCrnMoney , acdTrlTBoats , acdTrlTRailCrnCode" & vbNewLine
        tmpStr &= " , acdTrlTRailCrnMoney , acdTrlTRail , acdTrlTCarCrnCode" & vbNewLine
        tmpStr &= " , acdTrlTCarCrnMoney , acdTrlTCar , acdTrlThsrcCrnCode" & vbNewLine
        tmpStr &= " , acdTrlThsrcCrnMoney , acdTrlThsrc , acdTrlTrafficCrnCode" & vbNewLine
        tmpStr &= " , acdTrlTrafficCrnMoney , acdTrlTraffic , acdTrlStayCrnCode" & vbNewLine
        tmpStr &= " , acdTrlStayCrnMoney , acdTrlStay , acdTrlFMisceCrnCode" & vbNewLine
        tmpStr &= " , acdTrlFMisceCrnMoney , acdTrlFMisce , acdTrlAllowanceCrnCode" & vbNewLine
        tmpStr &= " , acdTrlAllowanceCrnMoney , acdTrlAllowance , acdTrlLivingCostCrnCode" & vbNewLine
        tmpStr &= " , acdTrlLivingCostCrnMoney , acdTrlLivingCostRate , acdTrlLivingCost" & vbNewLine
        tmpStr &= " , acdTrlFAgencyCrnCode , acdTrlFAgencyCrnMoney , acdTrlFAgency" & vbNewLine
        tmpStr &= " , acdTrlFInsuranceCrnCode , acdTrlFInsuranceCrnMoney , acdTrlFInsurance" & vbNewLine
        tmpStr &= " , acdTrlFAssignCrnCode , acdTrlFAssignCrnMoney , acdTrlFAssign" & vbNewLine
        tmpStr &= " , acdTrlFEntertainCrnCode , acdTrlFEntertainCrnMoney , acdTrlFEntertain" & vbNewLine
        tmpStr &= " , acdTrlFOtherCrnCode , acdTrlFOtherCrnMoney , acdTrlFOther" & vbNewLine
        tmpStr &= " , acdTrlFmKind , acdTrlFmMeal , acdTrlFmKm" & vbNewLine
        tmpStr &= " , acdTrlPayCnt , acdMoney , acdPassMoney" & vbNewLine
        tmpStr &= " , acdMemo , acdTrlSubMemo , acdTrlCloseFlag" & vbNewLine
        tmpStr &= " , acmNo , acvNo , acmNo1" & vbNewLine
        tmpStr &= " , acvNo1 , acpPayYear , acpPayNo" & vbNewLine
        tmpStr &= " , acvSubNo , acpPayNo1 , acvSubNo1" & vbNewLine
        tmpStr &= " , acmNoPrv , acpPayNoPrv                       " & vbNewLine
        ' The Values list starts here; its Nth placeholder goes into the Nth column named above.
        tmpStr &= "                                  ) Values (" & vbNewLine
        tmpStr &= "@paracmYear , @paracpTrlNo , @paracmTrlNo" & vbNewLine
        tmpStr &= " , @paracdNo , @paracdTrlDate , @paracdTrlEDate" & vbNewLine
        tmpStr &= " , @paracdTrlAM , @paracdTrlPM , @paracdTrlSTime" & vbNewLine
        tmpStr &= " , @paracdTrlETime , @paracdTrlAddrS , @paracdTrlAddrE" & vbNewLine
        tmpStr &= " , @paracdTrlOrgName , @paracmTrlRankCode , @paracmTrlArmyRankCode" & vbNewLine
        tmpStr &= " , @paracmTrlEmpID , @paracmTrlEmpName , @paracmTrlEmpNo" & vbNewLine
        tmpStr &= " , @paracdHolidayFlag , @paracdEmpBankAcc , @paracmTrlAirFlag" & vbNewLine
        tmpStr &= " , @paracpTrlStayFlag , @paracmTrlThsrcFlag , @paracdTrlAirCrnCode" & vbNewLine
        tmpStr &= " , @paracdTrlTAirCrnMoney , @paracdTrlTAir , @paracdTrlTBoatsCrnCode" & vbNewLine
        tmpStr &= " , @paracdTrlTBoatsCrnMoney , @paracdTrlTBoats , @paracdTrlTRailCrnCode" & vbNewLine
        tmpStr &= " , @paracdTrlTRailCrnMoney , @paracdTrlTRail , @paracdTrlTCarCrnCode" & vbNewLine
        tmpStr &= " , @paracdTrlTCarCrnMoney , @paracdTrlTCar , @paracdTrlThsrcCrnCode" & vbNewLine
        tmpStr &= " , @paracdTrlThsrcCrnMoney , @paracdTrlThsrc , @paracdTrlTrafficCrnCode" & vbNewLine
        tmpStr &= " , @paracdTrlTrafficCrnMoney , @paracdTrlTraffic , @paracdTrlStayCrnCode" & vbNewLine
        tmpStr &= " , @paracdTrlStayCrnMoney , @paracdTrlStay , @paracdTrlFMisceCrnCode" & vbNewLine
        tmpStr &= " , @paracdTrlFMisceCrnMoney , @paracdTrlFMisce , @paracdTrlAllowanceCrnCode" & vbNewLine
        tmpStr &= " , @paracdTrlAllowanceCrnMoney , @paracdTrlAllowance , @paracdTrlLivingCostCrnCode" & vbNewLine
        tmpStr &= " , @paracdTrlLivingCostCrnMoney , @paracdTrlLivingCostRate , @paracdTrlLivingCost" & vbNewLine
        tmpStr &= " , @paracdTrlFAgencyCrnCode , @paracdTrlFAgencyCrnMoney , @paracdTrlFAgency" & vbNewLine
        tmpStr &= " , @paracdTrlFInsuranceCrnCode , @paracdTrlFInsuranceCrnMoney , @paracdTrlFInsurance" & vbNewLine
        tmpStr &= " , @paracdTrlFAssignCrnCode , @paracdTrlFAssignCrnMoney , @paracdTrlFAssign" & vbNewLine
        tmpStr &= " , @paracdTrlFEntertainCrnCode , @paracdTrlFEntertainCrnMoney , @paracdTrlFEntertain" & vbNewLine
        tmpStr &= " , @paracdTrlFOtherCrnCode , @paracdTrlFOtherCrnMoney , @paracdTrlFOther" & vbNewLine
        tmpStr &= " , @paracdTrlFmKind , @paracdTrlFmMeal , @paracdTrlFmKm" & vbNewLine
        tmpStr &= " , @paracdTrlPayCnt , @paracdMoney , @paracdPassMoney" & vbNewLine
        tmpStr &= " , @paracdMemo , @paracdTrlSubMemo , @paracdTrlCloseFlag" & vbNewLine
        tmpStr &= " , @paracmNo , @paracvNo , @paracmNo1" & vbNewLine
        tmpStr &= " , @paracvNo1 , @paracpPayYear , @paracpPayNo" & vbNewLine
        tmpStr &= " , @paracvSubNo , @paracpPayNo1 , @paracvSubNo1" & vbNewLine
        tmpStr &= " , @paracmNoPrv , @paracpPayNoPrv                       " & vbNewLine
        tmpStr &= "                            )"

        Return tmpStr
    End Function
    ''' <summary>
    ''' Builds the select text used by GetSelectData, GetSelectDT, GetPrimaryKeyDataDT and
    ''' GetMaxPKCode; GetSelectDataForDDL and GetEmptyDT reach it through GetSelectDT. The four key
    ''' arguments only decide which key filters appear. Their values reach the server through
    ''' matching parameters that the caller adds separately, so each filter needs its parameter in
    ''' the caller's collection.
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = 0, _
                                        Optional ByVal paracpTrlNo As Integer = 0, _
                                        Optional ByVal paracmTrlNo As Integer = 0, _
                                        Optional ByVal paracdNo As Integer = 0, _
                                        Optional ByVal parSelectTxt As String = Nothing, _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing) As String
        Dim tmpStr As String

        ' parSelectTxt replaces the whole head of the statement and must carry the Select keyword
        ' itself, as in " Select acmYear, acdNo", because " From" is appended straight after it.
        ' For a String, <> Nothing is also False for "", so both Nothing and an empty string fall
        ' back to " Select * ".
        If parSelectTxt <> Nothing Then tmpStr = parSelectTxt Else tmpStr = " Select * "
        tmpStr &= "  From  ActPayDtlTrl" & vbNewLine
        tmpStr &= "                                Where 1=1 " & vbNewLine
        ' A key filter is added only for a positive value; 0 means not given. Example:
        ' GetSelectSql(9, 0, 0, 4) yields " Select *  From  ActPayDtlTrl", then the Where 1=1
        ' line, then " And acmYear =  @paracmYear And acdNo =  @paracdNo" and "  Order By    1  ".
        ' Each filter brings its own leading space, so filters can follow one another on one line.
        If paracmYear > 0 Then tmpStr &= " And acmYear =  @paracmYear"
        If paracpTrlNo > 0 Then tmpStr &= " And acpTrlNo =  @paracpTrlNo"
        If paracmTrlNo > 0 Then tmpStr &= " And acmTrlNo =  @paracmTrlNo"
        If paracdNo > 0 Then tmpStr &= " And acdNo =  @paracdNo"
        ' parWhereTxt is appended as written, after the key filters and before Order By. It must
        ' therefore begin with a space and " And " or another operator. Any @ names it uses need
        ' parameters in the collection the caller passes.
        If parWhereTxt <> Nothing Then tmpStr &= parWhereTxt
        tmpStr &= "  Order By  "
        ' Without parOrderTxt the rows are sorted by the first selected column, because Order By 1
        ' refers to a column position. parOrderTxt holds only the column list, since "Order By" is
        ' already written.
        If parOrderTxt <> Nothing Then tmpStr &= parOrderTxt Else tmpStr &= "  1  "

        Return tmpStr
    End Function

    ''' <summary>
    ''' Update data to tabldDb by UK.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer, ByVal parAcpTrlNo As Integer, ByVal parAcmTrlNo As Integer, ByVal parAcdNo As Integer _
           , Optional ByVal parAcdTrlDate As String = Nothing, Optional ByVal parAcdTrlEDate As String = Nothing _
           , Optional ByVal parAcdTrlAM As String = Nothing, Optional ByVal parAcdTrlPM As String = Nothing _
           , Optional ByVal parAcdTrlSTime As String = Nothing, Optional ByVal parAcdTrlETime As String = Nothing _
           , Optional ByVal parAcdTrlAddrS As String = Nothing, Optional ByVal parAcdTrlAddrE As String = Nothing _
           , Optional ByVal parAcdTrlOrgName As String = Nothing, Optional ByVal parAcmTrlRankCode As String = Nothing _
           , Optional ByVal parAcmTrlArmyRankCode As String = Nothing, Optional ByVal parAcmTrlEmpID As String = Nothing _
           , Optional ByVal parAcmTrlEmpName As String = Nothing, Optional ByVal parAcmTrlEmpNo As String = Nothing _
           , Optional ByVal parAcdHolidayFlag As String = Nothing, Optional ByVal parAcdEmpBankAcc As String = Nothing _
           , Optional ByVal parAcmTrlAirFlag As String = Nothing, Optional ByVal parAcpTrlStayFlag As String = Nothing _
           , Optional ByVal parAcmTrlThsrcFlag As String = Nothing, Optional ByVal parAcdTrlAirCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlTAirCrnMoney As Double = 0, Optional ByVal parAcdTrlTAir As Double = 0 _
           , Optional ByVal parAcdTrlTBoatsCrnCode As String = Nothing, Optional ByVal parAcdTrlTBoatsCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlTBoats As Double = 0, Optional ByVal parAcdTrlTRailCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlTRailCrnMoney As Double = 0, Optional ByVal parAcdTrlTRail As Double = 0 _
           , Optional ByVal parAcdTrlTCarCrnCode As String = Nothing, Optional ByVal parAcdTrlTCarCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlTCar As Double = 0, Optional ByVal parAcdTrlThsrcCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlThsrcCrnMoney As Double = 0, Optional ByVal parAcdTrlThsrc As Double = 0 _
           , Optional ByVal parAcdTrlTrafficCrnCode As String = Nothing, Optional ByVal parAcdTrlTrafficCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlTraffic As Double = 0, Optional ByVal parAcdTrlStayCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlStayCrnMoney As Double = 0, Optional ByVal parAcdTrlStay As Double = 0 _
           , Optional ByVal parAcdTrlFMisceCrnCode As String = Nothing, Optional ByVal parAcdTrlFMisceCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlFMisce As Double = 0, Optional ByVal parAcdTrlAllowanceCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlAllowanceCrnMoney As Double = 0, Optional ByVal parAcdTrlAllowance As Double = 0 _
           , Optional ByVal parAcdTrlLivingCostCrnCode As String = Nothing, Optional ByVal parAcdTrlLivingCostCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlLivingCostRate As Double = 0, Optional ByVal parAcdTrlLivingCost As Double = 0 _
           , Optional ByVal parAcdTrlFAgencyCrnCode As String = Nothing, Optional ByVal parAcdTrlFAgencyCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlFAgency As Double = 0, Optional ByVal parAcdTrlFInsuranceCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlFInsuranceCrnMoney As Double = 0, Optional ByVal parAcdTrlFInsurance As Double = 0 _
           , Optional ByVal parAcdTrlFAssignCrnCode As String = Nothing, Optional ByVal parAcdTrlFAssignCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlFAssign As Double = 0, Optional ByVal parAcdTrlFEntertainCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlFEntertainCrnMoney As Double = 0, Optional ByVal parAcdTrlFEntertain As Double = 0 _
           , Optional ByVal parAcdTrlFOtherCrnCode As String = Nothing, Optional ByVal parAcdTrlFOtherCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlFOther As Double = 0, Optional ByVal parAcdTrlFmKind As String = Nothing _
           , Optional ByVal parAcdTrlFmMeal As String = Nothing, Optional ByVal parAcdTrlFmKm As String = Nothing _
           , Optional ByVal parAcdTrlPayCnt As String = Nothing, Optional ByVal parAcdMoney As Double = 0 _
           , Optional ByVal parAcdPassMoney As Double = 0, Optional ByVal parAcdMemo As String = Nothing _
           , Optional ByVal parAcdTrlSubMemo As String = Nothing, Optional ByVal parAcdTrlCloseFlag As String = Nothing _
           , Optional ByVal parAcmNo As Integer = Nothing, Optional ByVal parAcvNo As Integer = Nothing _
           , Optional ByVal parAcmNo1 As Integer = Nothing, Optional ByVal parAcvNo1 As Integer = Nothing _
           , Optional ByVal parAcpPayYear As Integer = Nothing, Optional ByVal parAcpPayNo As Integer = Nothing _
           , Optional ByVal parAcvSubNo As Integer = Nothing, Optional ByVal parAcpPayNo1 As Integer = Nothing _
           , Optional ByVal parAcvSubNo1 As Integer = Nothing, Optional ByVal parAcmNoPrv As Integer = Nothing _
           , Optional ByVal parAcpPayNoPrv As Integer = Nothing _
           , Optional ByVal parOldAcmYear As Integer = Nothing, Optional ByVal parOldAcpTrlNo As Integer = Nothing, Optional ByVal parOldAcmTrlNo As Integer = Nothing, Optional ByVal parOldAcdNo As Integer = Nothing _
           , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        ' Runs the edit text for one row. Every column is rewritten, so any optional argument left
        ' out is stored as its default: 0 for amounts and link numbers, and whatever
        ' TableDBParameter makes of Nothing for text. A caller changing one field must pass the
        ' row's other current values too. Returns "Y" when no exception occurs; any exception
        ' passes on to the caller.
        Dim tmpSqlParams As New ParameterCollection
        Dim tmpIsSelfControlDB As Boolean

        '---Add parameter code start.
        tmpSqlParams.Add(TableDBParameter.acmYear(parAcmYear))
        ' Each Old parameter falls back to the new key when no old value is given; for an Integer,
        ' <> Nothing means <> 0. Example: UpdateData(9, 5, 2, 4, parOldAcdNo:=3) sets acdNo to 4
        ' on the row with acmYear 9, acpTrlNo 5, acmTrlNo 2 and acdNo 3. Leaving parOldAcdNo out
        ' matches acdNo 4 instead. An old key value of 0 cannot be given, as it reads as not
        ' given.
        tmpSqlParams.Add(TableDBParameter.OldacmYear(IIf(parOldAcmYear <> Nothing, parOldAcmYear, parAcmYear)))
        tmpSqlParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        tmpSqlParams.Add(TableDBParameter.OldacpTrlNo(IIf(parOldAcpTrlNo <> Nothing, parOldAcpTrlNo, parAcpTrlNo)))
        tmpSqlParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        tmpSqlParams.Add(TableDBParameter.OldacmTrlNo(IIf(parOldAcmTrlNo <> Nothing, parOldAcmTrlNo, parAcmTrlNo)))
        tmpSqlParams.Add(TableDBParameter.acdNo(parAcdNo))
        tmpSqlParams.Add(TableDBParameter.OldacdNo(IIf(parOldAcdNo <> Nothing, parOldAcdNo, parAcdNo)))
        ' The remaining parameters follow the column order of the edit text, one for each Set
        ' placeholder. The collection must hold every name the text uses, the Old ones included.
        tmpSqlParams.Add(TableDBParameter.acdTrlDate(parAcdTrlDate))
        tmpSqlParams.Add(TableDBParameter.acdTrlEDate(parAcdTrlEDate))
        tmpSqlParams.Add(TableDBParameter.acdTrlAM(parAcdTrlAM))
        tmpSqlParams.Add(TableDBParameter.acdTrlPM(parAcdTrlPM))
        tmpSqlParams.Add(TableDBParameter.acdTrlSTime(parAcdTrlSTime))
        tmpSqlParams.Add(TableDBParameter.acdTrlETime(parAcdTrlETime))
        tmpSqlParams.Add(TableDBParameter.acdTrlAddrS(parAcdTrlAddrS))
        tmpSqlParams.Add(TableDBParameter.acdTrlAddrE(parAcdTrlAddrE))
        tmpSqlParams.Add(TableDBParameter.acdTrlOrgName(parAcdTrlOrgName))
        tmpSqlParams.Add(TableDBParameter.acmTrlRankCode(parAcmTrlRankCode))
        tmpSqlParams.Add(TableDBParameter.acmTrlArmyRankCode(parAcmTrlArmyRankCode))
        tmpSqlParams.Add(TableDBParameter.acmTrlEmpID(parAcmTrlEmpID))
        tmpSqlParams.Add(TableDBParameter.acmTrlEmpName(parAcmTrlEmpName))
        tmpSqlParams.Add(TableDBParameter.acmTrlEmpNo(parAcmTrlEmpNo))
        tmpSqlParams.Add(TableDBParameter.acdHolidayFlag(parAcdHolidayFlag))
        tmpSqlParams.Add(TableDBParameter.acdEmpBankAcc(parAcdEmpBankAcc))
        tmpSqlParams.Add(TableDBParameter.acmTrlAirFlag(parAcmTrlAirFlag))
        tmpSqlParams.Add(TableDBParameter.acpTrlStayFlag(parAcpTrlStayFlag))
        tmpSqlParams.Add(TableDBParameter.acmTrlThsrcFlag(parAcmTrlThsrcFlag))
        tmpSqlParams.Add(TableDBParameter.acdTrlAirCrnCode(parAcdTrlAirCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlTAirCrnMoney(parAcdTrlTAirCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlTAir(parAcdTrlTAir))
        tmpSqlParams.Add(TableDBParameter.acdTrlTBoatsCrnCode(parAcdTrlTBoatsCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlTBoatsCrnMoney(parAcdTrlTBoatsCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlTBoats(parAcdTrlTBoats))
        tmpSqlParams.Add(TableDBParameter.acdTrlTRailCrnCode(parAcdTrlTRailCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlTRailCrnMoney(parAcdTrlTRailCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlTRail(parAcdTrlTRail))
        tmpSqlParams.Add(TableDBParameter.acdTrlTCarCrnCode(parAcdTrlTCarCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlTCarCrnMoney(parAcdTrlTCarCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlTCar(parAcdTrlTCar))
        tmpSqlParams.Add(TableDBParameter.acdTrlThsrcCrnCode(parAcdTrlThsrcCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlThsrcCrnMoney(parAcdTrlThsrcCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlThsrc(parAcdTrlThsrc))
        tmpSqlParams.Add(TableDBParameter.acdTrlTrafficCrnCode(parAcdTrlTrafficCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlTrafficCrnMoney(parAcdTrlTrafficCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlTraffic(parAcdTrlTraffic))
        tmpSqlParams.Add(TableDBParameter.acdTrlStayCrnCode(parAcdTrlStayCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlStayCrnMoney(parAcdTrlStayCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlStay(parAcdTrlStay))
        tmpSqlParams.Add(TableDBParameter.acdTrlFMisceCrnCode(parAcdTrlFMisceCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFMisceCrnMoney(parAcdTrlFMisceCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFMisce(parAcdTrlFMisce))
        tmpSqlParams.Add(TableDBParameter.acdTrlAllowanceCrnCode(parAcdTrlAllowanceCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlAllowanceCrnMoney(parAcdTrlAllowanceCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlAllowance(parAcdTrlAllowance))
        tmpSqlParams.Add(TableDBParameter.acdTrlLivingCostCrnCode(parAcdTrlLivingCostCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlLivingCostCrnMoney(parAcdTrlLivingCostCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlLivingCostRate(parAcdTrlLivingCostRate))
        tmpSqlParams.Add(TableDBParameter.acdTrlLivingCost(parAcdTrlLivingCost))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAgencyCrnCode(parAcdTrlFAgencyCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAgencyCrnMoney(parAcdTrlFAgencyCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAgency(parAcdTrlFAgency))
        tmpSqlParams.Add(TableDBParameter.acdTrlFInsuranceCrnCode(parAcdTrlFInsuranceCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFInsuranceCrnMoney(parAcdTrlFInsuranceCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFInsurance(parAcdTrlFInsurance))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAssignCrnCode(parAcdTrlFAssignCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAssignCrnMoney(parAcdTrlFAssignCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAssign(parAcdTrlFAssign))
        tmpSqlParams.Add(TableDBParameter.acdTrlFEntertainCrnCode(parAcdTrlFEntertainCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFEntertainCrnMoney(parAcdTrlFEntertainCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFEntertain(parAcdTrlFEntertain))
        tmpSqlParams.Add(TableDBParameter.acdTrlFOtherCrnCode(parAcdTrlFOtherCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFOtherCrnMoney(parAcdTrlFOtherCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFOther(parAcdTrlFOther))
        tmpSqlParams.Add(TableDBParameter.acdTrlFmKind(parAcdTrlFmKind))
        tmpSqlParams.Add(TableDBParameter.acdTrlFmMeal(parAcdTrlFmMeal))
        tmpSqlParams.Add(TableDBParameter.acdTrlFmKm(parAcdTrlFmKm))
        tmpSqlParams.Add(TableDBParameter.acdTrlPayCnt(parAcdTrlPayCnt))
        tmpSqlParams.Add(TableDBParameter.acdMoney(parAcdMoney))
        tmpSqlParams.Add(TableDBParameter.acdPassMoney(parAcdPassMoney))
        tmpSqlParams.Add(TableDBParameter.acdMemo(parAcdMemo))
        tmpSqlParams.Add(TableDBParameter.acdTrlSubMemo(parAcdTrlSubMemo))
        tmpSqlParams.Add(TableDBParameter.acdTrlCloseFlag(parAcdTrlCloseFlag))
        ' These Integer link numbers default to Nothing, which for an Integer is 0, so an omitted
        ' one reaches TableDBParameter as 0.
        tmpSqlParams.Add(TableDBParameter.acmNo(parAcmNo))
        tmpSqlParams.Add(TableDBParameter.acvNo(parAcvNo))
        tmpSqlParams.Add(TableDBParameter.acmNo1(parAcmNo1))
        tmpSqlParams.Add(TableDBParameter.acvNo1(parAcvNo1))
        tmpSqlParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        tmpSqlParams.Add(TableDBParameter.acpPayNo(parAcpPayNo))
        tmpSqlParams.Add(TableDBParameter.acvSubNo(parAcvSubNo))
        tmpSqlParams.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
        tmpSqlParams.Add(TableDBParameter.acvSubNo1(parAcvSubNo1))
        tmpSqlParams.Add(TableDBParameter.acmNoPrv(parAcmNoPrv))
        tmpSqlParams.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
        '---Add parameter code end.

        tmpIsSelfControlDB = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpSqlParams, GetEditSql)

        ' CheckConnection, called just above with the parameters and the edit text, returns the
        ' flag that decides who finishes the transaction. GetDBVal then runs parSqlCm, so the
        ' statement executed is whatever command parSqlCm holds after CheckConnection. A caller
        ' that passes its own command, connection and transaction still has them afterwards for
        ' further statements.
        Try
            ' The value GetDBVal returns is not kept; the call is there to execute the statement.
            ' Nothing here checks how many rows changed, so "Y" only means that no exception was
            ' raised.
            DBSQLTool.GetDBVal(parSqlCm)
            ' When this call owns the transaction it commits before returning. Otherwise the
            ' statement stays inside the caller's open transaction, and nothing is final until the
            ' caller commits.
            If tmpIsSelfControlDB Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' On failure only a transaction owned by this call is rolled back. With a caller's
            ' transaction the exception is rethrown, and the caller decides whether to roll back
            ' the other statements it ran.
            If tmpIsSelfControlDB Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Disposal sits in Finally so it runs after both the Return and the rethrow. With the
            ' flag False the command and connection are left as they are for the caller, who has
            ' to close them.
            If tmpIsSelfControlDB Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Insert data to table.
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcpTrlNo As Integer, ByVal parAcmTrlNo As Integer, ByVal parAcdNo As Integer _
           , Optional ByVal parAcdTrlDate As String = Nothing, Optional ByVal parAcdTrlEDate As String = Nothing _
           , Optional ByVal parAcdTrlAM As String = Nothing, Optional ByVal parAcdTrlPM As String = Nothing _
           , Optional ByVal parAcdTrlSTime As String = Nothing, Optional ByVal parAcdTrlETime As String = Nothing _
           , Optional ByVal parAcdTrlAddrS As String = Nothing, Optional ByVal parAcdTrlAddrE As String = Nothing _
           , Optional ByVal parAcdTrlOrgName As String = Nothing, Optional ByVal parAcmTrlRankCode As String = Nothing _
           , Optional ByVal parAcmTrlArmyRankCode As String = Nothing, Optional ByVal parAcmTrlEmpID As String = Nothing _
           , Optional ByVal parAcmTrlEmpName As String = Nothing, Optional ByVal parAcmTrlEmpNo As String = Nothing _
           , Optional ByVal parAcdHolidayFlag As String = Nothing, Optional ByVal parAcdEmpBankAcc As String = Nothing _
           , Optional ByVal parAcmTrlAirFlag As String = Nothing, Optional ByVal parAcpTrlStayFlag As String = Nothing _
           , Optional ByVal parAcmTrlThsrcFlag As String = Nothing, Optional ByVal parAcdTrlAirCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlTAirCrnMoney As Double = 0, Optional ByVal parAcdTrlTAir As Double = 0 _
           , Optional ByVal parAcdTrlTBoatsCrnCode As String = Nothing, Optional ByVal parAcdTrlTBoatsCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlTBoats As Double = 0, Optional ByVal parAcdTrlTRailCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlTRailCrnMoney As Double = 0, Optional ByVal parAcdTrlTRail As Double = 0 _
           , Optional ByVal parAcdTrlTCarCrnCode As String = Nothing, Optional ByVal parAcdTrlTCarCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlTCar As Double = 0, Optional ByVal parAcdTrlThsrcCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlThsrcCrnMoney As Double = 0, Optional ByVal parAcdTrlThsrc As Double = 0 _
           , Optional ByVal parAcdTrlTrafficCrnCode As String = Nothing, Optional ByVal parAcdTrlTrafficCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlTraffic As Double = 0, Optional ByVal parAcdTrlStayCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlStayCrnMoney As Double = 0, Optional ByVal parAcdTrlStay As Double = 0 _
           , Optional ByVal parAcdTrlFMisceCrnCode As String = Nothing, Optional ByVal parAcdTrlFMisceCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlFMisce As Double = 0, Optional ByVal parAcdTrlAllowanceCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlAllowanceCrnMoney As Double = 0, Optional ByVal parAcdTrlAllowance As Double = 0 _
           , Optional ByVal parAcdTrlLivingCostCrnCode As String = Nothing, Optional ByVal parAcdTrlLivingCostCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlLivingCostRate As Double = 0, Optional ByVal parAcdTrlLivingCost As Double = 0 _
           , Optional ByVal parAcdTrlFAgencyCrnCode As String = Nothing, Optional ByVal parAcdTrlFAgencyCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlFAgency As Double = 0, Optional ByVal parAcdTrlFInsuranceCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlFInsuranceCrnMoney As Double = 0, Optional ByVal parAcdTrlFInsurance As Double = 0 _
           , Optional ByVal parAcdTrlFAssignCrnCode As String = Nothing, Optional ByVal parAcdTrlFAssignCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlFAssign As Double = 0, Optional ByVal parAcdTrlFEntertainCrnCode As String = Nothing _
           , Optional ByVal parAcdTrlFEntertainCrnMoney As Double = 0, Optional ByVal parAcdTrlFEntertain As Double = 0 _
           , Optional ByVal parAcdTrlFOtherCrnCode As String = Nothing, Optional ByVal parAcdTrlFOtherCrnMoney As Double = 0 _
           , Optional ByVal parAcdTrlFOther As Double = 0, Optional ByVal parAcdTrlFmKind As String = Nothing _
           , Optional ByVal parAcdTrlFmMeal As String = Nothing, Optional ByVal parAcdTrlFmKm As String = Nothing _
           , Optional ByVal parAcdTrlPayCnt As String = Nothing, Optional ByVal parAcdMoney As Double = 0 _
           , Optional ByVal parAcdPassMoney As Double = 0, Optional ByVal parAcdMemo As String = Nothing _
           , Optional ByVal parAcdTrlSubMemo As String = Nothing, Optional ByVal parAcdTrlCloseFlag As String = Nothing _
           , Optional ByVal parAcmNo As Integer = Nothing, Optional ByVal parAcvNo As Integer = Nothing _
           , Optional ByVal parAcmNo1 As Integer = Nothing, Optional ByVal parAcvNo1 As Integer = Nothing _
           , Optional ByVal parAcpPayYear As Integer = Nothing, Optional ByVal parAcpPayNo As Integer = Nothing _
           , Optional ByVal parAcvSubNo As Integer = Nothing, Optional ByVal parAcpPayNo1 As Integer = Nothing _
           , Optional ByVal parAcvSubNo1 As Integer = Nothing, Optional ByVal parAcmNoPrv As Integer = Nothing _
           , Optional ByVal parAcpPayNoPrv As Integer = Nothing _
           , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        ' Adds one row through the insert text and returns "Y". As in UpdateData, every column is
        ' written, so omitted arguments are stored as their defaults. The four key values are
        ' stored as passed, and this method does not look for an existing row with the same key
        ' before inserting.
        Dim tmpSqlParams As New ParameterCollection
        Dim tmpIsSelfControlDB As Boolean

        '---Add parameter code start.
        tmpSqlParams.Add(TableDBParameter.acmYear(parAcmYear))
        ' No Old parameters are added here, because the insert text has no @parOld...
        ' placeholders, unlike the edit text.
        tmpSqlParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        tmpSqlParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        tmpSqlParams.Add(TableDBParameter.acdNo(parAcdNo))
        tmpSqlParams.Add(TableDBParameter.acdTrlDate(parAcdTrlDate))
        tmpSqlParams.Add(TableDBParameter.acdTrlEDate(parAcdTrlEDate))
        tmpSqlParams.Add(TableDBParameter.acdTrlAM(parAcdTrlAM))
        tmpSqlParams.Add(TableDBParameter.acdTrlPM(parAcdTrlPM))
        tmpSqlParams.Add(TableDBParameter.acdTrlSTime(parAcdTrlSTime))
        tmpSqlParams.Add(TableDBParameter.acdTrlETime(parAcdTrlETime))
        tmpSqlParams.Add(TableDBParameter.acdTrlAddrS(parAcdTrlAddrS))
        tmpSqlParams.Add(TableDBParameter.acdTrlAddrE(parAcdTrlAddrE))
        tmpSqlParams.Add(TableDBParameter.acdTrlOrgName(parAcdTrlOrgName))
        tmpSqlParams.Add(TableDBParameter.acmTrlRankCode(parAcmTrlRankCode))
        tmpSqlParams.Add(TableDBParameter.acmTrlArmyRankCode(parAcmTrlArmyRankCode))
        tmpSqlParams.Add(TableDBParameter.acmTrlEmpID(parAcmTrlEmpID))
        tmpSqlParams.Add(TableDBParameter.acmTrlEmpName(parAcmTrlEmpName))
        tmpSqlParams.Add(TableDBParameter.acmTrlEmpNo(parAcmTrlEmpNo))
        tmpSqlParams.Add(TableDBParameter.acdHolidayFlag(parAcdHolidayFlag))
        tmpSqlParams.Add(TableDBParameter.acdEmpBankAcc(parAcdEmpBankAcc))
        tmpSqlParams.Add(TableDBParameter.acmTrlAirFlag(parAcmTrlAirFlag))
        tmpSqlParams.Add(TableDBParameter.acpTrlStayFlag(parAcpTrlStayFlag))
        tmpSqlParams.Add(TableDBParameter.acmTrlThsrcFlag(parAcmTrlThsrcFlag))
        tmpSqlParams.Add(TableDBParameter.acdTrlAirCrnCode(parAcdTrlAirCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlTAirCrnMoney(parAcdTrlTAirCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlTAir(parAcdTrlTAir))
        tmpSqlParams.Add(TableDBParameter.acdTrlTBoatsCrnCode(parAcdTrlTBoatsCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlTBoatsCrnMoney(parAcdTrlTBoatsCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlTBoats(parAcdTrlTBoats))
        tmpSqlParams.Add(TableDBParameter.acdTrlTRailCrnCode(parAcdTrlTRailCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlTRailCrnMoney(parAcdTrlTRailCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlTRail(parAcdTrlTRail))
        tmpSqlParams.Add(TableDBParameter.acdTrlTCarCrnCode(parAcdTrlTCarCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlTCarCrnMoney(parAcdTrlTCarCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlTCar(parAcdTrlTCar))
        tmpSqlParams.Add(TableDBParameter.acdTrlThsrcCrnCode(parAcdTrlThsrcCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlThsrcCrnMoney(parAcdTrlThsrcCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlThsrc(parAcdTrlThsrc))
        tmpSqlParams.Add(TableDBParameter.acdTrlTrafficCrnCode(parAcdTrlTrafficCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlTrafficCrnMoney(parAcdTrlTrafficCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlTraffic(parAcdTrlTraffic))
        tmpSqlParams.Add(TableDBParameter.acdTrlStayCrnCode(parAcdTrlStayCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlStayCrnMoney(parAcdTrlStayCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlStay(parAcdTrlStay))
        tmpSqlParams.Add(TableDBParameter.acdTrlFMisceCrnCode(parAcdTrlFMisceCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFMisceCrnMoney(parAcdTrlFMisceCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFMisce(parAcdTrlFMisce))
        tmpSqlParams.Add(TableDBParameter.acdTrlAllowanceCrnCode(parAcdTrlAllowanceCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlAllowanceCrnMoney(parAcdTrlAllowanceCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlAllowance(parAcdTrlAllowance))
        tmpSqlParams.Add(TableDBParameter.acdTrlLivingCostCrnCode(parAcdTrlLivingCostCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlLivingCostCrnMoney(parAcdTrlLivingCostCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlLivingCostRate(parAcdTrlLivingCostRate))
        tmpSqlParams.Add(TableDBParameter.acdTrlLivingCost(parAcdTrlLivingCost))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAgencyCrnCode(parAcdTrlFAgencyCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAgencyCrnMoney(parAcdTrlFAgencyCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAgency(parAcdTrlFAgency))
        tmpSqlParams.Add(TableDBParameter.acdTrlFInsuranceCrnCode(parAcdTrlFInsuranceCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFInsuranceCrnMoney(parAcdTrlFInsuranceCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFInsurance(parAcdTrlFInsurance))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAssignCrnCode(parAcdTrlFAssignCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAssignCrnMoney(parAcdTrlFAssignCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFAssign(parAcdTrlFAssign))
        tmpSqlParams.Add(TableDBParameter.acdTrlFEntertainCrnCode(parAcdTrlFEntertainCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFEntertainCrnMoney(parAcdTrlFEntertainCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFEntertain(parAcdTrlFEntertain))
        tmpSqlParams.Add(TableDBParameter.acdTrlFOtherCrnCode(parAcdTrlFOtherCrnCode))
        tmpSqlParams.Add(TableDBParameter.acdTrlFOtherCrnMoney(parAcdTrlFOtherCrnMoney))
        tmpSqlParams.Add(TableDBParameter.acdTrlFOther(parAcdTrlFOther))
        tmpSqlParams.Add(TableDBParameter.acdTrlFmKind(parAcdTrlFmKind))
        tmpSqlParams.Add(TableDBParameter.acdTrlFmMeal(parAcdTrlFmMeal))
        tmpSqlParams.Add(TableDBParameter.acdTrlFmKm(parAcdTrlFmKm))
        tmpSqlParams.Add(TableDBParameter.acdTrlPayCnt(parAcdTrlPayCnt))
        tmpSqlParams.Add(TableDBParameter.acdMoney(parAcdMoney))
        tmpSqlParams.Add(TableDBParameter.acdPassMoney(parAcdPassMoney))
        tmpSqlParams.Add(TableDBParameter.acdMemo(parAcdMemo))
        tmpSqlParams.Add(TableDBParameter.acdTrlSubMemo(parAcdTrlSubMemo))
        tmpSqlParams.Add(TableDBParameter.acdTrlCloseFlag(parAcdTrlCloseFlag))
        tmpSqlParams.Add(TableDBParameter.acmNo(parAcmNo))
        tmpSqlParams.Add(TableDBParameter.acvNo(parAcvNo))
        tmpSqlParams.Add(TableDBParameter.acmNo1(parAcmNo1))
        tmpSqlParams.Add(TableDBParameter.acvNo1(parAcvNo1))
        tmpSqlParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        tmpSqlParams.Add(TableDBParameter.acpPayNo(parAcpPayNo))
        tmpSqlParams.Add(TableDBParameter.acvSubNo(parAcvSubNo))
        tmpSqlParams.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
        tmpSqlParams.Add(TableDBParameter.acvSubNo1(parAcvSubNo1))
        tmpSqlParams.Add(TableDBParameter.acmNoPrv(parAcmNoPrv))
        tmpSqlParams.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
        '---Add parameter code end.

        tmpIsSelfControlDB = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpSqlParams, GetInsertSql)

        ' From here the flow matches UpdateData. CheckConnection above prepared parSqlCm with the
        ' insert text and GetDBVal runs it. Commit, rollback and disposal happen only when the
        ' flag says this call owns the connection.
        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If tmpIsSelfControlDB Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If tmpIsSelfControlDB Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If tmpIsSelfControlDB Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Physical Delete Table Data.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer _
           , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        ' Deletes by the five values GetDeleteSql filters on, not by the four-column key. No
        ' return type is declared, so the function's type is Object and callers receive the String
        ' "Y" inside it. Errors are rethrown after an owned transaction is rolled back.
        Dim tmpSqlParams As New ParameterCollection
        Dim tmpIsSelfControlDB As Boolean

        '---Add parameter code start.
        tmpSqlParams.Add(TableDBParameter.acmYear(parAcmYear))
        tmpSqlParams.Add(TableDBParameter.acmNo(parAcmNo))
        ' acmNo1 is built here by name as a SmallInt parameter called @parAcmNo1, matching the
        ' placeholder spelled that way in the delete text, instead of coming from TableDBParameter
        ' like the other four. The value has to fit the SmallInt range of -32768 to 32767.
        tmpSqlParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo1", parAcmNo1, System.Data.SqlDbType.SmallInt))
        tmpSqlParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        tmpSqlParams.Add(TableDBParameter.acpPayNo(parAcpPayNo))
        '---Add parameter code end.

        tmpIsSelfControlDB = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpSqlParams, GetDeleteSql)

        ' Because of the IsNull in the text, a parAcmNo1 of 0 also removes rows whose acmNo1 is
        ' NULL. Nothing here counts the deleted rows, so "Y" comes back alike for one, many or no
        ' rows.
        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If tmpIsSelfControlDB Then parSqlTrans.Commit()
            Return "Y"

        Catch ex As Exception
            If tmpIsSelfControlDB Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If tmpIsSelfControlDB Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Physical Delete Table Data.
    ''' </summary>
    Public Shared Function DeleteMixPayData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer _
           , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        ' Follows the same steps as DeleteData, but GetDeleteMixPaySql chooses rows by
        ' acpPayNoPrv, and acmNo1 must match exactly, so rows with a NULL acmNo1 stay in place.
        Dim tmpSqlParams As New ParameterCollection
        Dim tmpIsSelfControlDB As Boolean

        '---Add parameter code start.
        tmpSqlParams.Add(TableDBParameter.acmYear(parAcmYear))
        tmpSqlParams.Add(TableDBParameter.acmNo(parAcmNo))
        ' Built directly as @parAcmNo1 with SmallInt type, as in DeleteData, so the value has to
        ' fit the SmallInt range.
        tmpSqlParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo1", parAcmNo1, System.Data.SqlDbType.SmallInt))
        tmpSqlParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        ' The fifth condition takes its value from acpPayNoPrv, in place of the acpPayNo used by
        ' DeleteData.
        tmpSqlParams.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
        '---Add parameter code end.

        tmpIsSelfControlDB = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpSqlParams, GetDeleteMixPaySql)

        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If tmpIsSelfControlDB Then parSqlTrans.Commit()
            Return "Y"

        Catch ex As Exception
            If tmpIsSelfControlDB Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If tmpIsSelfControlDB Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Get Select data table by PK fields.
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parAcmYear As Integer = Nothing, Optional ByVal parAcpTrlNo As Integer = Nothing, Optional ByVal parAcmTrlNo As Integer = Nothing, Optional ByVal parAcdNo As Integer = Nothing _
   , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
   , Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing _
   , Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        ' Returns the rows that match the given keys and parWhereTxt, as a DataTable named after
        ' TableName. A key argument of 0 is left out of both the parameter collection and the
        ' select text. So GetSelectData() with no arguments returns every row of the table,
        ' ordered by the first column.
        Dim tmpDT As DataTable
        Dim tmpParams As ParameterCollection = parParams
        ' When parParams is passed, the key parameters go into that same collection, so parameters
        ' for placeholders in parWhereTxt can be supplied beside the keys. Reusing one collection
        ' across calls adds the key parameters to it again on each call.
        If tmpParams Is Nothing Then tmpParams = New ParameterCollection

        ' For an Integer, <> Nothing is the same as <> 0. GetSelectSql adds a text filter only for
        ' values above 0, so only positive keys narrow the rows.
        If parAcmYear <> Nothing Then tmpParams.Add(TableDBParameter.acmYear(parAcmYear))
        If parAcpTrlNo <> Nothing Then tmpParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        If parAcmTrlNo <> Nothing Then tmpParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        If parAcdNo <> Nothing Then tmpParams.Add(TableDBParameter.acdNo(parAcdNo))

        Try

            ' GetSelectSql builds the text from the same four keys. CreateSqlCommand joins that
            ' text with the parameters and the caller's command, connection and transaction.
            ' GetDBTable runs the command and returns the rows.
            tmpDT = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(GetSelectSql(parAcmYear, parAcpTrlNo, parAcmTrlNo, parAcdNo, parSelectTxt, parWhereTxt, parOrderTxt), tmpParams, parSqlCm, parSqlCn, parSqlTrans))
            ' Naming the table lets it be passed later to AutoUpdateDataToDBSrv, which takes its
            ' target table from DataTable.TableName.
            tmpDT.TableName = TableName
            Return tmpDT

        Catch ex As Exception
            ' The exception passes on to the caller, but the Finally block runs first.
            Throw ex
        Finally
            ' A connection that holds the caller's transaction stays open for the caller.
            If parSqlTrans Is Nothing Then DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function
    ''' <summary>
    ''' Get Select data table by PK fields.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parAcmYear As Integer = Nothing, Optional ByVal parAcpTrlNo As Integer = Nothing, Optional ByVal parAcmTrlNo As Integer = Nothing, Optional ByVal parAcdNo As Integer = Nothing _
   , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
   , Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing _
   , Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        ' Extra parameters for placeholders in parWhereTxt come in through parParams.
        Dim tmpDT As DataTable
        ' Follows the same steps as GetSelectData: keys given as 0 are dropped, and the key
        ' parameters are added to parParams when the caller passes one.
        Dim tmpParams As ParameterCollection
        tmpParams = parParams
        If tmpParams Is Nothing Then tmpParams = New ParameterCollection

        If parAcmYear <> Nothing Then tmpParams.Add(TableDBParameter.acmYear(parAcmYear))
        If parAcpTrlNo <> Nothing Then tmpParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        If parAcmTrlNo <> Nothing Then tmpParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        If parAcdNo <> Nothing Then tmpParams.Add(TableDBParameter.acdNo(parAcdNo))

        Try

            ' GetSelectDataForDDL and GetEmptyDT both come through this query, so changing how it
            ' is built or run changes their results too.
            tmpDT = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(GetSelectSql(parAcmYear, parAcpTrlNo, parAcmTrlNo, parAcdNo, parSelectTxt, parWhereTxt, parOrderTxt), tmpParams, parSqlCm, parSqlCn, parSqlTrans))
            tmpDT.TableName = TableName
            Return tmpDT

        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Get Empty datatable.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        ' Asks for no rows. Key arguments of 0 add no filters and " And 1=2 " is never true, so
        ' the result has the table's columns and their types but no rows. No transaction is
        ' passed, so GetSelectDT reaches its CloseCn call before returning.
        Return GetSelectDT(0, 0, 0, 0, Nothing, " And 1=2 ")
    End Function

    ''' <summary>
    ''' Get Empty datatable.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        ' Builds, without a database call, a table whose columns all get the String type from
        ' DataColumnTool, in the same order as the edit parameters. Amounts and numbers held in it
        ' are text, so whoever reads or stores them has to convert them.
        Dim tmpDT As New DataTable

        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        ' The Old columns are not columns of the database table. Each follows its key column and
        ' is named like the Old... members of TableDBParameter that UpdateData uses, so a row can
        ' carry its previous key beside the new one.
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldacmYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpTrlNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldacpTrlNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmTrlNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldacmTrlNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldacdNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlEDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlAM", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlPM", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlSTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlETime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlAddrS", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlAddrE", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlOrgName", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmTrlRankCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmTrlArmyRankCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmTrlEmpID", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmTrlEmpName", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmTrlEmpNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdHolidayFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdEmpBankAcc", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmTrlAirFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpTrlStayFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmTrlThsrcFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlAirCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTAirCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTAir", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTBoatsCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTBoatsCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTBoats", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTRailCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTRailCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTRail", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTCarCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTCarCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTCar", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlThsrcCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlThsrcCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlThsrc", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTrafficCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTrafficCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlTraffic", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlStayCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlStayCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlStay", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFMisceCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFMisceCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFMisce", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlAllowanceCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlAllowanceCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlAllowance", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlLivingCostCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlLivingCostCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlLivingCostRate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlLivingCost", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFAgencyCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFAgencyCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFAgency", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFInsuranceCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFInsuranceCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFInsurance", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFAssignCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFAssignCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFAssign", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFEntertainCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFEntertainCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFEntertain", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFOtherCrnCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFOtherCrnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFOther", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFmKind", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFmMeal", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlFmKm", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlPayCnt", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdPassMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdMemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlSubMemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acdTrlCloseFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acvNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmNo1", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acvNo1", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acvSubNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayNo1", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acvSubNo1", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmNoPrv", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        tmpDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayNoPrv", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))


        ' Named after TableName, like the tables the select methods return.
        tmpDT.TableName = TableName
        Return tmpDT
    End Function

    ''' <summary>
    ''' Get data by primary key.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parAcmYear As Integer = Nothing, Optional ByVal parAcpTrlNo As Integer = Nothing, Optional ByVal parAcmTrlNo As Integer = Nothing, Optional ByVal parAcdNo As Integer = Nothing _
   , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
   , Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing _
   , Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        ' Returns only the four key columns of the matching rows. The column list is fixed here,
        ' whatever parSelectTxt holds. Filters, parWhereTxt, parOrderTxt and parParams work as in
        ' GetSelectData, and the connection is closed in the same case, when no transaction is
        ' passed.
        Dim tmpDT As DataTable
        Dim tmpSelectTxt As String
        Dim tmpParams As ParameterCollection = parParams
        If tmpParams Is Nothing Then tmpParams = New ParameterCollection

        If parAcmYear <> Nothing Then tmpParams.Add(TableDBParameter.acmYear(parAcmYear))
        If parAcpTrlNo <> Nothing Then tmpParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        If parAcmTrlNo <> Nothing Then tmpParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        If parAcdNo <> Nothing Then tmpParams.Add(TableDBParameter.acdNo(parAcdNo))

        tmpSelectTxt = " Select acmYear, acpTrlNo, acmTrlNo, acdNo"

        Try

            ' Example: GetPrimaryKeyDataDT(9, 5) selects acmYear, acpTrlNo, acmTrlNo and acdNo
            ' from every row with acmYear 9 and acpTrlNo 5, ordered by acmYear, the first column.
            tmpDT = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(GetSelectSql(parAcmYear, parAcpTrlNo, parAcmTrlNo, parAcdNo, tmpSelectTxt, parWhereTxt, parOrderTxt), tmpParams, parSqlCm, parSqlCn, parSqlTrans))
            tmpDT.TableName = TableName
            Return tmpDT

        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Get primary key data empty colname string and data type empty DT.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        ' Builds, without a database call, an empty table with the four key columns typed Int32,
        ' their names taken from TablePKColName. Unlike the select results, its TableName is left
        ' unset.
        Dim tmpDT As New DataTable
        Dim tmpDC As DataColumn

        tmpDC = New DataColumn
        With tmpDC
            .ColumnName = TablePKColName.acmYear
            ' Type.GetType with the full name "System.Int32" gives the same type as
            ' GetType(Integer). Each column is created, typed and added in the same steps, in key
            ' order.
            .DataType = Type.GetType("System.Int32")
        End With
        tmpDT.Columns.Add(tmpDC)

        tmpDC = New DataColumn
        With tmpDC
            .ColumnName = TablePKColName.acpTrlNo
            .DataType = Type.GetType("System.Int32")
        End With
        tmpDT.Columns.Add(tmpDC)

        tmpDC = New DataColumn
        With tmpDC
            .ColumnName = TablePKColName.acmTrlNo
            .DataType = Type.GetType("System.Int32")
        End With
        tmpDT.Columns.Add(tmpDC)

        tmpDC = New DataColumn
        With tmpDC
            .ColumnName = TablePKColName.acdNo
            .DataType = Type.GetType("System.Int32")
        End With
        tmpDT.Columns.Add(tmpDC)

        Return tmpDT
    End Function

    ''' <summary>
    ''' Get Max table PKCode.
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parAcmYear As Integer = Nothing, Optional ByVal parAcpTrlNo As Integer = Nothing, Optional ByVal parAcmTrlNo As Integer = Nothing, Optional ByVal parAcdNo As Integer = Nothing _
   , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        ' Returns, as a String, one more than the highest value of the keys left at 0, within rows
        ' matching the keys given. Example: GetMaxPKCode(2023, 5, 2) reads Max(acdNo) for those
        ' three keys. If the highest acdNo is 7 the result is "8", and with no such rows it is
        ' "1". When more than one key is left at 0, the select holds several Max columns and
        ' GetDBVal decides which one is read. Like the select functions, this passes the
        ' caller's command, connection and transaction on, so it can run inside an open
        ' transaction.
        Dim tmpSelectTxt As String
        Dim tmpRST As String
        ' A fresh collection holds only the key parameters. This method takes no parParams or
        ' parWhereTxt, so only the four keys can narrow the rows.
        Dim tmpParams As New ParameterCollection

        ' A key given as non-zero does two things: it filters the rows, through its parameter and
        ' the matching filter GetSelectSql adds, and it drops out of the Max list built below.
        If parAcmYear <> Nothing Then tmpParams.Add(TableDBParameter.acmYear(parAcmYear))
        If parAcpTrlNo <> Nothing Then tmpParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        If parAcmTrlNo <> Nothing Then tmpParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        If parAcdNo <> Nothing Then tmpParams.Add(TableDBParameter.acdNo(parAcdNo))

        ' tmpSelectTxt starts as Nothing, so the first Max column is added without a leading comma
        ' and later ones get ", ". Example: GetMaxPKCode(9, 5) leaves acmTrlNo and acdNo at 0 and
        ' builds "Max(acmTrlNo) As acmTrlNo, Max(acdNo) As acdNo".
        If parAcmYear = Nothing Then
            If tmpSelectTxt <> Nothing Then tmpSelectTxt &= ", "
            tmpSelectTxt &= "Max(acmYear) As acmYear"
        End If
        If parAcpTrlNo = Nothing Then
            If tmpSelectTxt <> Nothing Then tmpSelectTxt &= ", "
            tmpSelectTxt &= "Max(acpTrlNo) As acpTrlNo"
        End If
        If parAcmTrlNo = Nothing Then
            If tmpSelectTxt <> Nothing Then tmpSelectTxt &= ", "
            tmpSelectTxt &= "Max(acmTrlNo) As acmTrlNo"
        End If
        If parAcdNo = Nothing Then
            If tmpSelectTxt <> Nothing Then tmpSelectTxt &= ", "
            tmpSelectTxt &= "Max(acdNo) As acdNo"
        End If

        ' The Select keyword is put in front here because GetSelectSql expects parSelectTxt to
        ' carry it; the key filters and Order By then come from GetSelectSql as usual.
        tmpSelectTxt = " Select " & tmpSelectTxt

        Try
            ' Max over no matching rows gives a database NULL. Appending "" turns that, or a
            ' Nothing result, into an empty string, which the next test maps to "1".
            tmpRST = CStr(DBSQLTool.GetDBVal(DBSQLTool.CreateSqlCommand(GetSelectSql(parAcmYear, parAcpTrlNo, parAcmTrlNo, parAcdNo, tmpSelectTxt), tmpParams, parSqlCm, parSqlCn, parSqlTrans)) & "")
            If tmpRST = "" Then
                tmpRST = "1"
            Else
                If IsNumeric(tmpRST) Then
                    ' CDbl(tmpRST) + 1 is a Double assigned back to a String, so "7" becomes 8 and
                    ' then "8". If the value read cannot be converted, CDbl throws, and the
                    ' exception reaches the caller through the Catch.
                    tmpRST = CDbl(tmpRST) + 1
                Else
                    tmpRST = CDbl(tmpRST) + 1
                End If
            End If

            ' The result is a String even though the key columns are read into Int32 columns
            ' elsewhere, so callers that need a number have to convert it.
            Return tmpRST
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Get data for DDL control's DataBind by data table.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parAcmYear As Integer = Nothing, Optional ByVal parAcpTrlNo As Integer = Nothing, Optional ByVal parAcmTrlNo As Integer = Nothing, Optional ByVal parAcdNo As Integer = Nothing _
   , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
   , Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing _
   , Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        ' The column list is fixed to the four keys and parSelectTxt is replaced. parParams is
        ' passed on, so placeholders in parWhereTxt get the caller's values.
        Dim tmpSelectTxt As String
        tmpSelectTxt = " Select acmYear, acpTrlNo, acmTrlNo, acdNo"

        Try
            ' Delegates to GetSelectDT, so key handling, ordering and the closing of the
            ' connection when no transaction is passed all work as in GetSelectDT.
            Return GetSelectDT(parAcmYear, parAcpTrlNo, parAcmTrlNo, parAcdNo, tmpSelectTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' To auto update data to DBServer.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        ' Saves the changes held in parDT to the table named by parDT.TableName, through
        ' MyAutoUpdateDBData.SqlDmlPreparation, with parSqlDMLType giving the kind of statement to
        ' produce. When the flag from CheckConnection is True, this Sub commits or rolls back,
        ' closes the connection and disposes the transaction.
        Dim tmpIsSelfControlDB As Boolean

        ' This overload of CheckConnection takes only the transaction and the connection. The flag
        ' it returns decides whether this Sub finishes the transaction itself or leaves that to
        ' whoever passed it in.
        tmpIsSelfControlDB = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

        Try
            ' All five properties of SqlDmlPreparation are set before UpdateData is called: source
            ' table, connection, transaction, statement type and target name. The statements
            ' themselves are built and run inside UpdateData.
            Dim tmpObj As New MyAutoUpdateDBData.SqlDmlPreparation
            With tmpObj
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target is the name the DataTable carries, not the TableName property. Tables
                ' returned by the select methods carry that name; a table built elsewhere must be
                ' named before it is passed.
                .TableName = parDT.TableName
                .UpdateData()
            End With

            ' When this call owns the transaction, the commit comes only after UpdateData returns,
            ' so changes made through that transaction are kept together or, on an exception,
            ' rolled back together.
            If tmpIsSelfControlDB Then parSqlTrans.Commit()
        Catch ex As Exception
            If tmpIsSelfControlDB Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Only an owned connection is closed and its transaction disposed; with a caller's
            ' transaction both stay usable for the caller's next statements.
            If tmpIsSelfControlDB Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' To auto update data to DBServer.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        ' Saves every DataTable in parDS, each to the table named by its own TableName, so one
        ' DataSet can carry changes for several tables. As in the DataTable overload, the flag
        ' from CheckConnection decides whether this Sub commits, rolls back and cleans up.
        Dim tmpIsSelfControlDB As Boolean

        tmpIsSelfControlDB = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

        Try

            ' Each table goes to the DataTable overload with the connection and transaction held
            ' after CheckConnection, and Nothing as command. Tables are handled in the order they
            ' appear in parDS.Tables.
            For Each tmpDT As DataTable In parDS.Tables
                AutoUpdateDataToDBSrv(tmpDT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next

            ' The commit here comes only after the loop. An exception from any table skips it and
            ' reaches the rollback below.
            If tmpIsSelfControlDB Then parSqlTrans.Commit()
        Catch ex As Exception
            If tmpIsSelfControlDB Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Cleanup matches the DataTable overload: only an owned connection is closed and only
            ' an owned transaction disposed.
            If tmpIsSelfControlDB Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
End Namespace
