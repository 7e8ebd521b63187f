INSERT INTO SegUsu VALUES ('1', 'Administrador');
INSERT INTO SegUsu VALUES ('2', 'Maria Lopez');
INSERT INTO SegReg VALUES ('2', 'Maria Lopez', 'A', 'Alta de tarea programada: Respaldar Bases de datos Vertice  07:00', '2026-01-05 09:15:00');
