-- Tables the tests use beside the library's own schema.
DROP TABLE IF EXISTS Articulos;
CREATE TABLE Articulos (
  Codigo VARCHAR(20) NOT NULL PRIMARY KEY,
  Nombre VARCHAR(60) NOT NULL DEFAULT '',
  Contador INT NULL
);
