-- Stand-in rows of the accounting system, for trying the pages by hand (the tests use other years
-- and leave these alone). Applied by stubs/SqlServerStandIn/start.sh after db/*.sql.
-- ROC year 110 (2021/03), unit U01: payable vouchers of the 領用 payees of menu 1 (王小明 A01,
-- 李大同 A02) and of the 撥還/零用金 payees of menus 40/41 (王小明, 李大同, 陳零用 B01),
-- handled by user ret; 陳零用's bank account for the combined transfer.
INSERT INTO codDepartName (dptCode, dptName, dptAliasNo) VALUES ('U01', N'總務處', 'A01')
GO
INSERT INTO codDepartName (dptCode, dptName, dptAliasNo) VALUES ('U02', N'會計室', 'A02')
GO
INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmMemo, acmPayName, acmWorkUserNo, acmBgtUnitNo, acmWorkUnitNo) VALUES
    (110, 1, 'W110-1', 'Fee1', N'文具', N'王小明', 'ret', 'U01', 'U01'),
    (110, 2, 'W110-2', 'Fee1', N'影印', N'王小明', 'ret', 'U01', 'U01'),
    (110, 3, 'W110-3', 'Trl1', N'出差', N'出差_李大同', 'ret', 'U01', 'U02'),
    (110, 4, 'W110-4', 'Taxi', N'計程車', N'陳零用', 'ret', 'U01', 'U01'),
    (110, 5, 'W110-5', 'Study', N'進修', N'陳零用', 'ret', 'U01', 'U01')
GO
INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayName, acpMoney, acpMarkDate, acpPassFlag) VALUES
    (110, 1, 110, 1, N'王小明', 1100, '2021/03/02', '1'),
    (110, 2, 110, 1, N'王小明', 900, '2021/03/03', '1'),
    (110, 3, 110, 1, N'李大同', 600, '2021/03/04', '1'),
    (110, 4, 110, 1, N'陳零用', 300, '2021/03/05', '1'),
    (110, 5, 110, 1, N'陳零用', 200, '2021/03/08', '1')
GO
INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvBgtDepCode, acvPlanCode, acvOutlayCode, acvMoney) VALUES
    (110, 1, 1, 0, 0, 0, 0, 110, 1, 1, 'U01', 'P-01AA', 'O1', 1100),
    (110, 2, 1, 0, 0, 0, 0, 110, 1, 1, 'U01', 'P-01AA', 'O1', 900),
    (110, 3, 1, 0, 0, 0, 0, 110, 1, 1, 'U01', 'P-01AA', 'O2', 600),
    (110, 4, 1, 0, 0, 0, 0, 110, 1, 1, 'U01', 'P-01AA', 'O3', 300),
    (110, 5, 1, 0, 0, 0, 0, 110, 1, 1, 'U01', 'P-01AA', 'O3', 200)
GO
INSERT INTO cashPayeeBank (payName, payIdNo, payBankNo, payAccount, payEmail) VALUES (N'陳零用', 'A223456789', '0040012', '0012345678', 'chen@tryout.test')
GO
