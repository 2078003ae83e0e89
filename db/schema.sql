-- Schema of the AP220 / AP209 / AP301 database on PostgreSQL 15.
-- Names are unquoted, so PostgreSQL folds them to lower case and the code's many spellings
-- (ORDERI / OrderI / orderi) all reach the same table. Text columns default to '' and number
-- columns to 0 (the code compares flags with <> 'X' and <> '', which drops NULL rows); business
-- dates (OPDate, CheckDate, ...) stay NULL until set: OPDate IS NULL marks the open day.
-- Loaded by db/load.sh (schema.sql, then seed.sql).

-- xxPARAM.ParamID and xxCODE.CodeType/Code compare without regard to letter case, as they do
-- on the databases the code was written for ('OPDATE' = 'OPDate', 'KPTYPE' = 'KPType').
CREATE EXTENSION IF NOT EXISTS citext;

-- The code joins strings with + (CheckVoid, cmdDelORDERH_Click, cmdUpdateOPDate_Click,
-- cmdFire_Click): on PostgreSQL + on text does what || does.
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);

-- Len() of the code's other databases (CheckVoid, PrintKPort).
CREATE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length($1)';

-- order lines; OPDate NULL while the business day is open
CREATE TABLE ORDERI (
    RNo serial PRIMARY KEY,
    OPDate date,
    OrderPID text DEFAULT '',
    OrderDate date,
    OrderTime varchar(8) DEFAULT '',
    TblName text DEFAULT '',
    TblSeq integer DEFAULT 0,
    TypeNo integer DEFAULT 0,
    ListNo integer DEFAULT 0,
    ItemName text DEFAULT '',
    ItemType text DEFAULT '',
    Price numeric(15,4) DEFAULT 0,
    Qty numeric(15,4) DEFAULT 0,
    Amt numeric(15,4) DEFAULT 0,
    PriceType text DEFAULT '',
    PriceCap text DEFAULT '',
    KPort text DEFAULT '',
    POSID text DEFAULT '',
    DelMark text DEFAULT '',
    KPMark text DEFAULT '',
    StoreID text DEFAULT '',
    ItemCode text DEFAULT '',
    OrderUserID text DEFAULT '',
    RefCheckNo text DEFAULT '',
    KSMark text DEFAULT '',
    ServType text DEFAULT '',
    RefKPType text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- bills (checks); DelMark X = voided
CREATE TABLE OCHECK (
    RNo serial PRIMARY KEY,
    OPDate date,
    CheckDate date,
    ShiftID text DEFAULT '',
    ShiftName text DEFAULT '',
    CheckNo text DEFAULT '',
    BillTime varchar(8) DEFAULT '',
    OrderAmt numeric(15,4) DEFAULT 0,
    Service numeric(15,4) DEFAULT 0,
    Discount numeric(15,4) DEFAULT 0,
    Tax numeric(15,4) DEFAULT 0,
    CheckAmt numeric(15,4) DEFAULT 0,
    CashAmt numeric(15,4) DEFAULT 0,
    PayType text DEFAULT '',
    CustNo text DEFAULT '',
    VIPNO text DEFAULT '',
    CustTotal integer DEFAULT 0,
    CustCount01 integer DEFAULT 0,
    CustCount02 integer DEFAULT 0,
    CustCount03 integer DEFAULT 0,
    CustCount04 integer DEFAULT 0,
    ServID text DEFAULT '',
    POSID text DEFAULT '',
    DelMark text DEFAULT '',
    StoreID text DEFAULT '',
    RoomAmt numeric(15,4) DEFAULT 0,
    MiscAmt numeric(15,4) DEFAULT 0,
    DeductAmt numeric(15,4) DEFAULT 0,
    PayAmt1 numeric(15,4) DEFAULT 0,
    PayAmt2 numeric(15,4) DEFAULT 0,
    PayAmt3 numeric(15,4) DEFAULT 0,
    PayAmt4 numeric(15,4) DEFAULT 0,
    DOAmt numeric(15,4) DEFAULT 0,
    PrePayAmt numeric(15,4) DEFAULT 0,
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- invoices per bill
CREATE TABLE INVOICE (
    RNo serial PRIMARY KEY,
    OPDate date,
    CheckNo text DEFAULT '',
    InvMonth text DEFAULT '',
    InvDate date,
    InvType text DEFAULT '',
    InvNo text DEFAULT '',
    BNo text DEFAULT '',
    SCharge numeric(15,4) DEFAULT 0,
    InvAmt numeric(15,4) DEFAULT 0,
    DelMark text DEFAULT '',
    POSID text DEFAULT '',
    StoreID text DEFAULT '',
    CardType text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- order headers (one per table visit)
CREATE TABLE ORDERH (
    RNo serial PRIMARY KEY,
    OPDate date,
    OrderPID text DEFAULT '',
    OrderDate date,
    AreaNo integer DEFAULT 0,
    TblNo integer DEFAULT 0,
    TblName text DEFAULT '',
    TblSeq integer DEFAULT 0,
    OrderAmt numeric(15,4) DEFAULT 0,
    CheckNo text DEFAULT '',
    BillTime varchar(8) DEFAULT '',
    CustTotal integer DEFAULT 0,
    CustCount01 integer DEFAULT 0,
    CustCount02 integer DEFAULT 0,
    CustCount03 integer DEFAULT 0,
    CustCount04 integer DEFAULT 0,
    ServID text DEFAULT '',
    POSID text DEFAULT '',
    StoreID text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- menu items
CREATE TABLE MENUITEM (
    RNo serial PRIMARY KEY,
    TypeNo integer DEFAULT 0,
    ItemNo integer DEFAULT 0,
    ItemName text DEFAULT '',
    ItemType text DEFAULT '',
    Price1 numeric(15,4) DEFAULT 0,
    Price2 numeric(15,4) DEFAULT 0,
    Price3 numeric(15,4) DEFAULT 0,
    KPtype text DEFAULT '',
    OpenCode text DEFAULT '',
    ImgFile text DEFAULT '',
    ItemCode text DEFAULT '',
    AvailQty integer DEFAULT 0,
    AvailTime varchar(8) DEFAULT '',
    CtrlFlag text DEFAULT '',
    Price4 numeric(15,4) DEFAULT 0,
    Price5 numeric(15,4) DEFAULT 0,
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- code table; CodeType/Code compare without regard to letter case
CREATE TABLE xxCODE (
    RNo serial PRIMARY KEY,
    CodeType citext DEFAULT '',
    Code citext DEFAULT '',
    Dscp text DEFAULT '',
    ProgCode text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UNIQUE (CodeType, Code)
);

-- card and e-payment transaction log
CREATE TABLE VCardLog (
    RNo serial PRIMARY KEY,
    TxnDept text DEFAULT '',
    TxnType text DEFAULT '',
    CardNo varchar(30) DEFAULT '',
    TxnDate date,
    TxnAmt numeric(15,4) DEFAULT 0,
    TxnPoint integer DEFAULT 0,
    RefCheckNo text DEFAULT '',
    POSID text DEFAULT '',
    Remark varchar(120) DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- customers / VIP members
CREATE TABLE Cust (
    RNo serial PRIMARY KEY,
    BillAddr1 text DEFAULT '',
    BillAddr2 text DEFAULT '',
    BirthDate date,
    BNo text DEFAULT '',
    BonusAmtValidDate date,
    Contact text DEFAULT '',
    CustMark text DEFAULT '',
    CustName text DEFAULT '',
    CustNo text DEFAULT '',
    CustSex text DEFAULT '',
    CustSName text DEFAULT '',
    Dept text DEFAULT '',
    DiscRate numeric(15,4) DEFAULT 0,
    EMail text DEFAULT '',
    Fax text DEFAULT '',
    FirstDate date,
    FmComID text DEFAULT '',
    GoodThru text DEFAULT '',
    IDNo text DEFAULT '',
    IsuDate date,
    LastDate date,
    Mobile text DEFAULT '',
    OldCustNO text DEFAULT '',
    PointValidDate date,
    PreAmt numeric(15,4) DEFAULT 0,
    Remark1 text DEFAULT '',
    Remark2 text DEFAULT '',
    TBonusAmt numeric(15,4) DEFAULT 0,
    Tel1 text DEFAULT '',
    Tel2 text DEFAULT '',
    Title text DEFAULT '',
    TotalAmt numeric(15,4) DEFAULT 0,
    TPoint integer DEFAULT 0,
    UpdUserID text DEFAULT '',
    WWW text DEFAULT '',
    Zip text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- dining tables
CREATE TABLE TBLINFO (
    AreaNo integer DEFAULT 0,
    DispHeight integer DEFAULT 0,
    DispLeft integer DEFAULT 0,
    DispTop integer DEFAULT 0,
    DispWidth integer DEFAULT 0,
    RoomPriceS numeric(15,4) DEFAULT 0,
    SeqCount integer DEFAULT 0,
    Status text DEFAULT '',
    TblName text DEFAULT '',
    TblNo integer DEFAULT 0,
    TblSeat integer DEFAULT 0,
    TblType text DEFAULT '',
    Remark text DEFAULT ''
);

-- e-invoice print lines
CREATE TABLE InvE (
    RNo serial PRIMARY KEY,
    OPDate date,
    InvNo varchar(10) DEFAULT '',
    ListNo integer DEFAULT 0,
    LineType varchar(15) DEFAULT '',
    LineText varchar(125) DEFAULT '',
    POSID varchar(20) DEFAULT '',
    StoreID varchar(24) DEFAULT '',
    Remark varchar(40) DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UserID text DEFAULT '',
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- pre-orders (header)
CREATE TABLE PO_H (
    RNo serial PRIMARY KEY,
    Addr text DEFAULT '',
    Amt numeric(15,4) DEFAULT 0,
    AreaCode text DEFAULT '',
    ClearMark text DEFAULT '',
    CustName text DEFAULT '',
    Discount numeric(15,4) DEFAULT 0,
    InvCustName text DEFAULT '',
    INVMark text DEFAULT '',
    InvType text DEFAULT '',
    MiscAmt numeric(15,4) DEFAULT 0,
    OrderDate date,
    OrderNo text DEFAULT '',
    OrderType text DEFAULT '',
    PayedAmt numeric(15,4) DEFAULT 0,
    PayType text DEFAULT '',
    POSID text DEFAULT '',
    ShipAddr text DEFAULT '',
    ShipCustName text DEFAULT '',
    ShipDate date,
    ShipTel1 text DEFAULT '',
    ShipTel2 text DEFAULT '',
    ShipTerm text DEFAULT '',
    ShipTime varchar(8) DEFAULT '',
    SourceID text DEFAULT '',
    Status text DEFAULT '',
    StoreID text DEFAULT '',
    Tel1 text DEFAULT '',
    Tel2 text DEFAULT '',
    UBNo text DEFAULT '',
    UpdUserID text DEFAULT '',
    VIPNo text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- daily production report
CREATE TABLE PRODRPT (
    RNo serial PRIMARY KEY,
    AdjustQty numeric(15,4) DEFAULT 0,
    BBQty numeric(15,4) DEFAULT 0,
    GQty numeric(15,4) DEFAULT 0,
    InQty numeric(15,4) DEFAULT 0,
    ItemName text DEFAULT '',
    ODQty numeric(15,4) DEFAULT 0,
    OutQty numeric(15,4) DEFAULT 0,
    PCAmt numeric(15,4) DEFAULT 0,
    PCQty numeric(15,4) DEFAULT 0,
    Price numeric(15,4) DEFAULT 0,
    PRODDate date,
    Qty numeric(15,4) DEFAULT 0,
    refKPType text DEFAULT '',
    SaleAmt numeric(15,4) DEFAULT 0,
    SaleQty numeric(15,4) DEFAULT 0,
    TQty numeric(15,4) DEFAULT 0,
    Remark text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- pre-order items
CREATE TABLE PO_I (
    RNo serial PRIMARY KEY,
    Amt numeric(15,4) DEFAULT 0,
    AreaCode text DEFAULT '',
    DelMark text DEFAULT '',
    ItemCode text DEFAULT '',
    ItemName text DEFAULT '',
    ItemType text DEFAULT '',
    KPType text DEFAULT '',
    ListNo integer DEFAULT 0,
    OrderDate date,
    OrderNo text DEFAULT '',
    OrderType text DEFAULT '',
    PayType text DEFAULT '',
    POSID text DEFAULT '',
    Price numeric(15,4) DEFAULT 0,
    PriceCap text DEFAULT '',
    PriceType text DEFAULT '',
    Qty numeric(15,4) DEFAULT 0,
    ShipDate date,
    ShipTime varchar(8) DEFAULT '',
    SourceID text DEFAULT '',
    StoreID text DEFAULT '',
    TypeName text DEFAULT '',
    TypeNo integer DEFAULT 0,
    UpdUserID text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- daily settlement summary
CREATE TABLE M_CHECK (
    RNo serial PRIMARY KEY,
    OPDate date,
    CustTotal integer DEFAULT 0,
    OrderAmt numeric(15,4) DEFAULT 0,
    Service numeric(15,4) DEFAULT 0,
    Tax numeric(15,4) DEFAULT 0,
    Discount numeric(15,4) DEFAULT 0,
    CheckAmt numeric(15,4) DEFAULT 0,
    CashAmt numeric(15,4) DEFAULT 0,
    CardAmt numeric(15,4) DEFAULT 0,
    SignAmt numeric(15,4) DEFAULT 0,
    PPayAmt numeric(15,4) DEFAULT 0,
    OtherAmt numeric(15,4) DEFAULT 0,
    POSID text DEFAULT '',
    StoreID text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- program log (WriteAPLog)
CREATE TABLE xxAPLog (
    RNo serial PRIMARY KEY,
    ActionID text DEFAULT '',
    LoginWS text DEFAULT '',
    LogMsg text DEFAULT '',
    ProgID text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- system parameters; ParamID compares without regard to letter case
CREATE TABLE xxPARAM (
    RNo serial PRIMARY KEY,
    ParamID citext NOT NULL UNIQUE,
    ParamName text DEFAULT '',
    ParamValue text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- tickets
CREATE TABLE TK_I (
    CheckNo text DEFAULT '',
    CSNO text DEFAULT '',
    DelMark text DEFAULT '',
    EStoreID text DEFAULT '',
    StoreID text DEFAULT '',
    TKBatch text DEFAULT '',
    TKDateE date,
    TKDateS date,
    TKDateU date,
    TKNo text DEFAULT '',
    TKPrice numeric(15,4) DEFAULT 0,
    TKRemark text DEFAULT '',
    TKType text DEFAULT '',
    UStoreID text DEFAULT '',
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- menu categories
CREATE TABLE MENUTYPE (
    RNo serial PRIMARY KEY,
    Discount numeric(15,4) DEFAULT 0,
    Price1Cap text DEFAULT '',
    Price2Cap text DEFAULT '',
    Price3Cap text DEFAULT '',
    TypeName text DEFAULT '',
    TypeNo integer DEFAULT 0,
    Remark text DEFAULT ''
);

-- material stock report
CREATE TABLE MATRPT (
    RNo serial PRIMARY KEY,
    AdjustQty numeric(15,4) DEFAULT 0,
    BBDate date,
    BBQty numeric(15,4) DEFAULT 0,
    InQty numeric(15,4) DEFAULT 0,
    MatName text DEFAULT '',
    Price numeric(15,4) DEFAULT 0,
    SaleQty numeric(15,4) DEFAULT 0,
    SCDate date,
    SCFlag text DEFAULT '',
    SCQty numeric(15,4) DEFAULT 0,
    ScrapQty numeric(15,4) DEFAULT 0,
    SCTime varchar(5) DEFAULT '',
    SInQty numeric(15,4) DEFAULT 0,
    SOQty numeric(15,4) DEFAULT 0,
    SOutQty numeric(15,4) DEFAULT 0,
    Remark text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- table areas
CREATE TABLE TBLAREA (
    AreaName text DEFAULT '',
    AreaNo integer DEFAULT 0,
    Remark text DEFAULT ''
);

-- shifts
CREATE TABLE SHIFT (
    ShiftID text DEFAULT '',
    ShiftName text DEFAULT '',
    TimeB varchar(8) DEFAULT '',
    TimeE varchar(8) DEFAULT '',
    Remark text DEFAULT ''
);

-- income/expense slips
CREATE TABLE M_SLIP (
    RNo serial PRIMARY KEY,
    Amt numeric(15,4) DEFAULT 0,
    SlipCode text DEFAULT '',
    SlipDate date,
    SlipItem text DEFAULT '',
    SlipNo text DEFAULT '',
    SlipType text DEFAULT '',
    UpdUserID text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- material orders
CREATE TABLE MATORDER (
    RNo serial PRIMARY KEY,
    MatName text DEFAULT '',
    OrderDate date,
    OrderNo text DEFAULT '',
    Qty numeric(15,4) DEFAULT 0,
    Remark text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- material in/out
CREATE TABLE MATIO (
    RNo serial PRIMARY KEY,
    InQty numeric(15,4) DEFAULT 0,
    MatIONo text DEFAULT '',
    MatName text DEFAULT '',
    MatNo text DEFAULT '',
    MatPrice numeric(15,4) DEFAULT 0,
    MatType text DEFAULT '',
    MatUnit text DEFAULT '',
    OPDate date,
    ScrapQty numeric(15,4) DEFAULT 0,
    SInQty numeric(15,4) DEFAULT 0,
    SOutQty numeric(15,4) DEFAULT 0,
    Remark text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- ticket batches
CREATE TABLE TK_H (
    ADDR1 text DEFAULT '',
    ADDR2 text DEFAULT '',
    CSNO text DEFAULT '',
    Mobile text DEFAULT '',
    StoreID text DEFAULT '',
    Tel1 text DEFAULT '',
    Tel2 text DEFAULT '',
    TKAmt numeric(15,4) DEFAULT 0,
    TKBatch text DEFAULT '',
    TKCount integer DEFAULT 0,
    TKCust text DEFAULT '',
    TKDateS date,
    TKDscp text DEFAULT '',
    TKNoB text DEFAULT '',
    TKNoE text DEFAULT '',
    TKPrice numeric(15,4) DEFAULT 0,
    TKType text DEFAULT '',
    TKValidDate date,
    Zip text DEFAULT '',
    Remark text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- VIP point transactions
CREATE TABLE VIPPointI (
    RNo serial PRIMARY KEY,
    VIPNo text DEFAULT '',
    VIPName text DEFAULT '',
    ItemType text DEFAULT '',
    TransDate date,
    Point integer DEFAULT 0,
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- order notes per category
CREATE TABLE MENUNOTE (
    ItemNote text DEFAULT '',
    ListNo integer DEFAULT 0,
    TypeNo integer DEFAULT 0,
    Remark text DEFAULT ''
);

-- materials
CREATE TABLE MATLIST (
    MatName text DEFAULT '',
    MatNo varchar(24) DEFAULT '',
    MatPrice numeric(15,4) DEFAULT 0,
    MatType text DEFAULT '',
    MatUnit text DEFAULT '',
    Remark text DEFAULT ''
);

-- kitchen printer ports
CREATE TABLE KPORT (
    KPort text DEFAULT '',
    KPortName text DEFAULT '',
    KPortType text DEFAULT '',
    PrintItem text DEFAULT '',
    PrintList text DEFAULT '',
    Remark text DEFAULT ''
);

-- report time slots
CREATE TABLE RPTTIMESET (
    ListNo integer DEFAULT 0,
    RptTimeName text DEFAULT '',
    TimeB varchar(8) DEFAULT '',
    TimeE varchar(8) DEFAULT '',
    Remark text DEFAULT ''
);

-- code types
CREATE TABLE xxCODETYPE (
    CodeDscp text DEFAULT '',
    CodeLen integer DEFAULT 0,
    CodeType citext DEFAULT '',
    SysFlag text DEFAULT ''
);

-- production header
CREATE TABLE PRODH (
    RNo serial PRIMARY KEY,
    OPDate date,
    POSID text DEFAULT '',
    ProdID text DEFAULT '',
    ProdTime varchar(8) DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- production items
CREATE TABLE PRODI (
    RNo serial PRIMARY KEY,
    Amt numeric(15,4) DEFAULT 0,
    ItemCode text DEFAULT '',
    ItemName text DEFAULT '',
    ItemType text DEFAULT '',
    ListNo integer DEFAULT 0,
    OPDate date,
    POSID text DEFAULT '',
    Price numeric(15,4) DEFAULT 0,
    PriceCap text DEFAULT '',
    PriceType text DEFAULT '',
    ProdID text DEFAULT '',
    ProdTime varchar(8) DEFAULT '',
    Qty numeric(15,4) DEFAULT 0,
    TypeNo integer DEFAULT 0,
    Remark text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- bill of materials
CREATE TABLE MATUSAGE (
    ItemName text DEFAULT '',
    MatName text DEFAULT '',
    StkNo text DEFAULT '',
    UQty1 numeric(15,4) DEFAULT 0,
    UQty2 numeric(15,4) DEFAULT 0,
    UQty3 numeric(15,4) DEFAULT 0,
    UUnit text DEFAULT '',
    Remark text DEFAULT ''
);

-- stored-value card reader log (2)
CREATE TABLE UCardLog2 (
    RNo serial PRIMARY KEY,
    AddAmtLog text DEFAULT '',
    BalanceAmt numeric(15,4) DEFAULT 0,
    CardID text DEFAULT '',
    DeviceID text DEFAULT '',
    LogData text DEFAULT '',
    OPDate date,
    POSID text DEFAULT '',
    RefNo text DEFAULT '',
    StoreID text DEFAULT '',
    TxnAmt numeric(15,4) DEFAULT 0,
    TxnDateTime timestamp,
    TxnSeq integer DEFAULT 0,
    TxnType text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- stored-value card reader log
CREATE TABLE UCardLog (
    RNo serial PRIMARY KEY,
    AddAmtLog text DEFAULT '',
    BalanceAmt numeric(15,4) DEFAULT 0,
    CardID text DEFAULT '',
    DeviceID text DEFAULT '',
    LogData text DEFAULT '',
    OPDate date,
    POSID text DEFAULT '',
    RefNo text DEFAULT '',
    StoreID text DEFAULT '',
    TxnAmt numeric(15,4) DEFAULT 0,
    TxnDateTime timestamp,
    TxnSeq integer DEFAULT 0,
    TxnType text DEFAULT '',
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- shift closing summary
CREATE TABLE OSHIFT (
    RNo serial PRIMARY KEY,
    CashAmt numeric(15,4) DEFAULT 0,
    CheckAmt numeric(15,4) DEFAULT 0,
    CustPrice numeric(15,4) DEFAULT 0,
    CustTotal integer DEFAULT 0,
    Discount numeric(15,4) DEFAULT 0,
    DiscountAmt numeric(15,4) DEFAULT 0,
    ExpCash numeric(15,4) DEFAULT 0,
    F100 numeric(15,4) DEFAULT 0,
    F50 numeric(15,4) DEFAULT 0,
    InvAmt numeric(15,4) DEFAULT 0,
    InvCount integer DEFAULT 0,
    InvDelAmt numeric(15,4) DEFAULT 0,
    InvDelCount integer DEFAULT 0,
    InvDelItemQty numeric(15,4) DEFAULT 0,
    InvItemQty numeric(15,4) DEFAULT 0,
    InvNoB text DEFAULT '',
    InvNoE text DEFAULT '',
    OPDate date,
    PayAmt1 numeric(15,4) DEFAULT 0,
    PayAmt2 numeric(15,4) DEFAULT 0,
    PayAmt3 numeric(15,4) DEFAULT 0,
    PayAmt4 numeric(15,4) DEFAULT 0,
    PayType1Count integer DEFAULT 0,
    PayType2Count integer DEFAULT 0,
    POSID text DEFAULT '',
    Reward numeric(15,4) DEFAULT 0,
    S01 numeric(15,4) DEFAULT 0,
    S02 numeric(15,4) DEFAULT 0,
    S03 numeric(15,4) DEFAULT 0,
    SaveAnt numeric(15,4) DEFAULT 0,
    SendCash numeric(15,4) DEFAULT 0,
    ServiceAmt numeric(15,4) DEFAULT 0,
    ServiceCount integer DEFAULT 0,
    ShiftCash numeric(15,4) DEFAULT 0,
    ShiftID text DEFAULT '',
    ShiftName text DEFAULT '',
    StoreID text DEFAULT '',
    T100 numeric(15,4) DEFAULT 0,
    T200 numeric(15,4) DEFAULT 0,
    T210 numeric(15,4) DEFAULT 0,
    TAX numeric(15,4) DEFAULT 0,
    TimeB varchar(8) DEFAULT '',
    TimeE varchar(8) DEFAULT '',
    U_AddCardAmt numeric(15,4) DEFAULT 0,
    U_AddCashAmt numeric(15,4) DEFAULT 0,
    U_AddCount integer DEFAULT 0,
    U_CardAmt numeric(15,4) DEFAULT 0,
    U_CardTxnCount integer DEFAULT 0,
    U_CashAmt numeric(15,4) DEFAULT 0,
    U_F100 numeric(15,4) DEFAULT 0,
    U_F50 numeric(15,4) DEFAULT 0,
    U_S01 numeric(15,4) DEFAULT 0,
    U_S02 numeric(15,4) DEFAULT 0,
    U_S03 numeric(15,4) DEFAULT 0,
    U_T100 numeric(15,4) DEFAULT 0,
    U_T200 numeric(15,4) DEFAULT 0,
    U_T210 numeric(15,4) DEFAULT 0,
    U_TxnAmt numeric(15,4) DEFAULT 0,
    U_TxnCount integer DEFAULT 0,
    UCardAmt numeric(15,4) DEFAULT 0,
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- promotions, filled from DAT\PP<date>.TXT by goFC.LoadText (columns are this project's choice: the code names none)
CREATE TABLE PromoL2 (
    RNo serial PRIMARY KEY,
    PromoNo text DEFAULT '',
    ItemName text DEFAULT '',
    Qty numeric(15,4) DEFAULT 0,
    Price numeric(15,4) DEFAULT 0,
    DateB date,
    DateE date,
    Remark text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0)
);

-- staff time clock
CREATE TABLE PunchCard (
    RNo serial PRIMARY KEY,
    CardTime1 varchar(8) DEFAULT '',
    CardTime2 varchar(8) DEFAULT '',
    CardTime3 varchar(8) DEFAULT '',
    CardTime4 varchar(8) DEFAULT '',
    CardTime5 varchar(8) DEFAULT '',
    CardTime6 varchar(8) DEFAULT '',
    CheckFlag text DEFAULT '',
    GrpID text DEFAULT '',
    ListNo integer DEFAULT 0,
    OPDate date,
    UserName text DEFAULT '',
    WorkHour numeric(15,4) DEFAULT 0,
    Remark text DEFAULT '',
    UserID text DEFAULT '',
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0)
);
-- counters of goFC.GetNextXXNo: one row per key ("CK", "O", "OH", area+table, ...) and date key
CREATE TABLE xxNO (
    NoKey text NOT NULL,
    NoDate text NOT NULL,
    NoSeq integer DEFAULT 0,
    FileDate timestamp DEFAULT LOCALTIMESTAMP(0),
    UpdDate timestamp DEFAULT LOCALTIMESTAMP(0),
    PRIMARY KEY (NoKey, NoDate)
);

-- Menu and rights tables (gIDMENUCNTSTR). On the code's sites they live in a database of their
-- own; here they sit in this one, so gIDMENUCNTSTR may name the same database as gCntStr.
CREATE TABLE ID_APSYS (
    APID text DEFAULT '',
    APName text DEFAULT '',
    ServerPath text DEFAULT '',
    ClientPath text DEFAULT '',
    ClientEXEPath text DEFAULT '',
    ADOCntStr text DEFAULT '',
    DBPWD text DEFAULT '',
    DBServer text DEFAULT '',
    DBName text DEFAULT '',
    Remark text DEFAULT ''
);

CREATE TABLE ID_MENU (
    APID text DEFAULT '',
    MenuNo integer DEFAULT 0,
    Caption text DEFAULT '',
    Remark text DEFAULT ''
);

CREATE TABLE ID_MENUITEM (
    APID text DEFAULT '',
    MenuNo integer DEFAULT 0,
    ItemNo integer DEFAULT 0,
    ProgID text DEFAULT '',
    Remark text DEFAULT ''
);

CREATE TABLE ID_PROG (
    APID text DEFAULT '',
    ProgID citext DEFAULT '',
    ProgName text DEFAULT '',
    ProgType text DEFAULT '',
    Remark text DEFAULT ''
);

CREATE TABLE ID_GRP (
    GrpID citext PRIMARY KEY,
    GrpName text DEFAULT '',
    Remark text DEFAULT ''
);

CREATE TABLE ID_USER (
    UserID citext PRIMARY KEY,
    UserName text DEFAULT '',
    UserPwd text DEFAULT '',
    GrpID citext DEFAULT '',
    LoginWS text DEFAULT '',
    PwdUpdDate date,
    FreezeDate date,
    Remark text DEFAULT ''
);

-- one row per group and program, one flag per right (DFlag = delete, UFlag = update, ...), Y = allowed
CREATE TABLE ID_RIGHT (
    GrpID citext DEFAULT '',
    APID text DEFAULT '',
    ProgID citext DEFAULT '',
    RFlag text DEFAULT '',
    AFlag text DEFAULT '',
    DFlag text DEFAULT '',
    UFlag text DEFAULT '',
    QFlag text DEFAULT '',
    PFlag text DEFAULT '',
    CFlag text DEFAULT '',
    Remark text DEFAULT ''
);
