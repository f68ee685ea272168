-- The budget database (catalog Budget) as the parts' jobs use it: the tables, with their columns
-- and types taken from the DataModule TableColName / TableDataType classes where a part has them,
-- else from the SQL of the parts (the type of the same column elsewhere, or its name), and the keys
-- from the DataModule TablePKColName classes. Loaded by the SQL Server stand-in at start.
CREATE DATABASE Budget
GO
USE Budget
GO
CREATE TABLE [actAccCode] (
    [accChildCnt] smallint NULL,
    [accCodeVer] varchar(200) NULL,
    [accCreateDate] datetime NULL,
    [accDepCode] varchar(200) NULL,
    [accOutlayCode] varchar(200) NULL,
    [accPlanCode] varchar(200) NULL,
    [accStopDate] datetime NULL,
    [accStopFlag] varchar(200) NULL,
    [polTeamKind] varchar(200) NULL
)
GO
CREATE TABLE [actDtlExtra] (
    [acdExtUserUnitNo] varchar(200) NULL,
    [acmNo] int NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayYear] smallint NULL
)
GO
CREATE TABLE [actDtlProd] (
    [acdControlledItem] varchar(200) NULL,
    [acdMemo] nvarchar(400) NULL,
    [acdMoney] money NULL,
    [acdNo] smallint NULL,
    [acdProdCause] varchar(200) NULL,
    [acdProdCode] varchar(200) NULL,
    [acdProdMoneyFac1] varchar(200) NULL,
    [acdProdMoneyFac2] varchar(200) NULL,
    [acdProdMoneyFac3] varchar(200) NULL,
    [acdProdName] nvarchar(400) NULL,
    [acdProdPrice] money NULL,
    [acdProdPriceFac1] varchar(200) NULL,
    [acdProdPriceFac2] varchar(200) NULL,
    [acdProdPriceFac3] varchar(200) NULL,
    [acdProdQry] varchar(200) NULL,
    [acdProdRule] varchar(200) NULL,
    [acdProdSup] varchar(200) NULL,
    [acdProdUnit] varchar(200) NULL,
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmYear] smallint NULL
)
GO
CREATE TABLE [actDtlTrl] (
    [acdMemo] nvarchar(400) NULL,
    [acdNo] smallint NULL,
    [acdTrlAddrE] nvarchar(400) NULL,
    [acdTrlAddrS] nvarchar(400) NULL,
    [acdTrlDate] datetime NULL,
    [acdTrlOrgName] nvarchar(400) NULL,
    [acmNo] int NULL,
    [acmYear] smallint NULL
)
GO
CREATE TABLE [actEstimate] (
    [aceAbateMoney] money NULL,
    [aceEstimateDate] datetime NULL,
    [aceEstimateMoney] money NULL,
    [aceEstimateType] varchar(200) NULL,
    [aceExchNo] int NULL,
    [aceExchPassDate] datetime NULL,
    [aceNo] int NULL,
    [aceOutlayCode] varchar(200) NULL,
    [aceOutlayYear] smallint NULL,
    [aceOverMoney] money NULL,
    [acePassFlag] varchar(200) NULL,
    [acePlanCode] varchar(200) NULL,
    [acmNo] int NULL,
    [acmYear] smallint NULL
)
GO
CREATE TABLE [actExtraDtl] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmReason] varchar(200) NULL,
    [acmWordNum] varchar(200) NULL,
    [acmYear] smallint NULL
)
GO
CREATE TABLE [actFee] (
    [Applydate] datetime NULL,
    [CaseNo] int NULL,
    [Payway] varchar(200) NULL,
    [acmNo] int NULL,
    [acmYear] smallint NULL,
    [acpFeeNo] int NULL,
    [acpPayNo] smallint NULL,
    [acpPayNoPrv] smallint NULL,
    [acpPayYear] smallint NULL,
    [applyextension] varchar(200) NULL,
    [empDepCode] varchar(200) NULL,
    [empDepName] nvarchar(400) NULL,
    [empName] nvarchar(400) NULL,
    [fdate] datetime NULL,
    [formtype] varchar(200) NULL,
    [sGrade] varchar(200) NULL,
    [sPersonalNo] int NULL,
    [sReason] varchar(200) NULL,
    [totamount] money NULL
)
GO
CREATE TABLE [actKind] (
    [kidNum] varchar(200) NOT NULL,
    [kidName] nvarchar(400) NULL,
    PRIMARY KEY ([kidNum])
)
GO
CREATE TABLE [actMain] (
    [acmYear] smallint NOT NULL,
    [acmNo] int NOT NULL,
    [acmKidNum] varchar(200) NULL,
    [acmMonth] smallint NULL,
    [acmDay] smallint NULL,
    [acmBgtKind] varchar(200) NULL,
    [acmBgtYear] smallint NULL,
    [acmBgtMonth] smallint NULL,
    [acmBgtAcmNo] int NULL,
    [acmBgtUnitNo] varchar(200) NULL,
    [acmBgtUnitSubNo] varchar(200) NULL,
    [acmWord] nvarchar(400) NULL,
    [acmWordNum] varchar(200) NULL,
    [acmWordNumSubNo] smallint NULL,
    [acmSourWordNum] varchar(200) NULL,
    [acmTopWordNum] varchar(200) NULL,
    [acmMarkDate] datetime NULL,
    [acmTeaCode] varchar(200) NULL,
    [acmMarkUnitNo] varchar(200) NULL,
    [acmMarkUnitSubNo] varchar(200) NULL,
    [acmMarkUserNo] nvarchar(400) NULL,
    [acmWorkUnitNo] varchar(200) NULL,
    [acmWorkUnitSubNo] varchar(200) NULL,
    [acmWorkUserNo] nvarchar(400) NULL,
    [acmWorkRankNo] varchar(200) NULL,
    [acmWorkLevelNo] varchar(200) NULL,
    [acmWorkLevelName] nvarchar(400) NULL,
    [acmWorkRankKind] varchar(200) NULL,
    [acmWorkLevelKind] varchar(200) NULL,
    [acmWorkMapNo] varchar(200) NULL,
    [acmMoney] money NULL,
    [acmMemo] nvarchar(400) NULL,
    [acmSubMemo] nvarchar(400) NULL,
    [acmBillCnt] smallint NULL,
    [acmRepayKind] varchar(200) NULL,
    [acmDtlMoney] money NULL,
    [acmProdLevelKind] varchar(200) NULL,
    [acmProdVisaKind] varchar(200) NULL,
    [acmProdKind] varchar(200) NULL,
    [acmPayName] nvarchar(400) NULL,
    [acmPayReMoney] money NULL,
    [acmPayReMemo] nvarchar(400) NULL,
    [acmCreateDTime] datetime NULL,
    [acmCreateUser] nvarchar(400) NULL,
    [acmModifyDTime] datetime NULL,
    [acmModifyUser] nvarchar(400) NULL,
    [acmPassFlag] varchar(200) NULL,
    [acmPassDate] datetime NULL,
    [acmPassDTime] datetime NULL,
    [acmPassUser] nvarchar(400) NULL,
    [acmFinalKind] varchar(200) NULL,
    [acmFinalDate] datetime NULL,
    [acmSubsidyCode] varchar(200) NULL,
    [acmPassMoney] money NULL,
    [acmPassMemo] nvarchar(400) NULL,
    [acmEmpNo] varchar(200) NULL,
    [acmAutoBidFlag] varchar(200) NULL,
    [acmDate] datetime NULL,
    [acmUnitPassFlag] varchar(200) NULL,
    [acmUnitPassDate] datetime NULL,
    [acmUnitPassDTime] datetime NULL,
    [acmUnitPassUser] nvarchar(400) NULL,
    [acmUnitPassMoney] money NULL,
    [acmUnitPassMemo] varchar(200) NULL,
    [acmBgtKindSet] varchar(200) NULL,
    [inspect] varchar(200) NULL,
    [FK_VisaNo] int NULL,
    [acmEtcPayment] varchar(200) NULL,
    [acmAutoPrePayFlag] varchar(200) NULL,
    [acmReadyFlag] varchar(200) NULL,
    [acmProdDepCode] varchar(200) NULL,
    [acmVisaKindCode] varchar(200) NULL,
    [acmProdMethodCode] varchar(200) NULL,
    [acmUserModifyDTime] datetime NULL,
    [acmBaseItemsKindCode] varchar(200) NULL,
    [acmPayHour] smallint NULL,
    [acmReturnDate] datetime NULL,
    [acmPrePayDate] datetime NULL,
    [acmRequireDepCode] varchar(200) NULL,
    [acmRequireUserName] nvarchar(400) NULL,
    [acmCateGrpFlag] varchar(200) NULL,
    [acmRequireDate] datetime NULL,
    [acmSelfProdFlag] varchar(200) NULL,
    [acmReserveWordNum] varchar(200) NULL,
    [acmReserveFlag] varchar(200) NULL,
    [acmBatchMemo] nvarchar(400) NULL,
    [BPMAccount] varchar(200) NULL,
    [BPMDisplayName] nvarchar(400) NULL,
    [acmActKind] varchar(200) NULL,
    [acmAddInMisFlag] varchar(200) NULL,
    [acmExt] varchar(200) NULL,
    [acmFimPK] varchar(200) NULL,
    [acmFormName] nvarchar(400) NULL,
    [acmPayeeNo] int NULL,
    [acmTrlAppCode] varchar(200) NULL,
    PRIMARY KEY ([acmYear], [acmNo])
)
GO
CREATE TABLE [actMain1] (
    [BPMAccount] varchar(200) NULL,
    [BPMDisplayName] nvarchar(400) NULL,
    [acmAddInMisFlag] varchar(200) NULL,
    [acmAutoBidFlag] varchar(200) NULL,
    [acmAutoPrePayFlag] varchar(200) NULL,
    [acmBaseItemsKindCode] varchar(200) NULL,
    [acmBgtUnitNo] varchar(200) NULL,
    [acmBgtUnitSubNo] varchar(200) NULL,
    [acmBillCnt] smallint NULL,
    [acmCateGrpFlag] varchar(200) NULL,
    [acmCreateDTime] datetime NULL,
    [acmCreateUser] nvarchar(400) NULL,
    [acmDate] datetime NULL,
    [acmDay] smallint NULL,
    [acmEmpNo] varchar(200) NULL,
    [acmEtcPayment] varchar(200) NULL,
    [acmExt] varchar(200) NULL,
    [acmFimPK] varchar(200) NULL,
    [acmFinalDate] datetime NULL,
    [acmFinalKind] varchar(200) NULL,
    [acmFormName] nvarchar(400) NULL,
    [acmKidNum] varchar(200) NULL,
    [acmMarkDate] datetime NULL,
    [acmMarkUnitNo] varchar(200) NULL,
    [acmMarkUnitSubNo] varchar(200) NULL,
    [acmMarkUserNo] nvarchar(400) NULL,
    [acmMemo] nvarchar(400) NULL,
    [acmModifyDTime] datetime NULL,
    [acmModifyUser] nvarchar(400) NULL,
    [acmMoney] money NULL,
    [acmMonth] smallint NULL,
    [acmNo] int NOT NULL,
    [acmNo1] smallint NOT NULL,
    [acmPassDTime] datetime NULL,
    [acmPassDate] datetime NULL,
    [acmPassFlag] varchar(200) NULL,
    [acmPassMemo] nvarchar(400) NULL,
    [acmPassMoney] money NULL,
    [acmPassUser] nvarchar(400) NULL,
    [acmPayHour] smallint NULL,
    [acmPayName] nvarchar(400) NULL,
    [acmPayReMemo] nvarchar(400) NULL,
    [acmPayReMoney] money NULL,
    [acmPrePayDate] datetime NULL,
    [acmProdDepCode] varchar(200) NULL,
    [acmProdKind] varchar(200) NULL,
    [acmProdLevelKind] varchar(200) NULL,
    [acmProdMethodCode] varchar(200) NULL,
    [acmProdVisaKind] varchar(200) NULL,
    [acmReadyFlag] varchar(200) NULL,
    [acmRepayKind] varchar(200) NULL,
    [acmRequireDate] datetime NULL,
    [acmRequireDepCode] varchar(200) NULL,
    [acmRequireUserName] nvarchar(400) NULL,
    [acmReturnDate] datetime NULL,
    [acmSelfProdFlag] varchar(200) NULL,
    [acmSubMemo] nvarchar(400) NULL,
    [acmSubsidyCode] varchar(200) NULL,
    [acmTeaCode] varchar(200) NULL,
    [acmTrlAppCode] varchar(200) NULL,
    [acmUnitPassFlag] varchar(200) NULL,
    [acmUserModifyDTime] datetime NULL,
    [acmVisaKindCode] varchar(200) NULL,
    [acmWorkLevelKind] varchar(200) NULL,
    [acmWorkLevelName] nvarchar(400) NULL,
    [acmWorkLevelNo] varchar(200) NULL,
    [acmWorkMapNo] varchar(200) NULL,
    [acmWorkRankKind] varchar(200) NULL,
    [acmWorkRankNo] varchar(200) NULL,
    [acmWorkUnitNo] varchar(200) NULL,
    [acmWorkUnitSubNo] varchar(200) NULL,
    [acmWorkUserNo] nvarchar(400) NULL,
    [acmYear] smallint NOT NULL,
    [inspect] varchar(200) NULL,
    [acmUnitPassDate] datetime NULL,
    [acmBgtKindSet] varchar(200) NULL,
    [acmDtlMoney] money NULL,
    [acmUnitPassDTime] datetime NULL,
    [acmUnitPassMemo] varchar(200) NULL,
    [acmUnitPassMoney] money NULL,
    [acmUnitPassUser] nvarchar(400) NULL,
    PRIMARY KEY ([acmYear], [acmNo], [acmNo1])
)
GO
CREATE TABLE [actMain1Ass] (
    [acmMoney] money NULL,
    [acmNo] int NOT NULL,
    [acmNo1] smallint NOT NULL,
    [acmYear] smallint NOT NULL,
    [assMemo] nvarchar(400) NULL,
    [assModifyDTime] datetime NULL,
    [assModifyUser] nvarchar(400) NULL,
    [assMoney] money NULL,
    [assNo] int NOT NULL,
    [assWorkUnitNo] varchar(200) NULL,
    [assWorkUserNo] nvarchar(400) NULL,
    PRIMARY KEY ([acmYear], [acmNo], [acmNo1], [assNo])
)
GO
CREATE TABLE [actMain1Group] (
    [acmModifyDTime] datetime NULL,
    [acmModifyUser] nvarchar(400) NULL,
    [acmNo] int NOT NULL,
    [acmNo1] smallint NOT NULL,
    [acmSourNo1] int NULL,
    [acmTopNo1] int NULL,
    [acmYear] smallint NOT NULL,
    PRIMARY KEY ([acmYear], [acmNo], [acmNo1])
)
GO
CREATE TABLE [actmain2] (
    [acmDate] datetime NULL,
    [acmDay] smallint NULL,
    [acmMarkDate] datetime NULL,
    [acmMarkUnitNo] varchar(200) NULL,
    [acmMemo] nvarchar(400) NULL,
    [acmMonth] smallint NULL,
    [acmNo] int NOT NULL,
    [acmNo1] smallint NOT NULL,
    [acmNo2] smallint NOT NULL,
    [acmPassDate] datetime NULL,
    [acmPassFlag] varchar(200) NULL,
    [acmPayName] nvarchar(400) NULL,
    [acmProdCaseDate] datetime NULL,
    [acmProdCaseEDate] datetime NULL,
    [acmProdCaseKind] varchar(200) NULL,
    [acmProdCaseName] nvarchar(400) NULL,
    [acmProdCaseNum] varchar(200) NULL,
    [acmProdCaseSDate] datetime NULL,
    [acmProdCaseVDate] datetime NULL,
    [acmSubsidyCode] varchar(200) NULL,
    [acmYear] smallint NOT NULL,
    [acmAutoBidFlag] varchar(200) NULL,
    [acmCreateDTime] datetime NULL,
    [acmCreateUser] nvarchar(400) NULL,
    [acmMarkUnitSubNo] varchar(200) NULL,
    [acmMarkUserNo] nvarchar(400) NULL,
    [acmModifyDTime] datetime NULL,
    [acmModifyUser] nvarchar(400) NULL,
    [acmMoney] money NULL,
    [acmPassDTime] datetime NULL,
    [acmPassMemo] nvarchar(400) NULL,
    [acmPassMoney] money NULL,
    [acmPassUser] nvarchar(400) NULL,
    [acmProdNumBidNo] int NULL,
    [acmReadyFlag] varchar(200) NULL,
    [acmSubMemo] nvarchar(400) NULL,
    [acmTeaCode] varchar(200) NULL,
    [acmProdCaseMoney] money NULL,
    [acmUnitPassDate] datetime NULL,
    [acmUnitPassDTime] datetime NULL,
    [acmUnitPassFlag] varchar(200) NULL,
    [acmUnitPassMemo] varchar(200) NULL,
    [acmUnitPassMoney] money NULL,
    [acmUnitPassUser] nvarchar(400) NULL,
    PRIMARY KEY ([acmYear], [acmNo], [acmNo1], [acmNo2])
)
GO
CREATE TABLE [actMainAss] (
    [acmNo] int NULL,
    [acmYear] smallint NULL,
    [assMoney] money NULL,
    [assWorkUnitNo] varchar(200) NULL
)
GO
CREATE TABLE [actMainAssDepData] (
    [acmAssDepCode] varchar(200) NULL,
    [acmAssMemo] nvarchar(400) NULL,
    [acmAssModifyDTime] datetime NULL,
    [acmAssModifyUser] nvarchar(400) NULL,
    [acmAssMoney] money NULL,
    [acmAssUserID] varchar(200) NULL,
    [acmNo] int NULL,
    [acmYear] smallint NULL,
    [assNo] smallint NULL
)
GO
CREATE TABLE [actMainAtt] (
    [acmAtkOrderNo] int NULL,
    [acmAtmOrderNo] int NULL,
    [acmAttContent] nvarchar(400) NULL,
    [acmAttMemo] nvarchar(400) NULL,
    [acmAttOrderNo] int NULL,
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmYear] smallint NULL,
    [atdNameHtml] varchar(200) NULL,
    [atdNo] int NULL,
    [atkCode] varchar(200) NULL,
    [atkName] nvarchar(400) NULL,
    [atmCode] varchar(200) NULL,
    [atmName] nvarchar(400) NULL,
    [attNo] smallint NULL
)
GO
CREATE TABLE [actMainProd] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmProdAssDTime] datetime NULL,
    [acmProdAssDate] datetime NULL,
    [acmProdAssFlag] varchar(200) NULL,
    [acmProdAssMemo] nvarchar(400) NULL,
    [acmProdAssMoney] money NULL,
    [acmProdAssUser] nvarchar(400) NULL,
    [acmProdCaseDTime] datetime NULL,
    [acmProdCaseDate] datetime NULL,
    [acmProdCaseEDate] datetime NULL,
    [acmProdCaseFlag] varchar(200) NULL,
    [acmProdCaseKind] varchar(200) NULL,
    [acmProdCaseName] nvarchar(400) NULL,
    [acmProdCaseNum] varchar(200) NULL,
    [acmProdCaseSDate] datetime NULL,
    [acmProdCaseUser] nvarchar(400) NULL,
    [acmProdCaseVDate] datetime NULL,
    [acmProdChkDTime] datetime NULL,
    [acmProdChkDate] datetime NULL,
    [acmProdChkFlag] varchar(200) NULL,
    [acmProdChkUser] nvarchar(400) NULL,
    [acmProdFactory] varchar(200) NULL,
    [acmProdFactory1] varchar(200) NULL,
    [acmProdFactory2] varchar(200) NULL,
    [acmProdFactory3] varchar(200) NULL,
    [acmProdMemo] nvarchar(400) NULL,
    [acmProdMethod] varchar(200) NULL,
    [acmProdMoney] money NULL,
    [acmProdMoney1] varchar(200) NULL,
    [acmProdMoney2] varchar(200) NULL,
    [acmProdMoney3] varchar(200) NULL,
    [acmProdQry] varchar(200) NULL,
    [acmProdResult] varchar(200) NULL,
    [acmProdSubMemo] nvarchar(400) NULL,
    [acmYear] smallint NULL
)
GO
CREATE TABLE [actMainStage] (
    [acmAccPass] varchar(200) NULL,
    [acmCateGrpFlag] varchar(200) NULL,
    [acmDepPass] varchar(200) NULL,
    [acmEtcPayment] varchar(200) NULL,
    [acmKidNum] varchar(200) NULL,
    [acmPrePayFlag] varchar(200) NULL,
    [acmProdKind] varchar(200) NULL,
    [acmProdLevelKind] varchar(200) NULL,
    [acmProdVisaKind] varchar(200) NULL,
    [acmSecPass] varchar(200) NULL,
    [UseID] varchar(200) NULL,
    [UseName] nvarchar(400) NULL
)
GO
CREATE TABLE [actMainTrl] (
    [acmNo] int NULL,
    [acmTrlAddr] nvarchar(400) NULL,
    [acmTrlAirFlag] varchar(200) NULL,
    [acmTrlMemo] nvarchar(400) NULL,
    [acmTrlNextFlag] varchar(200) NULL,
    [acmTrlStayEDate] datetime NULL,
    [acmTrlStayFlag] varchar(200) NULL,
    [acmTrlStaySDate] datetime NULL,
    [acmTrlThsrcFlag] varchar(200) NULL,
    [acmTrlWordNum] varchar(200) NULL,
    [acmYear] smallint NULL
)
GO
CREATE TABLE [actMeetingMeal] (
    [acmAtt1] varchar(200) NULL,
    [acmAtt2] varchar(200) NULL,
    [acmAtt3] varchar(200) NULL,
    [acmAtt4] varchar(200) NULL,
    [acmAtt5] varchar(200) NULL,
    [acmMealDTime] datetime NULL,
    [acmMealPlace] varchar(200) NULL,
    [acmMeetETime] varchar(200) NULL,
    [acmMeetSTime] varchar(200) NULL,
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmYear] smallint NULL
)
GO
CREATE TABLE [actPay] (
    [acmYear] smallint NOT NULL,
    [acmNo] int NOT NULL,
    [acpPayYear] smallint NOT NULL,
    [acpPayNo] smallint NOT NULL,
    [acpPayMonth] smallint NULL,
    [acpPayDay] smallint NULL,
    [acpPayKind] varchar(200) NULL,
    [acpBgtUnitNo] varchar(200) NULL,
    [acpMarkDate] datetime NULL,
    [acpTeaCode] varchar(200) NULL,
    [acpMarkUnitNo] varchar(200) NULL,
    [acpMarkUnitSubNo] varchar(200) NULL,
    [acpMarkUserNo] nvarchar(400) NULL,
    [acpMoney] money NULL,
    [acpMemo] nvarchar(400) NULL,
    [acpDtlMoney] money NULL,
    [acpPayCnt] smallint NULL,
    [acpProdVisaKind] varchar(200) NULL,
    [acpGroupNo] varchar(200) NULL,
    [acpCreateDTime] datetime NULL,
    [acpCreateUser] nvarchar(400) NULL,
    [acpModifyDTime] datetime NULL,
    [acpModifyUser] nvarchar(400) NULL,
    [acpPassFlag] varchar(200) NULL,
    [acpPassDate] datetime NULL,
    [acpPassMoney] money NULL,
    [acpPassBat] smallint NULL,
    [acpPassMemo] nvarchar(400) NULL,
    [acpPassDTime] datetime NULL,
    [acpPassUser] nvarchar(400) NULL,
    [acpBasePrice] float NULL,
    [acmNo1] int NULL,
    [acpPayName] nvarchar(400) NULL,
    [acmDate] datetime NULL,
    [acpUnitPassFlag] varchar(200) NULL,
    [acpUnitPassDate] datetime NULL,
    [acpUnitPassDTime] datetime NULL,
    [acpUnitPassUser] nvarchar(400) NULL,
    [acpUnitPassMoney] money NULL,
    [acpUnitPassMemo] varchar(200) NULL,
    [FK_VisaNo] int NULL,
    [acpAutoPrePayFlag] varchar(200) NULL,
    [acpEtcPayment] varchar(200) NULL,
    [acpSubMemo] nvarchar(400) NULL,
    [acpReadyFlag] varchar(200) NULL,
    [acpUserModifyDTime] datetime NULL,
    [acpPayHour] smallint NULL,
    [acpReturnDate] datetime NULL,
    [acpPrePayDate] datetime NULL,
    [acpEtcPayWordNum] varchar(200) NULL,
    [acpPayNo_Old] smallint NULL,
    [acpBatchMemo] varchar(200) NULL,
    [acpPayNoPrv] smallint NULL,
    [acmAutoPrePayFlag] varchar(200) NULL,
    [acmTrlAppCode] varchar(200) NULL,
    [acpAutoShouldPayFlag] varchar(200) NULL,
    [acpDirectPay] varchar(200) NULL,
    [acpIsAudit] varchar(200) NULL,
    [acpPayYear1] smallint NULL,
    [acpPrePayName] nvarchar(400) NULL,
    [actBuyKind] varchar(200) NULL,
    PRIMARY KEY ([acmYear], [acmNo], [acpPayYear], [acpPayNo])
)
GO
CREATE TABLE [actPay1] (
    [acmYear] smallint NOT NULL,
    [acmNo] int NOT NULL,
    [acpPayYear] smallint NOT NULL,
    [acpPayNo] smallint NOT NULL,
    [acpPayNo1] smallint NOT NULL,
    [acpPayYear1] smallint NULL,
    [acpPayMonth] smallint NULL,
    [acpPayDay] smallint NULL,
    [acpMarkDate] datetime NULL,
    [acpTeaCode] varchar(200) NULL,
    [acpMarkUnitNo] varchar(200) NULL,
    [acpMarkUnitSubNo] varchar(200) NULL,
    [acpMarkUserNo] nvarchar(400) NULL,
    [acpMoney] money NULL,
    [acpMemo] nvarchar(400) NULL,
    [acpGroupNo] varchar(200) NULL,
    [acpCreateDTime] datetime NULL,
    [acpCreateUser] nvarchar(400) NULL,
    [acpModifyDTime] datetime NULL,
    [acpModifyUser] nvarchar(400) NULL,
    [acpPassFlag] varchar(200) NULL,
    [acpPassDate] datetime NULL,
    [acpPassDTime] datetime NULL,
    [acpPassUser] nvarchar(400) NULL,
    [acpPassMoney] money NULL,
    [acpPassMemo] nvarchar(400) NULL,
    [acpPassBat] smallint NULL,
    [acmDate] datetime NULL,
    [acpUserModifyDTime] datetime NULL,
    [acpReadyFlag] varchar(200) NULL,
    [acpSubMemo] nvarchar(400) NULL,
    [acpUnitPassFlag] varchar(200) NULL,
    [acpUnitPassDTime] datetime NULL,
    [acpUnitPassUser] nvarchar(400) NULL,
    [acpUnitPassMoney] money NULL,
    [acpUnitPassDate] datetime NULL,
    [acpUnitPassMemo] varchar(200) NULL,
    [acpBatchMemo] varchar(200) NULL,
    [acpPayKind] varchar(200) NULL,
    [acpPayCnt] smallint NULL,
    [acpPayName] nvarchar(400) NULL,
    [acpPayNoPrv] smallint NULL,
    [acmNo1] int NULL,
    [acpEtcPayment] varchar(200) NULL,
    [acpEtcPayWordNum] varchar(200) NULL,
    [acpIsAudit] varchar(200) NULL,
    [acpProdVisaKind] varchar(200) NULL,
    PRIMARY KEY ([acmYear], [acmNo], [acpPayYear], [acpPayNo], [acpPayNo1])
)
GO
CREATE TABLE [actPay1Stage] (
    [acmKidNum] varchar(200) NULL,
    [acmProdLevelKind] varchar(200) NULL,
    [acmProdKind] varchar(200) NULL,
    [acmCateGrpFlag] varchar(200) NULL,
    [acmAccPass] varchar(200) NULL,
    [acmDepPass] varchar(200) NULL
)
GO
CREATE TABLE [ActPayAllDetail] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmNoPrv] int NULL,
    [acmWordNum] varchar(200) NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [acpPayYear1] smallint NULL,
    [acvAccKind] varchar(200) NULL,
    [acvAdjustMoney] money NULL,
    [acvBgtDepCode] varchar(200) NULL,
    [acvBgtSourceCode] varchar(200) NULL,
    [acvBizCode] varchar(200) NULL,
    [acvMoney] money NULL,
    [acvMoney_Kind] varchar(200) NULL,
    [acvMoney_ResFlag] varchar(200) NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvPrePayFlag] varchar(200) NULL,
    [acvSubNo] smallint NULL,
    [acvSubNo1] smallint NULL
)
GO
CREATE TABLE [ActPayAssDepData] (
    [acmNo] int NULL,
    [acmYear] smallint NULL,
    [acpAssDepCode] varchar(200) NULL,
    [acpAssMemo] varchar(200) NULL,
    [acpAssModifyDTime] datetime NULL,
    [acpAssModifyUser] varchar(200) NULL,
    [acpAssMoney] money NULL,
    [acpAssUserID] varchar(200) NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL
)
GO
CREATE TABLE [actPayAtt] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmYear] smallint NULL,
    [acpAttContent] nvarchar(max) NULL,
    [acpAttMemo] nvarchar(400) NULL,
    [acpAttOrderNo] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [atdNameHtml] varchar(200) NULL,
    [atdNo] int NULL,
    [atkCode] varchar(200) NULL,
    [atkName] nvarchar(400) NULL,
    [atmCode] varchar(200) NULL,
    [atmName] nvarchar(400) NULL,
    [attNo] smallint NULL
)
GO
CREATE TABLE [actPayAttPaidFrom] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmYear] smallint NULL,
    [acpFullTxt] varchar(200) NULL,
    [acpOption] varchar(200) NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayNoPrv] smallint NULL,
    [acpPayYear] smallint NULL,
    [acpWho] varchar(200) NULL,
    [acpWho2] varchar(200) NULL,
    [acpWho3] varchar(200) NULL
)
GO
CREATE TABLE [actPayDtlProd] (
    [acdMemo] nvarchar(400) NULL,
    [acdMoney] money NULL,
    [acdNo] smallint NULL,
    [acdProdCause] varchar(200) NULL,
    [acdProdCode] varchar(200) NULL,
    [acdProdMoneyFac1] varchar(200) NULL,
    [acdProdMoneyFac2] varchar(200) NULL,
    [acdProdMoneyFac3] varchar(200) NULL,
    [acdProdName] nvarchar(400) NULL,
    [acdProdPrice] money NULL,
    [acdProdPriceFac1] varchar(200) NULL,
    [acdProdPriceFac2] varchar(200) NULL,
    [acdProdPriceFac3] varchar(200) NULL,
    [acdProdQry] varchar(200) NULL,
    [acdProdRule] varchar(200) NULL,
    [acdProdSup] varchar(200) NULL,
    [acdProdUnit] varchar(200) NULL,
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL
)
GO
CREATE TABLE [actPayDtlTrl] (
    [acmYear] smallint NOT NULL,
    [acpTrlNo] int NOT NULL,
    [acmTrlNo] int NOT NULL,
    [acdNo] smallint NOT NULL,
    [acdTrlDate] datetime NULL,
    [acdTrlEDate] datetime NULL,
    [acdTrlAM] varchar(200) NULL,
    [acdTrlPM] varchar(200) NULL,
    [acdTrlSTime] varchar(200) NULL,
    [acdTrlETime] varchar(200) NULL,
    [acdTrlAddrS] nvarchar(400) NULL,
    [acdTrlAddrE] nvarchar(400) NULL,
    [acdTrlOrgName] nvarchar(400) NULL,
    [acmTrlRankCode] varchar(200) NULL,
    [acmTrlArmyRankCode] varchar(200) NULL,
    [acmTrlEmpID] varchar(200) NULL,
    [acmTrlEmpName] nvarchar(400) NULL,
    [acmTrlEmpNo] varchar(200) NULL,
    [acdHolidayFlag] varchar(200) NULL,
    [acdEmpBankAcc] varchar(200) NULL,
    [acmTrlAirFlag] varchar(200) NULL,
    [acpTrlStayFlag] varchar(200) NULL,
    [acmTrlThsrcFlag] varchar(200) NULL,
    [acdTrlAirCrnCode] varchar(200) NULL,
    [acdTrlTAirCrnMoney] money NULL,
    [acdTrlTAir] money NULL,
    [acdTrlTBoatsCrnCode] varchar(200) NULL,
    [acdTrlTBoatsCrnMoney] money NULL,
    [acdTrlTBoats] money NULL,
    [acdTrlTRailCrnCode] varchar(200) NULL,
    [acdTrlTRailCrnMoney] money NULL,
    [acdTrlTRail] money NULL,
    [acdTrlTCarCrnCode] varchar(200) NULL,
    [acdTrlTCarCrnMoney] money NULL,
    [acdTrlTCar] money NULL,
    [acdTrlThsrcCrnCode] varchar(200) NULL,
    [acdTrlThsrcCrnMoney] money NULL,
    [acdTrlThsrc] money NULL,
    [acdTrlTrafficCrnCode] varchar(200) NULL,
    [acdTrlTrafficCrnMoney] money NULL,
    [acdTrlTraffic] money NULL,
    [acdTrlStayCrnCode] varchar(200) NULL,
    [acdTrlStayCrnMoney] money NULL,
    [acdTrlStay] money NULL,
    [acdTrlFMisceCrnCode] varchar(200) NULL,
    [acdTrlFMisceCrnMoney] money NULL,
    [acdTrlFMisce] money NULL,
    [acdTrlAllowanceCrnCode] varchar(200) NULL,
    [acdTrlAllowanceCrnMoney] money NULL,
    [acdTrlAllowance] money NULL,
    [acdTrlLivingCostCrnCode] varchar(200) NULL,
    [acdTrlLivingCostCrnMoney] money NULL,
    [acdTrlLivingCostRate] float NULL,
    [acdTrlLivingCost] money NULL,
    [acdTrlFAgencyCrnCode] varchar(200) NULL,
    [acdTrlFAgencyCrnMoney] money NULL,
    [acdTrlFAgency] money NULL,
    [acdTrlFInsuranceCrnCode] varchar(200) NULL,
    [acdTrlFInsuranceCrnMoney] money NULL,
    [acdTrlFInsurance] money NULL,
    [acdTrlFAssignCrnCode] varchar(200) NULL,
    [acdTrlFAssignCrnMoney] money NULL,
    [acdTrlFAssign] money NULL,
    [acdTrlFEntertainCrnCode] varchar(200) NULL,
    [acdTrlFEntertainCrnMoney] money NULL,
    [acdTrlFEntertain] money NULL,
    [acdTrlFOtherCrnCode] varchar(200) NULL,
    [acdTrlFOtherCrnMoney] money NULL,
    [acdTrlFOther] money NULL,
    [acdTrlFmKind] varchar(200) NULL,
    [acdTrlFmMeal] varchar(200) NULL,
    [acdTrlFmKm] varchar(200) NULL,
    [acdTrlPayCnt] varchar(200) NULL,
    [acdMoney] money NULL,
    [acdPassMoney] money NULL,
    [acdMemo] nvarchar(400) NULL,
    [acdTrlSubMemo] nvarchar(400) NULL,
    [acdTrlCloseFlag] varchar(200) NULL,
    [acmNo] int NULL,
    [acvNo] smallint NULL,
    [acmNo1] smallint NULL,
    [acvNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acvSubNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acvSubNo1] smallint NULL,
    [acmNoPrv] int NULL,
    [acpPayNoPrv] smallint NULL,
    [acdTrlMetro] money NULL,
    PRIMARY KEY ([acmYear], [acpTrlNo], [acmTrlNo], [acdNo])
)
GO
CREATE TABLE [actPayeeDtl] (
    [aceYear] smallint NOT NULL,
    [aceNo] int NOT NULL,
    [acdNo] int NOT NULL,
    [acnDepositor] nvarchar(400) NULL,
    [acnDepositorNo] varchar(200) NULL,
    [acnBankName] nvarchar(400) NULL,
    [acnBankCode] varchar(200) NULL,
    [acnBranchCode] varchar(200) NULL,
    [acnPayName] nvarchar(400) NULL,
    [acnMoney] money NULL,
    [acnTransferMoney] money NULL,
    [acnPayFeeFlag] varchar(200) NULL,
    [acnPayFeeMoney] money NULL,
    [acnPayTaxMoney] money NULL,
    [acnDepositorType] varchar(200) NULL,
    [acnPayCode] varchar(200) NULL,
    [acnPayMethod] varchar(200) NULL,
    [acnPayID] varchar(200) NULL,
    [acnPayKind] varchar(200) NULL,
    [acnInvoiceNo] varchar(200) NULL,
    [acnEMail] varchar(200) NULL,
    [acnAddress] nvarchar(400) NULL,
    [acnAreaCode] varchar(200) NULL,
    [acnTel] varchar(200) NULL,
    [acnDepCode] varchar(200) NULL,
    [acnDepName] nvarchar(400) NULL,
    [acnEmpCode] varchar(200) NULL,
    [acnEmpName] nvarchar(400) NULL,
    [acnMemo] nvarchar(400) NULL,
    [acnDesc] nvarchar(400) NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvPlanCodePN] varchar(200) NULL,
    [acvOutlayCodePN] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acnCateCode] varchar(200) NULL,
    [mmsMailCode] varchar(200) NULL,
    [acnSourKeys] varchar(200) NULL,
    [acnSortNo] smallint NULL,
    [acnRejectFlag] varchar(200) NULL,
    [acnRejectMemo] nvarchar(400) NULL,
    [acnSubKind] varchar(200) NULL,
    [acnInputSourFlag] varchar(200) NULL,
    PRIMARY KEY ([aceYear], [aceNo], [acdNo])
)
GO
CREATE TABLE [actPayeeMain] (
    [aceYear] smallint NOT NULL,
    [aceNo] int NOT NULL,
    [aceWordNum] varchar(200) NULL,
    [aceKind] varchar(200) NULL,
    [aceSDate] datetime NULL,
    [aceEDate] datetime NULL,
    [aceDataCnt] int NULL,
    [aceMoney] money NULL,
    [aceTransferMoney] money NULL,
    [aceMemo] nvarchar(400) NULL,
    [aceDesc] nvarchar(400) NULL,
    [aceDataSourCode] varchar(200) NULL,
    [aceDataSourKind] varchar(200) NULL,
    [aceCreateUser] nvarchar(400) NULL,
    [aceCreateDTime] datetime NULL,
    [aceModifyUser] nvarchar(400) NULL,
    [aceModifyDTime] datetime NULL,
    [aceTransferFlag] varchar(200) NULL,
    [aceTransferDate] datetime NULL,
    [acePassFlag] varchar(200) NULL,
    [acePassDate] datetime NULL,
    [acePassUser] nvarchar(400) NULL,
    [acePassDTime] datetime NULL,
    [acePassMemo] nvarchar(400) NULL,
    PRIMARY KEY ([aceYear], [aceNo])
)
GO
CREATE TABLE [actPayDtlExtra] (
    [acdExtEDate] datetime NULL,
    [acdExtHD1] float NULL,
    [acdExtHD10] float NULL,
    [acdExtHD11] float NULL,
    [acdExtHD12] float NULL,
    [acdExtHD13] float NULL,
    [acdExtHD14] float NULL,
    [acdExtHD15] float NULL,
    [acdExtHD16] float NULL,
    [acdExtHD17] float NULL,
    [acdExtHD18] float NULL,
    [acdExtHD19] float NULL,
    [acdExtHD2] float NULL,
    [acdExtHD20] float NULL,
    [acdExtHD21] float NULL,
    [acdExtHD22] float NULL,
    [acdExtHD23] float NULL,
    [acdExtHD24] float NULL,
    [acdExtHD25] float NULL,
    [acdExtHD26] float NULL,
    [acdExtHD27] float NULL,
    [acdExtHD28] float NULL,
    [acdExtHD29] float NULL,
    [acdExtHD3] float NULL,
    [acdExtHD30] float NULL,
    [acdExtHD31] float NULL,
    [acdExtHD4] float NULL,
    [acdExtHD5] float NULL,
    [acdExtHD6] float NULL,
    [acdExtHD7] float NULL,
    [acdExtHD8] float NULL,
    [acdExtHD9] float NULL,
    [acdExtHour] float NULL,
    [acdExtPKind] varchar(200) NULL,
    [acdExtPrice] money NULL,
    [acdExtSDate] datetime NULL,
    [acdExtUserProNo] varchar(200) NULL,
    [acdExtUserUnitNo] varchar(200) NULL,
    [acdMoney] money NULL,
    [acdNo] smallint NULL,
    [acdPassMoney] money NULL,
    [acmNo] int NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayYear] smallint NULL,
    [actExtUserNo] varchar(200) NULL,
    [acvNo] smallint NULL,
    [acvSubNo] smallint NULL
)
GO
CREATE TABLE [actPayInfor] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmYear] smallint NULL,
    [acpInforData] nvarchar(400) NULL,
    [acpInforFlag] varchar(200) NULL,
    [acpInforNo] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayYear] smallint NULL
)
GO
CREATE TABLE [actPayName] (
    [acmYear] smallint NULL,
    [acmNo] int NULL,
    [acpPayYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acnNameNo] smallint NULL,
    [acnBankName] nvarchar(400) NULL,
    [acnBankNo] varchar(200) NULL,
    [acnDepositor] nvarchar(400) NULL,
    [acnDepositorNo] varchar(200) NULL,
    [acnMoney] money NULL,
    [acnPayMethod] varchar(200) NULL,
    [acnPayName] nvarchar(400) NULL
)
GO
CREATE TABLE [actPayProd] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmProdAssDate] datetime NULL,
    [acmProdAssDTime] datetime NULL,
    [acmProdAssFlag] varchar(200) NULL,
    [acmProdAssUser] nvarchar(400) NULL,
    [acmProdCaseDate] datetime NULL,
    [acmProdCaseDTime] datetime NULL,
    [acmProdCaseEDate] datetime NULL,
    [acmProdCaseFlag] varchar(200) NULL,
    [acmProdCaseKind] varchar(200) NULL,
    [acmProdCaseName] nvarchar(400) NULL,
    [acmProdCaseNum] varchar(200) NULL,
    [acmProdCaseSDate] datetime NULL,
    [acmProdCaseUser] nvarchar(400) NULL,
    [acmProdCaseVDate] datetime NULL,
    [acmProdChkDate] datetime NULL,
    [acmProdChkDTime] datetime NULL,
    [acmProdChkFlag] varchar(200) NULL,
    [acmProdChkUser] nvarchar(400) NULL,
    [acmProdDate] datetime NULL,
    [acmProdFactory] varchar(200) NULL,
    [acmProdFactory1] varchar(200) NULL,
    [acmProdFactory2] varchar(200) NULL,
    [acmProdFactory3] varchar(200) NULL,
    [acmProdMemo] nvarchar(400) NULL,
    [acmProdMethod] varchar(200) NULL,
    [acmProdMoney] money NULL,
    [acmProdMoney1] varchar(200) NULL,
    [acmProdMoney2] varchar(200) NULL,
    [acmProdMoney3] varchar(200) NULL,
    [acmProdQry] varchar(200) NULL,
    [acmProdResult] varchar(200) NULL,
    [acmProdSubMemo] nvarchar(400) NULL,
    [acmRequireDate] datetime NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL
)
GO
CREATE TABLE [actPayStage] (
    [acmKidNum] varchar(200) NULL,
    [acmProdLevelKind] varchar(200) NULL,
    [acmEtcPayment] varchar(200) NULL,
    [acmProdKind] varchar(200) NULL,
    [acmProdVisaKind] varchar(200) NULL,
    [acmCateGrpFlag] varchar(200) NULL,
    [acmAccPass] varchar(200) NULL,
    [acmDepPass] varchar(200) NULL,
    [acmPrePayFlag] varchar(200) NULL,
    [UseID] varchar(200) NULL,
    [UseName] nvarchar(400) NULL
)
GO
CREATE TABLE [actPayTrl] (
    [acmYear] smallint NOT NULL,
    [acpTrlNo] int NOT NULL,
    [acmTrlNo] int NOT NULL,
    [acpTrlMonth] smallint NULL,
    [acpTrlKind] varchar(200) NULL,
    [acpTrlType] varchar(200) NULL,
    [acpTrlMemo] nvarchar(400) NULL,
    [acpTrlMoney] money NULL,
    [acpTrlCreateUser] nvarchar(400) NULL,
    [acpTrlCreateDTime] datetime NULL,
    [acpTrlPassFlag] varchar(200) NULL,
    [acpTrlPassUser] nvarchar(400) NULL,
    [acpTrlPassDate] datetime NULL,
    [acpTrlPassDTime] datetime NULL,
    [acpTrlModifyDTime] datetime NULL,
    [acpTrlModifyUser] nvarchar(400) NULL,
    [acpTrlAddr] nvarchar(400) NULL,
    [acpTrlBillCnt] smallint NULL,
    [acpTrlDateMemo] nvarchar(400) NULL,
    [acpTrlDateCount] smallint NULL,
    [acpTrlOrderNo] varchar(200) NULL,
    [acpTrlStaySDate] datetime NULL,
    [acpTrlStayEDate] datetime NULL,
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNoPrv] smallint NULL,
    [acpTrlStartDate] datetime NULL,
    [acpTrlStartTime] varchar(200) NULL,
    [acpTrlBackDate] datetime NULL,
    [acpTrlBackTime] varchar(200) NULL,
    [acpTrlDepCode] varchar(200) NULL,
    [acpTrlDepName] nvarchar(400) NULL,
    [acpTrlRankCode] varchar(200) NULL,
    [acpTrlRankName] nvarchar(400) NULL,
    [acpTrlRankLevelCode] varchar(200) NULL,
    [acpTrlRankLevelName] nvarchar(400) NULL,
    [acpTrlArmyRankCode] varchar(200) NULL,
    [acpTrlEmpCode] varchar(200) NULL,
    [acpTrlEmpName] nvarchar(400) NULL,
    [acpTrlEmpID] varchar(200) NULL,
    [acpTransportation] nvarchar(400) NULL,
    [acpTrlProxyName] nvarchar(400) NULL,
    [acpTrlProxyExt] varchar(200) NULL,
    [acpTrlSubMemo] nvarchar(400) NULL,
    PRIMARY KEY ([acmYear], [acpTrlNo], [acmTrlNo])
)
GO
CREATE TABLE [actPayTrlExchangeRate] (
    [acdTrlPayCnt] varchar(200) NULL,
    [aceMoney] money NULL,
    [aceNo] int NOT NULL,
    [acmTrlNo] int NOT NULL,
    [acmYear] smallint NOT NULL,
    [acpTrlNo] int NOT NULL,
    [crnCName] nvarchar(400) NULL,
    [crnCode] varchar(200) NULL,
    [crnEName] varchar(200) NULL,
    [crnSign] varchar(200) NULL,
    PRIMARY KEY ([acmYear], [acmTrlNo], [acpTrlNo], [aceNo])
)
GO
CREATE TABLE [actPayVisa] (
    [acmYear] smallint NOT NULL,
    [acmNo] int NOT NULL,
    [acpPayYear] smallint NOT NULL,
    [acpPayNo] smallint NOT NULL,
    [acvNo] smallint NOT NULL,
    [acmNo1] smallint NOT NULL,
    [acvNo1] smallint NOT NULL,
    [acmNo2] smallint NOT NULL,
    [acvNo2] smallint NOT NULL,
    [acvSubNo] smallint NOT NULL,
    [acmNoPrv] int NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvBgtSourceCode] varchar(200) NULL,
    [acvAccKind] varchar(200) NULL,
    [acvBizCode] varchar(200) NULL,
    [acvPrePayFlag] varchar(200) NULL,
    [acvVisaMoney] money NULL,
    [acvMoney] money NULL,
    [acvDateMemo] nvarchar(400) NULL,
    [acvMemo] nvarchar(400) NULL,
    [acvFinalKind] varchar(200) NULL,
    [acvFinalDate] datetime NULL,
    [acvAdjustMoney] money NULL,
    [acvTranID] varchar(200) NULL,
    [acvTranBNo] varchar(200) NULL,
    [acvTranDTime] datetime NULL,
    [acvTranUser] nvarchar(400) NULL,
    [acvExchNo] varchar(200) NULL,
    [acvPassMoney] money NULL,
    [acvPassAdjustMoney] money NULL,
    [inspect] varchar(200) NULL,
    [FK_VisaNo] int NULL,
    [FK_DetailNo] int NULL,
    [acvBgtDepCode] varchar(200) NULL,
    [acvAccPayFlag] varchar(200) NULL,
    [acvAccPayDate] datetime NULL,
    [acvPlanCateCode] varchar(200) NULL,
    [acvCostKind] varchar(200) NULL,
    [acvWTranID] varchar(200) NULL,
    [acvWTranBNo] varchar(200) NULL,
    [acvWTranDTime] datetime NULL,
    [acvWTranUser] nvarchar(400) NULL,
    [acvWExchNo] varchar(200) NULL,
    [acvBgtKindSet] varchar(200) NULL,
    [acvAutoTRFlag] varchar(200) NULL,
    [acvDesc] nvarchar(400) NULL,
    [acvPlanCodePN] varchar(200) NULL,
    [acvOutlayCodePN] varchar(200) NULL,
    [acpPayNoPrv] smallint NULL,
    [acvNextYearFlag] varchar(200) NULL,
    [acvPrePayKind] varchar(200) NULL,
    [acvMixPayGrpNo] smallint NULL,
    [acdHolidayFlag] varchar(200) NULL,
    [acdMemo] nvarchar(400) NULL,
    [acdMoney] money NULL,
    [acdNo] smallint NULL,
    [acdPassMoney] money NULL,
    [acdTrlAddrE] nvarchar(400) NULL,
    [acdTrlAddrS] nvarchar(400) NULL,
    [acdTrlCloseFlag] varchar(200) NULL,
    [acdTrlDate] datetime NULL,
    [acdTrlFAgency] money NULL,
    [acdTrlFAssign] money NULL,
    [acdTrlFEntertain] money NULL,
    [acdTrlFInsurance] money NULL,
    [acdTrlFMisce] money NULL,
    [acdTrlFmKind] varchar(200) NULL,
    [acdTrlFmKm] varchar(200) NULL,
    [acdTrlFmMeal] varchar(200) NULL,
    [acdTrlOrgName] nvarchar(400) NULL,
    [acdTrlPayCnt] varchar(200) NULL,
    [acdTrlStay] money NULL,
    [acdTrlSubMemo] nvarchar(400) NULL,
    [acdTrlTAir] money NULL,
    [acdTrlTBoats] money NULL,
    [acdTrlTCar] money NULL,
    [acdTrlTRail] money NULL,
    [acvBgtKindMoney] money NULL,
    [acvExchMakeDate] datetime NULL,
    [acvExchPassDate] datetime NULL,
    [acvExchPassNo] varchar(200) NULL,
    [acvShouldPayFlag] varchar(200) NULL,
    [acvShareRate] decimal(18,4) NULL,
    PRIMARY KEY ([acmYear], [acmNo], [acpPayYear], [acpPayNo], [acvNo], [acmNo1], [acvNo1], [acmNo2], [acvNo2], [acvSubNo])
)
GO
CREATE TABLE [actPayVisa1] (
    [acmYear] smallint NOT NULL,
    [acmNo] int NOT NULL,
    [acpPayYear] smallint NOT NULL,
    [acpPayNo] smallint NOT NULL,
    [acvNo] smallint NOT NULL,
    [acmNo1] smallint NOT NULL,
    [acvNo1] smallint NOT NULL,
    [acmNo2] smallint NOT NULL,
    [acvNo2] smallint NOT NULL,
    [acvSubNo] smallint NOT NULL,
    [acpPayNo1] smallint NOT NULL,
    [acvSubNo1] smallint NOT NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvBgtSourceCode] varchar(200) NULL,
    [acvAccKind] varchar(200) NULL,
    [acvBizCode] varchar(200) NULL,
    [acvPrePayFlag] varchar(200) NULL,
    [acvVisaMoney] money NULL,
    [acvMoney] money NULL,
    [acvMemo] nvarchar(400) NULL,
    [acvFinalKind] varchar(200) NULL,
    [acvFinalDate] datetime NULL,
    [acvAdjustMoney] money NULL,
    [acvRePayNo] varchar(200) NULL,
    [acvTranID] varchar(200) NULL,
    [acvTranBNo] varchar(200) NULL,
    [acvTranDTime] datetime NULL,
    [acvTranUser] nvarchar(400) NULL,
    [acvExchNo] varchar(200) NULL,
    [acvTranID1] varchar(200) NULL,
    [acvExchNo1] varchar(200) NULL,
    [inspect] varchar(200) NULL,
    [acvPassAdjustMoney] money NULL,
    [acmNoPrv] int NULL,
    [acvPassMoney] money NULL,
    [acpPayNoPrv] smallint NULL,
    [acvMemo1] nvarchar(400) NULL,
    [acvBgtDepCode] varchar(200) NULL,
    [acvCostKind] varchar(200) NULL,
    [acvPlanCateCode] varchar(200) NULL,
    [acvWTranID] varchar(200) NULL,
    [acvWTranBNo] varchar(200) NULL,
    [acvWTranDTime] datetime NULL,
    [acvWTranUser] nvarchar(400) NULL,
    [acvWExchNo] varchar(200) NULL,
    [acvWTranID1] varchar(200) NULL,
    [acvWExchNo1] varchar(200) NULL,
    [acvBgtKindSet] varchar(200) NULL,
    [acvAutoTRFlag] varchar(200) NULL,
    [acvDesc] nvarchar(400) NULL,
    [acvPlanCodePN] varchar(200) NULL,
    [acvOutlayCodePN] varchar(200) NULL,
    [acvPrePayKind] varchar(200) NULL,
    [acvMixPayGrpNo] smallint NULL,
    [acpPayYear1] smallint NULL,
    [acvBgtKindMoney] money NULL,
    [acvDateMemo] nvarchar(400) NULL,
    [acvExchMakeDate] datetime NULL,
    [acvExchMakeDate1] varchar(200) NULL,
    [acvExchPassDate] datetime NULL,
    [acvExchPassDate1] varchar(200) NULL,
    [acvExchPassNo] varchar(200) NULL,
    [acvExchPassNo1] varchar(200) NULL,
    [FK_DetailNo] int NULL,
    PRIMARY KEY ([acmYear], [acmNo], [acpPayYear], [acpPayNo], [acvNo], [acmNo1], [acvNo1], [acmNo2], [acvNo2], [acvSubNo], [acpPayNo1], [acvSubNo1])
)
GO
CREATE TABLE [actPayVisa1GBA] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmNoPrv] int NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [acvAccKind] varchar(200) NULL,
    [acvBgtSourceCode] varchar(200) NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvPrePayFlag] varchar(200) NULL,
    [acvSubNo] smallint NULL,
    [acvSubNo1] smallint NULL
)
GO
CREATE TABLE [actPayVisaGBA] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmNoPrv] int NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayYear] smallint NULL,
    [acvAccKind] varchar(200) NULL,
    [acvBgtSourceCode] varchar(200) NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvPrePayFlag] varchar(200) NULL,
    [acvSubNo] smallint NULL
)
GO
CREATE TABLE [actPlanApproval] (
    [acmYear] smallint NULL,
    [appTrlCity] varchar(200) NULL,
    [appTrlCountry] varchar(200) NULL,
    [appTrlEDate] datetime NULL,
    [appTrlSDate] datetime NULL,
    [appTrlVirement] varchar(200) NULL,
    [codCodeVer] varchar(200) NULL,
    [codTrlKindCode] varchar(200) NULL,
    [plnModifyDate] datetime NULL,
    [plnModifyFlag] varchar(200) NULL,
    [plnModifyPrjNo] int NULL,
    [plnTrlAppCode] varchar(200) NULL,
    [plnTrlAppName] nvarchar(400) NULL,
    [plnTrlPlanCode] varchar(200) NULL,
    [ptdOverdueCause] varchar(200) NULL,
    [ptdTrlAdoptionItem] varchar(200) NULL,
    [ptdTrlCause] varchar(200) NULL,
    [ptdTrlDiscussItem] varchar(200) NULL,
    [ptdTrlMemo] nvarchar(400) NULL,
    [ptdTrlNoAdoptionItem] varchar(200) NULL,
    [ptdTrlRPTDate] datetime NULL,
    [ptdTrlRecomItem] varchar(200) NULL
)
GO
CREATE TABLE [actRejectData] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [actRejectDTime] datetime NULL
)
GO
CREATE TABLE [actStudy] (
    [Applydate] datetime NULL,
    [CaseNo] int NULL,
    [Payway] varchar(200) NULL,
    [acmNo] int NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNoPrv] smallint NULL,
    [acpPayYear] smallint NULL,
    [acpStdNo] int NULL,
    [applyextension] varchar(200) NULL,
    [applyperiod] varchar(200) NULL,
    [applyyear] smallint NULL,
    [empDepCode] varchar(200) NULL,
    [empDepName] nvarchar(400) NULL,
    [empName] nvarchar(400) NULL,
    [fdate] datetime NULL,
    [formtype] varchar(200) NULL,
    [sGrade] varchar(200) NULL,
    [sPersonalNo] int NULL,
    [staymonth] smallint NULL,
    [stayyear] smallint NULL,
    [studygrade] varchar(200) NULL,
    [studymajor] varchar(200) NULL,
    [studyschool] varchar(200) NULL,
    [studyscore] varchar(200) NULL,
    [studytype] varchar(200) NULL,
    [totamount] money NULL
)
GO
CREATE TABLE [actTaxi] (
    [Applydate] datetime NULL,
    [CaseNo] int NULL,
    [Payway] varchar(200) NULL,
    [acmNo] int NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNoPrv] smallint NULL,
    [acpPayYear] smallint NULL,
    [acpTaxiDNo] int NULL,
    [acpTaxiNo] int NULL,
    [amount] money NULL,
    [applyextension] varchar(200) NULL,
    [destinationE] varchar(200) NULL,
    [destinationS] varchar(200) NULL,
    [empDepCode] varchar(200) NULL,
    [empDepName] nvarchar(400) NULL,
    [empName] nvarchar(400) NULL,
    [fdate] datetime NULL,
    [formtype] varchar(200) NULL,
    [nseqno] int NULL,
    [sBranch] varchar(200) NULL,
    [sGrade] varchar(200) NULL,
    [sPersonalNo] int NULL,
    [sReason] varchar(200) NULL,
    [subapplydate] datetime NULL,
    [totamount] money NULL
)
GO
CREATE TABLE [actVisa] (
    [acmYear] smallint NOT NULL,
    [acmNo] int NOT NULL,
    [acvNo] int NOT NULL,
    [acvBgtYear] smallint NULL,
    [acvBgtMonth] smallint NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvBgtSourceCode] varchar(200) NULL,
    [acvAccKind] varchar(200) NULL,
    [acvBizCode] varchar(200) NULL,
    [acvPrePayFlag] varchar(200) NULL,
    [acvMoney] money NULL,
    [acvMemo] nvarchar(400) NULL,
    [acmNoPrv] int NULL,
    [inspect] varchar(200) NULL,
    [acvBgtDepCode] varchar(200) NULL,
    [acvPassAdjustMoney] money NULL,
    [acvNextYearFlag] varchar(200) NULL,
    [acvPassMoney] money NULL,
    [acvBgtKind] varchar(200) NULL,
    [acvBgtKindSet] varchar(200) NULL,
    [acvPlanCateCode] varchar(200) NULL,
    [acvCostKind] varchar(200) NULL,
    [acvDesc] nvarchar(400) NULL,
    [acvPlanCodePN] varchar(200) NULL,
    [acvOutlayCodePN] varchar(200) NULL,
    [acvPrePayKind] varchar(200) NULL,
    [acvPrePayMoney] money NULL,
    [acvGroupPay] varchar(200) NULL,
    [acvBgtSourCnt] smallint NULL,
    PRIMARY KEY ([acmYear], [acmNo], [acvNo])
)
GO
CREATE TABLE [actVisa1] (
    [acmNo] int NOT NULL,
    [acmNo1] smallint NOT NULL,
    [acmNoPrv] int NULL,
    [acmYear] smallint NOT NULL,
    [acvAccKind] varchar(200) NULL,
    [acvAdjustMoney] money NULL,
    [acvBgtDepCode] varchar(200) NULL,
    [acvBgtMonth] smallint NULL,
    [acvBgtSourceCode] varchar(200) NULL,
    [acvBgtYear] smallint NULL,
    [acvBizCode] varchar(200) NULL,
    [acvCostKind] varchar(200) NULL,
    [acvDesc] nvarchar(400) NULL,
    [acvFinalDate] datetime NULL,
    [acvFinalKind] varchar(200) NULL,
    [acvMemo] nvarchar(400) NULL,
    [acvMoney] money NULL,
    [acvNextYearFlag] varchar(200) NULL,
    [acvNo] smallint NOT NULL,
    [acvNo1] smallint NOT NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvOutlayCodePN] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acvPassAdjustMoney] money NULL,
    [acvPassMoney] money NULL,
    [acvPlanCateCode] varchar(200) NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvPlanCodePN] varchar(200) NULL,
    [acvPrePayFlag] varchar(200) NULL,
    [acvPrePayKind] varchar(200) NULL,
    [acvVisaMoney] money NULL,
    [inspect] varchar(200) NULL,
    [acvBgtKind] varchar(200) NULL,
    [acvBgtKindSet] varchar(200) NULL,
    PRIMARY KEY ([acmYear], [acmNo], [acvNo], [acmNo1], [acvNo1])
)
GO
CREATE TABLE [actVisa1More] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNoPrv] int NULL,
    [acmYear] smallint NULL,
    [acvAccKind] varchar(200) NULL,
    [acvAdjustMoney] money NULL,
    [acvBgtDepCode] varchar(200) NULL,
    [acvBgtMonth] smallint NULL,
    [acvBgtSourceCode] varchar(200) NULL,
    [acvBgtYear] smallint NULL,
    [acvBizCode] varchar(200) NULL,
    [acvCostKind] varchar(200) NULL,
    [acvFinalDate] datetime NULL,
    [acvFinalKind] varchar(200) NULL,
    [acvMemo] nvarchar(400) NULL,
    [acvMoney] money NULL,
    [acvNextYearFlag] varchar(200) NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acvPassAdjustMoney] money NULL,
    [acvPassMoney] money NULL,
    [acvPlanCateCode] varchar(200) NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvPrePayFlag] varchar(200) NULL,
    [inspect] varchar(200) NULL
)
GO
CREATE TABLE [actVisa2] (
    [acmNo] int NOT NULL,
    [acmNo1] smallint NOT NULL,
    [acmNo2] smallint NOT NULL,
    [acmNoPrv] int NULL,
    [acmYear] smallint NOT NULL,
    [acvAccKind] varchar(200) NULL,
    [acvAdjustMoney] money NULL,
    [acvBgtDepCode] varchar(200) NULL,
    [acvBgtKindSet] varchar(200) NULL,
    [acvBgtMonth] smallint NULL,
    [acvBgtSourceCode] varchar(200) NULL,
    [acvBgtYear] smallint NULL,
    [acvBizCode] varchar(200) NULL,
    [acvCostKind] varchar(200) NULL,
    [acvDesc] nvarchar(400) NULL,
    [acvFinalDate] datetime NULL,
    [acvFinalKind] varchar(200) NULL,
    [acvMemo] nvarchar(400) NULL,
    [acvMoney] money NULL,
    [acvNextYearFlag] varchar(200) NULL,
    [acvNo] smallint NOT NULL,
    [acvNo1] smallint NOT NULL,
    [acvNo2] smallint NOT NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvOutlayCodePN] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acvPassAdjustMoney] money NULL,
    [acvPassMoney] money NULL,
    [acvPlanCateCode] varchar(200) NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvPlanCodePN] varchar(200) NULL,
    [acvPrePayFlag] varchar(200) NULL,
    [acvPrePayKind] varchar(200) NULL,
    [acvVisaMoney] money NULL,
    [inspect] varchar(200) NULL,
    [acvBgtKind] varchar(200) NULL,
    PRIMARY KEY ([acmYear], [acmNo], [acvNo], [acmNo1], [acvNo1], [acmNo2], [acvNo2])
)
GO
CREATE TABLE [actVisa2More] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmNoPrv] int NULL,
    [acmYear] smallint NULL,
    [acvAdjustMoney] money NULL,
    [acvBgtKindSet] varchar(200) NULL,
    [acvBgtMonth] smallint NULL,
    [acvBgtSourceCode] varchar(200) NULL,
    [acvBgtYear] smallint NULL,
    [acvBizCode] varchar(200) NULL,
    [acvCostKind] varchar(200) NULL,
    [acvFinalDate] datetime NULL,
    [acvFinalKind] varchar(200) NULL,
    [acvMemo] nvarchar(400) NULL,
    [acvMoney] money NULL,
    [acvNextYearFlag] varchar(200) NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acvPassAdjustMoney] money NULL,
    [acvPassMoney] money NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvPrePayFlag] varchar(200) NULL,
    [acvVisaMoney] money NULL,
    [inspect] varchar(200) NULL
)
GO
CREATE TABLE [actVisaMore] (
    [acmNo] int NULL,
    [acmNoPrv] int NULL,
    [acmYear] smallint NULL,
    [acvAccKind] varchar(200) NULL,
    [acvBgtDepCode] varchar(200) NULL,
    [acvBgtKindSet] varchar(200) NULL,
    [acvBgtMonth] smallint NULL,
    [acvBgtSourceCode] varchar(200) NULL,
    [acvBgtYear] smallint NULL,
    [acvBizCode] varchar(200) NULL,
    [acvCostKind] varchar(200) NULL,
    [acvMemo] nvarchar(400) NULL,
    [acvMoney] money NULL,
    [acvNextYearFlag] varchar(200) NULL,
    [acvNo] smallint NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acvPassAdjustMoney] money NULL,
    [acvPassMoney] money NULL,
    [acvPlanCateCode] varchar(200) NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvPrePayFlag] varchar(200) NULL,
    [inspect] varchar(200) NULL
)
GO
CREATE TABLE [agtcglmasteracc] (
    [gb_accountno] varchar(200) NULL,
    [gb_accounttype] varchar(200) NULL,
    [gb_autodetailid] varchar(200) NULL,
    [gb_dcid] varchar(200) NULL,
    [gb_entryno] int NULL
)
GO
CREATE TABLE [agtmvoucher] (
    [ge_fiscalyear] smallint NULL,
    [ge_agenno] varchar(200) NULL,
    [ge_agentype] varchar(200) NULL,
    [ge_accounttype] varchar(200) NULL,
    [ge_voucherno] int NULL,
    [ge_entrydate] varchar(200) NULL,
    [ge_postflag] varchar(200) NULL,
    [ge_cashdate] varchar(200) NULL,
    [ge_autodate] varchar(200) NULL
)
GO
CREATE TABLE [AttDtlData] (
    [atdName] nvarchar(400) NULL,
    [atdNameHtml] varchar(200) NULL,
    [atdNo] int NULL,
    [atdOrderNo] smallint NULL,
    [atmCode] varchar(200) NULL
)
GO
CREATE TABLE [attInheritModule] (
    [atiCode] varchar(200) NULL,
    [atiName] nvarchar(400) NULL
)
GO
CREATE TABLE [attKind] (
    [atkAtiCode] varchar(200) NULL,
    [atkCode] varchar(200) NULL,
    [atkName] nvarchar(400) NULL,
    [atkOrderNo] smallint NULL
)
GO
CREATE TABLE [AttMain] (
    [atkCode] varchar(200) NULL,
    [atmCode] varchar(200) NULL,
    [atmCreateDate] datetime NULL,
    [atmName] nvarchar(400) NULL,
    [atmOrderNo] smallint NULL,
    [atmStopDate] datetime NULL,
    [atmStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [basBankDFDetail] (
    [BankNo] varchar(200) NULL,
    [FieldSize] int NULL,
    [VariableName] varchar(200) NULL
)
GO
CREATE TABLE [basBankDFTop] (
    [BankNo] varchar(200) NULL,
    [UseFlag] varchar(200) NULL
)
GO
CREATE TABLE [basBaseData] (
    [sysDefMonth] smallint NULL,
    [sysDefPath] varchar(200) NULL,
    [sysDefYear] smallint NULL,
    [sysInBank] varchar(200) NULL,
    [sysName] nvarchar(400) NULL,
    [sysOrgAddr] nvarchar(400) NULL,
    [sysOrgID] varchar(200) NULL,
    [sysOrgMaster] nvarchar(400) NULL,
    [sysOrgName] nvarchar(400) NULL,
    [sysOrgNo] varchar(200) NULL,
    [sysOrgTel] varchar(200) NULL,
    [sysTaxBaseMoney] money NULL,
    [sysTaxRate] float NULL,
    [teaCode] varchar(200) NULL
)
GO
CREATE TABLE [basEmployee] (
    [empBirthday] smallint NULL,
    [empEMail] varchar(200) NULL,
    [empID] varchar(200) NULL,
    [empName] nvarchar(400) NULL,
    [empNum] varchar(200) NULL
)
GO
CREATE TABLE [basPayBank] (
    [payCode] varchar(200) NULL,
    [paydBankName] nvarchar(400) NULL,
    [paydBankNo] varchar(200) NULL,
    [paydBankSubNo] varchar(200) NULL,
    [paydDepOfID] varchar(200) NULL,
    [paydDepositor] varchar(200) NULL,
    [paydDepositorNo] varchar(200) NULL
)
GO
CREATE TABLE [basPayName] (
    [PayName] nvarchar(400) NULL,
    [dptCode] varchar(200) NULL,
    [dptWCode] varchar(200) NULL,
    [payAddress] varchar(200) NULL,
    [payAliasNo] nvarchar(200) NULL,
    [payCode] varchar(200) NULL,
    [payCreateDTime] datetime NULL,
    [payCreateUser] nvarchar(400) NULL,
    [payCreateUserNo] varchar(200) NULL,
    [payDelKind] varchar(200) NULL,
    [payEMail] varchar(200) NULL,
    [payEditKind] varchar(200) NULL,
    [payGroup] varchar(200) NULL,
    [payID] varchar(200) NULL,
    [payKind] varchar(200) NULL,
    [payModifyDTime] datetime NULL,
    [payModifyUser] nvarchar(400) NULL,
    [payShareKind] varchar(200) NULL,
    [payTalk1] varchar(200) NULL,
    [payTalk2] varchar(200) NULL,
    [payTel1] varchar(200) NULL,
    [payTel2] varchar(200) NULL,
    [payZipCode] varchar(200) NULL,
    [ranCode] varchar(200) NULL
)
GO
CREATE TABLE [basPhrase] (
    [phaCode] varchar(200) NULL,
    [phaData] nvarchar(400) NULL,
    [phaDelKind] varchar(200) NULL,
    [phaEditKind] varchar(200) NULL,
    [phaShareKind] varchar(200) NULL,
    [teaCode] varchar(200) NULL,
    [usrNo] int NULL
)
GO
CREATE TABLE [bgtBudget] (
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [PassDTime] datetime NULL,
    [PassFlag] varchar(200) NULL,
    [PassUser] nvarchar(400) NULL,
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmNoPrv] int NULL,
    [acmYear] smallint NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [bgsNo] int NULL,
    [bgtAccKind] varchar(200) NULL,
    [bgtBgtSourceCode] varchar(200) NULL,
    [bgtBidFlag] varchar(200) NULL,
    [bgtBizCode] varchar(200) NULL,
    [bgtCutMoney] money NULL,
    [bgtDate] datetime NULL,
    [bgtDepCode] varchar(200) NULL,
    [bgtDptwCode] varchar(200) NULL,
    [bgtFreezeMoney] money NULL,
    [bgtGbaFlag] varchar(200) NULL,
    [bgtIndepFlag] varchar(200) NULL,
    [bgtKind] varchar(200) NULL,
    [bgtKindSet] varchar(200) NULL,
    [bgtMainCode] varchar(200) NULL,
    [bgtMarkUnitNo] varchar(200) NULL,
    [bgtMarkUnitSubNo] int NULL,
    [bgtMarkUserNo] varchar(200) NULL,
    [bgtMemo] nvarchar(400) NULL,
    [bgtMoney] money NULL,
    [bgtNo] int NULL,
    [bgtOutlayCode] varchar(200) NULL,
    [bgtOutlaySubCode] varchar(200) NULL,
    [bgtOutlayYear] smallint NULL,
    [bgtPlanCode] varchar(200) NULL,
    [bgtSavingMoney] money NULL,
    [bgtSubKind] varchar(200) NULL,
    [bgtTeaCode] varchar(200) NULL,
    [bgtValKind] varchar(200) NULL,
    [bgtWorkCode] varchar(200) NULL,
    [bgtWorkUnitNo] varchar(200) NULL,
    [bgtWorkUnitSubNo] int NULL,
    [bgtYear] smallint NULL
)
GO
CREATE TABLE [bgtBudget_bgtYear_bgtNo_Inc] (
    [bgtNo] int NULL,
    [bgtYear] smallint NULL
)
GO
CREATE TABLE [bgtBudgetSet] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmYear] smallint NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [bgmNo] int NULL,
    [bgsBgtSourceCode] varchar(200) NULL,
    [bgsBidFlag] varchar(200) NULL,
    [bgsDate] datetime NULL,
    [bgsEditDtime] datetime NULL,
    [bgsEditName] nvarchar(400) NULL,
    [bgsKind] varchar(200) NULL,
    [bgsMarkUnitNo] varchar(200) NULL,
    [bgsMarkUnitSubNo] int NULL,
    [bgsMarkUserNo] varchar(200) NULL,
    [bgsMemo] nvarchar(400) NULL,
    [bgsNo] int NULL,
    [bgsOutlayYear] smallint NULL,
    [bgsRateFlag] varchar(200) NULL,
    [bgsSubKind] varchar(200) NULL,
    [bgsTeaCode] varchar(200) NULL,
    [bgsTotal] varchar(200) NULL,
    [bgsValKind] varchar(200) NULL,
    [bgsYear] smallint NULL
)
GO
CREATE TABLE [bgtMonth] (
    [bgtNo] int NULL,
    [bgtYear] smallint NULL,
    [bgtmMoney] money NULL,
    [bgtmMonth] smallint NULL
)
GO
CREATE TABLE [bgtTrlBudget] (
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [PassDTime] datetime NULL,
    [PassFlag] varchar(200) NULL,
    [PassUser] nvarchar(400) NULL,
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmYear] smallint NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [bgsNo] int NULL,
    [bgtAccKind] varchar(200) NULL,
    [bgtBizCode] varchar(200) NULL,
    [bgtDate] datetime NULL,
    [bgtDepCode] varchar(200) NULL,
    [bgtFreezeMoney] money NULL,
    [bgtIndepFlag] varchar(200) NULL,
    [bgtInputKind] varchar(200) NULL,
    [bgtKind] varchar(200) NULL,
    [bgtMarkUnitNo] varchar(200) NULL,
    [bgtMarkUserNo] varchar(200) NULL,
    [bgtMemo] nvarchar(400) NULL,
    [bgtMoney] money NULL,
    [bgtNo] int NULL,
    [bgtOutlayYear] smallint NULL,
    [bgtSourceCode] varchar(200) NULL,
    [bgtTrlAppCode] varchar(200) NULL,
    [bgtTrlPlanCode] varchar(200) NULL,
    [bgtWorkUnitNo] varchar(200) NULL,
    [bgtYear] smallint NULL
)
GO
CREATE TABLE [bgtTrlBudgetSet] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmNoPrv] int NULL,
    [acmYear] smallint NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [bgsBgtSourceCode] varchar(200) NULL,
    [bgsCreateDTime] datetime NULL,
    [bgsCreateUser] nvarchar(400) NULL,
    [bgsDate] datetime NULL,
    [bgsKind] varchar(200) NULL,
    [bgsMemo] nvarchar(400) NULL,
    [bgsModifyDTime] datetime NULL,
    [bgsModifyUser] nvarchar(400) NULL,
    [bgsNo] int NULL,
    [bgsOutlayYear] smallint NULL,
    [bgsTotal] varchar(200) NULL,
    [bgsValKind] varchar(200) NULL,
    [bgsYear] smallint NULL
)
GO
CREATE TABLE [briraVia] (
    [briraViaKind] varchar(200) NULL,
    [briraViaName] nvarchar(400) NULL,
    [briraViaNo] int NULL,
    [briraViaRoleNo] varchar(200) NULL,
    [cysalinCityAreaNo] int NULL,
    [cysalinCityID] varchar(200) NULL
)
GO
CREATE TABLE [briraViaRole] (
    [briraViaRoleName] nvarchar(400) NULL,
    [briraViaRoleNo] varchar(200) NULL
)
GO
CREATE TABLE [BWKM] (
    [BWAQN] varchar(200) NULL,
    [BWDPT] varchar(200) NULL,
    [BWEDT] varchar(200) NULL,
    [BWEND] varchar(200) NULL,
    [BWENO] varchar(200) NULL,
    [BWNUM] varchar(200) NULL,
    [BWSDT] varchar(200) NULL
)
GO
-- The pay-detail cache registry, which CreatePayDetailTmpDT (014, 044) makes when it is missing.
CREATE TABLE [Cache_PayDetail] (
    [tmpTableName] varchar(50) NOT NULL,
    [EDate] varchar(50) NULL,
    [SDate] varchar(50) NULL,
    [OtherFieldKind] varchar(1) NULL,
    [acmYear] smallint NULL,
    [UserRes1Flag] varchar(1) NULL,
    [Kind1Res2_3_11Flag] varchar(1) NULL,
    [Kind2Res3_11Flag] varchar(1) NULL,
    [Kind3Res11Flag] varchar(1) NULL,
    [Kind11Res12Flag] varchar(1) NULL,
    [PassMode] varchar(50) NULL,
    [UseDTime] datetime NULL,
    [CreateDTime] datetime NULL DEFAULT (getdate()),
    [ReNewFlag] varchar(1) NULL,
    PRIMARY KEY ([tmpTableName])
)
GO
CREATE TABLE [cashAccNo] (
    [accNo] int NULL
)
GO
CREATE TABLE [cashDtl] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmNoPrv] int NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [acvSubNo] smallint NULL,
    [acvSubNo1] smallint NULL,
    [csmNo] smallint NULL,
    [csmOrderFlag] smallint NULL,
    [csmPayKind] varchar(200) NULL,
    [csmYear] smallint NULL
)
GO
CREATE TABLE [cashDtl1] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmNoPrv] int NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [acvSubNo] smallint NULL,
    [acvSubNo1] smallint NULL,
    [csmNo] smallint NULL,
    [csmOrderFlag] smallint NULL,
    [csmPassFlag] varchar(200) NULL,
    [csmPayKind] varchar(200) NULL,
    [csmRejectCause] nvarchar(400) NULL,
    [csmReturnFlag] varchar(200) NULL,
    [csmUnitPassFlag] varchar(200) NULL,
    [csmUnitRejectCause] nvarchar(400) NULL,
    [csmUnitReturnFlag] varchar(200) NULL,
    [csmYear] smallint NULL
)
GO
CREATE TABLE [cashDtl2] (
    [csmYear] smallint NOT NULL,
    [csmNo] smallint NOT NULL,
    [csdNo] nvarchar(400) NOT NULL,
    [csmOrderFlag] smallint NULL,
    [csmPassFlag] varchar(200) NULL,
    [csmUnitPassFlag] varchar(200) NULL,
    [csmRejectCause] nvarchar(400) NULL,
    [csmUnitRejectCause] nvarchar(400) NULL,
    [csmRejectFlag] varchar(200) NULL,
    [csmUnitRejectFlag] varchar(200) NULL,
    [csmSourKeys] varchar(200) NULL,
    [csdMoney] money NULL,
    PRIMARY KEY ([csmYear], [csmNo], [csdNo])
)
GO
CREATE TABLE [cashIn] (
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [cinDate] datetime NULL,
    [cinMemo] nvarchar(400) NULL,
    [cinMoney] money NULL,
    [cinNo] int NULL,
    [cinYear] smallint NULL,
    [csmNo] smallint NULL,
    [csmYear] smallint NULL
)
GO
CREATE TABLE [cashKindUnit] (
    [csuKind] varchar(200) NULL,
    [csuUnit] varchar(200) NULL,
    [csuUser] nvarchar(400) NULL
)
GO
CREATE TABLE [cashKindUser] (
    [crCode] varchar(200) NULL,
    [csCode] varchar(200) NULL,
    [cskKind] varchar(200) NULL,
    [cskStatus] varchar(200) NULL,
    [cskUnitPassFlag] varchar(200) NULL,
    [cskUser] nvarchar(400) NULL
)
GO
CREATE TABLE [cashKindUserPass] (
    [cupCskUser] nvarchar(400) NULL,
    [cupKind] varchar(200) NULL,
    [cupPassUser] nvarchar(400) NULL
)
GO
CREATE TABLE [cashMain] (
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [csmBatchNo] varchar(200) NULL,
    [csmCnt] smallint NULL,
    [csmEDate] datetime NULL,
    [csmInDate] datetime NULL,
    [csmInFlag] varchar(200) NULL,
    [csmInMoney] money NULL,
    [csmMemo] nvarchar(400) NULL,
    [csmMoney] money NULL,
    [csmNo] smallint NULL,
    [csmPayDate] datetime NULL,
    [csmSDate] datetime NULL,
    [csmYear] smallint NULL
)
GO
CREATE TABLE [cashMain1] (
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [csmBatchNo] varchar(200) NULL,
    [csmCnt] smallint NULL,
    [csmEDate] datetime NULL,
    [csmInDate] datetime NULL,
    [csmInFlag] varchar(200) NULL,
    [csmInMoney] money NULL,
    [csmKind] varchar(200) NULL,
    [csmMemo] nvarchar(400) NULL,
    [csmMoney] money NULL,
    [csmNo] smallint NULL,
    [csmPassDate] datetime NULL,
    [csmPassDTime] datetime NULL,
    [csmPassFlag] varchar(200) NULL,
    [csmPassMemo] nvarchar(400) NULL,
    [csmPassUser] nvarchar(400) NULL,
    [csmPayDate] datetime NULL,
    [csmSDate] datetime NULL,
    [csmUnitPassDate] datetime NULL,
    [csmUnitPassDTime] datetime NULL,
    [csmUnitPassFlag] varchar(200) NULL,
    [csmUnitPassMemo] nvarchar(400) NULL,
    [csmUnitPassUser] nvarchar(400) NULL,
    [csmYear] smallint NULL
)
GO
CREATE TABLE [cashMain2] (
    [csmYear] smallint NOT NULL,
    [csmNo] smallint NOT NULL,
    [csmSDate] datetime NULL,
    [csmEDate] datetime NULL,
    [csmMemo] nvarchar(400) NULL,
    [csmCnt] smallint NULL,
    [csmMoney] money NULL,
    [csmInFlag] varchar(200) NULL,
    [csmInDate] datetime NULL,
    [csmInMoney] money NULL,
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [acvTranID] varchar(200) NULL,
    [acvTranBNo] varchar(200) NULL,
    [acvTranDTime] datetime NULL,
    [acvTranUser] nvarchar(400) NULL,
    [acvExchNo] varchar(200) NULL,
    [acpGroupNo] varchar(200) NULL,
    [csmBatchNo] varchar(200) NULL,
    [csmKind] varchar(200) NULL,
    [csmPassDate] datetime NULL,
    [csmPassDTime] datetime NULL,
    [csmPassFlag] varchar(200) NULL,
    [csmPassMemo] nvarchar(400) NULL,
    [csmPassUser] nvarchar(400) NULL,
    [csmUnitPassDate] datetime NULL,
    [csmUnitPassDTime] datetime NULL,
    [csmUnitPassFlag] varchar(200) NULL,
    [csmUnitPassMemo] nvarchar(400) NULL,
    [csmUnitPassUser] nvarchar(400) NULL,
    PRIMARY KEY ([csmYear], [csmNo])
)
GO
CREATE TABLE [cashOrderNo] (
    [cnOrderBatchNo] varchar(200) NULL,
    [cnOrderNo] int NULL,
    [cnPhase] varchar(200) NULL,
    [cnYear] smallint NULL,
    [csCode] varchar(200) NULL,
    [cskKind] varchar(200) NULL,
    [csmNo] smallint NULL
)
GO
CREATE TABLE [cashPayName] (
    [csmDTime] datetime NULL,
    [csmMainNo] int NULL,
    [csmNo] smallint NULL,
    [csmPayNameDesc] nvarchar(400) NULL,
    [csmUser] nvarchar(400) NULL,
    [csmYear] smallint NULL
)
GO
CREATE TABLE [cashPayName1] (
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [csmAccNo] varchar(200) NULL,
    [csmAmount] money NULL,
    [csmBatchNo] varchar(200) NULL,
    [csmBillAmount] money NULL,
    [csmBillDate] datetime NULL,
    [csmBillFlag] varchar(200) NULL,
    [csmCount] smallint NULL,
    [csmDate] datetime NULL,
    [csmFee] money NULL,
    [csmMainNo] int NULL,
    [csmNo] smallint NULL,
    [csmPayNameDesc] nvarchar(400) NULL,
    [csmPayNameKind] varchar(200) NULL,
    [csmUser] nvarchar(400) NULL,
    [csmYear] smallint NULL
)
GO
CREATE TABLE [cashPayNameList] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [acvSubNo] smallint NULL,
    [acvSubNo1] smallint NULL,
    [csmAccountID] varchar(200) NULL,
    [csmAccountName] nvarchar(400) NULL,
    [csmAccountNo] varchar(200) NULL,
    [csmAmount] money NULL,
    [csmBankName] nvarchar(400) NULL,
    [csmBankNo] varchar(200) NULL,
    [csmBankSubNo] int NULL,
    [csmBillAmount] money NULL,
    [csmDNo] int NULL,
    [csmEMail] varchar(200) NULL,
    [csmEmpNum] varchar(200) NULL,
    [csmFee] varchar(200) NULL,
    [csmMainNo] int NULL,
    [csmNo] smallint NULL,
    [csmPayCnt] smallint NULL,
    [csmPayKind] varchar(200) NULL,
    [csmPayMemo] nvarchar(400) NULL,
    [csmPayName] nvarchar(400) NULL,
    [csmYear] smallint NULL,
    [payCode] varchar(200) NULL
)
GO
CREATE TABLE [cashPayNameList1] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [acvSubNo] smallint NULL,
    [acvSubNo1] smallint NULL,
    [csmAccMainNo] int NULL,
    [csmAccPayeeOrderNo] int NULL,
    [csmAccVouKind] varchar(200) NULL,
    [csmAccYear] smallint NULL,
    [csmAccountID] varchar(200) NULL,
    [csmAccountName] nvarchar(400) NULL,
    [csmAccountNo] varchar(200) NULL,
    [csmAmount] money NULL,
    [csmBankName] nvarchar(400) NULL,
    [csmBankNo] varchar(200) NULL,
    [csmBankSubNo] int NULL,
    [csmBillAmount] money NULL,
    [csmCheckNo] int NULL,
    [csmDNo] int NULL,
    [csmEMail] varchar(200) NULL,
    [csmEMailSendDate] datetime NULL,
    [csmEmpNum] varchar(200) NULL,
    [csmFee] varchar(200) NULL,
    [csmMainNo] int NULL,
    [csmNo] smallint NULL,
    [csmPayCnt] smallint NULL,
    [csmPayKind] varchar(200) NULL,
    [csmPayMemo] nvarchar(400) NULL,
    [csmPayName] nvarchar(400) NULL,
    [csmPaySubMemo] nvarchar(400) NULL,
    [csmYear] smallint NULL,
    [payCode] varchar(200) NULL
)
GO
CREATE TABLE [cashRePay] (
    [crpDate] datetime NULL,
    [crpExpectReturnDate] datetime NULL,
    [crpMemo] nvarchar(400) NULL,
    [crpMoney] money NULL,
    [crpNo] smallint NULL,
    [crpRpDate] datetime NULL,
    [crpRpMemo] nvarchar(400) NULL,
    [crpRpMoney] money NULL,
    [crpUserNo] varchar(200) NULL,
    [crpYear] smallint NULL
)
GO
CREATE TABLE [cashRePayDtl] (
    [crdMemo] nvarchar(400) NULL,
    [crdMoney] money NULL,
    [crpNo] smallint NULL,
    [crpYear] smallint NULL
)
GO
CREATE TABLE [cashRoster] (
    [crCode] varchar(200) NULL,
    [crName] nvarchar(400) NULL
)
GO
CREATE TABLE [cashRosterList] (
    [crCode] varchar(200) NULL,
    [crlDeptCode] varchar(200) NULL,
    [crlInFlag] varchar(200) NULL,
    [crlUserName] nvarchar(400) NULL
)
GO
CREATE TABLE [cashSort] (
    [csCode] varchar(200) NULL,
    [csName] nvarchar(400) NULL,
    [csNote] varchar(200) NULL
)
GO
CREATE TABLE [cashSortUser] (
    [csCode] varchar(200) NULL,
    [csuKind] varchar(200) NULL,
    [csuPassUser] nvarchar(400) NULL
)
GO
CREATE TABLE [chkActBgtCode] (
    [acmProdKind] varchar(200) NULL,
    [acmProdLevelKind] varchar(200) NULL,
    [acmProdVisaKind] varchar(200) NULL,
    [chkAccKind] varchar(200) NULL,
    [chkActStage] varchar(200) NULL,
    [chkAimKind] varchar(200) NULL,
    [chkAutoSaveFlag] varchar(200) NULL,
    [chkBgtDepCode] varchar(200) NULL,
    [chkBgtSourCode] varchar(200) NULL,
    [chkBgtUnitNo] varchar(200) NULL,
    [chkBizCode] varchar(200) NULL,
    [chkDataKind] varchar(200) NULL,
    [chkDateKind] varchar(200) NULL,
    [chkEmpNo] varchar(200) NULL,
    [chkGroupNo] varchar(200) NULL,
    [chkMoney] money NULL,
    [chkMoneyKind] varchar(200) NULL,
    [chkMsgType] varchar(200) NULL,
    [chkNo] int NOT NULL,
    [chkOulCode] varchar(200) NULL,
    [chkOulCodePN] varchar(200) NULL,
    [chkOulYear] smallint NULL,
    [chkPercent] decimal(18,4) NULL,
    [chkPlanCode] varchar(200) NULL,
    [chkPlanCodePN] varchar(200) NULL,
    [chkSaveFlag] varchar(200) NULL,
    [chkSourKind] varchar(200) NULL,
    [chkTeaCode] varchar(200) NULL,
    [chkWorkUnitNo] varchar(200) NULL,
    [chkWorkUserName] nvarchar(400) NULL,
    [chsNo] int NOT NULL,
    [codCodeVer] varchar(200) NOT NULL,
    PRIMARY KEY ([codCodeVer], [chsNo], [chkNo])
)
GO
CREATE TABLE [cmtMain] (
    [acmYear] smallint NULL,
    [cmmNo] int NULL,
    [cmmYear] smallint NULL
)
GO
CREATE TABLE [cmtTreaty] (
    [cmmNo] int NULL,
    [cmmYear] smallint NULL
)
GO
CREATE TABLE [codAccKindName] (
    [accKind] varchar(200) NULL,
    [accKindName] nvarchar(400) NULL,
    [ackCreateDate] datetime NULL,
    [ackStopDate] datetime NULL,
    [ackStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codActKidOutlayCode] (
    [SubKid] varchar(200) NULL,
    [acmKidNum] varchar(200) NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvOutlayName] nvarchar(400) NULL,
    [acvOutlayYear] smallint NULL
)
GO
CREATE TABLE [codActPayeeKind] (
    [pekCode] varchar(200) NOT NULL,
    [pekName] nvarchar(400) NULL,
    [pekLevel] smallint NULL,
    [pekAliasNo] varchar(200) NULL,
    [pekAliasName] nvarchar(400) NULL,
    [pekStopFlag] varchar(200) NULL,
    [pekStopDate] datetime NULL,
    [pekCreateUser] nvarchar(400) NULL,
    [pekCreateDTime] datetime NULL,
    [pekModifyUser] nvarchar(400) NULL,
    [pekModifyDTime] datetime NULL,
    PRIMARY KEY ([pekCode])
)
GO
CREATE TABLE [codBaseItems] (
    [baiCode] varchar(200) NULL,
    [baiCreateDate] datetime NULL,
    [baiName] nvarchar(400) NULL,
    [baiStopDate] datetime NULL,
    [baiStopFlag] varchar(200) NULL,
    [bakCode] varchar(200) NULL
)
GO
CREATE TABLE [codBgtGroup] (
    [codCodeVer] varchar(200) NULL,
    [grpAliasName] nvarchar(400) NULL,
    [grpAliasNo] int NULL,
    [grpCode] varchar(200) NULL,
    [grpCreateDate] datetime NULL,
    [grpName] nvarchar(400) NULL,
    [grpStopDate] datetime NULL,
    [grpStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codBgtOrigin] (
    [codCodeVer] varchar(200) NULL,
    [orgAliasName] nvarchar(400) NULL,
    [orgAliasNo] int NULL,
    [orgCode] varchar(200) NULL,
    [orgCreateDate] datetime NULL,
    [orgName] nvarchar(400) NULL,
    [orgStopDate] datetime NULL,
    [orgStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codBgtPlanCode] (
    [codCodeVer] varchar(200) NULL,
    [plnAccKind] varchar(200) NULL,
    [plnAliasName] nvarchar(400) NULL,
    [plnAliasNo] int NULL,
    [plnAliasNo1] int NULL,
    [plnCheckNo] int NULL,
    [plnCodeFinal] varchar(200) NULL,
    [plnCodeKind] varchar(200) NULL,
    [plnCodeSide] varchar(200) NULL,
    [plnCodeType] varchar(200) NULL,
    [plnCreateDate] datetime NULL,
    [plnLevel] smallint NULL,
    [plnLevelEnd] varchar(200) NULL,
    [plnPlanCode] varchar(200) NULL,
    [plnPlanName] nvarchar(400) NULL,
    [plnStopDate] datetime NULL,
    [plnStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codBizName] (
    [BizCode] varchar(200) NULL,
    [bizAliasName] nvarchar(400) NULL,
    [bizAliasNo] int NULL,
    [bizCreateDate] datetime NULL,
    [bizName] nvarchar(400) NULL,
    [bizStopDate] datetime NULL,
    [bizStopFlag] varchar(200) NULL,
    [codCodeVer] varchar(200) NULL
)
GO
CREATE TABLE [codCostKind] (
    [cskAliasName] nvarchar(400) NULL,
    [cskAliasNo] int NULL,
    [cskCode] varchar(200) NULL,
    [cskCreateDate] datetime NULL,
    [cskName] nvarchar(400) NULL,
    [cskStopDate] datetime NULL,
    [cskStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codCtrlDepBiz] (
    [codCodeVer] varchar(200) NULL,
    [dpzBizCode] varchar(200) NULL,
    [dpzCreateDate] datetime NULL,
    [dpzDepCode] varchar(200) NULL,
    [dpzStopDate] datetime NULL,
    [dpzStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codDepartName] (
    [ageAgentNo] int NULL,
    [depCtrlAllFlag] varchar(200) NULL,
    [dptAliasName] nvarchar(400) NULL,
    [dptAliasNo] varchar(200) NULL,
    [dptBgtFlag] varchar(200) NULL,
    [dptCode] varchar(200) NULL,
    [dptCreateDate] datetime NULL,
    [dptLevel] smallint NULL,
    [dptName] nvarchar(400) NULL,
    [dptStopDate] datetime NULL,
    [dptStopFlag] varchar(200) NULL,
    [dptTeamFlag] varchar(200) NULL,
    [dptWorkFlag] varchar(200) NULL,
    [dptYear] smallint NULL,
    [teaCode] varchar(200) NULL
)
GO
CREATE TABLE [codDepBiz] (
    [codCodeVer] varchar(200) NULL,
    [dpzBizCode] varchar(200) NULL,
    [dpzCreateDate] datetime NULL,
    [dpzDepCode] varchar(200) NULL,
    [dpzStopDate] datetime NULL,
    [dpzStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codDepWorkName] (
    [ageAgentNo] int NULL,
    [dptCode] varchar(200) NULL,
    [dptwAliasName] nvarchar(400) NULL,
    [dptwAliasNo] int NULL,
    [dptwCode] varchar(200) NULL,
    [dptwCreateDate] datetime NULL,
    [dptwName] nvarchar(400) NULL,
    [dptwStopDate] datetime NULL,
    [dptwStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codExchangeDepCode] (
    [actDepCode] varchar(200) NULL,
    [excDepCode] varchar(200) NULL,
    [excDepName] nvarchar(400) NULL
)
GO
CREATE TABLE [codLocalAuditName] (
    [laCode] varchar(200) NOT NULL,
    [laCreateDate] datetime NULL,
    [laDesc] nvarchar(400) NULL,
    [laMemo] nvarchar(400) NULL,
    [laName] nvarchar(400) NULL,
    [laSoptDate] datetime NULL,
    [laStopFlag] varchar(200) NULL,
    PRIMARY KEY ([laCode])
)
GO
CREATE TABLE [codMapUnit] (
    [cmuMapOutlayCode] varchar(200) NULL,
    [cmuMapOutlayYear] smallint NULL,
    [cmuMapPlanCode] varchar(200) NULL,
    [cmuMapWorkUnitNo] varchar(200) NULL,
    [cmuOutlayCode] varchar(200) NULL,
    [cmuOutlayYear] smallint NULL,
    [cmuPlanCode] varchar(200) NULL,
    [cmuWorkUnitNo] varchar(200) NULL,
    [cmuYear] smallint NULL
)
GO
CREATE TABLE [codOutlayCode] (
    [codCodeVer] varchar(200) NULL,
    [joulStopDate] datetime NULL,
    [oulAbateKind] varchar(200) NULL,
    [oulAccKind] varchar(200) NULL,
    [oulAliasName] nvarchar(400) NULL,
    [oulAliasNo] int NULL,
    [oulCategory] varchar(200) NULL,
    [oulCheckNo] int NULL,
    [oulChildCnt] smallint NULL,
    [oulCodeFinal] varchar(200) NULL,
    [oulCodeKind] varchar(200) NULL,
    [oulCreateDate] datetime NULL,
    [oulLevel] smallint NULL,
    [oulLevelEnd] varchar(200) NULL,
    [oulMapMainCode] varchar(200) NULL,
    [oulMapPlanCode] varchar(200) NULL,
    [oulMapWorkCode] varchar(200) NULL,
    [oulOutlayCode] varchar(200) NULL,
    [oulOutlayName] nvarchar(400) NULL,
    [oulStopDate] datetime NULL,
    [oulStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codOutlayCodePN] (
    [codCodeVer] varchar(200) NULL,
    [oulAbateKind] varchar(200) NULL,
    [oulAccKind] varchar(200) NULL,
    [oulAliasName] nvarchar(400) NULL,
    [oulAliasNo] int NULL,
    [oulCategory] varchar(200) NULL,
    [oulCheckNo] int NULL,
    [oulChildCnt] smallint NULL,
    [oulCodeFinal] varchar(200) NULL,
    [oulCodeKind] varchar(200) NULL,
    [oulCreateDate] datetime NULL,
    [oulLevel] smallint NULL,
    [oulLevelEnd] varchar(200) NULL,
    [oulMapMainCode] varchar(200) NULL,
    [oulMapPlanCode] varchar(200) NULL,
    [oulMapWorkCode] varchar(200) NULL,
    [oulOutlayCode] varchar(200) NULL,
    [oulOutlayName] nvarchar(400) NULL,
    [oulStopDate] datetime NULL,
    [oulStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codPayFactory] (
    [cpfCode] varchar(200) NULL,
    [cpfDesc] nvarchar(400) NULL,
    [cpfMemo] nvarchar(400) NULL,
    [cpfName] nvarchar(400) NULL,
    [cpfNo] int NULL,
    [cpfStopFlag] varchar(200) NULL,
    [sysCreateDTime] datetime NULL,
    [sysCreateUser] nvarchar(400) NULL,
    [sysModifyDTime] datetime NULL,
    [sysModifyUser] nvarchar(400) NULL
)
GO
CREATE TABLE [codPaymentMethod] (
    [pmmCode] varchar(200) NULL,
    [pmmCreateDate] datetime NULL,
    [pmmName] nvarchar(400) NULL,
    [pmmStopDate] datetime NULL,
    [pmmStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codPlanBiz] (
    [pbBizCode] varchar(200) NULL,
    [pbOutlayYear] smallint NULL,
    [pbPlanCode] varchar(200) NULL
)
GO
CREATE TABLE [codPlanCategory] (
    [plnCateCode] varchar(200) NULL,
    [plnCateName] nvarchar(400) NULL
)
GO
CREATE TABLE [codPlanCode] (
    [codCodeVer] varchar(200) NULL,
    [plnAbateKind] varchar(200) NULL,
    [plnAbatedKind] varchar(200) NULL,
    [plnAccKind] varchar(200) NULL,
    [plnAliasName] nvarchar(400) NULL,
    [plnAliasNo] varchar(200) NULL,
    [plnAliasNo1] varchar(200) NULL,
    [plnAliasNo2] varchar(200) NULL,
    [plnAliasNo3] varchar(200) NULL,
    [plnCategory] varchar(200) NULL,
    [plnCheckNo] int NULL,
    [plnChildCnt] smallint NULL,
    [plnCodeFinal] varchar(200) NULL,
    [plnCodeKind] varchar(200) NULL,
    [plnCodeSide] varchar(200) NULL,
    [plnCodeType] varchar(200) NULL,
    [plnCreateDate] datetime NULL,
    [plnCreateDpt] varchar(200) NULL,
    [plnExpeMemo] nvarchar(400) NULL,
    [plnLevel] smallint NULL,
    [plnLevelEnd] varchar(200) NULL,
    [plnPlanCode] varchar(200) NULL,
    [plnPlanMemo] nvarchar(400) NULL,
    [plnPlanName] nvarchar(400) NULL,
    [plnStopDate] datetime NULL,
    [plnStopFlag] varchar(200) NULL,
    [plnWorker] varchar(200) NULL
)
GO
CREATE TABLE [codPlanCodeDtl] (
    [BisCateCode] varchar(200) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [PlnPrjWorkMoney] money NULL,
    [codCodeVer] varchar(200) NULL,
    [orgCode] varchar(200) NULL,
    [plnDepart] varchar(200) NULL,
    [plnEntrustKind] varchar(200) NULL,
    [plnLevel] smallint NULL,
    [plnPlanCode] varchar(200) NULL,
    [plnPlanName] nvarchar(400) NULL,
    [plnPrjAuditFlag] varchar(200) NULL,
    [plnPrjBgtSource] varchar(200) NULL,
    [plnPrjBudget] money NULL,
    [plnPrjCategory] varchar(200) NULL,
    [plnPrjDMCode] varchar(200) NULL,
    [plnPrjDMName] nvarchar(400) NULL,
    [plnPrjDealFlag] varchar(200) NULL,
    [plnPrjEDate] datetime NULL,
    [plnPrjEName] nvarchar(400) NULL,
    [plnPrjIncomeMemo] nvarchar(400) NULL,
    [plnPrjIsTimeCard] varchar(200) NULL,
    [plnPrjKind] varchar(200) NULL,
    [plnPrjMemo] nvarchar(400) NULL,
    [plnPrjNo] int NULL,
    [plnPrjOrgName] nvarchar(400) NULL,
    [plnPrjOrgNo] int NULL,
    [plnPrjOutlay] varchar(200) NULL,
    [plnPrjOwnMoney] money NULL,
    [plnPrjPMCode] varchar(200) NULL,
    [plnPrjPMName] nvarchar(400) NULL,
    [plnPrjPPCode] varchar(200) NULL,
    [plnPrjPPName] nvarchar(400) NULL,
    [plnPrjPRName] nvarchar(400) NULL,
    [plnPrjPrice] money NULL,
    [plnPrjProperty] varchar(200) NULL,
    [plnPrjProperty2] varchar(200) NULL,
    [plnPrjSDate] datetime NULL,
    [plnPrjSignDate] datetime NULL,
    [plnPrjSubNo1] int NULL,
    [plnPrjSubNo2] int NULL,
    [plnPrjSubNo3] varchar(200) NULL,
    [plnPrjSubPlanCode] varchar(200) NULL,
    [plnPrjSubPlanName] nvarchar(400) NULL,
    [plnPrjTaxFlag] varchar(200) NULL,
    [plnPrjWorkHour] varchar(200) NULL,
    [plnPrjWorkPlanCode] varchar(200) NULL,
    [plnPrjWorkPlanName] nvarchar(400) NULL,
    [plnPrjYear] smallint NULL,
    [plnProdNum] varchar(200) NULL,
    [plnSPlanName] nvarchar(400) NULL,
    [smplNo] int NULL,
    [teaCode] varchar(200) NULL
)
GO
CREATE TABLE [codPlanCodePN] (
    [codCodeVer] varchar(200) NULL,
    [plnAbateKind] varchar(200) NULL,
    [plnAbatedKind] varchar(200) NULL,
    [plnAccKind] varchar(200) NULL,
    [plnAliasName] nvarchar(400) NULL,
    [plnAliasNo] int NULL,
    [plnAliasNo1] int NULL,
    [plnAliasNo2] int NULL,
    [plnAliasNo3] varchar(200) NULL,
    [plnCategory] varchar(200) NULL,
    [plnCheckNo] int NULL,
    [plnChildCnt] smallint NULL,
    [plnCodeFinal] varchar(200) NULL,
    [plnCodeKind] varchar(200) NULL,
    [plnCodeSide] varchar(200) NULL,
    [plnCodeType] varchar(200) NULL,
    [plnCreateDate] datetime NULL,
    [plnCreateDpt] varchar(200) NULL,
    [plnExpeMemo] nvarchar(400) NULL,
    [plnLevel] smallint NULL,
    [plnLevelEnd] varchar(200) NULL,
    [plnPlanCode] varchar(200) NULL,
    [plnPlanMemo] nvarchar(400) NULL,
    [plnPlanName] nvarchar(400) NULL,
    [plnStopDate] datetime NULL,
    [plnStopFlag] varchar(200) NULL,
    [plnWorker] varchar(200) NULL
)
GO
CREATE TABLE [codPlanDep] (
    [pdpOutlayYear] smallint NULL,
    [pdpPlanCode] varchar(200) NULL,
    [pdpTeaCode] varchar(200) NULL
)
GO
CREATE TABLE [codProdCause] (
    [prcCode] varchar(200) NULL,
    [prcCreateDate] datetime NULL,
    [prcName] nvarchar(400) NULL,
    [prcStopDate] datetime NULL,
    [prcStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codProdMethod] (
    [pcmCode] varchar(200) NULL,
    [pcmCreateDate] datetime NULL,
    [pcmName] nvarchar(400) NULL,
    [pcmStopDate] datetime NULL,
    [pcmStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [CodRankLevelName] (
    [ralAliasName] nvarchar(400) NULL,
    [ralAliasNo] varchar(200) NULL,
    [ralCode] varchar(200) NULL,
    [ralCreateDate] datetime NULL,
    [ralLevel] smallint NULL,
    [ralName] nvarchar(400) NULL,
    [ralOrderNo] smallint NULL,
    [ralStopDate] datetime NULL,
    [ralStopFlag] varchar(200) NULL,
    PRIMARY KEY ([ralCode])
)
GO
CREATE TABLE [codRankName] (
    [ranAliasName] nvarchar(400) NULL,
    [ranAliasNo] int NULL,
    [ranCode] varchar(200) NULL,
    [ranCreateDate] datetime NULL,
    [ranLevel] smallint NULL,
    [ranName] nvarchar(400) NULL,
    [ranStopDate] datetime NULL,
    [ranStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codReportMemo] (
    [RptYear] smallint NULL,
    [RptCode] varchar(200) NULL,
    [rptMemoNo] int NULL,
    [RptMemo] nvarchar(max) NULL
)
GO
CREATE TABLE [codSubsidyCatName] (
    [SubCatCode] varchar(200) NULL,
    [SubCatLevel] smallint NULL,
    [SubCatName] nvarchar(400) NULL,
    [SubStopFlag] varchar(200) NULL,
    [codCodeVer] varchar(200) NULL
)
GO
CREATE TABLE [codSubsidyOutlay] (
    [OutlayCode] varchar(200) NULL,
    [SubCatCode] varchar(200) NULL,
    [codCodeVer] varchar(200) NULL
)
GO
CREATE TABLE [codSumCode] (
    [codCodeVer] varchar(200) NULL,
    [cscCreateDate] datetime NULL,
    [cscGroupCode] varchar(200) NULL,
    [cscOutlayCode] varchar(200) NULL,
    [cscPlanCode] varchar(200) NULL,
    [cscPlanSubCode] varchar(200) NULL,
    [cscStopDate] datetime NULL,
    [cscStopFlag] varchar(200) NULL,
    [cscValOutlayCode] varchar(200) NULL,
    [cscValPlanCode] varchar(200) NULL,
    [cscValPlanSubCode] varchar(200) NULL,
    [cscValRangeKind] varchar(200) NULL,
    [cscValSideKind] varchar(200) NULL,
    [cscValSign] varchar(200) NULL,
    [cscValWorkCode] varchar(200) NULL,
    [cscWorkCode] varchar(200) NULL
)
GO
CREATE TABLE [codTeamBiz] (
    [codCodeVer] varchar(200) NULL,
    [dpzBizCode] varchar(200) NULL,
    [dpzCreateDate] datetime NULL,
    [dpzDepCode] varchar(200) NULL,
    [dpzStopDate] datetime NULL,
    [dpzStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codTeamName] (
    [teaAliasName] nvarchar(400) NULL,
    [teaAliasNo] int NULL,
    [teaAllFlag] varchar(200) NULL,
    [teaCode] varchar(200) NULL,
    [teaCreateDate] datetime NULL,
    [teaDptCode] varchar(200) NULL,
    [teaKind] varchar(200) NULL,
    [teaLevel] smallint NULL,
    [teaName] nvarchar(400) NULL,
    [teaStopDate] datetime NULL,
    [teaStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [codTrlKind] (
    [codTrlKindCode] varchar(200) NULL,
    [codTrlKindName] nvarchar(400) NULL
)
GO
CREATE TABLE [codTrlMember] (
    [acmYear] smallint NULL,
    [codTrlUser] varchar(200) NULL,
    [ctmDelegateFlag] varchar(200) NULL,
    [ctmPayUnitNo] varchar(200) NULL,
    [ctmPayUserName] nvarchar(400) NULL,
    [ctmUnitName] nvarchar(400) NULL,
    [ctmUserName] nvarchar(400) NULL,
    [ctmUserTitle] nvarchar(400) NULL,
    [plnTrlAppCode] varchar(200) NULL
)
GO
CREATE TABLE [codTrlPlanCode] (
    [codCodeVer] varchar(200) NULL,
    [codPrjNo] int NULL,
    [codTrlKindCode] varchar(200) NULL,
    [plnAliasNo] int NULL,
    [plnLevel] smallint NULL,
    [plnLevelEnd] varchar(200) NULL,
    [plnModifyDate] datetime NULL,
    [plnModifyPrjNo] int NULL,
    [plnPlanCode] varchar(200) NULL,
    [plnTrlKind] varchar(200) NULL,
    [plnTrlPlanCode] varchar(200) NULL,
    [plnTrlPlanName] nvarchar(400) NULL
)
GO
CREATE TABLE [codVisaKind] (
    [vskCate] varchar(200) NULL,
    [vskCode] varchar(200) NULL,
    [vskCreateDate] datetime NULL,
    [vskName] nvarchar(400) NULL,
    [vskStopDate] datetime NULL,
    [vskStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [Commoncode] (
    [code] varchar(200) NULL,
    [codekind] varchar(200) NULL,
    [codekindname] nvarchar(400) NULL,
    [codename] nvarchar(400) NULL,
    [pid] varchar(200) NULL,
    [xorder] varchar(200) NULL
)
GO
CREATE TABLE [cysalinApply] (
    [briraViaName] nvarchar(400) NULL,
    [briraViaNo] int NULL,
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinApplyWordNum] varchar(200) NULL,
    [cysalinBgtYear] smallint NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinMarkDate] datetime NULL,
    [cysalinMarkUnitNo] varchar(200) NULL,
    [cysalinMarkUserNo] varchar(200) NULL,
    [cysalinMemo] nvarchar(400) NULL,
    [cysalinOutlayCode] varchar(200) NULL,
    [cysalinPlanCode] varchar(200) NULL,
    [cysalinTrustSubsidyName] nvarchar(400) NULL,
    [cysalinWorkUnitNo] varchar(200) NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinApplyDtl] (
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinBgtYear] smallint NULL,
    [cysalinOutlayYear] smallint NULL,
    [cysalinPlanCode] varchar(200) NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinCity] (
    [cysalinCityID] varchar(200) NULL,
    [cysalinCityName] nvarchar(400) NULL
)
GO
CREATE TABLE [cysalinCityArea] (
    [cysalinCityAreaName] nvarchar(400) NULL,
    [cysalinCityAreaNo] int NULL,
    [cysalinCityID] varchar(200) NULL
)
GO
CREATE TABLE [cysalinDecide] (
    [cysalinApplyNo] int NULL,
    [cysalinDecideDate] datetime NULL,
    [cysalinDecideNo] int NULL,
    [cysalinMemo] nvarchar(400) NULL,
    [cysalinPassDTime] datetime NULL,
    [cysalinPassFlag] varchar(200) NULL,
    [cysalinWorkUnitNo] varchar(200) NULL,
    [cysalinWorkUserNo] varchar(200) NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinDecideDtl] (
    [briraViaName] nvarchar(400) NULL,
    [briraViaNo] int NULL,
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinBgtDepCode] varchar(200) NULL,
    [cysalinBgtYear] smallint NULL,
    [cysalinCaseKind] varchar(200) NULL,
    [cysalinContractDTime] datetime NULL,
    [cysalinContractMoney] money NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinHostName] nvarchar(400) NULL,
    [cysalinMemo] nvarchar(400) NULL,
    [cysalinMoney] money NULL,
    [cysalinMoneyTotal] varchar(200) NULL,
    [cysalinOutlayCode] varchar(200) NULL,
    [cysalinOutlayYear] smallint NULL,
    [cysalinPlanCode] varchar(200) NULL,
    [cysalinYear] smallint NULL,
    [inspect] varchar(200) NULL
)
GO
CREATE TABLE [cysalinEstimate] (
    [FK_DetailNo] int NULL,
    [FK_VisaNo] int NULL,
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinCreateDTime] datetime NULL,
    [cysalinCreateUser] nvarchar(400) NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinEstimateDate] datetime NULL,
    [cysalinEstimateMoney] money NULL,
    [cysalinEstimateNo] int NULL,
    [cysalinEstimateType] varchar(200) NULL,
    [cysalinExchNo] int NULL,
    [cysalinExchPassDate] datetime NULL,
    [cysalinModifyDTime] datetime NULL,
    [cysalinModifyUser] nvarchar(400) NULL,
    [cysalinPassDTime] datetime NULL,
    [cysalinPassFlag] varchar(200) NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinEstiOverAgainst] (
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinEstiOverAgainstDate] datetime NULL,
    [cysalinEstiOverAgainstMoney] money NULL,
    [cysalinEstimateNo] int NULL,
    [cysalinExchPassDate] datetime NULL,
    [cysalinPassFlag] varchar(200) NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinFeePlanCode] (
    [PK_AllSubject] varchar(200) NULL,
    [codCodeVer] varchar(200) NULL,
    [plnPlanCode] varchar(200) NULL
)
GO
CREATE TABLE [cysalinInspect] (
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinAuditFlag] varchar(200) NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinMemo] (
    [cysalinAliasNo] varchar(200) NULL,
    [cysalinMemoName] nvarchar(400) NULL,
    [cysalinMemoNo] int NULL,
    [cysalinType] varchar(200) NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinPay] (
    [FK_VisaNo] int NULL,
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinMarkDate] datetime NULL,
    [cysalinPassDTime] datetime NULL,
    [cysalinPassFlag] varchar(200) NULL,
    [cysalinPayNo] int NULL,
    [cysalinPayYear] smallint NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinPayDtl] (
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinCash] money NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinEstimateMoney] money NULL,
    [cysalinExchNo] int NULL,
    [cysalinExchPassDate] datetime NULL,
    [cysalinExchPassDate1] datetime NULL,
    [cysalinMoney] money NULL,
    [cysalinPayNo] int NULL,
    [cysalinPayYear] smallint NULL,
    [cysalinPreMoney] money NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinPrePay] (
    [FK_VisaNo] int NULL,
    [cysalinApplyNo] int NULL,
    [cysalinDecideNo] int NULL,
    [cysalinMarkDate] datetime NULL,
    [cysalinPassFlag] varchar(200) NULL,
    [cysalinPrePayNo] int NULL,
    [cysalinPrePayYear] smallint NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinPrePayDtl] (
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinExchNo] int NULL,
    [cysalinExchPassDate] datetime NULL,
    [cysalinMoney] money NULL,
    [cysalinPrePayNo] int NULL,
    [cysalinPrePayYear] smallint NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinReceipt] (
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinExchPassDate] datetime NULL,
    [cysalinPayNo] int NULL,
    [cysalinPayYear] smallint NULL,
    [cysalinPrePayNo] int NULL,
    [cysalinPrePayYear] smallint NULL,
    [cysalinReceiveDate] datetime NULL,
    [cysalinReceiveMoney] money NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinRptInputDataDtl] (
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinShareOrgName] nvarchar(400) NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinRptInputDataM] (
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinOtherNumTot] varchar(200) NULL,
    [cysalinSelfNum] varchar(200) NULL,
    [cysalinYear] smallint NULL
)
GO
CREATE TABLE [cysalinTransfer] (
    [cysalinNewApplyNo] int NULL,
    [cysalinNewApplySeq] smallint NULL,
    [cysalinNewApplyWordNum] varchar(200) NULL,
    [cysalinNewDecideNo] int NULL,
    [cysalinNewDecideSeq] smallint NULL,
    [cysalinNewYear] smallint NULL,
    [cysalinOldApplyNo] int NULL,
    [cysalinOldApplySeq] smallint NULL,
    [cysalinOldApplyWordNum] varchar(200) NULL,
    [cysalinOldDecideNo] int NULL,
    [cysalinOldDecideSeq] smallint NULL,
    [cysalinOldYear] smallint NULL
)
GO
CREATE TABLE [Ecbudget] (
    [ageAgentNo] int NULL,
    [ebgAgentKind] varchar(200) NULL,
    [ebgBgtKeepNo] int NULL,
    [ebgBgtKind] int NULL,
    [ebgBgtNo] int NULL,
    [ebgBgtVer] int NULL,
    [ebgBgtYear] smallint NULL,
    [ebgChkDate] datetime NULL,
    [ebgChkFlag] varchar(200) NULL,
    [ebgChkUser] nvarchar(400) NULL,
    [ebgPassDate] datetime NULL,
    [ebgPassFlag] varchar(200) NULL,
    [ebgPassUser] nvarchar(400) NULL
)
GO
CREATE TABLE [ebsAgent] (
    [ageAccAdmName] nvarchar(400) NULL,
    [ageAccDBIP] varchar(200) NULL,
    [ageAccDBName] varchar(200) NULL,
    [ageAccDBPass] varchar(200) NULL,
    [ageAccDBUserID] varchar(200) NULL,
    [ageAgentAddr] nvarchar(400) NULL,
    [ageAgentAdm] nvarchar(400) NULL,
    [ageAgentName] nvarchar(400) NULL,
    [ageAgentNo] int NULL,
    [ageAgentOrderNo] int NULL,
    [ageAgentTel] varchar(200) NULL,
    [ageAgentType] varchar(200) NULL,
    [ageCityName] nvarchar(400) NULL,
    [ageCreateDate] datetime NULL,
    [ageMarkName] nvarchar(400) NULL,
    [ageStopDate] datetime NULL,
    [ageStopFlag] varchar(200) NULL,
    [ageSysKind] varchar(200) NULL,
    [ageSysName] nvarchar(400) NULL,
    [ageUserEmail] varchar(200) NULL,
    [ageUserName] nvarchar(400) NULL,
    [ageUserTel] varchar(200) NULL
)
GO
CREATE TABLE [ebsDataSour] (
    [dtsCreateDate] datetime NULL,
    [dtsDataAloneFlag] varchar(200) NULL,
    [dtsDataApDTime] datetime NULL,
    [dtsDataApName] varchar(200) NULL,
    [dtsDataApVer] varchar(200) NULL,
    [dtsDataDesc] nvarchar(400) NULL,
    [dtsDataDir] varchar(200) NULL,
    [dtsDataName] nvarchar(400) NULL,
    [dtsDataParam] varchar(200) NULL,
    [dtsDataSourNo] varchar(200) NULL,
    [dtsStopDate] datetime NULL,
    [dtsStopFlag] varchar(200) NULL
)
GO
CREATE TABLE [estAccCode] (
    [accAccKind] varchar(200) NULL,
    [accAliasName] nvarchar(400) NULL,
    [accAliasNo] int NULL,
    [accCheckNo] int NULL,
    [accCodeKind] varchar(200) NULL,
    [accCodeType] varchar(200) NULL,
    [accCodeVer] varchar(200) NULL,
    [accCreateDate] datetime NULL,
    [accMainCode] varchar(200) NULL,
    [accMapMainCode] varchar(200) NULL,
    [accMapPlanCode] varchar(200) NULL,
    [accMapWorkCode] varchar(200) NULL,
    [accOutlayCode] varchar(200) NULL,
    [accPlanCode] varchar(200) NULL,
    [accStopDate] datetime NULL,
    [accStopFlag] varchar(200) NULL,
    [accTeaCode] varchar(200) NULL,
    [accWorkCode] varchar(200) NULL,
    [ageAgentNo] int NULL,
    [polTeamKind] varchar(200) NULL
)
GO
CREATE TABLE [estBgtMenu] (
    [ageAgentNo] int NULL,
    [pmuDataSourNo] varchar(200) NULL,
    [pmuPageCnt] int NULL,
    [pmuPageKind] varchar(200) NULL,
    [pmuPageLevel] smallint NULL,
    [pmuPageName] nvarchar(400) NULL,
    [pmuPageNo] varchar(200) NULL,
    [pmuPageOrdNo] int NULL,
    [pmuPageStart] int NULL,
    [pmuPageYear] smallint NULL
)
GO
CREATE TABLE [ficEntrustData] (
    [prjYear] smallint NOT NULL,
    [prjCaseNo] int NOT NULL,
    [prjCaseNum] varchar(200) NULL,
    [PayName] nvarchar(400) NULL,
    [acmMemo] nvarchar(400) NULL,
    [V2Money] money NULL,
    [ContractDate] datetime NULL,
    [ContractBDate] datetime NULL,
    [ContractEDate] datetime NULL,
    [PlanName] varchar(200) NULL,
    [AcpPayMoney] money NULL,
    [VisaMoney] money NULL,
    [ReserveMoney] money NULL,
    [TotalMoney] money NULL,
    [gov_y] varchar(200) NULL,
    [gov_n] varchar(200) NULL,
    [auth_a] varchar(200) NULL,
    [auth_s] varchar(200) NULL,
    [auth_o] varchar(200) NULL,
    [report_y] varchar(200) NULL,
    [report_n] varchar(200) NULL,
    [judge_y] varchar(200) NULL,
    [judge_n] varchar(200) NULL,
    [proc_s] varchar(200) NULL,
    [proc_p] varchar(200) NULL,
    [proc_o] varchar(200) NULL,
    [check_y] varchar(200) NULL,
    [check_n] varchar(200) NULL,
    [memo1] varchar(200) NULL,
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [PassFlag] varchar(200) NULL,
    [PassDate] datetime NULL,
    [PassDTime] datetime NULL,
    [PassUser] nvarchar(400) NULL,
    [attachFilesCode] varchar(200) NULL,
    [AutoSaveFlag] varchar(200) NULL,
    [NoV2MoneyFlag] varchar(200) NULL,
    [NoContractDateFlag] varchar(200) NULL,
    [NoContractBDateFlag] varchar(200) NULL,
    [NoContractEDateFlag] varchar(200) NULL,
    PRIMARY KEY ([prjYear], [prjCaseNo])
)
GO
CREATE TABLE [ficEntrustDataFinal] (
    [prjYear] smallint NOT NULL,
    [prjCaseNo] int NOT NULL,
    [prjCaseNum] varchar(200) NULL,
    [PayName] nvarchar(400) NULL,
    [acmMemo] nvarchar(400) NULL,
    [V2Money] money NULL,
    [ContractDate] datetime NULL,
    [ContractBDate] datetime NULL,
    [ContractEDate] datetime NULL,
    [ContractEDateMemo] nvarchar(400) NULL,
    [PlanName] varchar(200) NULL,
    [AcpPayMoney] money NULL,
    [AcpTempPayMoney] money NULL,
    [VisaMoney] money NULL,
    [ReserveMoney] money NULL,
    [TotalMoney] money NULL,
    [gov_y] varchar(200) NULL,
    [gov_n] varchar(200) NULL,
    [auth_a] varchar(200) NULL,
    [auth_s] varchar(200) NULL,
    [auth_o] varchar(200) NULL,
    [report_y] varchar(200) NULL,
    [report_n] varchar(200) NULL,
    [judge_y] varchar(200) NULL,
    [judge_n] varchar(200) NULL,
    [proc_s] varchar(200) NULL,
    [proc_p] varchar(200) NULL,
    [proc_o] varchar(200) NULL,
    [check_y] varchar(200) NULL,
    [check_n] varchar(200) NULL,
    [memo1] varchar(200) NULL,
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [PassFlag] varchar(200) NULL,
    [PassDate] datetime NULL,
    [PassDTime] datetime NULL,
    [PassUser] nvarchar(400) NULL,
    [attachFilesCode] varchar(200) NULL,
    [AutoSaveFlag] varchar(200) NULL,
    [NoV2MoneyFlag] varchar(200) NULL,
    [NoContractDateFlag] varchar(200) NULL,
    [NoContractBDateFlag] varchar(200) NULL,
    [NoContractEDateFlag] varchar(200) NULL,
    [attachMemo] varchar(200) NULL,
    [acmWordNum] varchar(200) NULL,
    [acmWorkUnitNo] varchar(200) NULL,
    [acmWorkUserNo] nvarchar(400) NULL,
    [WorkDepName] nvarchar(400) NULL,
    [acvOutlayYear] smallint NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvPlanCode] varchar(200) NULL,
    [actKeys] varchar(200) NULL,
    [acmBgtYear] smallint NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acpPayNo] smallint NULL,
    [acmNo] smallint NULL,
    [acvAdjustMoney] money NULL,
    [acmProdCaseVDate] datetime NULL,
    [acmProdCaseEDate] datetime NULL,
    [VisaMoneyLeft] money NULL,
    [acmWordNumFull] varchar(200) NULL,
    [acpMarkDate] datetime NULL,
    PRIMARY KEY ([prjYear], [prjCaseNo])
)
GO
CREATE TABLE [ficEntrustMemo] (
    [memoYear] smallint NOT NULL,
    [memoNo] int NOT NULL,
    [Memo] varchar(200) NULL,
    [memoAliasNo] smallint NULL,
    [memoShareFlag] varchar(200) NULL,
    [memoDelFlag] varchar(200) NULL,
    [memoEditFlag] varchar(200) NULL,
    [memoShowFlag] varchar(200) NULL,
    PRIMARY KEY ([memoYear], [memoNo])
)
GO
CREATE TABLE [ficSubsidyData] (
    [prjYear] smallint NOT NULL,
    [prjCaseNo] int NOT NULL,
    [prjCaseNum] varchar(200) NULL,
    [OulName] varchar(200) NULL,
    [acmMemo] varchar(200) NULL,
    [PlanName] varchar(200) NULL,
    [subsidy_y] varchar(200) NULL,
    [subsidy_n] varchar(200) NULL,
    [PayMoney] money NULL,
    [KeepMoney] money NULL,
    [TotalMoney] money NULL,
    [finish_y] varchar(200) NULL,
    [finish_n] varchar(200) NULL,
    [bgt_y] varchar(200) NULL,
    [bgt_n] varchar(200) NULL,
    [unfinishmemo] varchar(200) NULL,
    [ReturnMoney] money NULL,
    [markdate] datetime NULL,
    [check_y] varchar(200) NULL,
    [check_n] varchar(200) NULL,
    [memo1] varchar(200) NULL,
    [subsidykind] varchar(200) NULL,
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [PassFlag] varchar(200) NULL,
    [PassDate] datetime NULL,
    [PassDTime] datetime NULL,
    [PassUser] nvarchar(400) NULL,
    [attachFilesCode] varchar(200) NULL,
    [AutoSaveFlag] varchar(200) NULL,
    PRIMARY KEY ([prjYear], [prjCaseNo])
)
GO
CREATE TABLE [ficSubsidyDataFinal] (
    [prjYear] smallint NOT NULL,
    [prjCaseNo] int NOT NULL,
    [prjCaseNum] varchar(200) NULL,
    [OulName] varchar(200) NULL,
    [acmMemo] nvarchar(400) NULL,
    [PlanName] varchar(200) NULL,
    [subsidy_y] varchar(200) NULL,
    [subsidy_n] varchar(200) NULL,
    [PayMoney] money NULL,
    [KeepMoney] money NULL,
    [AcpRealPayMoney] money NULL,
    [AcpTempPayMoney] money NULL,
    [ReturnMoney] money NULL,
    [TotalMoney] money NULL,
    [finish_y] varchar(200) NULL,
    [finish_n] varchar(200) NULL,
    [bgt_y] varchar(200) NULL,
    [bgt_n] varchar(200) NULL,
    [unfinishmemo] varchar(200) NULL,
    [markdate] datetime NULL,
    [check_y] varchar(200) NULL,
    [check_n] varchar(200) NULL,
    [memo1] varchar(200) NULL,
    [subsidykind] varchar(200) NULL,
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [PassFlag] varchar(200) NULL,
    [PassDate] datetime NULL,
    [PassDTime] datetime NULL,
    [attachFilesCode] varchar(200) NULL,
    [AutoSaveFlag] varchar(200) NULL,
    [PassUser] nvarchar(400) NULL,
    [attachMemo] varchar(200) NULL,
    [acmWordNum] varchar(200) NULL,
    [acmWorkUnitNo] varchar(200) NULL,
    [acmWorkUserNo] nvarchar(400) NULL,
    [WorkDepName] nvarchar(400) NULL,
    [acvOutlayYear] smallint NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvPlanCode] varchar(200) NULL,
    [actKeys] varchar(200) NULL,
    [acmWordNumFull] varchar(200) NULL,
    [PayName] nvarchar(400) NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acpPayNo] smallint NULL,
    [acmNo] int NULL,
    [acpPayNo1] smallint NULL,
    [acvAdjustMoney] money NULL,
    [ReturnDate] datetime NULL,
    [SubCatName] nvarchar(400) NULL,
    [acmSubsidyCode] varchar(200) NULL,
    PRIMARY KEY ([prjYear], [prjCaseNo])
)
GO
CREATE TABLE [ficSubsidyMemo] (
    [memoYear] smallint NOT NULL,
    [memoNo] int NOT NULL,
    [Memo] varchar(200) NULL,
    [memoAliasNo] smallint NULL,
    [memoShareFlag] varchar(200) NULL,
    [memoDelFlag] varchar(200) NULL,
    [memoEditFlag] varchar(200) NULL,
    [memoShowFlag] varchar(200) NULL,
    PRIMARY KEY ([memoYear], [memoNo])
)
GO
CREATE TABLE [fileDetail] (
    [fimPK] varchar(200) NULL,
    [fidName] nvarchar(400) NULL,
    [fidExtension] varchar(200) NULL,
    [fidCreateDTime] datetime NULL,
    [fidDNo] varchar(200) NULL,
    [fidLength] int NULL
)
GO
CREATE TABLE [GBA2_ActTran] (
    [trnAccountType] varchar(200) NULL,
    [trnBgtKind] varchar(200) NULL,
    [trnBgtKindSet] varchar(200) NULL,
    [trnDcId] varchar(200) NULL,
    [trnEntryNo] int NULL,
    [trnExchKind] varchar(200) NULL,
    [trnNegative] varchar(200) NULL,
    [trnPlanCode] varchar(200) NULL,
    [trnProdVisaKind] varchar(200) NULL,
    [trnTranKind] varchar(200) NULL,
    [trnYear] smallint NULL
)
GO
CREATE TABLE [GBA2_agtcglmasteracc] (
    [gb_accountno] varchar(200) NULL,
    [gb_accounttype] varchar(200) NULL,
    [gb_dcid] varchar(200) NULL,
    [gb_entryno] int NULL
)
GO
CREATE TABLE [GBA2_OutlayCodeMapping] (
    [acvAccKindCode] varchar(200) NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [gbaOutlayCode] varchar(200) NULL
)
GO
CREATE TABLE [GBA2_tagtmbudgetdetail] (
    [GBAFlag] int NULL,
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmWordNum] varchar(200) NULL,
    [acmWorkUnitNo] varchar(200) NULL,
    [acmWorkUserNo] nvarchar(400) NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [actGroupNo] varchar(200) NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [acvSubNo] smallint NULL,
    [acvSubNo1] smallint NULL,
    [ge_amount] money NULL,
    [ge_entrydate] varchar(200) NULL,
    [ge_entryno] int NULL,
    [ge_receptcnt] int NULL,
    [ge_summarization] nvarchar(400) NULL,
    [gf_accountno] varchar(200) NULL,
    [gf_accounttype] varchar(200) NULL,
    [gf_agenno] varchar(200) NULL,
    [gf_agentype] varchar(200) NULL,
    [gf_amount] money NULL,
    [gf_budgetno] varchar(200) NULL,
    [gf_budgetsource] varchar(200) NULL,
    [gf_budgetyear] smallint NULL,
    [gf_customername] nvarchar(400) NULL,
    [gf_customeruniversalno] varchar(200) NULL,
    [gf_dcid] varchar(200) NULL,
    [gf_expanlno] varchar(200) NULL,
    [gf_fiscalyear] smallint NULL,
    [gf_importrecno] int NULL,
    [gf_objectno] varchar(200) NULL,
    [gf_ordinaryid] varchar(200) NULL,
    [gf_processdate] varchar(200) NULL,
    [gf_processno] varchar(200) NULL,
    [gf_seqno] int NULL,
    [gf_subprojectno] varchar(200) NULL,
    [gf_summarization] nvarchar(400) NULL,
    [gf_upddatetime] datetime NULL,
    [gf_upduserno] varchar(200) NULL,
    [gh_deducamt] money NULL,
    [gh_deducseqno] int NULL,
    [gh_deducvoucherno] varchar(200) NULL,
    [gh_deducyear] smallint NULL,
    [gk_Memo] nvarchar(400) NULL,
    [trnExchKind] varchar(200) NULL,
    [trnTranKind] varchar(200) NULL
)
GO
CREATE TABLE [GBA_ActTran] (
    [accounttype] varchar(200) NULL,
    [actGroupNo] int NULL,
    [entryno] int NULL,
    [fiscalyear] smallint NULL,
    [trnAccountType] varchar(200) NULL,
    [trnBgtKind] varchar(200) NULL,
    [trnDcId] varchar(200) NULL,
    [trnEntryNo] int NULL,
    [trnExchKind] varchar(200) NULL,
    [trnPlanCode] varchar(200) NULL,
    [trnProdVisaKind] varchar(200) NULL,
    [trnTranKind] varchar(200) NULL,
    [trnYear] smallint NULL
)
GO
CREATE TABLE [GBA_tagtmbudgetdetail] (
    [GBAFlag] int NULL,
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmWordNum] varchar(200) NULL,
    [acmWorkUnitNo] varchar(200) NULL,
    [acmWorkUserNo] nvarchar(400) NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [actGroupNo] varchar(200) NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [acvSubNo] smallint NULL,
    [acvSubNo1] smallint NULL,
    [ge_amount] money NULL,
    [ge_entrydate] varchar(200) NULL,
    [ge_entryno] int NULL,
    [ge_receptcnt] int NULL,
    [ge_summarization] nvarchar(400) NULL,
    [gf_accountno] varchar(200) NULL,
    [gf_accounttype] varchar(200) NULL,
    [gf_agenno] varchar(200) NULL,
    [gf_agentype] varchar(200) NULL,
    [gf_amount] money NULL,
    [gf_budgetno] varchar(200) NULL,
    [gf_budgetsource] varchar(200) NULL,
    [gf_budgetyear] smallint NULL,
    [gf_customername] nvarchar(400) NULL,
    [gf_customeruniversalno] varchar(200) NULL,
    [gf_dcid] varchar(200) NULL,
    [gf_expanlno] varchar(200) NULL,
    [gf_fiscalyear] smallint NULL,
    [gf_importrecno] int NULL,
    [gf_objectno] varchar(200) NULL,
    [gf_ordinaryid] varchar(200) NULL,
    [gf_processdate] varchar(200) NULL,
    [gf_processno] varchar(200) NULL,
    [gf_subprojectno] varchar(200) NULL,
    [gf_summarization] nvarchar(400) NULL,
    [gf_upddatetime] datetime NULL,
    [gf_upduserno] varchar(200) NULL,
    [gh_deducamt] money NULL,
    [gh_deducvoucherno] varchar(200) NULL,
    [gh_deducyear] smallint NULL,
    [trnExchKind] varchar(200) NULL,
    [trnTranKind] varchar(200) NULL
)
GO
CREATE TABLE [logWhoRec] (
    [LogDate] datetime NULL,
    [LogIP] varchar(200) NULL,
    [LogLevel] smallint NULL,
    [LogLink] varchar(200) NULL,
    [LogMemo] nvarchar(400) NULL,
    [LogMod] varchar(200) NULL,
    [LogPage] varchar(200) NULL,
    [LogSys] varchar(200) NULL,
    [LogUser] nvarchar(400) NULL,
    [LogWork] varchar(200) NULL,
    [LogWorkUser] nvarchar(400) NULL,
    [LogNo] int IDENTITY(1,1) NOT NULL,
    PRIMARY KEY ([LogNo])
)
GO
CREATE TABLE [lorveRel] (
    [cysalinContent] nvarchar(400) NULL,
    [cysalinFieldName] nvarchar(400) NULL,
    [cysalinKeys] varchar(200) NULL,
    [cysalinRptType] int NULL
)
GO
CREATE TABLE [mmsDraftsBox] (
    [mailAddrReply] varchar(200) NULL,
    [mailAppointmentDTime] datetime NULL,
    [mailAttachmentCode] varchar(200) NULL,
    [mailBCC] varchar(200) NULL,
    [mailCC] varchar(200) NULL,
    [mailContent] nvarchar(400) NULL,
    [mailContentEncoding] varchar(200) NULL,
    [mailContentFormat] varchar(200) NULL,
    [mailCreateDTime] datetime NULL,
    [mailCreateUser] nvarchar(400) NULL,
    [mailDataSourCode] varchar(200) NULL,
    [mailDeliveryNotification] varchar(200) NULL,
    [mailFrom] varchar(200) NULL,
    [mailGroupCode] varchar(200) NULL,
    [mailModifyDTime] datetime NULL,
    [mailModifyUser] nvarchar(400) NULL,
    [mailPriority] varchar(200) NULL,
    [mailReadNotification] varchar(200) NULL,
    [mailSentDTime] datetime NULL,
    [mailSentIP] varchar(200) NULL,
    [mailSentUser] nvarchar(400) NULL,
    [mailSubject] nvarchar(400) NULL,
    [mailSubjectEncoding] varchar(200) NULL,
    [mailTo] varchar(200) NULL,
    [draftsNo] int IDENTITY(1,1) NOT NULL,
    PRIMARY KEY ([draftsNo])
)
GO
CREATE TABLE [MmsDraftsBoxAttachment] (
    [attContent] varbinary(max) NULL,
    [attContentType] varchar(200) NULL,
    [attDesc] nvarchar(400) NULL,
    [attExtension] varchar(200) NULL,
    [attFileName] nvarchar(400) NULL,
    [attLength] int NULL,
    [attMemo] nvarchar(400) NULL,
    [attNo] smallint NULL,
    [draftsNo] int NULL
)
GO
CREATE TABLE [mmsMsgTemplate] (
    [mmtAliasName] nvarchar(400) NULL,
    [mmtCateCode] varchar(200) NULL,
    [mmtContent] varchar(200) NULL,
    [mmtCreateDTime] datetime NULL,
    [mmtCreateUser] nvarchar(400) NULL,
    [mmtMode] nvarchar(400) NULL,
    [mmtModifyDTime] datetime NULL,
    [mmtModifyUser] nvarchar(400) NULL,
    [mmtNo] int NOT NULL,
    [mmtSubject] nvarchar(400) NULL,
    PRIMARY KEY ([mmtNo])
)
GO
CREATE TABLE [mmsOutBox] (
    [mailYear] smallint NOT NULL,
    [mailNo] int NOT NULL,
    [mailFrom] varchar(200) NULL,
    [mailTo] varchar(200) NULL,
    [mailCC] varchar(200) NULL,
    [mailBCC] varchar(200) NULL,
    [mailSubject] nvarchar(400) NULL,
    [mailContent] nvarchar(400) NULL,
    [mailAddrReply] varchar(200) NULL,
    [mailContentFormat] varchar(200) NULL,
    [mailContentEncoding] varchar(200) NULL,
    [mailSubjectEncoding] varchar(200) NULL,
    [mailReadNotification] varchar(200) NULL,
    [mailAttachmentCode] varchar(200) NULL,
    [mailPriority] varchar(200) NULL,
    [mailDeliveryNotification] varchar(200) NULL,
    [mailGroupCode] varchar(200) NULL,
    [mailDataSourCode] varchar(200) NULL,
    [mailSentIP] varchar(200) NULL,
    [mailSentUser] nvarchar(400) NULL,
    [mailSentDTime] datetime NULL,
    [mailCreateUser] nvarchar(400) NULL,
    [mailCreateDTime] datetime NULL,
    [mailModifyUser] nvarchar(400) NULL,
    [mailModifyDTime] datetime NULL,
    [mailAppointmentDTime] datetime NULL,
    PRIMARY KEY ([mailYear], [mailNo])
)
GO
CREATE TABLE [mmsOutBoxAttachment] (
    [mailYear] smallint NOT NULL,
    [mailNo] int NOT NULL,
    [attNo] smallint NOT NULL,
    [attFileName] nvarchar(400) NULL,
    [attExtension] varchar(200) NULL,
    [attContent] varbinary(max) NULL,
    [attContentType] varchar(200) NULL,
    [attLength] int NULL,
    [attMemo] nvarchar(400) NULL,
    [attDesc] nvarchar(400) NULL,
    PRIMARY KEY ([mailYear], [mailNo], [attNo])
)
GO
CREATE TABLE [mmsSentBox] (
    [mailSentNo] int IDENTITY(1,1) NOT NULL,
    [mailYear] smallint NULL,
    [mailNo] int NULL,
    [mailFrom] varchar(200) NULL,
    [mailTo] varchar(200) NULL,
    [mailCC] varchar(200) NULL,
    [mailBCC] varchar(200) NULL,
    [mailSubject] nvarchar(400) NULL,
    [mailContent] nvarchar(400) NULL,
    [mailAddrReply] varchar(200) NULL,
    [mailContentFormat] varchar(200) NULL,
    [mailContentEncoding] varchar(200) NULL,
    [mailSubjectEncoding] varchar(200) NULL,
    [mailReadNotification] varchar(200) NULL,
    [mailAttachmentCode] varchar(200) NULL,
    [mailPriority] varchar(200) NULL,
    [mailDeliveryNotification] varchar(200) NULL,
    [mailGroupCode] varchar(200) NULL,
    [mailDataSourCode] varchar(200) NULL,
    [mailSentIP] varchar(200) NULL,
    [mailSentUser] nvarchar(400) NULL,
    [mailSentDTime] datetime NULL,
    [mailCreateUser] nvarchar(400) NULL,
    [mailCreateDTime] datetime NULL,
    [mailModifyUser] nvarchar(400) NULL,
    [mailModifyDTime] datetime NULL,
    [mailAppointmentDTime] datetime NULL,
    PRIMARY KEY ([mailSentNo])
)
GO
CREATE TABLE [mmsSentBoxAttachment] (
    [mailSentNo] int NOT NULL,
    [attNo] smallint NOT NULL,
    [mailYear] smallint NULL,
    [mailNo] int NULL,
    [attFileName] nvarchar(400) NULL,
    [attExtension] varchar(200) NULL,
    [attContent] varbinary(max) NULL,
    [attContentType] varchar(200) NULL,
    [attLength] int NULL,
    [attMemo] nvarchar(400) NULL,
    [attDesc] nvarchar(400) NULL,
    PRIMARY KEY ([mailSentNo], [attNo])
)
GO
CREATE TABLE [mmsTrashBox] (
    [trashNo] int IDENTITY(1,1) NOT NULL,
    [mailYear] smallint NULL,
    [mailNo] int NULL,
    [mailFrom] varchar(200) NULL,
    [mailTo] varchar(200) NULL,
    [mailCC] varchar(200) NULL,
    [mailBCC] varchar(200) NULL,
    [mailSubject] nvarchar(400) NULL,
    [mailContent] nvarchar(400) NULL,
    [mailAddrReply] varchar(200) NULL,
    [mailContentFormat] varchar(200) NULL,
    [mailContentEncoding] varchar(200) NULL,
    [mailSubjectEncoding] varchar(200) NULL,
    [mailReadNotification] varchar(200) NULL,
    [mailAttachmentCode] varchar(200) NULL,
    [mailPriority] varchar(200) NULL,
    [mailDeliveryNotification] varchar(200) NULL,
    [mailGroupCode] varchar(200) NULL,
    [mailDataSourCode] varchar(200) NULL,
    [mailSentIP] varchar(200) NULL,
    [mailSentUser] nvarchar(400) NULL,
    [mailSentDTime] datetime NULL,
    [mailCreateUser] nvarchar(400) NULL,
    [mailCreateDTime] datetime NULL,
    [mailModifyUser] nvarchar(400) NULL,
    [mailModifyDTime] datetime NULL,
    [mailAppointmentDTime] datetime NULL,
    PRIMARY KEY ([trashNo])
)
GO
CREATE TABLE [mmsTrashBoxAttachment] (
    [trashNo] int NOT NULL,
    [attNo] smallint NOT NULL,
    [mailYear] smallint NULL,
    [mailNo] int NULL,
    [attFileName] nvarchar(400) NULL,
    [attExtension] varchar(200) NULL,
    [attContent] varbinary(max) NULL,
    [attContentType] varchar(200) NULL,
    [attLength] int NULL,
    [attMemo] nvarchar(400) NULL,
    [attDesc] nvarchar(400) NULL,
    PRIMARY KEY ([trashNo], [attNo])
)
GO
CREATE TABLE [RelActEntrustDtl] (
    [ActKeys] varchar(200) NOT NULL,
    [PrjCaseKeys] varchar(200) NOT NULL,
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [PassFlag] varchar(200) NULL,
    [PassDate] datetime NULL,
    [PassDTime] datetime NULL,
    [PassUser] nvarchar(400) NULL,
    [attachFilesCode] varchar(200) NULL,
    [AutoSaveFlag] varchar(200) NULL,
    PRIMARY KEY ([ActKeys], [PrjCaseKeys])
)
GO
CREATE TABLE [RelActSubSidyDtl] (
    [ActKeys] varchar(200) NOT NULL,
    [PrjCaseKeys] varchar(200) NOT NULL,
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [PassFlag] varchar(200) NULL,
    [PassDate] datetime NULL,
    [PassDTime] datetime NULL,
    [PassUser] nvarchar(400) NULL,
    [attachFilesCode] varchar(200) NULL,
    [AutoSaveFlag] varchar(200) NULL,
    PRIMARY KEY ([ActKeys], [PrjCaseKeys])
)
GO
CREATE TABLE [RelActTrlData] (
    [Absence_No] varchar(200) NOT NULL,
    [ActKeys] varchar(200) NOT NULL,
    [acvOutlayCode] varchar(200) NOT NULL,
    [acvPlanCode] varchar(200) NOT NULL,
    [acvOutlayYear] smallint NULL,
    PRIMARY KEY ([Absence_No], [ActKeys], [acvOutlayCode], [acvPlanCode])
)
GO
CREATE TABLE [RelEntrustMemo] (
    [ActKeys] varchar(200) NOT NULL,
    [PrjCaseKeys] varchar(200) NOT NULL,
    [MemoKeys] varchar(200) NOT NULL,
    PRIMARY KEY ([ActKeys], [PrjCaseKeys], [MemoKeys])
)
GO
CREATE TABLE [RelEntrustMemoFinal] (
    [PrjCaseKeys] varchar(200) NOT NULL,
    [MemoKeys] varchar(200) NOT NULL,
    PRIMARY KEY ([PrjCaseKeys], [MemoKeys])
)
GO
CREATE TABLE [RelSubSidyMemo] (
    [ActKeys] varchar(200) NOT NULL,
    [PrjCaseKeys] varchar(200) NOT NULL,
    [MemoKeys] varchar(200) NOT NULL,
    PRIMARY KEY ([ActKeys], [PrjCaseKeys], [MemoKeys])
)
GO
CREATE TABLE [RelSubSidyMemoFinal] (
    [PrjCaseKeys] varchar(200) NOT NULL,
    [MemoKeys] varchar(200) NOT NULL,
    PRIMARY KEY ([PrjCaseKeys], [MemoKeys])
)
GO
CREATE TABLE [Report6] (
    [acmYear] smallint NULL,
    [acmNo] int NULL,
    [acvNo] smallint NULL,
    [acmNo1] smallint NULL,
    [acvNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acvNo2] smallint NULL,
    [acpPayYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acvSubNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acvSubNo1] smallint NULL,
    [acmNoPrv] int NULL,
    [PayName] nvarchar(400) NULL,
    [acmMemo] nvarchar(400) NULL,
    [V2Money] money NULL,
    [ContractDate] datetime NULL,
    [ContractBDate] datetime NULL,
    [ContractEDate] datetime NULL,
    [PlanName] varchar(200) NULL,
    [AcpPayMoney] money NULL,
    [VisaMoney] money NULL,
    [ReserveMoney] money NULL,
    [TotalMoney] money NULL,
    [gov_y] varchar(200) NULL,
    [gov_n] varchar(200) NULL,
    [auth_a] varchar(200) NULL,
    [auth_s] varchar(200) NULL,
    [auth_o] varchar(200) NULL,
    [report_y] varchar(200) NULL,
    [report_n] varchar(200) NULL,
    [judge_y] varchar(200) NULL,
    [judge_n] varchar(200) NULL,
    [proc_s] varchar(200) NULL,
    [proc_p] varchar(200) NULL,
    [proc_o] varchar(200) NULL,
    [check_y] varchar(200) NULL,
    [check_n] varchar(200) NULL,
    [memo1] varchar(200) NULL,
    [CreateUser] nvarchar(400) NULL,
    [LoginUser] nvarchar(400) NULL,
    [ActKeys] varchar(200) NULL,
    [PrjCaseKeys] varchar(200) NULL,
    [AutoSaveFlag] varchar(200) NULL
)
GO
CREATE TABLE [Report7] (
    [acmYear] smallint NULL,
    [acmNo] int NULL,
    [acvNo] smallint NULL,
    [acmNo1] smallint NULL,
    [acvNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acvNo2] smallint NULL,
    [acpPayYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acvSubNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acvSubNo1] smallint NULL,
    [acmNoPrv] int NULL,
    [OulName] varchar(200) NULL,
    [acmMemo] varchar(200) NULL,
    [PlanName] varchar(200) NULL,
    [subsidy_y] varchar(200) NULL,
    [subsidy_n] varchar(200) NULL,
    [PayMoney] money NULL,
    [KeepMoney] money NULL,
    [TotalMoney] money NULL,
    [finish_y] varchar(200) NULL,
    [finish_n] varchar(200) NULL,
    [bgt_y] varchar(200) NULL,
    [bgt_n] varchar(200) NULL,
    [unfinishmemo] varchar(200) NULL,
    [ReturnMoney] money NULL,
    [markdate] datetime NULL,
    [check_y] varchar(200) NULL,
    [check_n] varchar(200) NULL,
    [memo1] varchar(200) NULL,
    [subsidykind] varchar(200) NULL,
    [ActKeys] varchar(200) NULL,
    [PrjCaseKeys] varchar(200) NULL,
    [AutoSaveFlag] varchar(200) NULL
)
GO
CREATE TABLE [rmtCodeRemitKindName] (
    [rmfMemo] nvarchar(400) NULL,
    [rmkCode] int NOT NULL,
    [rmkCreateDTime] datetime NULL,
    [rmkCreateUser] nvarchar(400) NULL,
    [rmkDesc] nvarchar(400) NULL,
    [rmkModifyDTime] datetime NULL,
    [rmkModifyUser] nvarchar(400) NULL,
    [rmkName] nvarchar(400) NULL,
    [rmkStopDate] datetime NULL,
    [rmkStopFlag] varchar(200) NULL,
    PRIMARY KEY ([rmkCode])
)
GO
CREATE TABLE [RmtCodeRMFColName] (
    [mdfColName] nvarchar(400) NULL,
    [mdfColNo] varchar(200) NOT NULL,
    [mdfDBFieldName] nvarchar(400) NULL,
    [mdfDesc] nvarchar(400) NULL,
    [mdfMemo] nvarchar(400) NULL,
    [mdfStopDate] datetime NULL,
    [mdfStopFlag] varchar(200) NULL,
    PRIMARY KEY ([mdfColNo])
)
GO
CREATE TABLE [rmtMediaFileDtl] (
    [rmfNo] int NOT NULL,
    [rmdNo] smallint NOT NULL,
    [rmdFieldName] varchar(200) NULL,
    [rmdDBFieldName] varchar(200) NULL,
    [rmdStartPosition] int NULL,
    [rmdFieldLength] int NULL,
    [rmdDecimalDigits] int NULL,
    [rmdAlignment] varchar(200) NULL,
    [rmdFillContent] varchar(200) NULL,
    [rmdDefValue] varchar(200) NULL,
    [rmdVariableName] smallint NULL,
    [rmdMemo] nvarchar(400) NULL,
    [rmdOrderNo] int NULL,
    [rmdRowPosition] varchar(200) NULL,
    [rmdMainTableFlag] varchar(200) NULL,
    [rmdFullWidthFlag] varchar(200) NULL,
    [rmdDataType] varchar(200) NULL,
    PRIMARY KEY ([rmfNo], [rmdNo])
)
GO
CREATE TABLE [rmtMediaFileMain] (
    [rmfNo] int NOT NULL,
    [rmfBankCode] varchar(200) NULL,
    [rmfBankName] nvarchar(400) NULL,
    [rmfBranchCode] varchar(200) NULL,
    [rmfBankAccount] varchar(200) NULL,
    [rmfOrgTaxID] varchar(200) NULL,
    [rmfYearFormat] varchar(200) NULL,
    [rmfRecordLength] int NULL,
    [rmfBytesFlag] varchar(200) NULL,
    [rmkCode] varchar(200) NULL,
    [rmfFileExtension] varchar(200) NULL,
    [rmfMemo] nvarchar(400) NULL,
    [rmfDesc] nvarchar(400) NULL,
    [rmfStopFlag] varchar(200) NULL,
    [rmfStopDate] datetime NULL,
    [rmfCreateUser] nvarchar(400) NULL,
    [rmfCreateDTime] datetime NULL,
    [rmfModifyUser] nvarchar(400) NULL,
    [rmfModifyDTime] datetime NULL,
    [rmfOrderNo] smallint NULL,
    [rmfSourNo] int NULL,
    [rmfTopNo] int NULL,
    [mfnNo] smallint NULL,
    [tmtRptHeaderFlag] varchar(200) NULL,
    [rmtRptFooterFlag] varchar(200) NULL,
    [rmtPageHeaderFlag] varchar(200) NULL,
    [rmtPageFooterFlag] varchar(200) NULL,
    [rmfCateCode] varchar(200) NULL,
    [rmfFileName] varchar(200) NULL,
    PRIMARY KEY ([rmfNo])
)
GO
CREATE TABLE [RptDtl08] (
    [acmNo] int NULL,
    [acmNo1] smallint NULL,
    [acmNo2] smallint NULL,
    [acmYear] smallint NULL,
    [acpPayNo] smallint NULL,
    [acpPayNo1] smallint NULL,
    [acpPayYear] smallint NULL,
    [acvNo] smallint NULL,
    [acvNo1] smallint NULL,
    [acvNo2] smallint NULL,
    [acvSubNo] smallint NULL,
    [acvSubNo1] smallint NULL,
    [inspect] varchar(200) NULL
)
GO
CREATE TABLE [rptGroupWordNum] (
    [acmYear] smallint NULL,
    [acmWordNum] varchar(200) NULL,
    [grpWordNum] varchar(200) NULL
)
GO
CREATE TABLE [seaBaseFieldData] (
    [seaCateCode] varchar(200) NULL,
    [seaFieldName] varchar(100) NULL,
    [seaFieldNo] int NULL,
    [seaFieldSQL] varchar(2000) NULL,
    [seaGroupFlag] varchar(200) NULL,
    [seaGroupTag] varchar(20) NULL,
    [seaLevel] smallint NULL,
    [seaOrderFlag] varchar(200) NULL,
    [seaSelectFlag] varchar(200) NULL,
    [seaStopFlag] varchar(200) NULL,
    [seaWhereFlag] varchar(200) NULL
)
GO
CREATE TABLE [seaRuleData] (
    [srdSelectValue] varchar(200) NULL,
    [srdUnSelectValue] varchar(200) NULL,
    [srmBgtDepCode] varchar(200) NULL,
    [srmNo] int NULL,
    [srmTeamCode] varchar(200) NULL,
    [srmWorkDepCode] varchar(200) NULL
)
GO
CREATE TABLE [seaRuleMain] (
    [srmNo] int NULL
)
GO
CREATE TABLE [seaUseFieldData] (
    [seaDepCode] varchar(200) NULL,
    [seaFieldNo] int NULL,
    [seaSubDepCode] varchar(200) NULL,
    [seaTeamCode] varchar(200) NULL
)
GO
CREATE TABLE [sysBaseUser] (
    [CreateDTime] datetime NULL,
    [CreateUser] nvarchar(400) NULL,
    [ModifyDTime] datetime NULL,
    [ModifyUser] nvarchar(400) NULL,
    [PK_usrNo] int NOT NULL,
    [ageAgentNo] int NULL,
    [depCode] varchar(200) NULL,
    [payCode] varchar(200) NULL,
    [payKind] varchar(200) NULL,
    [usrAgentEDate] datetime NULL,
    [usrAgentSDate] datetime NULL,
    [usrAgentUsrNo] int NULL,
    [usrAlias] varchar(200) NULL,
    [usrArgPath] varchar(200) NULL,
    [usrDefMonth] smallint NULL,
    [usrDefYear] smallint NULL,
    [usrEmail] varchar(200) NULL,
    [usrGroup] varchar(200) NULL,
    [usrLevel] smallint NULL,
    [usrLoginDTime] datetime NULL,
    [usrLoginIP] varchar(200) NULL,
    [usrLogoutDTime] datetime NULL,
    [usrName] nvarchar(400) NULL,
    [usrPrnPath] varchar(200) NULL,
    [usrPwd] varchar(200) NULL,
    [usrStateKind] varchar(200) NULL,
    [usrTeamCode] varchar(200) NULL,
    [usrTel] varchar(200) NULL,
    [usrUserID] varchar(200) NULL,
    PRIMARY KEY ([PK_usrNo])
)
GO
CREATE TABLE [sysGroupData] (
    [PK_MnuNo] varchar(200) NULL,
    [PK_grpNo] int NULL,
    [grpdAdd] varchar(200) NULL,
    [grpdDel] varchar(200) NULL,
    [grpdMode] varchar(200) NULL,
    [grpdModify] varchar(200) NULL,
    [grpdPower1] varchar(200) NULL,
    [grpdPower2] varchar(200) NULL,
    [grpdPower3] varchar(200) NULL,
    [grpdPower4] varchar(200) NULL,
    [grpdPrn] varchar(200) NULL,
    [grpdSeek] varchar(200) NULL
)
GO
CREATE TABLE [sysGroupName] (
    [PK_grpNo] int NULL,
    [grpAdd] varchar(200) NULL,
    [grpDel] varchar(200) NULL,
    [grpEditDTime] datetime NULL,
    [grpEditName] nvarchar(400) NULL,
    [grpLevel] smallint NULL,
    [grpMode] varchar(200) NULL,
    [grpModify] varchar(200) NULL,
    [grpName] nvarchar(400) NULL,
    [grpPower1] varchar(200) NULL,
    [grpPower2] varchar(200) NULL,
    [grpPower3] varchar(200) NULL,
    [grpPower4] varchar(200) NULL,
    [grpPrn] varchar(200) NULL,
    [grpSeek] varchar(200) NULL
)
GO
CREATE TABLE [sysMenuBase] (
    [PK_MnuNo] varchar(200) NOT NULL,
    [mnuMode] varchar(200) NULL,
    [mnuAlias] nvarchar(400) NULL,
    [mnuGroup] varchar(200) NULL,
    [mnuHelp] nvarchar(400) NULL,
    [mnuHint] nvarchar(400) NULL,
    [mnuLevel] smallint NULL,
    [mnuName] nvarchar(400) NULL,
    [mnuTarget] varchar(200) NULL,
    [mnuUrl] varchar(200) NULL,
    PRIMARY KEY ([PK_MnuNo])
)
GO
CREATE TABLE [sysUserPower] (
    [PK_grpNo] int NULL,
    [PK_usrNo] int NULL,
    [powEditDTime] datetime NULL,
    [powEditName] nvarchar(400) NULL
)
GO
CREATE TABLE [Tagtmvoucherrec] (
    [gd_fiscalyear] smallint NULL,
    [gd_agenno] varchar(200) NULL,
    [gd_agentype] varchar(200) NULL,
    [gd_accounttype] varchar(200) NULL,
    [gd_processdate] varchar(200) NULL,
    [gd_processno] varchar(200) NULL,
    [gd_importrecno] int NULL,
    [gd_voucherno] int NULL,
    [gd_upduserno] varchar(200) NULL,
    [gd_upddatetime] varchar(200) NULL
)
GO
CREATE TABLE [tsbficEntrustPara] (
    [AbroadMoney] money NULL,
    [BeforeLastYSubMoney] money NULL,
    [CloseDate] datetime NULL,
    [ContinuteCause] nvarchar(400) NULL,
    [ContractBDate] datetime NULL,
    [ContractDate] datetime NULL,
    [ContractEDate] datetime NULL,
    [ContractMoney] money NULL,
    [DirectEntrustCause] nvarchar(400) NULL,
    [EntrustSelectMode] varchar(200) NULL,
    [ExcuteEffects] nvarchar(400) NULL,
    [ExpenseDocKind] varchar(200) NULL,
    [LastYSubMoney] money NULL,
    [MutiPlanMode] varchar(200) NULL,
    [OverContractDateCause] nvarchar(400) NULL,
    [OverFinishDateCause] nvarchar(400) NULL,
    [PlanBDate] datetime NULL,
    [PlanEDate] datetime NULL,
    [SelectProcessMode] nvarchar(400) NULL,
    [UnContractCause] nvarchar(400) NULL,
    [attachFilesCode] varchar(200) NULL,
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinPassFlag] varchar(200) NULL,
    [cysalinYear] smallint NULL,
    [inspect] varchar(200) NULL,
    [isAbroadExcutePlan] varchar(200) NULL,
    [isAbroadReport] varchar(200) NULL,
    [isApplyInspect] varchar(200) NULL,
    [isAuth] varchar(200) NULL,
    [isBenefitFlag] varchar(200) NULL,
    [isCheck] varchar(200) NULL,
    [isCheckMemo] nvarchar(400) NULL,
    [isCheckattachFilesCode] varchar(200) NULL,
    [isClose] varchar(200) NULL,
    [isFinishMutiPlan] varchar(200) NULL,
    [isGov] varchar(200) NULL,
    [isGovCause] nvarchar(400) NULL,
    [isJudge] varchar(200) NULL,
    [isJudgeCause] nvarchar(400) NULL,
    [isMutiPlan] varchar(200) NULL,
    [isPayAbroadExpenses] varchar(200) NULL,
    [isProc] varchar(200) NULL,
    [isProcCause] nvarchar(400) NULL,
    [isReachBenefit] varchar(200) NULL,
    [isReport] varchar(200) NULL,
    [isReportCause] nvarchar(400) NULL,
    [isThreeYSamePlan] varchar(200) NULL,
    [isUnContractMoney] varchar(200) NULL,
    [unfinishCause] nvarchar(400) NULL,
    [unfinishMemo] nvarchar(400) NULL,
    [unfinishMoney] money NULL
)
GO
CREATE TABLE [tsbficSubisdyPara] (
    [AbroadMoney] money NULL,
    [BeforeLastYSubMoney] money NULL,
    [BgtSubisdyCause] nvarchar(400) NULL,
    [CloseDate] datetime NULL,
    [ContinuteCause] nvarchar(400) NULL,
    [ContractBDate] datetime NULL,
    [ContractDate] datetime NULL,
    [ContractEDate] datetime NULL,
    [ContractMoney] money NULL,
    [ExcuteEffects] nvarchar(400) NULL,
    [ExpenseDocCancelMode] varchar(200) NULL,
    [ExpenseDocKind] varchar(200) NULL,
    [LastYSubMoney] money NULL,
    [MutiPlanMode] varchar(200) NULL,
    [SelectProcessMode] nvarchar(400) NULL,
    [SubisdySelectMode] varchar(200) NULL,
    [cysalinApplyNo] int NULL,
    [cysalinApplySeq] smallint NULL,
    [cysalinDecideNo] int NULL,
    [cysalinDecideSeq] smallint NULL,
    [cysalinPassFlag] varchar(200) NULL,
    [cysalinYear] smallint NULL,
    [inspect] varchar(200) NULL,
    [isAbroadExcutePlan] varchar(200) NULL,
    [isAbroadReport] varchar(200) NULL,
    [isAssess] varchar(200) NULL,
    [isBenefitFlag] varchar(200) NULL,
    [isBgt] varchar(200) NULL,
    [isBgtMemo] nvarchar(400) NULL,
    [isBgtProved] varchar(200) NULL,
    [isCheck] varchar(200) NULL,
    [isCheckMemo] nvarchar(400) NULL,
    [isCheckattachFilesCode] varchar(200) NULL,
    [isClose] varchar(200) NULL,
    [isFinish] varchar(200) NULL,
    [isFinishMutiPlan] varchar(200) NULL,
    [isMutiPlan] varchar(200) NULL,
    [isPayAbroadExpenses] varchar(200) NULL,
    [isReachBenefit] varchar(200) NULL,
    [isStandard] varchar(200) NULL,
    [isThreeYSamePlan] varchar(200) NULL,
    [unfinishCause] nvarchar(400) NULL,
    [unfinishMemo] nvarchar(400) NULL,
    [unfinishMoney] money NULL
)
GO
CREATE TABLE [vw_basPayBank] (
    [payCode] varchar(200) NULL,
    [paydBankName] nvarchar(400) NULL,
    [paydBankNo] varchar(200) NULL,
    [paydBankSubNo] int NULL,
    [paydDepOfID] varchar(200) NULL,
    [paydDepositor] varchar(200) NULL,
    [paydDepositorNo] varchar(200) NULL
)
GO
CREATE TABLE [vw_basPayName] (
    [PayName] nvarchar(400) NULL,
    [payCode] varchar(200) NULL,
    [payEMail] varchar(200) NULL
)
GO
-- The decided grant items (approved decisions) with what the inspection lists show of them: the
-- case's word number and name, the payee, the decided plan (else the applied one), outlay and
-- approved amount (核定金額), and the decision's working unit.
CREATE VIEW [vw_InspectData] AS
SELECT A.cysalinApplyWordNum, DD.cysalinYear, DD.cysalinApplyNo, DD.cysalinApplySeq, DD.cysalinDecideNo, DD.cysalinDecideSeq
    , DD.cysalinOutlayYear, DD.cysalinOutlayCode, COALESCE(DD.cysalinPlanCode, AD.cysalinPlanCode, A.cysalinPlanCode) AS cysalinPlanCode
    , ISNULL(BV.briraViaName, DD.briraViaName) AS briraViaName, A.cysalinTrustSubsidyName, D.cysalinWorkUnitNo
    , DD.cysalinMoney AS 核定金額
  FROM cysalinDecideDtl DD
  JOIN cysalinDecide D ON D.cysalinYear = DD.cysalinYear AND D.cysalinApplyNo = DD.cysalinApplyNo AND D.cysalinDecideNo = DD.cysalinDecideNo
  JOIN cysalinApply A ON A.cysalinYear = DD.cysalinYear AND A.cysalinApplyNo = DD.cysalinApplyNo
  LEFT JOIN cysalinApplyDtl AD ON AD.cysalinYear = DD.cysalinYear AND AD.cysalinApplyNo = DD.cysalinApplyNo AND AD.cysalinApplySeq = DD.cysalinApplySeq
  LEFT JOIN briraVia BV ON BV.briraViaNo = DD.briraViaNo
 WHERE D.cysalinPassFlag = '1'
GO
-- The batch numbers of the payee batches and of the travel batches, one series for both (034).
CREATE VIEW [vw_MixBatchNum] AS
SELECT aceYear AS mixYear, aceNo AS mixNo, aceWordNum AS mixWordNum FROM actPayeeMain
UNION ALL
SELECT csmYear, csmNo, csmBatchNo FROM cashMain2
GO
CREATE TABLE [VZClass] (
    [classname] nvarchar(400) NULL,
    [classno] int NULL
)
GO
CREATE TABLE [VZHireType] (
    [hirename] nvarchar(400) NULL,
    [hireno] int NULL
)
GO
-- The accounting database's yearly tables, which the case-status query (016), the accounting
-- post (002's ChkAccExchNo, 050's payment post) name bare; the links AccSysDB.CheckTMAccTable makes.
CREATE SYNONYM [Y113_AbateRelation] FOR [AccSys].[dbo].[Y113_AbateRelation]
GO
CREATE SYNONYM [Y113_AccExch] FOR [AccSys].[dbo].[Y113_AccExch]
GO
CREATE SYNONYM [Y113_AccMain] FOR [AccSys].[dbo].[Y113_AccMain]
GO
CREATE SYNONYM [Y113_AccName] FOR [AccSys].[dbo].[Y113_AccName]
GO
CREATE SYNONYM [Y113_VisaDetail] FOR [AccSys].[dbo].[Y113_VisaDetail]
GO
CREATE SYNONYM [Y113_VisaMain] FOR [AccSys].[dbo].[Y113_VisaMain]
GO
CREATE SYNONYM [Y113_VisaNewMainNo] FOR [AccSys].[dbo].[Y113_VisaNewMainNo]
GO
CREATE TABLE [z_trldatamain] (
    [acptrlabsenceno] varchar(20) NULL,
    [acptrlkind] varchar(200) NULL,
    [acptrlmemo] nvarchar(400) NULL
)
GO
CREATE TABLE [z_trldomesticdtl] (
    [acdTrlFMisce] money NULL,
    [acdTrlStay] money NULL,
    [acdTrlTBoats] money NULL,
    [acdTrlThsrc] money NULL,
    [acdtrlday] smallint NULL,
    [acdtrldesc] nvarchar(400) NULL,
    [acdtrlmonth] smallint NULL,
    [acdtrlswitht] money NULL,
    [acdtrltcar] money NULL,
    [acdtrlttrain] money NULL,
    [acptrlabsenceno] varchar(20) NULL,
    [acptrlseq] smallint NULL
)
GO
CREATE TABLE [z_trlforeigndtl] (
    [acdTrlFAgency] money NULL,
    [acdTrlFEntertain] money NULL,
    [acdTrlFInsurance] money NULL,
    [acdTrlFMisce] money NULL,
    [acdTrlTAir] money NULL,
    [acdTrlTBoats] money NULL,
    [acdtrlday] smallint NULL,
    [acdtrldesc] nvarchar(400) NULL,
    [acdtrlfadmin] money NULL,
    [acdtrllivingcost] money NULL,
    [acdtrlmonth] smallint NULL,
    [acdtrltrail] money NULL,
    [acptrlabsenceno] varchar(20) NULL,
    [acptrlseq] smallint NULL
)
GO
-- The editing work tables of the payee lines (051 actPayeeDtlTemp), under the default base name
-- ZTempActPayeeDtl: the lines of actPayeeDtl with the staging number AutoDataNo.
CREATE TABLE [ZTempActPayeeDtlSelect] (
    [AutoDataNo] int NULL,
    [aceYear] smallint NULL,
    [aceNo] int NULL,
    [acdNo] int NULL,
    [acnDepositor] nvarchar(400) NULL,
    [acnDepositorNo] varchar(200) NULL,
    [acnBankName] nvarchar(400) NULL,
    [acnBankCode] varchar(200) NULL,
    [acnBranchCode] varchar(200) NULL,
    [acnPayName] nvarchar(400) NULL,
    [acnMoney] money NULL,
    [acnTransferMoney] money NULL,
    [acnPayFeeFlag] varchar(200) NULL,
    [acnPayFeeMoney] money NULL,
    [acnPayTaxMoney] money NULL,
    [acnDepositorType] varchar(200) NULL,
    [acnPayCode] varchar(200) NULL,
    [acnPayMethod] varchar(200) NULL,
    [acnPayID] varchar(200) NULL,
    [acnPayKind] varchar(200) NULL,
    [acnInvoiceNo] varchar(200) NULL,
    [acnEMail] varchar(200) NULL,
    [acnAddress] nvarchar(400) NULL,
    [acnAreaCode] varchar(200) NULL,
    [acnTel] varchar(200) NULL,
    [acnDepCode] varchar(200) NULL,
    [acnDepName] nvarchar(400) NULL,
    [acnEmpCode] varchar(200) NULL,
    [acnEmpName] nvarchar(400) NULL,
    [acnMemo] nvarchar(400) NULL,
    [acnDesc] nvarchar(400) NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvPlanCodePN] varchar(200) NULL,
    [acvOutlayCodePN] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acnCateCode] varchar(200) NULL,
    [mmsMailCode] varchar(200) NULL,
    [acnSourKeys] varchar(200) NULL,
    [acnSortNo] smallint NULL,
    [acnRejectFlag] varchar(200) NULL,
    [acnRejectMemo] nvarchar(400) NULL,
    [acnSubKind] varchar(200) NULL,
    [acnInputSourFlag] varchar(200) NULL
)
GO
CREATE TABLE [ZTempActPayeeDtlUnSelect] (
    [AutoDataNo] int NULL,
    [aceYear] smallint NULL,
    [aceNo] int NULL,
    [acdNo] int NULL,
    [acnDepositor] nvarchar(400) NULL,
    [acnDepositorNo] varchar(200) NULL,
    [acnBankName] nvarchar(400) NULL,
    [acnBankCode] varchar(200) NULL,
    [acnBranchCode] varchar(200) NULL,
    [acnPayName] nvarchar(400) NULL,
    [acnMoney] money NULL,
    [acnTransferMoney] money NULL,
    [acnPayFeeFlag] varchar(200) NULL,
    [acnPayFeeMoney] money NULL,
    [acnPayTaxMoney] money NULL,
    [acnDepositorType] varchar(200) NULL,
    [acnPayCode] varchar(200) NULL,
    [acnPayMethod] varchar(200) NULL,
    [acnPayID] varchar(200) NULL,
    [acnPayKind] varchar(200) NULL,
    [acnInvoiceNo] varchar(200) NULL,
    [acnEMail] varchar(200) NULL,
    [acnAddress] nvarchar(400) NULL,
    [acnAreaCode] varchar(200) NULL,
    [acnTel] varchar(200) NULL,
    [acnDepCode] varchar(200) NULL,
    [acnDepName] nvarchar(400) NULL,
    [acnEmpCode] varchar(200) NULL,
    [acnEmpName] nvarchar(400) NULL,
    [acnMemo] nvarchar(400) NULL,
    [acnDesc] nvarchar(400) NULL,
    [acvPlanCode] varchar(200) NULL,
    [acvOutlayCode] varchar(200) NULL,
    [acvPlanCodePN] varchar(200) NULL,
    [acvOutlayCodePN] varchar(200) NULL,
    [acvOutlayYear] smallint NULL,
    [acnCateCode] varchar(200) NULL,
    [mmsMailCode] varchar(200) NULL,
    [acnSourKeys] varchar(200) NULL,
    [acnSortNo] smallint NULL,
    [acnRejectFlag] varchar(200) NULL,
    [acnRejectMemo] nvarchar(400) NULL,
    [acnSubKind] varchar(200) NULL,
    [acnInputSourFlag] varchar(200) NULL
)
GO
CREATE TABLE [員工基本資料] (
    [入職日期] datetime NULL,
    [員工代碼] varchar(200) NULL,
    [員工代號] varchar(200) NULL,
    [員工姓名] nvarchar(400) NULL,
    [身份證號] varchar(200) NULL,
    [離職否] varchar(200) NULL,
    [離職日期] datetime NULL,
    [預設轉入銀行] varchar(200) NULL
)
GO
CREATE TABLE [工作站代碼] (
    [停用否] varchar(200) NULL,
    [停用日期] datetime NULL,
    [工作站代碼] varchar(200) NULL,
    [工作站名稱] nvarchar(400) NULL,
    [建立日期] datetime NULL,
    [部門代碼] varchar(200) NULL
)
GO
CREATE TABLE [工作站名稱] (
    [工作站代碼] varchar(200) NULL,
    [工作站名稱] nvarchar(400) NULL,
    [建立日期] datetime NULL,
    [部門代碼] varchar(200) NULL
)
GO
CREATE TABLE [用途別科目] (
    [用途別代碼] varchar(200) NULL,
    [用途別代號] varchar(200) NULL,
    [用途別名稱] nvarchar(400) NULL,
    [科目年度別] smallint NULL
)
GO
CREATE TABLE [職別名稱] (
    [停用否] varchar(200) NULL,
    [停用日期] datetime NULL,
    [建立日期] datetime NULL,
    [職別代碼] varchar(200) NULL,
    [職別名稱] nvarchar(400) NULL
)
GO
CREATE TABLE [計畫科目] (
    [科目年度別] smallint NULL,
    [計畫代碼] varchar(200) NULL,
    [計畫代號] varchar(200) NULL,
    [計畫名稱] nvarchar(400) NULL
)
GO
CREATE TABLE [部門名稱] (
    [停用否] varchar(200) NULL,
    [停用日期] datetime NULL,
    [建立日期] datetime NULL,
    [部門代碼] varchar(200) NULL,
    [部門代號] varchar(200) NULL,
    [部門名稱] nvarchar(400) NULL,
    [隊別代碼] varchar(200) NULL
)

GO
