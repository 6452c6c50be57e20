-- 領用/代墊（FrmCashReceive）：主檔、明細、動支單號、種類/類別/收款人設定、付款名單
-- 計畫代付(墊)領用主檔；csmKind、csCode 取自其動支單號（cashOrderNo），crCode 取自明細之收款人
CREATE TABLE CashMain (
    csmYear smallint NOT NULL,
    csmNo int NOT NULL,
    csmKind char(1) NULL,
    csCode varchar(20) NULL,
    crCode varchar(20) NULL,
    csmSDate datetime NULL,           -- 請示日期
    csmEDate datetime NULL,
    csmMemo nvarchar(400) NULL,
    csmCnt int NULL,
    csmMoney decimal(18,2) NULL,
    csmBatchNo varchar(20) NULL,
    csmPayDate datetime NULL,         -- 付款日期
    csmCreateUser nvarchar(50) NULL,
    csmCreateDate datetime NULL,
    csmModifyUser nvarchar(50) NULL,
    csmModifyDate datetime NULL,
    PRIMARY KEY (csmYear, csmNo)
)
GO
-- 領用明細：一筆付款憑證明細（actPayVisa 之十個鍵）；acmNoPrv 無則存 0
CREATE TABLE cashDtl (
    csmYear smallint NOT NULL,
    csmNo int NOT NULL,
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acvNo2 int NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo int NOT NULL,
    acvSubNo int NOT NULL,
    acmNoPrv int NOT NULL,
    csmOrderFlag int NULL,            -- 明細序號
    PRIMARY KEY (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo)
)
GO
-- 動支單號（領用 cnPhase='0'、撥還 cnPhase='1'）；cnOrderBatchNo = 年(3)+序號(3)
CREATE TABLE cashOrderNo (
    cnYear smallint NOT NULL,
    cnPhase char(1) NOT NULL,
    csmNo int NOT NULL,
    cskKind char(1) NULL,
    csCode varchar(20) NULL,
    cnOrderNo int NULL,
    cnOrderBatchNo varchar(10) NULL,
    PRIMARY KEY (cnYear, cnPhase, csmNo)
)
GO
-- 類別（代墊種類）
CREATE TABLE cashSort (
    csCode varchar(20) NOT NULL PRIMARY KEY,
    csName nvarchar(100) NULL,
    cskKind char(1) NULL
)
GO
-- 收款人：付款明細 actPay.acpPayName = crName 者屬此收款人（GetCashDtlDT 之 crCode 篩選）
CREATE TABLE cashRoster (
    crCode varchar(20) NOT NULL PRIMARY KEY,
    crName nvarchar(100) NULL,
    cskKind char(1) NULL,
    csCode varchar(20) NULL
)
GO
-- 使用者可用之種類/類別/收款人（簽呈基本設定檔）；cskUnit 為可視單位
CREATE TABLE cashKind (
    cskKind char(1) NOT NULL,
    cskUser nvarchar(50) NOT NULL,
    csCode varchar(20) NOT NULL,
    crCode varchar(20) NOT NULL,
    cskStatus char(1) NULL,
    cskUnit varchar(20) NULL,
    PRIMARY KEY (cskKind, cskUser, csCode, crCode)
)
GO
-- 計畫+單位無用途別時可支領之會計科目
CREATE TABLE cashNonOutlay (
    acmYear smallint NOT NULL,
    plnPlanCode varchar(30) NOT NULL,
    unitNo varchar(20) NOT NULL,
    accCode varchar(30) NOT NULL,
    PRIMARY KEY (acmYear, plnPlanCode, unitNo, accCode)
)
GO
-- 領用付款名單（表頭）
CREATE TABLE cashPayName (
    csmYear smallint NOT NULL,
    csmMainNo int NOT NULL,
    csmNo int NULL,
    csmBatchNo varchar(20) NULL,
    csmCreateTime datetime NULL,
    PRIMARY KEY (csmYear, csmMainNo)
)
GO
-- 領用付款名單（每收款人一筆）；cplPayCode：A 現金
CREATE TABLE cashPayNameList (
    csmYear smallint NOT NULL,
    csmMainNo int NOT NULL,
    cplSeq int NOT NULL,
    csmNo int NULL,
    cplPayCode varchar(10) NULL,
    cplPayName nvarchar(200) NULL,
    cplMoney decimal(18,2) NULL,
    cplCreateTime datetime NULL,
    PRIMARY KEY (csmYear, csmMainNo, cplSeq)
)
GO
-- 選單：領用/代墊（代付 csmKind=0）
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuMode) VALUES (1, N'計畫代付(墊)領用', N'mod=1&csmKind=0')
GO
INSERT INTO cashSort (csCode, csName, cskKind) VALUES ('A01', N'一般代墊', '0')
GO
INSERT INTO cashSort (csCode, csName, cskKind) VALUES ('A02', N'差旅代墊', '0')
GO
INSERT INTO cashRoster (crCode, crName, cskKind, csCode) VALUES ('R01', N'王小明', '0', 'A01')
GO
INSERT INTO cashRoster (crCode, crName, cskKind, csCode) VALUES ('R02', N'李大同', '0', 'A02')
GO
INSERT INTO cashKind (cskKind, cskUser, csCode, crCode, cskStatus, cskUnit) VALUES ('0', N'tester', 'A01', 'R01', '1', 'U01')
GO
INSERT INTO cashKind (cskKind, cskUser, csCode, crCode, cskStatus, cskUnit) VALUES ('0', N'tester', 'A02', 'R02', '1', 'U01')
GO
