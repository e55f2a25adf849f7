CREATE TABLE Clientes (Codigo INTEGER PRIMARY KEY, Nome TEXT NOT NULL);
INSERT INTO Clientes VALUES (12, 'Maria Souza');
INSERT INTO Clientes VALUES (7, 'João Lima');
INSERT INTO Clientes VALUES (25, 'Ana Pereira');
