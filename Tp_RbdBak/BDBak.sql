-- BDBak: the databases that Tp_RbdBak backs up (BakBak, read through vwBak) and its parameters
-- (BakPrm, read by position in Leer_Prm).
CREATE TABLE BakBak (
    BakBak_Cve char(3) NOT NULL,
    BakBak_Lic varchar(20) NULL,
    BakBak_StaRes char(1) NULL,
    BakBak_Sis varchar(50) NULL,
    BakBak_Bd varchar(100) NULL,
    BakBak_Svr varchar(50) NULL,
    BakBak_Red varchar(100) NULL,
    BakBak_Int varchar(250) NULL,
    BakBak_Ano char(4) NULL
)
GO
-- BakPrm_Aux columns are not read by the suite; they keep the positions Leer_Prm reads.
CREATE TABLE BakPrm (
    BakPrm_Cve char(4) NOT NULL,
    BakPrm_Emp varchar(100) NULL,
    BakPrm_Aux02 varchar(100) NULL,
    BakPrm_Aux03 varchar(100) NULL,
    BakPrm_Aux04 varchar(100) NULL,
    BakPrm_DiasBak int NULL,
    BakPrm_Aux06 varchar(100) NULL,
    BakPrm_Aux07 varchar(100) NULL,
    BakPrm_Aux08 varchar(100) NULL,
    BakPrm_Aux09 varchar(100) NULL,
    BakPrm_Aux10 varchar(100) NULL,
    BakPrm_SvrSmtp varchar(100) NULL,
    BakPrm_CveSmtp varchar(50) NULL,
    BakPrm_SegSmtp varchar(5) NULL,
    BakPrm_PtoSmtp varchar(5) NULL,
    BakPrm_DeEmi varchar(100) NULL,
    BakPrm_PswEmi varchar(50) NULL,
    BakPrm_AsuEmi varchar(100) NULL,
    BakPrm_MsgEmi varchar(250) NULL,
    BakPrm_Copia varchar(250) NULL
)
GO
CREATE VIEW vwBak AS
SELECT BakBak_Cve AS aCve, BakBak_Lic AS aLic, BakBak_StaRes AS aStaRes, BakBak_Sis AS aSis,
       BakBak_Bd AS aBd, BakBak_Svr AS aSvr, BakBak_Red AS aRed, BakBak_Int AS aInt
FROM BakBak
GO
