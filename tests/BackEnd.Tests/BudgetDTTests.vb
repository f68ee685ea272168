Imports DB.DbSum.DAT

<Collection("Database")>
Public Class BudgetDTTests
    <Fact>
    Public Sub LooksUpTheAgentsStaffDataWithCardAndGrade()
        Db.Exec("INSERT INTO sysBaseUser (PK_usrNo, payCode, usrName, usrAgentUsrNo) VALUES (17001, 'E17001', N'王小明', NULL), (17002, 'E17002', N'李小華', 17001)")
        Db.Exec("INSERT INTO 員工基本資料 (員工代碼, 員工姓名, 身份證號, 入職日期) VALUES ('E17001', N'王小明', 'A170000001', '2020-01-01'), ('E17002', N'李小華', 'A170000002', '2021-01-01')")
        Db.Exec("INSERT INTO BWKM (BWENO, BWDPT, BWNUM, BWAQN, BWSDT) VALUES ('E17001', 'D17A', 'W17A', 'R17A', '2023/01/01'), ('E17002', 'D17A', 'W17B', 'R17A', '2024/01/01')")
        Db.Exec("INSERT INTO 部門名稱 (部門代碼, 部門名稱, 建立日期, 隊別代碼) VALUES ('D17A', N'主計室', '2010-01-01', 'T17A')")
        Db.Exec("INSERT INTO 工作站名稱 (部門代碼, 工作站代碼, 工作站名稱, 建立日期) VALUES ('D17A', 'W17A', N'第一科', '2010-01-01'), ('D17A', 'W17B', N'第二科', '2010-01-01')")
        Db.Exec("INSERT INTO 職別名稱 (職別代碼, 職別名稱, 建立日期) VALUES ('R17A', N'科員', '2010-01-01')")
        ' The card number comes from the personnel database, else from the person's last case; the grade from the salary database.
        Db.Exec("INSERT INTO CPA.dbo.CPAPE05M (PEIDNO, PECARD) VALUES ('A170000001', 'M1701')")
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWorkUserNo, acmWorkMapNo, acmMarkDate) VALUES (113, 17001, 'E17002', 'M1799', '2024-02-01')")
        Db.Exec("INSERT INTO Salary.dbo.ZEmpCd (EmpCd, classno, hireno) VALUES ('E17001', 'P0921', '11'), ('E17002', 'P1611', '41')")
        Db.Exec("INSERT INTO Salary.dbo.VZClass (classno, classname) VALUES ('P0921', N'薦任'), ('P1611', N'委任')")

        Dim dt As DataTable = BaseCodeDT.GetAgentInfoDT("E17001")

        Assert.Equal({"E17002", "E17001"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("員工代碼"))).ToArray())
        Dim own As DataRow = dt.Rows(1)
        Assert.Equal({"主計室", "第一科", "科員", "T17A", "M1701", "2", "P0921", "薦任"},
                     {own("部門名稱"), own("工作站名稱"), own("職別名稱"), own("隊別代碼"), own("指形編號"), own("職等種類"), own("職等代碼"), own("職等名稱")})
        Assert.Equal(17001, CInt(own("登入編號")))
        Dim agent As DataRow = dt.Rows(0)
        Assert.Equal({"第二科", "M1799", "0", "委任"}, {agent("工作站名稱"), agent("指形編號"), agent("職等種類"), agent("職等名稱")})
    End Sub
End Class
