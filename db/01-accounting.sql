-- 會計系統資料表（本專案讀寫之欄位）：傳票主檔、付款明細、付款憑證媒體檔、部門代碼
CREATE TABLE actMain (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmWordNum varchar(20) NULL,
    acmTopWordNum varchar(20) NULL,
    acmSourWordNum varchar(20) NULL,
    acmKidNum varchar(10) NULL,        -- Trl1、Taxi、Study、Fee1、Fee2…
    acmMemo nvarchar(400) NULL,
    acmPayName nvarchar(200) NULL,
    acmWorkUserNo varchar(20) NULL,
    acmBgtUnitNo varchar(20) NULL,
    acmWorkUnitNo varchar(20) NULL,
    PRIMARY KEY (acmYear, acmNo)
)
GO
CREATE TABLE actMain1 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acmPayName nvarchar(200) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1)
)
GO
CREATE TABLE actMain2 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acmNo2 int NOT NULL,
    acmPayName nvarchar(200) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2)
)
GO
CREATE TABLE actPay (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo int NOT NULL,
    acpPayName nvarchar(200) NULL,
    acpMoney decimal(18,2) NULL,
    acpMarkDate datetime NULL,
    acpPassFlag char(1) NULL,
    acpGroupNo varchar(30) NULL,       -- <批號>_<種類>，空白表示未入批
    acpMemo nvarchar(400) NULL,
    acpProdVisaKind char(1) NULL,
    PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo)
)
GO
CREATE TABLE actPay1 (
    acmYear smallint NOT NULL,
    acmNo int NOT NULL,
    acpPayYear smallint NOT NULL,
    acpPayNo int NOT NULL,
    acpPayNo1 int NOT NULL,
    acpProdVisaKind char(1) NULL,
    PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1)
)
GO
CREATE TABLE actPayVisa (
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
    acmNoPrv int NULL,
    acpPayNoPrv int NULL,
    acvBgtDepCode varchar(20) NULL,
    acvBgtSourceCode varchar(20) NULL,
    acvOutlayYear smallint NULL,
    acvPlanCode varchar(30) NULL,
    acvOutlayCode varchar(30) NULL,
    acvMoney decimal(18,2) NULL,
    acvPrePayFlag char(1) NULL,
    acvMemo nvarchar(400) NULL,
    FK_DetailNo int NULL,
    FK_VisaNo int NULL,
    acvExchNo int NULL,
    acvExchMakeDate datetime NULL,
    acvExchPassDate datetime NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo)
)
GO
CREATE TABLE actPayVisa1 (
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
    acmNoPrv int NULL,
    acpPayNoPrv int NULL,
    acvBgtDepCode varchar(20) NULL,
    acvBgtSourceCode varchar(20) NULL,
    acvOutlayYear smallint NULL,
    acvPlanCode varchar(30) NULL,
    acvOutlayCode varchar(30) NULL,
    acvMoney decimal(18,2) NULL,
    acvAdjustMoney decimal(18,2) NULL,
    acvPrePayFlag char(1) NULL,
    acvMemo nvarchar(400) NULL,
    FK_DetailNo int NULL,
    acvExchNo int NULL,
    acvExchMakeDate datetime NULL,
    acvExchPassDate datetime NULL,
    acvExchNo1 int NULL,
    acvExchMakeDate1 datetime NULL,
    acvExchPassDate1 datetime NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1)
)
GO
CREATE TABLE codDepartName (
    dptCode varchar(20) NOT NULL PRIMARY KEY,
    dptName nvarchar(100) NULL,
    dptAliasNo varchar(20) NULL
)
GO
