-- 系統資料：選單（每個頁面的選單列由各自的 db 檔加入）與機關名稱
CREATE TABLE sysMenu (
    PK_MnuNo int NOT NULL PRIMARY KEY,
    mnuName nvarchar(100) NULL,
    mnuMode nvarchar(400) NULL  -- 例：mod=2&csmKind=1
)
GO
CREATE TABLE sysOrg (
    sysOrgNo int NOT NULL PRIMARY KEY,
    sysOrgName nvarchar(100) NULL
)
GO
INSERT INTO sysOrg (sysOrgNo, sysOrgName) VALUES (1, N'示範機關')
GO
