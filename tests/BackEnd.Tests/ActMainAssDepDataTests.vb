Imports DB.AssignDep.DAT

''' <summary>
''' Runs in the shared "Database" collection, so xUnit runs it one test at a time with the other
''' classes in that collection; it uses cases 38001 to 38021 of year 113 and departments D38001 to
''' D38003.
''' </summary>
<Collection("Database")>
Public Class ActMainAssDepDataTests
    ''' <summary>
    ''' Joins each row's named values with ":" and the rows with "|", each formatted with "0.##", so
    ''' a stored 1500.00 reads "1500" and a NULL reads as empty text; a row of D38002 with no user
    ''' gives "D38002:".
    ''' </summary>
    Private Shared Function Col(ByVal dt As DataTable, ByVal ParamArray names As String()) As String
        Return String.Join("|", dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(":", names.Select(Function(n) String.Format("{0:0.##}", r(n))))))
    End Function

    ''' <summary>
    ''' Adds the three departments only while no D38 code exists, so every test may call it and the
    ''' rows go in once.
    ''' </summary>
    Private Shared Sub AddDepartments()
        If CInt(Db.Value("SELECT COUNT(*) FROM codDepartName WHERE dptCode LIKE 'D38%'")) = 0 Then
            Db.Exec("INSERT INTO codDepartName (dptCode, dptName, dptLevel) VALUES ('D38001', N'會計室', 1), ('D38002', N'人事室', 1), ('D38003', N'秘書室', 1)")
        End If
    End Sub

    ''' <summary>
    ''' Appended to reads so that only the D38 departments, assigned or offered, enter the compared
    ''' strings; other departments in the table would otherwise show up as extra flag 0 rows.
    ''' </summary>
    Private Const OurDeps As String = " And acmAssDepCode Like 'D38%'"

    <Fact>
    Public Sub AssignsDepartmentsToACaseAndOffersTheOthers()
        AddDepartments()
        Assert.Equal("Y", ActMainAssDepData.InsertData(113, 38001, 1, "D38001", "U38001", 1500, "先撥", "2024-05-01 10:00:00", "王小明"))
        ActMainAssDepData.InsertData(113, 38001, 2, "D38002", Nothing, 2500)

        ' Saved rows (flag 1) with their department names, then every department not yet assigned (flag 0).
        Dim dt As DataTable = ActMainAssDepData.GetSelectData(113, 38001, parWhereTxt:=OurDeps)
        ' Assigned rows come first in assignment order, with money, user, memo and assNo; D38003
        ' has no row for this case, so all of those are empty and its flag is 0.
        Assert.Equal("D38001:會計室:1:1500:U38001:先撥:1|D38002:人事室:1:2500:::2|D38003:秘書室:0::::",
                     Col(dt, "acmAssDepCode", "dptName", "DataFlag", "acmAssMoney", "acmAssUserID", "acmAssMemo", "assNo"))
        Assert.Equal(New DateTime(2024, 5, 1, 10, 0, 0), Db.Value("SELECT acmAssModifyDTime FROM actMainAssDepData WHERE acmYear = 113 AND acmNo = 38001 AND assNo = 1"))

        ' Assignment 2 is renumbered 3 and moves to another department.
        Assert.Equal("Y", ActMainAssDepData.UpdateData(113, 38001, 3, "D38003", "U38003", 900, "改撥", Nothing, Nothing, parOldAssNo:=2))
        dt = ActMainAssDepData.GetSelectData(113, 38001, parWhereTxt:=OurDeps)
        ' The renumbered row left D38002, which is back to flag 0 with no assNo, while D38003 now
        ' shows assNo 3 and 900.
        Assert.Equal("D38001:1:1:1500|D38002:0::|D38003:1:3:900", Col(dt, "acmAssDepCode", "DataFlag", "assNo", "acmAssMoney"))

        ' Deleting one assignment, then the rest of the case.
        Assert.Equal("Y", ActMainAssDepData.DeleteData(113, 38001, 1))
        Assert.Equal("D38001:0|D38002:0|D38003:1", Col(ActMainAssDepData.GetSelectData(113, 38001, parWhereTxt:=OurDeps), "acmAssDepCode", "DataFlag"))
        ' Without an assignment number every assignment of the case is deleted.
        ActMainAssDepData.DeleteData(113, 38001)
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM actMainAssDepData WHERE acmYear = 113 AND acmNo = 38001")))
    End Sub

    <Fact>
    Public Sub PicksSavedOrUnassignedRowsAndOneAssignment()
        AddDepartments()
        ActMainAssDepData.InsertData(113, 38002, 1, "D38001", "U38001", 100)
        ActMainAssDepData.InsertData(113, 38002, 2, "D38002", "U38002", 200)
        ' Another case's assignment leaves D38003 unassigned for case 38002.
        ActMainAssDepData.InsertData(113, 38003, 1, "D38003", "U38003", 300)

        Assert.Equal("D38001|D38002", Col(ActMainAssDepData.GetSelectData(113, 38002, parDataFlag:="1", parWhereTxt:=OurDeps), "acmAssDepCode"))
        ' D38003 is assigned only to case 38003, so for case 38002 it still counts as unassigned:
        ' the flag is judged per case.
        Assert.Equal("D38003", Col(ActMainAssDepData.GetSelectData(113, 38002, parDataFlag:="0", parWhereTxt:=OurDeps), "acmAssDepCode"))
        ' The third argument is the assignment number, which picks one saved row without any where
        ' text.
        Assert.Equal("D38002:200", Col(ActMainAssDepData.GetSelectData(113, 38002, 2), "acmAssDepCode", "acmAssMoney"))
        ' Without a case every department is offered as not yet assigned.
        Assert.Equal("D38001:0|D38002:0|D38003:0", Col(ActMainAssDepData.GetSelectData(parWhereTxt:=OurDeps), "acmAssDepCode", "DataFlag"))
    End Sub

    <Fact>
    Public Sub AssignsDepartmentsAndUsersToAPayment()
        Assert.Equal("Y", ActPayAssDepData.InsertData(113, 38011, 113, 1, 1, "D38001", Nothing, 1000, "部門", "2024-05-02 09:00:00", "王小明"))
        ' A row may name a user instead of a department; its department then reads as empty.
        ActPayAssDepData.InsertData(113, 38011, 113, 1, 1, Nothing, "U38002", 2000)
        ActPayAssDepData.InsertData(113, 38011, 113, 1, 2, "D38001", Nothing, 3000)

        Dim dt As DataTable = ActPayAssDepData.GetSelectData(113, 38011, 113, 1, 1, parOrderTxt:="acpAssMoney")
        ' Ordered by money, the department row of 1000 comes before the user row of 2000; memo and
        ' modify user were given only for the first.
        Assert.Equal("D38001::1000:部門:王小明|:U38002:2000::", Col(dt, "acpAssDepCode", "acpAssUserID", "acpAssMoney", "acpAssMemo", "acpAssModifyUser"))
        ' Without a time given the row is stamped now.
        Assert.Equal(Date.Today, CDate(dt.Rows(1)("acpAssModifyDTime")).Date)
        Assert.Equal("1:1000|2:3000", Col(ActPayAssDepData.GetSelectData(113, 38011, paracpAssDepCode:="D38001", parOrderTxt:="acpPayNo1"), "acpPayNo1", "acpAssMoney"))
        Assert.Equal("2000", Col(ActPayAssDepData.GetSelectData(113, 38011, paracpAssUserID:="U38002"), "acpAssMoney"))

        ' Only the department row of payment 1-1 moves to another department.
        Assert.Equal("Y", ActPayAssDepData.UpdateData(113, 38011, 113, 1, 1, "D38003", Nothing, 1200, parOldacpAssDepCode:="D38001"))
        Assert.Equal("1:D38003::1200|1::U38002:2000|2:D38001::3000",
                     Col(ActPayAssDepData.GetSelectData(113, 38011, parOrderTxt:="acpPayNo1, acpAssMoney"), "acpPayNo1", "acpAssDepCode", "acpAssUserID", "acpAssMoney"))

        ' Only the user row of payment 1-1 goes.
        Assert.Equal("Y", ActPayAssDepData.DeleteData(113, 38011, 113, 1, 1, Nothing, "U38002"))
        Assert.Equal("1:D38003|2:D38001", Col(ActPayAssDepData.GetSelectData(113, 38011, parOrderTxt:="acpPayNo1"), "acpPayNo1", "acpAssDepCode"))
    End Sub

    <Fact>
    Public Sub ReadsInTheCallersTransactionLeaveItOpen()
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ActMainAssDepData.InsertData(113, 38021, 1, "D38001", parAcmAssMoney:=100, parSqlCn:=cn, parSqlTrans:=trans)
            ActPayAssDepData.InsertData(113, 38021, 113, 1, 1, "D38001", Nothing, 100, parSqlCn:=cn, parSqlTrans:=trans)
            ' This read takes the transaction through parTrans, while the writes take parSqlTrans.
            Assert.Equal("100", Col(ActMainAssDepData.GetSelectData(113, 38021, 1, parSqlCn:=cn, parTrans:=trans), "acmAssMoney"))
            Assert.Equal("100", Col(ActPayAssDepData.GetSelectData(113, 38021, parSqlCn:=cn, parTrans:=trans), "acpAssMoney"))
            ' Committing here needs the shared connection still open after the four calls above.
            trans.Commit()
        End Using
        ' Read on a fresh connection after the commit, the pay row is still there.
        Assert.Equal("100", Col(ActPayAssDepData.GetSelectData(113, 38021), "acpAssMoney"))
    End Sub
End Class
