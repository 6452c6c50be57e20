-- 會計系統傳票明細檔：每年度一個 accVisa<民國年>（會計系統建立；未建立之年度審核時為錯誤 208）。此處建立 110–115 年度者
CREATE TABLE accVisa115 (
    FK_VisaNo int NOT NULL,            -- 傳票號（actPayVisa.FK_VisaNo）
    FK_DetailNo int NOT NULL,          -- 明細序號（actPayVisa.FK_DetailNo）
    F_VouKind int NULL,
    F_TopSubject varchar(20) NULL,     -- 預算單位別名
    F_DetailSubject varchar(60) NULL,
    F_ApplyMoney decimal(18,2) NULL,
    F_IsPass char(1) NULL,
    F_PassMoney decimal(18,2) NULL,    -- 實占金額
    F_PassDate varchar(10) NULL,       -- yyyy/MM/dd（未審核為空白）
    F_Memo nvarchar(120) NULL,
    F_Payee nvarchar(200) NULL,
    F_Worker varchar(20) NULL,
    F_DepanNo varchar(20) NULL         -- 種類碼+撥還動支批號
)
GO
-- 同一格式之其他年度（試用資料 110、測試 111–114）
SELECT * INTO accVisa110 FROM accVisa115 WHERE 1=0
GO
SELECT * INTO accVisa111 FROM accVisa115 WHERE 1=0
GO
SELECT * INTO accVisa112 FROM accVisa115 WHERE 1=0
GO
SELECT * INTO accVisa113 FROM accVisa115 WHERE 1=0
GO
SELECT * INTO accVisa114 FROM accVisa115 WHERE 1=0
GO
