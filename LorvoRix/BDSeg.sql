-- BDSeg: the suite's users (SegUsu) and its security log (SegReg).
CREATE TABLE SegUsu (
    SegUsu_Cve varchar(10) NOT NULL,
    SegUsu_Nom varchar(100) NULL
)
GO
CREATE TABLE SegReg (
    SegReg_Usu varchar(10) NULL,
    SegReg_Nom varchar(100) NULL,
    SegReg_Tip char(1) NULL,
    SegReg_Act varchar(250) NULL,
    SegReg_Fec datetime NULL
)
GO
