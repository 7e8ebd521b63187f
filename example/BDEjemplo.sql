CREATE TABLE Ejemplo (Ejemplo_Cve int, Ejemplo_Nom varchar(50));
INSERT INTO Ejemplo VALUES (1, 'Ejemplo');
