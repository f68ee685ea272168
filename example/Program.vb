Imports DB.ActMain.DAT

''' <summary>
''' Does what a page of the web program does with the back end: records a case in actMain, reads it
''' back, keeps two report fields for it through lorveRel, and prints what came back.
''' </summary>
Module Program
    Sub Main()
        Dim year As Integer = 113
        Dim no As Integer = CInt(DAL.ActMain.GetMaxPKCode(year))
        DAL.ActMain.InsertData(year, no, parAcmKidNum:="A1", parAcmMonth:=5, parAcmWordNum:=year & no.ToString("00000"),
                               parAcmMarkDate:="2024/05/20", parAcmMoney:=12800, parAcmMemo:="出差旅費", parAcmPayName:="王小明")

        Dim row As DataRow = DAL.ActMain.GetSelectData(year, no).Rows(0)
        Console.WriteLine("actMain {0}/{1}: {2} {3} {4:yyyy/MM/dd} {5:#,0}", row("acmYear"), row("acmNo"), row("acmWordNum"), row("acmMemo"), row("acmMarkDate"), row("acmMoney"))

        Dim keys As String = year & ":" & no
        Dim rel As New DB.lorveRel.DAT.lorveRel()
        rel.DeletePayAttPaidFrom(keys, 1)
        rel.InsertPayAttPaidFrom(keys, 1, "受款人", CStr(row("acmPayName")))
        rel.InsertPayAttPaidFrom(keys, 1, "金額", CDec(row("acmMoney")).ToString("#,0"))
        For Each r As DataRow In rel.GetlorveRelDT(keys, 1).Rows
            Console.WriteLine("lorveRel {0} {1}: {2}", r("cysalinKeys"), r("cysalinFieldName"), r("cysalinContent"))
        Next
    End Sub
End Module
