-- 合併轉帳（FrmCombine、FrmMediaFile）：合併轉帳批次、受款人入帳帳戶、匯出銀行專戶及銀行入帳檔格式
-- 合併轉帳批次：撥還作業（種類 3）存檔時隨付款名單（cashPayNameList1）新增一筆（csmYear、csmMainNo、csmNo），
-- 其餘欄位由合併轉帳作業儲存（匯出專戶、匯款日期、匯款人員、入帳日期、完成入帳）
CREATE TABLE cashPayName1 (
    csmYear smallint NOT NULL,
    csmMainNo int NOT NULL,
    csmNo int NULL,                -- 撥還批次 cashMain1.csmNo
    csmBatchNo varchar(20) NULL,
    csmCreateTime datetime NULL,
    csmAccNo varchar(20) NULL,     -- 匯出專戶編號 basBankDFTop.BankNo
    csmDate datetime NULL,         -- 匯款日期
    csmUser nvarchar(50) NULL,     -- 匯款人員
    csmBillDate datetime NULL,     -- 入帳日期
    csmBillFlag char(1) NULL,      -- 完成入帳 '1'
    PRIMARY KEY (csmYear, csmMainNo)
)
GO
-- 受款人入帳帳戶（依受款人姓名對應付款名單）：身分證號、入帳行庫（7 碼）、帳號、電子郵件
CREATE TABLE cashPayeeBank (
    payName nvarchar(100) NOT NULL PRIMARY KEY,
    payIdNo varchar(20) NULL,
    payBankNo varchar(7) NULL,
    payAccount varchar(20) NULL,
    payEmail varchar(100) NULL
)
GO
-- 匯出銀行專戶：BankNo 前 3 碼為行庫代號；UseFlag '1' 為目前使用中（入帳磁片依其格式）
CREATE TABLE basBankDFTop (
    BankNo varchar(20) NOT NULL PRIMARY KEY,
    BankName nvarchar(100) NULL,
    BankCode varchar(3) NULL,
    BranchNo varchar(10) NULL,
    PayBankAccount varchar(20) NULL,
    CompanyNo varchar(20) NULL,
    UseFlag char(1) NULL
)
GO
-- 銀行入帳檔格式（每行庫）：RowPosition 1 逐筆、2 首筆、3 尾筆；cbcCode 02 日期、11 匯款帳戶、12 事業單位帳號、
-- 14 行庫代號、15 分行、16 行庫名稱，其餘取 cbcField 欄位或 DefaultValue；Alignment '2' 靠右
CREATE TABLE basBankDFDtl (
    BankCode varchar(3) NOT NULL,
    RowPosition char(1) NOT NULL,
    cbcSort int NOT NULL,
    cbcCode char(2) NULL,
    cbcField varchar(50) NULL,
    FieldSize int NULL,
    Alignment char(1) NULL,
    FillContent varchar(1) NULL,
    DecimalNum int NULL,
    DefaultValue nvarchar(50) NULL,
    YearLength char(1) NULL,
    PRIMARY KEY (BankCode, RowPosition, cbcSort)
)
GO
INSERT INTO basBankDFTop (BankNo, BankName, BankCode, BranchNo, PayBankAccount, CompanyNo, UseFlag) VALUES ('0040012', N'臺灣銀行營業部專戶', '004', '0012', '001001234567', '12345678', '0')
GO
INSERT INTO basBankDFTop (BankNo, BankName, BankCode, BranchNo, PayBankAccount, CompanyNo, UseFlag) VALUES ('0040025', N'臺灣銀行館前分行專戶', '004', '0025', '002509876543', '12345678', '0')
GO
-- 首筆：類別 1、匯款日期（0YYYMMDD）、事業單位帳號、匯款帳戶、總筆數、總金額（2 位小數）
INSERT INTO basBankDFDtl VALUES ('004', '2', 1, '01', NULL, 1, '1', NULL, NULL, '1', NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '2', 2, '02', 'csmDate', 8, '1', NULL, NULL, NULL, '1')
GO
INSERT INTO basBankDFDtl VALUES ('004', '2', 3, '12', NULL, 10, '1', NULL, NULL, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '2', 4, '11', NULL, 14, '2', '0', NULL, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '2', 5, '01', 'TotalCnt', 6, '2', '0', 0, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '2', 6, '01', 'TotalMoney', 14, '2', '0', 2, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '2', 7, '01', NULL, 27, '1', NULL, NULL, NULL, NULL)
GO
-- 逐筆：類別 2、入帳行庫、帳號、身分證號、金額（2 位小數）、受款人
INSERT INTO basBankDFDtl VALUES ('004', '1', 1, '01', NULL, 1, '1', NULL, NULL, '2', NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '1', 2, '01', 'payBankNo', 7, '1', NULL, NULL, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '1', 3, '01', 'payAccount', 14, '2', '0', NULL, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '1', 4, '01', 'payIdNo', 10, '1', NULL, NULL, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '1', 5, '01', 'payMoney', 14, '2', '0', 2, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '1', 6, '01', 'payName', 20, '1', NULL, NULL, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '1', 7, '01', NULL, 14, '1', NULL, NULL, NULL, NULL)
GO
-- 尾筆：類別 3、行庫代號、分行、行庫名稱、總筆數、總金額
INSERT INTO basBankDFDtl VALUES ('004', '3', 1, '01', NULL, 1, '1', NULL, NULL, '3', NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '3', 2, '14', NULL, 3, '1', NULL, NULL, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '3', 3, '15', NULL, 4, '1', NULL, NULL, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '3', 4, '16', NULL, 20, '1', NULL, NULL, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '3', 5, '01', 'TotalCnt', 6, '2', '0', 0, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '3', 6, '01', 'TotalMoney', 14, '2', '0', 2, NULL, NULL)
GO
INSERT INTO basBankDFDtl VALUES ('004', '3', 7, '01', NULL, 32, '1', NULL, NULL, NULL, NULL)
GO
-- 選單：合併轉帳（撥還種類 3）
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuMode) VALUES (51, N'合併轉帳作業', N'csmKind=3')
GO
