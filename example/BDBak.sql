-- Example rows: 028 first, a yearly row (013, ANO is the year) with a share and a mail address,
-- and a fixed row (001). Rows with no server connect to (Local).
INSERT INTO BakPrm (BakPrm_Cve, BakPrm_Emp, BakPrm_DiasBak, BakPrm_SvrSmtp, BakPrm_SegSmtp, BakPrm_PtoSmtp, BakPrm_DeEmi, BakPrm_PswEmi, BakPrm_AsuEmi, BakPrm_MsgEmi, BakPrm_Copia)
VALUES ('0001', 'Empresa de Ejemplo', 7, '127.0.0.1', '1', '2525', 'respaldos@example.com', 'clave', 'Respaldo diario', 'Se adjunta el respaldo', 'copia@example.com');
INSERT INTO BakBak VALUES ('028', 'EJ', NULL, 'Punto de venta', NULL, NULL, '\\PC', 'admin@example.com', NULL);
INSERT INTO BakBak VALUES ('013', 'EJ', NULL, 'Contabilidad', 'BDCnt_EJ_ANO', NULL, '\\PC\Sucursal', 'admin@example.com', 'ANO');
INSERT INTO BakBak VALUES ('001', 'EJ', NULL, 'Activos', 'BDAct_EJ', NULL, NULL, NULL, NULL);
