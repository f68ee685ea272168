-- The accounting database (catalog AccSys, named by the AccDBName setting) that 002 writes its
-- vouchers to: the yearly Y###_ tables, with the columns the send and delete SQL of 002 name,
-- reached as TMBM.AccSys.dbo.Y###_X from the budget database and through the connection
-- AccSysDbCn. The send and delete batches that run on AccSysDbCn join the budget database's
-- actPayVisa and cashDtl1, which this catalog sees through synonyms. Loaded by the SQL Server
-- stand-in after schema.sql.
CREATE DATABASE AccSys
GO
USE AccSys
GO
CREATE TABLE [Y113_AbateRelation] (
    [PFK_GroupMainNo] int NOT NULL,
    [PFK_GroupVouKind] smallint NOT NULL,
    [PFK_GroupDetailNo] int NOT NULL,
    [PFK_MainNo] int NOT NULL,
    [PFK_VouKind] smallint NOT NULL,
    [PFK_DetailNo] int NOT NULL,
    [F_Money] money NULL,
    [F_IncurDate] varchar(200) NULL,
    [F_PlanOverDate] varchar(200) NULL,
    PRIMARY KEY ([PFK_GroupMainNo], [PFK_GroupVouKind], [PFK_GroupDetailNo], [PFK_MainNo], [PFK_VouKind], [PFK_DetailNo])
)
GO
CREATE TABLE [Y113_AccExch] (
    [PFK_MainNo] int NOT NULL,
    [PK_DetailNo] int NOT NULL,
    [F_VouKind] smallint NOT NULL,
    [F_DC] varchar(200) NULL,
    [F_MakeDate] varchar(200) NULL,
    [F_MakeNo] varchar(200) NULL,
    [F_IsPass] varchar(200) NULL,
    [F_PassDate] varchar(200) NULL,
    [F_PassNo] varchar(200) NULL,
    [F_TopSubject] varchar(200) NULL,
    [F_DetailSubject] varchar(200) NULL,
    [F_OtherSubject] varchar(200) NULL,
    [F_Money] money NULL,
    [F_Memo] nvarchar(400) NULL,
    [F_AbatedVouKind] smallint NULL,
    [F_AbatedMainNo] int NULL,
    [F_AbatedDetailNo] int NULL,
    [F_ExchKind] varchar(200) NULL,
    [F_ExchType] varchar(200) NULL,
    PRIMARY KEY ([PFK_MainNo], [PK_DetailNo], [F_VouKind])
)
GO
CREATE TABLE [Y113_AccMain] (
    [PK_MainNo] int NOT NULL,
    [F_VouKind] smallint NOT NULL,
    [F_MakeCode] varchar(200) NULL,
    [F_MakeDate] varchar(200) NULL,
    [F_PassCode] varchar(200) NULL,
    [F_PassDate] varchar(200) NULL,
    PRIMARY KEY ([PK_MainNo], [F_VouKind])
)
GO
CREATE TABLE [Y113_AccName] (
    [FK_MainNo] int NULL,
    [FK_DetailNo] int NULL,
    [F_VouKind] smallint NULL,
    [F_Name] nvarchar(400) NULL
)
GO
CREATE TABLE [Y113_VisaDetail] (
    [PFK_VisaNo] int NOT NULL,
    [PK_DetailNo] int NOT NULL,
    [F_VouKind] smallint NOT NULL,
    [F_TopSubject] varchar(200) NULL,
    [F_DetailSubject] varchar(200) NULL,
    [F_OtherSubject] varchar(200) NULL,
    [F_ApplyMoney] money NULL,
    [F_MakeDate] varchar(200) NULL,
    [F_IsPass] varchar(200) NULL,
    [F_PassMoney] money NULL,
    [F_PassDate] varchar(200) NULL,
    [F_MarkMemo] nvarchar(400) NULL,
    [F_Memo] nvarchar(400) NULL,
    [F_Payee] nvarchar(400) NULL,
    [F_PaySource] varchar(200) NULL,
    [F_AdjustMoney] money NULL,
    [F_Worker] nvarchar(400) NULL,
    [F_OrderNo] int NULL,
    [F_PayStyle] varchar(200) NULL,
    [F_APaySubject] varchar(200) NULL,
    PRIMARY KEY ([PFK_VisaNo], [PK_DetailNo], [F_VouKind])
)
GO
CREATE TABLE [Y113_VisaMain] (
    [PK_VisaNo] int NOT NULL,
    [F_MakeDate] varchar(200) NULL,
    [F_ApplyUnit] varchar(200) NULL,
    [F_MainMemo] nvarchar(400) NULL,
    [F_CreateUser] nvarchar(400) NULL,
    [F_CreateDate] varchar(200) NULL,
    [F_ModifyUser] nvarchar(400) NULL,
    [F_ModifyDate] varchar(200) NULL,
    [F_DepanNo] varchar(200) NULL,
    [F_Worker] nvarchar(400) NULL,
    [F_BudgetMoney] money NULL,
    [F_VisaKind] varchar(200) NULL,
    PRIMARY KEY ([PK_VisaNo])
)
GO
CREATE TABLE [Y113_VisaNewMainNo] (
    [F_CurNewNo] int NOT NULL
)
GO
CREATE SYNONYM [actPayVisa] FOR [Budget].[dbo].[actPayVisa]
GO
CREATE SYNONYM [cashDtl1] FOR [Budget].[dbo].[cashDtl1]
GO
