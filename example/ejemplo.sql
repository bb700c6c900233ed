-- The example's own tables and a few rows.
DROP TABLE IF EXISTS Lineas;
DROP TABLE IF EXISTS Pedidos;
DROP TABLE IF EXISTS Clientes;

CREATE TABLE Clientes (
  Codigo VARCHAR(10) NOT NULL PRIMARY KEY,
  Nombre VARCHAR(60) NOT NULL DEFAULT ''
);

CREATE TABLE Pedidos (
  Numero VARCHAR(10) NOT NULL PRIMARY KEY,
  Cliente VARCHAR(10) NOT NULL DEFAULT '',
  Urgente TINYINT(1) NOT NULL DEFAULT 0,
  Notas VARCHAR(80) NOT NULL DEFAULT ''
);

CREATE TABLE Lineas (
  Id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Numero VARCHAR(10) NOT NULL DEFAULT '',
  Orden INT NULL,
  Articulo VARCHAR(20) NOT NULL DEFAULT '',
  Cantidad INT NOT NULL DEFAULT 0
);

INSERT INTO Clientes VALUES ('C1', 'Ana López'), ('C2', 'Juan Pérez'), ('C3', 'Talleres Ruiz');
INSERT INTO Pedidos VALUES ('1', 'C1', 0, 'Primer pedido'), ('2', 'C3', 1, 'Urgente');
INSERT INTO Lineas (Numero, Orden, Articulo, Cantidad) VALUES
  ('1', 1, 'TORNILLO', 100), ('1', 2, 'TUERCA', 100), ('2', 1, 'ARANDELA', 50);
INSERT INTO Constantesl (COD, VAN, VAA) VALUES ('PEDIDOS', 2, '')
  ON DUPLICATE KEY UPDATE VAN = GREATEST(VAN, 2);
