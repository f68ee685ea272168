Imports System.Data.SqlClient
Imports DB.CarryOver.DAT

''' <summary>
''' Tests in the xUnit collection "Database" never run in parallel with one another, so the fixed
''' case numbers used here cannot collide with those of another test of the collection.
''' </summary>
<Collection("Database")>
Public Class CarryOverTests
    ''' <summary>
    ''' Worked case: 114/22001 names 22000 through acmBgtAcmNo. The assertions expect each table to
    ''' keep only its kind-1 row (actPay and actPayVisa payment 2, actPay1 and actPayVisa1 payment
    ''' 4). They also expect the kind-2 row of year 114 and the line of case 22099 with the other
    ''' description to stay.
    ''' </summary>
    <Fact>
    Public Sub DeletesOnlyTheCarriedOverTemporaryPaymentsOfTheCase()
        ' Case 114/22001 was carried over from 113/22000.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmBgtAcmNo) VALUES (114, 22001, 22000)")
        ' Last year's temporary receipt (kind 2) of case 22000, an ordinary payment (kind 1) that stays,
        ' and a kind-2 payment of this year under the same number, which stays too.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayKind) VALUES (113, 22000, 113, 1, '2'), (113, 22000, 113, 2, '1'), (114, 22000, 114, 5, '2')")
        ' The two visa lines belong to payments 1 and 2, so the expected survivor (payment 2)
        ' shows the visa lines following the kind of their payment.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvDesc) VALUES " &
                "(113, 22000, 113, 1, 1, 0, 0, 0, 0, 1, NULL), (113, 22000, 113, 2, 1, 0, 0, 0, 0, 1, NULL)")
        ' Payment 3 is kind 2 and payment 4 kind 1. The expected survivor, payment 4, shows the
        ' second payment table is cleared by the same kind rule.
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayKind) VALUES (113, 22000, 113, 3, 1, '2'), (113, 22000, 113, 4, 1, '1')")
        ' These lines mirror payments 3 and 4 of actPay1. Only the one of payment 4 is expected to
        ' remain.
        Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1) VALUES " &
                "(113, 22000, 113, 3, 1, 0, 0, 0, 0, 1, 1, 1), (113, 22000, 113, 4, 1, 0, 0, 0, 0, 1, 1, 1)")
        ' A carry-over line booked against case 22000 under another number, and one with another description.
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv, acvDesc) VALUES " &
                "(113, 22099, 113, 9, 1, 0, 0, 0, 0, 1, 22000, N'保留數準備結轉'), (113, 22099, 113, 9, 2, 0, 0, 0, 0, 1, 22000, N'一般支付')")

        ' As the budget page does: on its open connection, inside its transaction, then commit.
        Using cn As SqlConnection = Db.Connection()
            ' The connection must be open before BeginTransaction can start a transaction on it.
            cn.Open()
            ' The delete is handed this transaction and connection, so its statements run inside
            ' the same unit of work as the caller's.
            Dim trans As SqlTransaction = cn.BeginTransaction()
            CarryOverFun.DeleteCarryOverAcpPayKindData(114, 22001, Nothing, trans, cn)
            ' Without this commit, disposing the connection with the transaction still pending
            ' rolls the deletes back, and every assertion below would fail.
            trans.Commit()
        End Using

        ' Count and highest payment number are packed as "count:max", so one string checks both.
        ' "1:2" means exactly one row is left, and it is payment 2.
        Assert.Equal("1:2", Db.Value("SELECT CAST(COUNT(*) AS varchar(5)) + ':' + CAST(MAX(acpPayNo) AS varchar(5)) FROM actPay WHERE acmYear = 113 AND acmNo = 22000"))
        Assert.Equal("1:2", Db.Value("SELECT CAST(COUNT(*) AS varchar(5)) + ':' + CAST(MAX(acpPayNo) AS varchar(5)) FROM actPayVisa WHERE acmYear = 113 AND acmNo = 22000"))
        Assert.Equal("1:4", Db.Value("SELECT CAST(COUNT(*) AS varchar(5)) + ':' + CAST(MAX(acpPayNo) AS varchar(5)) FROM actPay1 WHERE acmYear = 113 AND acmNo = 22000"))
        Assert.Equal("1:4", Db.Value("SELECT CAST(COUNT(*) AS varchar(5)) + ':' + CAST(MAX(acpPayNo) AS varchar(5)) FROM actPayVisa1 WHERE acmYear = 113 AND acmNo = 22000"))
        ' Both lines of case 22099 carry acmNoPrv 22000. Only the one with the other description
        ' is expected to remain, so the delete also goes by the description.
        Assert.Equal("一般支付", Db.Value("SELECT acvDesc FROM actPayVisa WHERE acmYear = 113 AND acmNo = 22099"))
        ' The kind-2 payment of year 114 under number 22000 survives, so the delete is confined to
        ' the year before the case.
        Assert.Equal(1, CInt(Db.Value("SELECT COUNT(*) FROM actPay WHERE acmYear = 114 AND acmNo = 22000")))
    End Sub

    <Fact>
    Public Sub ACaseThatWasNotCarriedOverLosesNothing()
        ' acmBgtAcmNo is NULL, so the case has no earlier case to clear.
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmBgtAcmNo) VALUES (114, 22101, NULL)")
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayKind) VALUES (113, 22100, 113, 1, '2')")
        ' The call passes only year and number, relying on the optional parameters instead of a
        ' caller's transaction.
        CarryOverFun.DeleteCarryOverAcpPayKindData(114, 22101)
        ' The kind-2 payment of 22100 stays, because nothing links it to case 22101.
        Assert.Equal(1, CInt(Db.Value("SELECT COUNT(*) FROM actPay WHERE acmYear = 113 AND acmNo = 22100")))
    End Sub
End Class
