-- Rows a working start needs (no bills, orders or menu: tests and users add their own).
-- Every address the program would call is 127.0.0.1.

-- System parameters. OPDate (business date, yyyy/MM/dd) starts as the day the database is loaded.
INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES
    ('OPDate', '營業日', to_char(current_date, 'YYYY/MM/DD')),
    ('StoreID', '店號', 'S001'),
    ('TableService', '桌邊服務', 'N'),
    ('SingleSEQ', '單一帳單序號', 'N'),
    ('UseInvE', '電子發票', 'N'),
    ('CalAmtMode', '金額計算方式', '1'),
    ('InvType', '發票聯式', '2'),
    ('DailyNoClear', '日結保留未結訂單', 'N'),
    ('BakPath', '備份目錄', 'C:\BK35_SD'),
    ('BKsendBHQ', '日結回傳總部', 'Y'),
    ('EDCNoPrompt', '刷卡機不提示', 'Y'),
    ('AP7Host', 'AP7主機', '127.0.0.1'),
    ('AP7Port', 'AP7埠號', '3456'),
    ('AR01HostIP', '日報主機', '127.0.0.1'),
    ('AR01Port', '日報埠號', '3600'),
    ('TKHost', '票券主機', 'S'),
    ('VIPHost', 'VIP主機', '127.0.0.1'),
    ('MPOUrl', '行動點餐網址', 'http://127.0.0.1:3030/index.html');

-- Codes: payment kinds (codes 1-4 caption PayAmt1-PayAmt4), the POS, card kinds.
INSERT INTO xxCODETYPE (CodeType, CodeDscp, SysFlag, CodeLen) VALUES
    ('PayType', '付款方式', 'Y', 10),
    ('POSID', '收銀機', 'Y', 10),
    ('CardType', '信用卡別', 'Y', 10);

INSERT INTO xxCODE (CodeType, Code, Dscp, Remark) VALUES
    ('PayType', '1', '信用卡', ''),
    ('PayType', '2', '禮券', ''),
    ('PayType', '3', '簽帳', ''),
    ('PayType', '4', '其他', ''),
    ('POSID', 'WS01', '收銀機1', ''),
    ('CardType', 'VISA', 'VISA', ''),
    ('CardType', 'MASTER', 'MASTER', ''),
    ('CardType', 'JCB', 'JCB', '');

-- Menu/rights: user admin of group ADMIN may run the three programs with every right.
INSERT INTO ID_APSYS (APID, APName, DBServer, DBName) VALUES ('BK', '餐飲後台', '127.0.0.1', 'ap220');
INSERT INTO ID_GRP (GrpID, GrpName) VALUES ('ADMIN', '系統管理');
INSERT INTO ID_USER (UserID, UserName, UserPwd, GrpID) VALUES ('admin', '系統管理員', '', 'ADMIN');
INSERT INTO ID_PROG (APID, ProgID, ProgName, ProgType) VALUES
    ('BK', 'AP220', '帳務查詢', 'P'),
    ('BK', 'AP209', '日結作業', 'P'),
    ('BK', 'AP301', '日營收統計表', 'P');
INSERT INTO ID_RIGHT (GrpID, APID, ProgID, RFlag, AFlag, DFlag, UFlag, QFlag, PFlag, CFlag) VALUES
    ('ADMIN', 'BK', 'AP220', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y'),
    ('ADMIN', 'BK', 'AP209', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y'),
    ('ADMIN', 'BK', 'AP301', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y');
