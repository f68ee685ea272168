Imports DB.QuerySearch.DAT

''' <summary>
''' Part 026 (DB.QuerySearch.DAT.QueryFun): the field catalogue of the ad-hoc query screen, the fields a
''' department may use, the saved search rules and the SELECT list built from the catalogue.
''' Keys 26001..26999, categories and codes Q26*, D26*, B26*.
''' </summary>
<Collection("Database")>
Public Class QueryFunTests
    ''' <summary>
    ''' Puts catalogue rows in seaBaseFieldData: (seaFieldNo, seaCateCode, seaFieldName, seaFieldSQL, seaGroupTag,
    ''' seaSelectFlag, seaWhereFlag, seaGroupFlag, seaOrderFlag, seaStopFlag, seaLevel). Part 014's DDL test makes
    ''' the table anew in the form its own CREATE TABLE gives, which has no seaCateCode: the column comes back here.
    ''' </summary>
    Private Shared Sub AddFields(ByVal values As String)
        Try
            Db.Value("SELECT COUNT(seaCateCode) FROM seaBaseFieldData")
        Catch ex As SqlException
            Db.Exec("ALTER TABLE seaBaseFieldData ADD seaCateCode varchar(200) NULL")
        End Try
        Db.Exec("INSERT INTO seaBaseFieldData (seaFieldNo, seaCateCode, seaFieldName, seaFieldSQL, seaGroupTag, " &
                "seaSelectFlag, seaWhereFlag, seaGroupFlag, seaOrderFlag, seaStopFlag, seaLevel) VALUES " & values)
    End Sub

    Private Shared Function Col(ByVal dt As DataTable, ByVal name As String) As String
        Return String.Join("|", dt.Select("", "seaFieldNo").Select(Function(r) r(name) & ""))
    End Function

    ' ---------- 1. field catalogue ----------

    <Fact>
    Public Sub CatalogueListsTheFieldsOfItsCategory()
        AddFields("(26001, 'Q26A', 'acmMoney', 'A.acmMoney', 'Sum', '1', '1', '0', '0', '0', 1), " &
                  "(26002, 'Q26A', 'acmName', 'A.acmName', NULL, '1', '0', '1', '1', '0', 2), " &
                  "(26003, 'Q26Z', 'acmMoney', 'Z.acmMoney', NULL, '1', '1', '1', '1', '0', 1)")

        Dim dt As DataTable = QueryFun.GetSeaBaseFieldDataDT("Q26A")

        Assert.Equal("26001|26002", Col(dt, "seaFieldNo"))
        Assert.Equal("acmMoney|acmName", Col(dt, "seaFieldName"))
        Assert.Equal("A.acmMoney|A.acmName", Col(dt, "seaFieldSQL"))
    End Sub

    <Fact>
    Public Sub EachFlagFiltersItsOwnColumnAndLevelsMayBeAList()
        ' select, where, group, order, stop, level; 26014 has none of them set.
        AddFields("(26011, 'Q26B', 'f1', 'A.f1', NULL, '1', '1', '0', '0', '0', 1), " &
                  "(26012, 'Q26B', 'f2', 'A.f2', NULL, '1', '0', '1', '0', '0', 2), " &
                  "(26013, 'Q26B', 'f3', 'A.f3', NULL, '1', '0', '0', '1', '1', 3), " &
                  "(26014, 'Q26B', 'f4', 'A.f4', NULL, NULL, NULL, NULL, NULL, NULL, NULL)")

        Assert.Equal("26014", Col(QueryFun.GetSeaBaseFieldDataDT("Q26B", parSeaSelectFlag:="0"), "seaFieldNo"))
        Assert.Equal("26011", Col(QueryFun.GetSeaBaseFieldDataDT("Q26B", parSeaWhereFlag:="1"), "seaFieldNo"))
        Assert.Equal("26012", Col(QueryFun.GetSeaBaseFieldDataDT("Q26B", parSeaGroupFlag:="1"), "seaFieldNo"))
        Assert.Equal("26013", Col(QueryFun.GetSeaBaseFieldDataDT("Q26B", parSeaOrderFlag:="1"), "seaFieldNo"))
        Assert.Equal("26011|26012|26014", Col(QueryFun.GetSeaBaseFieldDataDT("Q26B", parStopFlag:="0"), "seaFieldNo"))
        Assert.Equal("26012", Col(QueryFun.GetSeaBaseFieldDataDT("Q26B", parSeaLevel:="2"), "seaFieldNo"))
        Assert.Equal("26011|26013", Col(QueryFun.GetSeaBaseFieldDataDT("Q26B", parSeaLevel:="1, 3"), "seaFieldNo"))
    End Sub

    ' ---------- 2. the fields a department may use ----------

    <Fact>
    Public Sub UserFieldSqlKeepsTheDepartmentsFieldsWithTheFlagsAsked()
        AddFields("(26021, 'Q26C', 'g1', 'A.g1', NULL, '1', '1', '0', '0', '0', 1), " &
                  "(26022, 'Q26C', 'g2', 'A.g2', NULL, '1', '0', '0', '0', '0', 1), " &
                  "(26023, 'Q26C', 'g3', 'A.g3', NULL, '0', '1', '0', '0', '0', 1), " &
                  "(26024, 'Q26C', 'g4', 'A.g4', NULL, '1', '1', '0', '0', '0', 1)")
        ' D26A's own fields, D26B's field, and 26024 open to every department (no code).
        Db.Exec("INSERT INTO seaUseFieldData (seaFieldNo, seaDepCode, seaTeamCode, seaSubDepCode) VALUES " &
                "(26021, 'D26A1', '', ''), (26022, 'D26A', '', ''), (26023, 'D26A', '', ''), (26021, 'D26B', '', ''), (26024, '', '', '')")

        Dim sql As String = QueryFun.GetSeaUserFieldDataSql(parDepCode:="D26A", parSelectFlag:="1", parWhereFlag:="1")

        Dim dt As New DataTable
        Using cn = Db.Connection(), da As New SqlDataAdapter(sql, cn)
            da.Fill(dt)
        End Using
        Dim mine As DataRow() = dt.Select("seaFieldNo >= 26021 And seaFieldNo <= 26029", "seaFieldNo")
        Assert.Equal("26021:D26A1:g1|26024::g4", String.Join("|", mine.Select(Function(r) r("seaFieldNo") & ":" & r("seaDepCode") & ":" & r("seaFieldName"))))
    End Sub

    <Fact>
    Public Sub UserFieldSqlTakesALevelOrAListOfLevels()
        AddFields("(26061, 'Q26H', 'h1', 'A.h1', NULL, '1', '1', '0', '0', '0', 1), " &
                  "(26062, 'Q26H', 'h2', 'A.h2', NULL, '1', '1', '0', '0', '0', 2), " &
                  "(26063, 'Q26H', 'h3', 'A.h3', NULL, '1', '1', '0', '0', '0', 3)")
        Db.Exec("INSERT INTO seaUseFieldData (seaFieldNo, seaDepCode, seaTeamCode, seaSubDepCode) VALUES " &
                "(26061, 'D26H', '', ''), (26062, 'D26H', '', ''), (26063, 'D26H', '', '')")

        Dim fieldsOfLevel = Function(level As String)
                                Dim dt As New DataTable
                                Using cn = Db.Connection(), da As New SqlDataAdapter(QueryFun.GetSeaUserFieldDataSql(parDepCode:="D26H", parSeaLevel:=level), cn)
                                    da.Fill(dt)
                                End Using
                                Return String.Join("|", dt.Select("seaFieldNo >= 26061 And seaFieldNo <= 26069", "seaFieldNo").Select(Function(r) r("seaFieldNo") & ""))
                            End Function
        Assert.Equal("26062", fieldsOfLevel("2"))
        ' A list of levels, as the catalogue query takes it.
        Assert.Equal("26061|26063", fieldsOfLevel("1, 3"))
    End Sub

    ' ---------- 3. saved search rules ----------

    <Fact>
    Public Sub SavedRulesJoinTheirSelectedAndUnselectedValues()
        Db.Exec("INSERT INTO seaRuleMain (srmNo) VALUES (26031), (26032)")
        ' 26033 has rule lines but no rule.
        Db.Exec("INSERT INTO seaRuleData (srmNo, srmBgtDepCode, srmWorkDepCode, srmTeamCode, srdSelectValue, srdUnSelectValue) VALUES " &
                "(26031, 'B26', 'W26', 'T26', 'A, B', 'C'), (26031, 'B26', 'W26', 'T27', 'X', ''), " &
                "(26032, 'B26', 'W27', 'T26', 'Y', NULL), (26033, 'B26', 'W26', 'T26', 'Z', 'Z')")

        Dim dt As DataTable = QueryFun.GetSeaRuleDataDT(26031)
        Assert.Equal("T26=A, B, C|T27=X", String.Join("|", dt.Select("", "srmTeamCode").Select(Function(r) r("srmTeamCode") & "=" & r("FullFieldValue"))))

        ' Without a number: by budget department, work department and team.
        Assert.Equal("26031|26032", String.Join("|", QueryFun.GetSeaRuleDataDT(0, "B26", parSrmTeamCode:="T26").Select("", "srmNo").Select(Function(r) r("srmNo") & "")))
        Assert.Equal("Y", QueryFun.GetSeaRuleDataDT(0, "B26", "W27").Rows(0)("FullFieldValue"))
    End Sub

    ' ---------- 4. SELECT list from the catalogue ----------

    <Fact>
    Public Sub SelectListTakesEachNamedFieldsSqlAsItsName()
        AddFields("(26041, 'Q26E', 'acmMoney', 'A.acmMoney', 'Sum', '1', '1', '1', '1', '0', 1), " &
                  "(26042, 'Q26E', 'acmName', 'A.acmName', NULL, '1', '1', '1', '1', '0', 1), " &
                  "(26043, 'Q26F', 'acmMoney', 'F.acmMoney', NULL, '1', '1', '1', '1', '0', 1)")

        Assert.Equal("A.acmMoney As acmMoney" & vbCrLf & ", A.acmName As acmName" & vbCrLf,
                     QueryFun.GetFieldSQLFrmDB("Q26E", "acmMoney, acmName"))
    End Sub

    <Fact>
    Public Sub GroupedSelectListTakesEachFieldsAggregateAndSkipsUnknownNames()
        AddFields("(26051, 'Q26G', 'acmMoney', 'A.acmMoney', 'Sum', '1', '1', '1', '1', '0', 1), " &
                  "(26052, 'Q26G', 'acmName', 'A.acmName', NULL, '1', '1', '1', '1', '0', 1)")

        ' No aggregate named: Max.
        Assert.Equal("Sum(A.acmMoney) As acmMoney" & vbCrLf & ", Max(A.acmName) As acmName" & vbCrLf,
                     QueryFun.GetFieldSQLFrmDB("Q26G", "acmMoney,acmName", True))
        ' Without new names; a name the catalogue does not hold is left out.
        Assert.Equal("A.acmName, A.acmMoney", QueryFun.GetFieldSQLFrmDB("Q26G", "acmName, acmNope, acmMoney", False, False))
    End Sub
End Class
