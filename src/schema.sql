-- Tables that the library itself reads: counters (Nuevo, Almacena), permissions
-- (CompruebaPermisos) and menu exceptions (InicializaMenus / PermisosObjetoMySQL).
CREATE TABLE IF NOT EXISTS Constantesl (
  COD VARCHAR(50) NOT NULL PRIMARY KEY,
  VAN INT NOT NULL DEFAULT 0,
  VAA VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS Usuarios (
  idUsuarios INT NOT NULL PRIMARY KEY,
  idGrupo INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Autorizaciones (
  CodigoPermiso VARCHAR(50) NOT NULL,
  Tipo VARCHAR(10) NOT NULL,
  idUsuarioOgrupo INT NOT NULL,
  PermitirConsultas TINYINT(1) NOT NULL DEFAULT 0,
  PermitirNuevos TINYINT(1) NOT NULL DEFAULT 0,
  PermitirModificaciones TINYINT(1) NOT NULL DEFAULT 0,
  PermitirEliminaciones TINYINT(1) NOT NULL DEFAULT 0,
  OtrosPermisos TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (CodigoPermiso, Tipo, idUsuarioOgrupo)
);

CREATE TABLE IF NOT EXISTS ExcUsu (
  Codigo_Usuario VARCHAR(50) NOT NULL,
  Nombre VARCHAR(100) NOT NULL,
  Denegar_Modificaciones TINYINT(1) NOT NULL DEFAULT 0,
  Denegar_Visualizacion TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (Codigo_Usuario, Nombre)
);

CREATE TABLE IF NOT EXISTS ExcGru (
  Codigo_Grupo VARCHAR(50) NOT NULL,
  Nombre VARCHAR(100) NOT NULL,
  Denegar_Modificaciones TINYINT(1) NOT NULL DEFAULT 0,
  Denegar_Visualizacion TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (Codigo_Grupo, Nombre)
);
