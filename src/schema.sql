-- The tables and columns that EvalTR's SQL reads and its follow-up SQL writes (PostgreSQL).
-- Dates are bigint seconds since 1970-01-01 00:00. T01 is a transaction table (the caller's trtab),
-- GL01 its ledger; add others alike.
CREATE TABLE T01 (
    I bigint PRIMARY KEY, B bigint, N text, T text, TT bigint, E integer, ET integer, D bigint,
    WaterID bigint, RefI bigint, WShift bigint, SrcID bigint, Src bigint, DstID bigint, SrcClass bigint,
    InvLevel integer, SysS integer, DispAmt numeric,
    i2 numeric, i3 numeric, i4 numeric, i5 numeric, i6 numeric, i7 numeric, i8 numeric, i9 numeric,
    i10 numeric, i11 text, i12 text
);
CREATE TABLE GL01 (B bigint, D bigint, DstID bigint, Acct bigint, Sub bigint, CnoDr numeric, CnoCr numeric);
CREATE TABLE InvMaster (I bigint PRIMARY KEY, C text, SEType integer);
CREATE TABLE Pump (I bigint PRIMARY KEY, C text, Tank bigint);
CREATE TABLE Tank (I bigint PRIMARY KEY, P bigint);
CREATE TABLE POS (I bigint PRIMARY KEY);
CREATE TABLE TPRICE (I bigint PRIMARY KEY, i7 numeric, i8 numeric, i9 numeric);
CREATE TABLE WShift (I bigint PRIMARY KEY, WDate bigint, CloseDate bigint, WStatus integer);
CREATE TABLE SeriNumber (POS bigint, Seri text, Num numeric);
CREATE TABLE v_Pa (I bigint PRIMARY KEY, C text);
CREATE TABLE v_Customer (I bigint PRIMARY KEY, C text);
CREATE TABLE Cust2POS (
    Cust bigint, POS bigint, Role bigint, DateFrom bigint, DateTo bigint,
    CLimit numeric, CLimitGrace numeric, CPeriodGrace numeric, Stopper integer, RiskCategory integer
);
CREATE TABLE v_Assets (I bigint PRIMARY KEY, C text);
CREATE TABLE AssetParams (A bigint, FAStatus integer, SavedStatus integer);
CREATE SCHEMA BOS;
CREATE TABLE BOS.TT (I bigint PRIMARY KEY, C text);
