' Defines string constants that name the columns of a single table, as four classes of shared
' read-only properties. Callers can name a column through a member checked at compile time instead
' of typing the text by hand. TablePKColName and TableIdentityColName return the same four key
' names: acmYear, acpTrlNo, acmTrlNo and acdNo. TablePKColNameOld returns those same four names
' with "Old" put in front. TableColName repeats the key names and then names the trip, person,
' expense, document and payment columns. The classes hold no state, so no call order is needed,
' and each getter returns the same literal every time.
Namespace DataModule.actPayDtlTrl
    ''' <summary>舊記錄之Primary Key資料行名稱</summary>
    Public Class TablePKColNameOld
        ' <summary>acmYear</summary>
        Public Shared ReadOnly Property OldacmYear() As String
            Get
                ' Each getter in this class returns the text "Old" followed by the matching key
                ' name from TablePKColName. For example, this one gives "OldacmYear", while
                ' TablePKColName.acmYear gives "acmYear". Because the two strings differ, a caller
                ' can keep a previous key value and a current one under separate names without a
                ' clash. If a key column is renamed, the Old name here has to be changed to match.
                Return "OldacmYear"
            End Get
        End Property

        ' <summary>acpTrlNo</summary>
        Public Shared ReadOnly Property OldacpTrlNo() As String
            Get
                ' Follows the same rule as OldacmYear: "Old" plus the "acpTrlNo" that
                ' TablePKColName.acpTrlNo returns.
                Return "OldacpTrlNo"
            End Get
        End Property

        ' <summary>acmTrlNo</summary>
        Public Shared ReadOnly Property OldacmTrlNo() As String
            Get
                ' "Old" plus "acmTrlNo"; the literal is written out in full and is not built from
                ' the TablePKColName member, so the two have to be kept in step by hand.
                Return "OldacmTrlNo"
            End Get
        End Property

        ' <summary>acdNo</summary>
        Public Shared ReadOnly Property OldacdNo() As String
            Get
                ' "Old" plus "acdNo", the last of the four key names, in the same order the
                ' current-key classes list them.
                Return "OldacdNo"
            End Get
        End Property
    End Class

    ''' <summary>可識別列資料行名稱(Automatically Increment)</summary>
    Public Class TableIdentityColName
        ' <summary>acmYear</summary>
        Public Shared ReadOnly Property acmYear() As String
            Get
                ' Returns the same text as TablePKColName.acmYear and TableColName.acmYear.
                ' Nothing links these three literals, so a rename has to be made in every class,
                ' or lookups made through the different classes will stop agreeing.
                Return "acmYear"
            End Get
        End Property

        ' <summary>acpTrlNo</summary>
        Public Shared ReadOnly Property acpTrlNo() As String
            Get
                ' Same text as TablePKColName.acpTrlNo; this class and TablePKColName list the
                ' same four names in the same order, member for member.
                Return "acpTrlNo"
            End Get
        End Property

        ' <summary>acmTrlNo</summary>
        Public Shared ReadOnly Property acmTrlNo() As String
            Get
                ' Same text as TablePKColName.acmTrlNo; the getter only returns a name and does
                ' not check whether the column really increments on its own.
                Return "acmTrlNo"
            End Get
        End Property

        ' <summary>acdNo</summary>
        Public Shared ReadOnly Property acdNo() As String
            Get
                ' Same text as TablePKColName.acdNo and the last identity name; adding a key
                ' column means adding a member here as well as in TablePKColName and
                ' TablePKColNameOld.
                Return "acdNo"
            End Get
        End Property
    End Class

    ''' <summary>Primary Key資料行名稱</summary>
    Public Class TablePKColName
        ' <summary>acmYear</summary>
        Public Shared ReadOnly Property acmYear() As String
            Get
                ' Together, the four members of this class name the key columns; each one is the
                ' bare name, with no "Old" in front, that TablePKColNameOld extends.
                Return "acmYear"
            End Get
        End Property

        ' <summary>acpTrlNo</summary>
        Public Shared ReadOnly Property acpTrlNo() As String
            Get
                ' Same string as TableIdentityColName.acpTrlNo and TableColName.acpTrlNo.
                Return "acpTrlNo"
            End Get
        End Property

        ' <summary>acmTrlNo</summary>
        Public Shared ReadOnly Property acmTrlNo() As String
            Get
                ' Same string as TableIdentityColName.acmTrlNo; the "acm" and "acp" stems of the
                ' key names are kept exactly as written in the table.
                Return "acmTrlNo"
            End Get
        End Property

        ' <summary>acdNo</summary>
        Public Shared ReadOnly Property acdNo() As String
            Get
                ' Same string as TableIdentityColName.acdNo; this is the one key column whose name
                ' starts with "acd", like most of the detail columns in TableColName.
                Return "acdNo"
            End Get
        End Property
    End Class

    ''' <summary>Table資料行名稱</summary>
    Public Class TableColName
        ''' <summary>派差年度</summary>
        Public Shared ReadOnly Property acmYear() As String
            Get
                ' TableColName starts by repeating the four key names, so a caller that only uses
                ' this class can still reach every key column without going through
                ' TablePKColName.
                Return "acmYear"
            End Get
        End Property

        ''' <summary>計畫流水號</summary>
        Public Shared ReadOnly Property acpTrlNo() As String
            Get
                Return "acpTrlNo"
            End Get
        End Property

        ''' <summary>管制單流水號</summary>
        Public Shared ReadOnly Property acmTrlNo() As String
            Get
                Return "acmTrlNo"
            End Get
        End Property

        ''' <summary>派差流水號</summary>
        Public Shared ReadOnly Property acdNo() As String
            Get
                Return "acdNo"
            End Get
        End Property

        ''' <summary>出差起訖日</summary>
        Public Shared ReadOnly Property acdTrlDate() As String
            Get
                ' The start and end dates are two separate columns, acdTrlDate and acdTrlEDate,
                ' and the end-date name adds an E in the middle of the stem.
                Return "acdTrlDate"
            End Get
        End Property

        ''' <summary>出差迄日</summary>
        Public Shared ReadOnly Property acdTrlEDate() As String
            Get
                Return "acdTrlEDate"
            End Get
        End Property

        ''' <summary>上午</summary>
        Public Shared ReadOnly Property acdTrlAM() As String
            Get
                ' acdTrlAM and acdTrlPM are a pair of separate columns, one for each half of the
                ' day, rather than a single column that holds both.
                Return "acdTrlAM"
            End Get
        End Property

        ''' <summary>下午</summary>
        Public Shared ReadOnly Property acdTrlPM() As String
            Get
                Return "acdTrlPM"
            End Get
        End Property

        ''' <summary>出發時間</summary>
        Public Shared ReadOnly Property acdTrlSTime() As String
            Get
                ' The start and return times follow the same S and E pattern as the two address
                ' columns that come after them: acdTrlSTime with acdTrlETime, and acdTrlAddrS with
                ' acdTrlAddrE.
                Return "acdTrlSTime"
            End Get
        End Property

        ''' <summary>返回時間</summary>
        Public Shared ReadOnly Property acdTrlETime() As String
            Get
                Return "acdTrlETime"
            End Get
        End Property

        ''' <summary>出發地</summary>
        Public Shared ReadOnly Property acdTrlAddrS() As String
            Get
                Return "acdTrlAddrS"
            End Get
        End Property

        ''' <summary>目的地</summary>
        Public Shared ReadOnly Property acdTrlAddrE() As String
            Get
                Return "acdTrlAddrE"
            End Get
        End Property

        ''' <summary>出差人員任務</summary>
        Public Shared ReadOnly Property acdTrlOrgName() As String
            Get
                Return "acdTrlOrgName"
            End Get
        End Property

        ''' <summary>警察官等</summary>
        Public Shared ReadOnly Property acmTrlRankCode() As String
            Get
                ' Two separate rank columns come one after the other, acmTrlRankCode and
                ' acmTrlArmyRankCode. The person columns that follow use the "acmTrl" stem, while
                ' the trip columns above use "acdTrl".
                Return "acmTrlRankCode"
            End Get
        End Property

        ''' <summary>軍職官等</summary>
        Public Shared ReadOnly Property acmTrlArmyRankCode() As String
            Get
                Return "acmTrlArmyRankCode"
            End Get
        End Property

        ''' <summary>員工編號</summary>
        Public Shared ReadOnly Property acmTrlEmpID() As String
            Get
                Return "acmTrlEmpID"
            End Get
        End Property

        ''' <summary>員工姓名</summary>
        Public Shared ReadOnly Property acmTrlEmpName() As String
            Get
                Return "acmTrlEmpName"
            End Get
        End Property

        ''' <summary>員工個人群組編號</summary>
        Public Shared ReadOnly Property acmTrlEmpNo() As String
            Get
                ' acmTrlEmpNo is a different column from acmTrlEmpID; the two names differ only in
                ' their last two letters, so take care to pick the right one.
                Return "acmTrlEmpNo"
            End Get
        End Property

        ''' <summary>是否放假</summary>
        Public Shared ReadOnly Property acdHolidayFlag() As String
            Get
                Return "acdHolidayFlag"
            End Get
        End Property

        ''' <summary>領受人員銀行帳號</summary>
        Public Shared ReadOnly Property acdEmpBankAcc() As String
            Get
                Return "acdEmpBankAcc"
            End Get
        End Property

        ''' <summary>長官證明是否出差時有搭乘開口飛機</summary>
        Public Shared ReadOnly Property acmTrlAirFlag() As String
            Get
                ' Flag columns end in "Flag", and the stem shows the group each flag belongs to:
                ' acmTrlAirFlag, acpTrlStayFlag, acmTrlThsrcFlag, acdHolidayFlag and, further
                ' down, acdTrlCloseFlag.
                Return "acmTrlAirFlag"
            End Get
        End Property

        ''' <summary>投宿旅館多需求</summary>
        Public Shared ReadOnly Property acpTrlStayFlag() As String
            Get
                Return "acpTrlStayFlag"
            End Get
        End Property

        ''' <summary>是否高鐵</summary>
        Public Shared ReadOnly Property acmTrlThsrcFlag() As String
            Get
                Return "acmTrlThsrcFlag"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlAirCrnCode() As String
            Get
                ' From here on, the expense columns come in groups: a name ending in CrnCode, a
                ' name ending in CrnMoney, and a name with neither ending. For air travel these
                ' are acdTrlAirCrnCode, acdTrlTAirCrnMoney and acdTrlTAir. The code column has no
                ' T after "acdTrl", but both amount columns do, so the three names cannot be built
                ' from one shared stem.
                Return "acdTrlAirCrnCode"
            End Get
        End Property

        ''' <summary>實支金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlTAirCrnMoney() As String
            Get
                Return "acdTrlTAirCrnMoney"
            End Get
        End Property

        ''' <summary>實支金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlTAir() As String
            Get
                Return "acdTrlTAir"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlTBoatsCrnCode() As String
            Get
                ' The boats group keeps the T in all three names: acdTrlTBoatsCrnCode,
                ' acdTrlTBoatsCrnMoney and acdTrlTBoats. The rail and car groups below follow the
                ' same pattern.
                Return "acdTrlTBoatsCrnCode"
            End Get
        End Property

        ''' <summary>實支金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlTBoatsCrnMoney() As String
            Get
                Return "acdTrlTBoatsCrnMoney"
            End Get
        End Property

        ''' <summary>實支金額 * 台幣</summary>
        Public Shared ReadOnly Property acdTrlTBoats() As String
            Get
                Return "acdTrlTBoats"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlTRailCrnCode() As String
            Get
                Return "acdTrlTRailCrnCode"
            End Get
        End Property

        ''' <summary>實支金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlTRailCrnMoney() As String
            Get
                Return "acdTrlTRailCrnMoney"
            End Get
        End Property

        ''' <summary>實支金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlTRail() As String
            Get
                Return "acdTrlTRail"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlTCarCrnCode() As String
            Get
                Return "acdTrlTCarCrnCode"
            End Get
        End Property

        ''' <summary>實支金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlTCarCrnMoney() As String
            Get
                Return "acdTrlTCarCrnMoney"
            End Get
        End Property

        ''' <summary>實支金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlTCar() As String
            Get
                Return "acdTrlTCar"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlThsrcCrnCode() As String
            Get
                ' The Thsrc, Traffic and Stay groups have no T after "acdTrl" in any of their
                ' three names. For example, Stay gives acdTrlStayCrnCode, acdTrlStayCrnMoney and
                ' acdTrlStay.
                Return "acdTrlThsrcCrnCode"
            End Get
        End Property

        ''' <summary>實支金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlThsrcCrnMoney() As String
            Get
                Return "acdTrlThsrcCrnMoney"
            End Get
        End Property

        ''' <summary>實支金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlThsrc() As String
            Get
                Return "acdTrlThsrc"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlTrafficCrnCode() As String
            Get
                Return "acdTrlTrafficCrnCode"
            End Get
        End Property

        ''' <summary>實支金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlTrafficCrnMoney() As String
            Get
                Return "acdTrlTrafficCrnMoney"
            End Get
        End Property

        ''' <summary>實支金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlTraffic() As String
            Get
                Return "acdTrlTraffic"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlStayCrnCode() As String
            Get
                Return "acdTrlStayCrnCode"
            End Get
        End Property

        ''' <summary>實支金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlStayCrnMoney() As String
            Get
                Return "acdTrlStayCrnMoney"
            End Get
        End Property

        ''' <summary>實支金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlStay() As String
            Get
                Return "acdTrlStay"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlFMisceCrnCode() As String
            Get
                ' The next groups use an F after "acdTrl" in all three names: FMisce, FAgency,
                ' FInsurance, FAssign, FEntertain and FOther. Allowance and LivingCost sit among
                ' them but have no F.
                Return "acdTrlFMisceCrnCode"
            End Get
        End Property

        ''' <summary>審定金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlFMisceCrnMoney() As String
            Get
                Return "acdTrlFMisceCrnMoney"
            End Get
        End Property

        ''' <summary>審定金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlFMisce() As String
            Get
                Return "acdTrlFMisce"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlAllowanceCrnCode() As String
            Get
                Return "acdTrlAllowanceCrnCode"
            End Get
        End Property

        ''' <summary>審定金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlAllowanceCrnMoney() As String
            Get
                Return "acdTrlAllowanceCrnMoney"
            End Get
        End Property

        ''' <summary>審定金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlAllowance() As String
            Get
                Return "acdTrlAllowance"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlLivingCostCrnCode() As String
            Get
                Return "acdTrlLivingCostCrnCode"
            End Get
        End Property

        ''' <summary>審定金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlLivingCostCrnMoney() As String
            Get
                Return "acdTrlLivingCostCrnMoney"
            End Get
        End Property

        ''' <summary>審定金額 *費率</summary>
        Public Shared ReadOnly Property acdTrlLivingCostRate() As String
            Get
                ' The LivingCost group is the only one with four columns. acdTrlLivingCostRate
                ' sits between the foreign amount and the local amount, so code that walks the
                ' groups in threes will go out of step at this point.
                Return "acdTrlLivingCostRate"
            End Get
        End Property

        ''' <summary>審定金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlLivingCost() As String
            Get
                ' The local amount name for living cost is the bare stem with no ending, just like
                ' the local amount columns of the three-column groups.
                Return "acdTrlLivingCost"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlFAgencyCrnCode() As String
            Get
                Return "acdTrlFAgencyCrnCode"
            End Get
        End Property

        ''' <summary>審定金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlFAgencyCrnMoney() As String
            Get
                Return "acdTrlFAgencyCrnMoney"
            End Get
        End Property

        ''' <summary>審定金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlFAgency() As String
            Get
                Return "acdTrlFAgency"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlFInsuranceCrnCode() As String
            Get
                Return "acdTrlFInsuranceCrnCode"
            End Get
        End Property

        ''' <summary>審定金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlFInsuranceCrnMoney() As String
            Get
                Return "acdTrlFInsuranceCrnMoney"
            End Get
        End Property

        ''' <summary>審定金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlFInsurance() As String
            Get
                Return "acdTrlFInsurance"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlFAssignCrnCode() As String
            Get
                Return "acdTrlFAssignCrnCode"
            End Get
        End Property

        ''' <summary>審定金額 *外幣</summary>
        Public Shared ReadOnly Property acdTrlFAssignCrnMoney() As String
            Get
                Return "acdTrlFAssignCrnMoney"
            End Get
        End Property

        ''' <summary>審定金額 *台幣</summary>
        Public Shared ReadOnly Property acdTrlFAssign() As String
            Get
                Return "acdTrlFAssign"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlFEntertainCrnCode() As String
            Get
                Return "acdTrlFEntertainCrnCode"
            End Get
        End Property

        ''' <summary>外幣</summary>
        Public Shared ReadOnly Property acdTrlFEntertainCrnMoney() As String
            Get
                ' acdTrlFEntertainCrnMoney and acdTrlFEntertain keep the same CrnMoney and
                ' bare-stem endings as the other groups, whatever their summaries say.
                Return "acdTrlFEntertainCrnMoney"
            End Get
        End Property

        ''' <summary>說明</summary>
        Public Shared ReadOnly Property acdTrlFEntertain() As String
            Get
                Return "acdTrlFEntertain"
            End Get
        End Property

        ''' <summary>幣別</summary>
        Public Shared ReadOnly Property acdTrlFOtherCrnCode() As String
            Get
                Return "acdTrlFOtherCrnCode"
            End Get
        End Property

        ''' <summary>連絡費總額 * 外幣</summary>
        Public Shared ReadOnly Property acdTrlFOtherCrnMoney() As String
            Get
                Return "acdTrlFOtherCrnMoney"
            End Get
        End Property

        ''' <summary>連絡費總額 * 台幣</summary>
        Public Shared ReadOnly Property acdTrlFOther() As String
            Get
                ' acdTrlFOther ends the currency groups; the three Fm columns that follow have no
                ' currency code and no amount pair.
                Return "acdTrlFOther"
            End Get
        End Property

        ''' <summary>隨員人員 * 等級</summary>
        Public Shared ReadOnly Property acdTrlFmKind() As String
            Get
                ' acdTrlFmKind, acdTrlFmMeal and acdTrlFmKm share the "acdTrlFm" stem and form
                ' their own group, separate from the F-prefixed expense columns above.
                Return "acdTrlFmKind"
            End Get
        End Property

        ''' <summary>隨員人員 * 餐次</summary>
        Public Shared ReadOnly Property acdTrlFmMeal() As String
            Get
                Return "acdTrlFmMeal"
            End Get
        End Property

        ''' <summary>隨員人員 * 公里數</summary>
        Public Shared ReadOnly Property acdTrlFmKm() As String
            Get
                Return "acdTrlFmKm"
            End Get
        End Property

        ''' <summary>發報次數</summary>
        Public Shared ReadOnly Property acdTrlPayCnt() As String
            Get
                Return "acdTrlPayCnt"
            End Get
        End Property

        ''' <summary>發給清單實際所需交通費與生活費</summary>
        Public Shared ReadOnly Property acdMoney() As String
            Get
                ' acdMoney and acdPassMoney use the short "acd" stem without "Trl", unlike the
                ' amount columns in the expense groups.
                Return "acdMoney"
            End Get
        End Property

        ''' <summary>隨員人員已領款的文號 * 序號</summary>
        Public Shared ReadOnly Property acdPassMoney() As String
            Get
                Return "acdPassMoney"
            End Get
        End Property

        ''' <summary>說明</summary>
        Public Shared ReadOnly Property acdMemo() As String
            Get
                Return "acdMemo"
            End Get
        End Property

        ''' <summary>說明</summary>
        Public Shared ReadOnly Property acdTrlSubMemo() As String
            Get
                ' acdMemo and acdTrlSubMemo are two separate note columns; only the second uses
                ' the "acdTrl" stem.
                Return "acdTrlSubMemo"
            End Get
        End Property

        ''' <summary>是否結案</summary>
        Public Shared ReadOnly Property acdTrlCloseFlag() As String
            Get
                Return "acdTrlCloseFlag"
            End Get
        End Property

        ''' <summary>長官證明書文號</summary>
        Public Shared ReadOnly Property acmNo() As String
            Get
                ' The document-number columns come in pairs: acmNo with acvNo, then acmNo1 with
                ' acvNo1. The "1" ending marks the second pair, and the two pairs have the same
                ' summaries.
                Return "acmNo"
            End Get
        End Property

        ''' <summary>長官證明書文號 * 流水號</summary>
        Public Shared ReadOnly Property acvNo() As String
            Get
                Return "acvNo"
            End Get
        End Property

        ''' <summary>長官證明書文號</summary>
        Public Shared ReadOnly Property acmNo1() As String
            Get
                Return "acmNo1"
            End Get
        End Property

        ''' <summary>長官證明書文號 * 流水號</summary>
        Public Shared ReadOnly Property acvNo1() As String
            Get
                ' acvNo1 is the second member of the "1" pair and matches acmNo1, just as acvNo
                ' matches acmNo.
                Return "acvNo1"
            End Get
        End Property

        ''' <summary>核撥年度</summary>
        Public Shared ReadOnly Property acpPayYear() As String
            Get
                Return "acpPayYear"
            End Get
        End Property

        ''' <summary>核撥單號</summary>
        Public Shared ReadOnly Property acpPayNo() As String
            Get
                ' acpPayNo goes with acvSubNo, and acpPayNo1 goes with acvSubNo1. The small-number
                ' columns use the "acv" stem even though the pay numbers use "acp".
                Return "acpPayNo"
            End Get
        End Property

        ''' <summary>核撥單號 *小號</summary>
        Public Shared ReadOnly Property acvSubNo() As String
            Get
                Return "acvSubNo"
            End Get
        End Property

        ''' <summary>核撥單號</summary>
        Public Shared ReadOnly Property acpPayNo1() As String
            Get
                ' acpPayNo1 is a separate column from acpPayNo, but shares its summary; the ending
                ' is the only thing that tells them apart.
                Return "acpPayNo1"
            End Get
        End Property

        ''' <summary>核撥單號 *小號</summary>
        Public Shared ReadOnly Property acvSubNo1() As String
            Get
                Return "acvSubNo1"
            End Get
        End Property

        ''' <summary>長官證明書文號</summary>
        Public Shared ReadOnly Property acmNoPrv() As String
            Get
                ' The two Prv columns each add "Prv" to a name used above: acmNoPrv from acmNo and
                ' acpPayNoPrv from acpPayNo. This parallels the way TablePKColNameOld adds "Old"
                ' in front of the key names.
                Return "acmNoPrv"
            End Get
        End Property

        ''' <summary>核撥單號</summary>
        Public Shared ReadOnly Property acpPayNoPrv() As String
            Get
                ' acpPayNoPrv is the last column name in the class; adding a column means adding
                ' another shared read-only property in this same form.
                Return "acpPayNoPrv"
            End Get
        End Property

    End Class

End Namespace
