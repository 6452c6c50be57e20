-- 撥還（FrmCashReturn）：主檔、明細、付款名單、審核使用者可審類別；選單 40–45、測試使用者 ret 之設定
-- 撥還主檔；類別取自動支單號（cashOrderNo，cnPhase='1'）
CREATE TABLE cashMain1 (
    csmYear smallint NOT NULL,
    csmNo int NOT NULL,
    csmKind char(1) NULL,
    csmSDate datetime NULL,
    csmEDate datetime NULL,
    csmBatchNo varchar(20) NULL,
    csmMemo nvarchar(400) NULL,
    csmCnt int NULL,
    csmMoney decimal(18,2) NULL,
    csmRealMoney decimal(18,2) NULL,   -- 實占金額（審核時寫入）
    csmPayNameKind char(1) NULL,      -- 付款名單種類 0–5
    csmPassFlag char(1) NULL,         -- 總務（會計）審核
    csmPassDate datetime NULL,
    csmPassTime datetime NULL,
    csmPassUser nvarchar(50) NULL,
    csmUnitPassFlag char(1) NULL,     -- 單位主管確認
    csmUnitPassDate datetime NULL,
    csmUnitPassTime datetime NULL,
    csmUnitPassUser nvarchar(50) NULL,
    UnitPassFlag char(1) NULL,        -- 作帳來源：'0' 不經單位主管（不顯示單位確認），NULL/'1' 需單位確認
    csmCreateUser nvarchar(50) NULL,
    csmCreateDate datetime NULL,
    csmModifyUser nvarchar(50) NULL,
    csmModifyDate datetime NULL,
    PRIMARY KEY (csmYear, csmNo)
)
GO
-- 撥還明細：一筆付款憑證明細（actPayVisa 之十個鍵＋acpPayNo1、acvSubNo1）；acmNoPrv 無則存 0
CREATE TABLE cashDtl1 (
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
    acpPayNo1 int NOT NULL,
    acvSubNo1 int NOT NULL,
    acmNoPrv int NOT NULL,
    csmOrderFlag int NULL,            -- 明細序號（回寫 actPayVisa.FK_DetailNo）
    csmPassFlag char(1) NULL,
    csmUnitPassFlag char(1) NULL,
    csmRejectCause nvarchar(200) NULL,
    csmUnitRejectCause nvarchar(200) NULL,
    csmReturnFlag char(1) NULL,
    csmUnitReturnFlag char(1) NULL,
    PRIMARY KEY (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1)
)
GO
-- 撥還付款名單（每受款人一筆）；表頭為 cashPayName1（csmYear、csmMainNo、csmNo）
CREATE TABLE cashPayNameList1 (
    csmYear smallint NOT NULL,
    csmMainNo int NOT NULL,
    cplSeq int NOT NULL,
    csmNo int NULL,
    payCode varchar(10) NULL,         -- 付款名單種類
    payName nvarchar(200) NULL,
    payIdNo varchar(20) NULL,
    payBankNo varchar(20) NULL,
    payAccount varchar(30) NULL,
    payEmail varchar(100) NULL,
    payMoney decimal(18,2) NULL,
    cplCreateDate datetime NULL,
    PRIMARY KEY (csmYear, csmMainNo, cplSeq)
)
GO
-- 審核（單位主管）使用者可審之類別
CREATE TABLE cashSortUser (
    cskKind char(1) NOT NULL,
    csCode varchar(20) NOT NULL,
    cupCskUser nvarchar(50) NOT NULL,
    PRIMARY KEY (cskKind, csCode, cupCskUser)
)
GO
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuMode) VALUES (40, N'撥還作業(出支票)', N'mod=4&csmKind=0')
GO
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuMode) VALUES (41, N'撥還作業(零用金)', N'mod=4&csmKind=3')
GO
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuMode) VALUES (42, N'撥還審核(出支票)', N'mod=2&csmKind=0')
GO
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuMode) VALUES (43, N'撥還單位確認(出支票)', N'mod=5&csmKind=0&point=1')
GO
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuMode) VALUES (44, N'撥還審核(零用金)', N'mod=2&csmKind=3')
GO
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuMode) VALUES (45, N'撥還單位確認(零用金)', N'mod=5&csmKind=3&point=1')
GO
INSERT INTO cashSort (csCode, csName, cskKind) VALUES ('B01', N'零用金', '3')
GO
INSERT INTO cashRoster (crCode, crName, cskKind, csCode) VALUES ('R31', N'陳零用', '3', 'B01')
GO
INSERT INTO cashKind (cskKind, cskUser, csCode, crCode, cskStatus, cskUnit) VALUES ('0', N'ret', 'A01', 'R01', '1', 'U01')
GO
INSERT INTO cashKind (cskKind, cskUser, csCode, crCode, cskStatus, cskUnit) VALUES ('0', N'ret', 'A02', 'R02', '1', 'U01')
GO
INSERT INTO cashKind (cskKind, cskUser, csCode, crCode, cskStatus, cskUnit) VALUES ('3', N'ret', 'B01', 'R31', '1', 'U01')
GO
INSERT INTO cashSortUser (cskKind, csCode, cupCskUser) VALUES ('0', 'A01', N'ret')
GO
INSERT INTO cashSortUser (cskKind, csCode, cupCskUser) VALUES ('0', 'A02', N'ret')
GO
INSERT INTO cashSortUser (cskKind, csCode, cupCskUser) VALUES ('3', 'B01', N'ret')
GO
