' Finds payment transfer batches that still lack exchange voucher data, stages imported rows in a
' dated work table, and copies voucher numbers and dates back onto matching actPayVisa and
' actPayVisa1 rows. GetNonExchNoDT lists the batch numbers of a year that still need data.
' CreateTempTable defines the column layout that the update SQL reads, and SaveGBADataToActDB
' bulk-copies a DataTable into a newly named table and returns that name. UpdateAcvExchNo or
' UpdateAcvExchNoV1 then joins that table to both payment tables. The class holds no state, and
' the methods are linked only through the database and the table name handed between them.
Imports System.Text
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Public Class ActFun
    ''' <summary>
    ''' Returns one column, acvTranBNo, with each batch number of the year appearing once, where at
    ''' least one row in either payment table still has an empty exchange number or pass date. Union
    ''' All joins the two lists and the outer Distinct removes batches found in both tables. For
    ''' example, a batch pending in actPayVisa and in actPayVisa1 yields a single row. The optional
    ''' connection and transaction are passed straight to GetDBTable.
    ''' </summary>
    Public Shared Function GetNonExchNoDT(ByVal parAcmYear As Integer _
                                            , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                            , Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim sb As New StringBuilder
        With sb
            .AppendLine(" Select Distinct ")
            .AppendLine("       acvTranBNo ")
            .AppendLine("       From ( ")
            .AppendLine("       Select Distinct  ")
            .AppendLine("               acvTranBNo ")
            .AppendLine("       From actPayVisa PV ")
            ' IsNull(x,'') = '' treats NULL and an empty string the same way, so either one marks
            ' the row as still pending.
            .AppendLine("       Where IsNull(acvTranBNo, '') <> '' And (IsNull(acvExchNo, '') = '' Or IsNull(acvExchPassDate,'') = '') ")
            .AppendLine("               And acmYear =@parAcmYear ")
            .AppendLine("       Union All ")
            .AppendLine("       Select Distinct  ")
            .AppendLine("               acvTranBNo ")
            .AppendLine("       From actPayVisa1 PV1 ")
            .AppendLine("       Where IsNull(acvTranBNo, '') <> ''")
            .AppendLine("           And ( ")
            ' actPayVisa1 carries two independent sides: the main side (acvTranID, acvMoney,
            ' acvExchNo, acvExchPassDate) and the adjustment side (the columns ending in 1). A
            ' side counts only when it has an ID and a positive amount, so a row with an empty
            ' adjustment side but zero acvAdjustMoney is not listed for that side.
            .AppendLine("                   (IsNull(acvTranID,'')  <>'' And IsNull(acvMoney,0) > 0        And (IsNull(acvExchNo, '')  = '' Or IsNull(acvExchPassDate,'')  = '') )")
            .AppendLine("                   Or ")
            .AppendLine("                   (IsNull(acvTranID1,'') <>'' And IsNull(acvAdjustMoney, 0) > 0 And (IsNull(acvExchNo1, '') = '' Or IsNull(acvExchPassDate1,'') = '') ) ")
            .AppendLine("               )")
            .AppendLine("               And acmYear =@parAcmYear ")
            .AppendLine("           ) DS ")

        End With
        Dim pc As New DBBaseTool.ParameterCollection

        ' The year is sent as SmallInt, so callers must pass a value within that range.
        pc.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        Return GetDBTable(sb.ToString, pc, parSqlCn, parSqlTrans)
    End Function

    ''' <summary>
    ''' Builds a table name prefixed "GBA_" from the current date and time, bulk-copies every row of
    ''' parGBADT into it, and returns the name. The caller needs that name for the update methods,
    ''' which join against it. The DataTable is taken ByRef but is never reassigned here.
    ''' </summary>
    Public Function SaveGBADataToActDB(ByRef parGBADT As DataTable) As String
        Dim strTempTableName As String = DBCreateTempDT.GetTempTableNameByDateTime("GBA_")

        DBSqlBulkCopy.InsertData(parGBADT, strTempTableName)
        Return strTempTableName
    End Function

    ''' <summary>
    ''' Creates the staging table that the update methods read. The name is wrapped in brackets, and
    ''' any ']' in it is doubled so the name cannot end the bracketed identifier early.
    ''' </summary>
    Public Shared Sub CreateTempTable(ByVal parGBATableName As String)

        Dim sb As New StringBuilder
        With sb
            .AppendLine("           CREATE TABLE [dbo].[" & Replace(parGBATableName, "]", "]]") & "](")
            .AppendLine("   [gd_fiscalyear] [numeric](3, 0) NOT NULL,    ")
            .AppendLine("   [gd_agenno] [varchar](11) NOT NULL,          ")
            .AppendLine("   [gd_agentype] [char](1) NOT NULL,            ")
            .AppendLine("   [gd_accounttype] [char](1) NOT NULL,         ")
            ' gd_processdate (8 characters) followed by gd_processno (2 characters) forms the
            ' 10-character key that the updates compare with acvTranBNo.
            .AppendLine("   [gd_processdate] [varchar](8) NOT NULL,      ")
            .AppendLine("   [gd_processno] [varchar](2) NOT NULL,        ")
            .AppendLine("   [gd_importrecno] [numeric](6, 0) NOT NULL,   ")
            .AppendLine("   [gd_voucherno] [numeric](6, 0) NOT NULL,     ")
            .AppendLine("   [gd_upduserno] [varchar](8) NULL,            ")
            .AppendLine("   [gd_upddatetime] [varchar](14) NULL,         ")
            ' The ge_ dates are plain strings up to 20 characters. UpdateAcvExchNo copies them as
            ' they are, while UpdateAcvExchNoV1 passes them through dbo.fn_GBACDateToWDate first.
            .AppendLine("   [ge_entrydate] [varchar](20) NULL,            ")
            .AppendLine("   [ge_postflag] [char](1) NULL,                ")
            .AppendLine("   [ge_cashdate] [varchar](20) NULL,            ")
            .AppendLine("   [ge_autodate] [varchar](20) NULL             ")
            .AppendLine("   ) ON [PRIMARY]                               ")
        End With

        ' No connection or transaction is passed, so the CREATE runs through whatever default
        ' GetDBExec uses rather than inside a caller's transaction.
        GetDBExec(sb.ToString())

    End Sub

    Public Shared Sub UpdateAcvExchNo(ByVal parTempTableName As String _
                                        , ByVal parAcmYear As Integer _
                                        , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                        , Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim sb As New StringBuilder
        With sb
            .AppendLine(" UPDATE actPayVisa Set")
            ' Each column keeps any value it already has and takes the staged value only when it
            ' is empty. Because of LTrim, a number made only of spaces counts as empty here, while
            ' the date checks have no LTrim. Example: a row with acvExchNo already set and an
            ' empty pass date keeps its number. Its pass date becomes ge_cashdate if ge_postflag
            ' is '1'; otherwise it becomes NULL, so GetNonExchNoDT will list the batch again.
            .AppendLine("       acvExchNo = (Case When LTrim(IsNull(acvExchNo, '')) <>'' Then acvExchNo Else G.gd_voucherno End) ")
            .AppendLine("       , acvExchMakeDate=(Case When IsNull(acvExchMakeDate, '') <> '' Then acvExchMakeDate Else G.ge_entrydate End)")
            .AppendLine("       , acvExchPassDate=(Case When IsNull(acvExchPassDate, '') <> '' Then acvExchPassDate Else (Case When IsNull(ge_postflag,'') ='1' Then G.ge_cashdate Else Null End) End)")
            .AppendLine("   From actPayVisa PV ")
            .AppendLine("   Join " & parTempTableName & " G ")
            ' The year is checked on both sides and also equated between them, so staged rows from
            ' other fiscal years never match.
            .AppendLine("       ON PV.acmYear=@parAcmYear And G.gd_fiscalyear=@parAcmYear ")
            .AppendLine("           And PV.acmYear=G.gd_fiscalyear")
            .AppendLine("           And PV.acvTranBNo = gd_processdate + gd_processno ")
            .AppendLine("           And PV.acvTranID=G.gd_importrecno")
            .AppendLine("   WHERE G.gd_accounttype='E' And ISNULL(PV.acvTranBNo,'')<>''  ")
            .AppendLine("           AND ISNULL(PV.acvTranID,'')<>'' AND (ISNULL(PV.acvExchNo,'')='' Or IsNull(acvExchPassDate, '')='') ")
            .AppendLine("     ;")
            ' The second statement repeats the first for the main side of actPayVisa1, matching on
            ' acvTranID.
            .AppendLine(" UPDATE actPayVisa1 Set ")
            .AppendLine("       acvExchNo = (Case When LTrim(IsNull(acvExchNo, '')) <>'' Then acvExchNo Else G.gd_voucherno End) ")
            .AppendLine("       , acvExchMakeDate=(Case When IsNull(acvExchMakeDate, '') <> '' Then acvExchMakeDate Else G.ge_entrydate End )")
            .AppendLine("       , acvExchPassDate=(Case When IsNull(acvExchPassDate, '') <> '' Then acvExchPassDate Else (Case When IsNull(ge_postflag,'') ='1' Then G.ge_cashdate Else Null End) End) ")
            .AppendLine("   From actPayVisa1 PV1 ")
            .AppendLine("   Join " & parTempTableName & " G ")
            .AppendLine("       ON PV1.acmYear=@parAcmYear And G.gd_fiscalyear=@parAcmYear ")
            .AppendLine("           And PV1.acmYear=G.gd_fiscalyear")
            .AppendLine("           And PV1.acvTranBNo = gd_processdate + gd_processno ")
            .AppendLine("           And PV1.acvTranID=G.gd_importrecno")
            .AppendLine("   WHERE G.gd_accounttype='E' And ISNULL(PV1.acvTranBNo,'')<>''  ")
            .AppendLine("           AND ISNULL(PV1.acvTranID,'')<>'' AND (ISNULL(PV1.acvExchNo,'')='' Or IsNull(PV1.acvExchPassDate, '')='') ")
            .AppendLine("     ;")

            ' The third statement matches gd_importrecno against acvTranID1 and writes only the
            ' columns ending in 1. A staged record can therefore update one row's main side and
            ' another row's adjustment side.
            .AppendLine(" UPDATE actPayVisa1 Set ")
            .AppendLine("       acvExchNo1 = (Case When LTrim(IsNull(acvExchNo1, '')) <>'' Then acvExchNo1 Else G.gd_voucherno End) ")
            .AppendLine("       , acvExchMakeDate1=(Case When IsNull(acvExchMakeDate1, '') <> '' Then acvExchMakeDate1 Else G.ge_entrydate End) ")
            .AppendLine("       , acvExchPassDate1=(Case When IsNull(acvExchPassDate1, '') <> '' Then acvExchPassDate1 Else (Case When IsNull(ge_postflag,'') ='1' Then G.ge_cashdate Else Null End) End) ")
            .AppendLine("   From actPayVisa1 PV1 ")
            .AppendLine("   Join " & parTempTableName & " G ")
            .AppendLine("       ON PV1.acmYear=@parAcmYear And G.gd_fiscalyear=@parAcmYear ")
            .AppendLine("           And PV1.acmYear=G.gd_fiscalyear")
            .AppendLine("           And PV1.acvTranBNo = gd_processdate + gd_processno ")
            .AppendLine("           And PV1.acvTranID1=G.gd_importrecno")
            .AppendLine("   WHERE G.gd_accounttype='E' And ISNULL(PV1.acvTranBNo,'')<>''  ")
            .AppendLine("           AND ISNULL(PV1.acvTranID1,'')<>'' AND (ISNULL(PV1.acvExchNo1,'')='' Or IsNull(acvExchPassDate1,'')='') ")
            .AppendLine("     ;")
        End With

        Dim pc As New DBBaseTool.ParameterCollection
        pc.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))

        ' The batch goes to GetDBExec with the caller's optional connection and transaction. When
        ' a transaction is supplied, all three statements run under it.
        GetDBExec(sb.ToString, pc, parSqlCn, parSqlTrans)

    End Sub

    ''' <summary>
    ''' Same joins, filters and keep-if-set rules as UpdateAcvExchNo. The difference is that the
    ''' make and pass dates are converted by dbo.fn_GBACDateToWDate before they are stored, while
    ''' the exchange number is copied unchanged.
    ''' </summary>
    Public Shared Sub UpdateAcvExchNoV1(ByVal parTempTableName As String _
                                        , ByVal parAcmYear As Integer _
                                        , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                        , Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim sb As New StringBuilder
        With sb
            .AppendLine(" UPDATE actPayVisa Set")
            .AppendLine("       acvExchNo = (Case When LTrim(IsNull(acvExchNo, '')) <>'' Then acvExchNo Else G.gd_voucherno End) ")
            .AppendLine("       , acvExchMakeDate=(Case When IsNull(acvExchMakeDate, '') <> '' Then acvExchMakeDate Else dbo.fn_GBACDateToWDate(G.ge_entrydate) End)")
            ' The conversion runs only when filling an empty pass date from a posted staged row;
            ' existing pass dates and unposted rows (set to NULL) bypass it.
            .AppendLine("       , acvExchPassDate=(Case When IsNull(acvExchPassDate, '') <> '' Then acvExchPassDate Else (Case When IsNull(ge_postflag,'') ='1' Then dbo.fn_GBACDateToWDate(G.ge_cashdate) Else Null End) End)")
            .AppendLine("   From actPayVisa PV ")
            .AppendLine("   Join " & parTempTableName & " G ")
            .AppendLine("       ON PV.acmYear=@parAcmYear And G.gd_fiscalyear=@parAcmYear ")
            .AppendLine("           And PV.acmYear=G.gd_fiscalyear")
            .AppendLine("           And PV.acvTranBNo = gd_processdate + gd_processno ")
            .AppendLine("           And PV.acvTranID=G.gd_importrecno")
            .AppendLine("   WHERE G.gd_accounttype='E' And ISNULL(PV.acvTranBNo,'')<>''  ")
            .AppendLine("           AND ISNULL(PV.acvTranID,'')<>'' AND (ISNULL(PV.acvExchNo,'')='' Or IsNull(acvExchPassDate, '')='') ")
            .AppendLine("     ;")
            .AppendLine(" UPDATE actPayVisa1 Set ")
            .AppendLine("       acvExchNo = (Case When LTrim(IsNull(acvExchNo, '')) <>'' Then acvExchNo Else G.gd_voucherno End) ")
            .AppendLine("       , acvExchMakeDate=(Case When IsNull(acvExchMakeDate, '') <> '' Then acvExchMakeDate Else dbo.fn_GBACDateToWDate(G.ge_entrydate) End )")
            .AppendLine("       , acvExchPassDate=(Case When IsNull(acvExchPassDate, '') <> '' Then acvExchPassDate Else (Case When IsNull(ge_postflag,'') ='1' Then dbo.fn_GBACDateToWDate(G.ge_cashdate) Else Null End) End) ")
            .AppendLine("   From actPayVisa1 PV1 ")
            .AppendLine("   Join " & parTempTableName & " G ")
            .AppendLine("       ON PV1.acmYear=@parAcmYear And G.gd_fiscalyear=@parAcmYear ")
            .AppendLine("           And PV1.acmYear=G.gd_fiscalyear")
            .AppendLine("           And PV1.acvTranBNo = gd_processdate + gd_processno ")
            .AppendLine("           And PV1.acvTranID=G.gd_importrecno")
            .AppendLine("   WHERE G.gd_accounttype='E' And ISNULL(PV1.acvTranBNo,'')<>''  ")
            .AppendLine("           AND ISNULL(PV1.acvTranID,'')<>'' AND (ISNULL(PV1.acvExchNo,'')='' Or IsNull(PV1.acvExchPassDate, '')='') ")
            .AppendLine("     ;")

            ' The adjustment-side statement applies the same date conversion to the columns ending
            ' in 1.
            .AppendLine(" UPDATE actPayVisa1 Set ")
            .AppendLine("       acvExchNo1 = (Case When LTrim(IsNull(acvExchNo1, '')) <>'' Then acvExchNo1 Else G.gd_voucherno End) ")
            .AppendLine("       , acvExchMakeDate1=(Case When IsNull(acvExchMakeDate1, '') <> '' Then acvExchMakeDate1 Else dbo.fn_GBACDateToWDate(G.ge_entrydate) End) ")
            .AppendLine("       , acvExchPassDate1=(Case When IsNull(acvExchPassDate1, '') <> '' Then acvExchPassDate1 Else (Case When IsNull(ge_postflag,'') ='1' Then dbo.fn_GBACDateToWDate(G.ge_cashdate) Else Null End) End) ")
            .AppendLine("   From actPayVisa1 PV1 ")
            .AppendLine("   Join " & parTempTableName & " G ")
            .AppendLine("       ON PV1.acmYear=@parAcmYear And G.gd_fiscalyear=@parAcmYear ")
            .AppendLine("           And PV1.acmYear=G.gd_fiscalyear")
            .AppendLine("           And PV1.acvTranBNo = gd_processdate + gd_processno ")
            .AppendLine("           And PV1.acvTranID1=G.gd_importrecno")
            .AppendLine("   WHERE G.gd_accounttype='E' And ISNULL(PV1.acvTranBNo,'')<>''  ")
            .AppendLine("           AND ISNULL(PV1.acvTranID1,'')<>'' AND (ISNULL(PV1.acvExchNo1,'')='' Or IsNull(acvExchPassDate1,'')='') ")
            .AppendLine("     ;")
        End With

        Dim pc As New DBBaseTool.ParameterCollection
        pc.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))

        ' This runs as one batch through GetDBExec, passing the same optional connection and
        ' transaction as UpdateAcvExchNo.
        GetDBExec(sb.ToString, pc, parSqlCn, parSqlTrans)

    End Sub


End Class
