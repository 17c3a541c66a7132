-- Base de datos de gestión: tablas que usa la importación de Avant2 y filas de referencia.
SET NAMES utf8mb4;

CREATE TABLE enumeraciones (
  idEnumeracion INT AUTO_INCREMENT PRIMARY KEY,
  Codigo VARCHAR(50) NOT NULL UNIQUE,
  Descripcion VARCHAR(200)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE municipios (
  Codigo VARCHAR(5) PRIMARY KEY,
  Nombre VARCHAR(100) NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE companias (
  idCompania INT AUTO_INCREMENT PRIMARY KEY,
  Codigo VARCHAR(10) NOT NULL UNIQUE,
  Nombre VARCHAR(100) NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE ramos (
  idRamo INT AUTO_INCREMENT PRIMARY KEY,
  Codigo VARCHAR(10) NOT NULL UNIQUE,
  Nombre VARCHAR(100)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE agentes (
  idAgente INT AUTO_INCREMENT PRIMARY KEY,
  Codigo VARCHAR(20) NOT NULL UNIQUE,
  Nombre VARCHAR(100)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE subagentes (
  idSubagente INT AUTO_INCREMENT PRIMARY KEY,
  Codigo VARCHAR(20) NOT NULL UNIQUE,
  Nombre VARCHAR(100),
  idAgente INT NULL,
  FOREIGN KEY (idAgente) REFERENCES agentes (idAgente)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE ficheros (
  idFichero INT AUTO_INCREMENT PRIMARY KEY,
  idTipo INT NULL,
  NombreFichero VARCHAR(255),
  Fichero LONGBLOB,
  Descripcion VARCHAR(255),
  Fecha DATETIME NULL,
  idAplicacion INT NULL,
  FOREIGN KEY (idTipo) REFERENCES enumeraciones (idEnumeracion)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE entidades (
  idEntidad INT AUTO_INCREMENT PRIMARY KEY,
  CIF VARCHAR(20),
  Nombre VARCHAR(100),
  Apellidos VARCHAR(150),
  RazonSocial VARCHAR(255),
  Telefono1 VARCHAR(30),
  Telefono2 VARCHAR(30),
  Email VARCHAR(150),
  idSexo INT NULL,
  FechaNacimiento DATETIME NULL,
  FechaExpedicionCarnet DATETIME NULL,
  EsClienteSG BOOLEAN NOT NULL DEFAULT 0,
  EsClienteSA BOOLEAN NOT NULL DEFAULT 0,
  EstadoCivil VARCHAR(30),
  idDireccion INT NULL,
  INDEX (CIF),
  FOREIGN KEY (idSexo) REFERENCES enumeraciones (idEnumeracion)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE direcciones (
  idDireccion INT AUTO_INCREMENT PRIMARY KEY,
  idEntidad INT NULL,
  Direccion VARCHAR(255),
  CodigoPostal VARCHAR(10),
  CodigoMunicipio VARCHAR(5) NULL,
  idTipo INT NULL,
  FOREIGN KEY (idEntidad) REFERENCES entidades (idEntidad),
  FOREIGN KEY (CodigoMunicipio) REFERENCES municipios (Codigo),
  FOREIGN KEY (idTipo) REFERENCES enumeraciones (idEnumeracion)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

ALTER TABLE entidades ADD FOREIGN KEY (idDireccion) REFERENCES direcciones (idDireccion);

CREATE TABLE polizassg (
  idPoliza INT AUTO_INCREMENT PRIMARY KEY,
  NumeroPoliza VARCHAR(50),
  idDuracion INT NULL,
  idTipoCobro INT NULL,
  idTipoPago INT NULL,
  idOrigenPresupuesto INT NULL,
  idMultitarificador INT NULL,
  idCompania INT NULL,
  idRamo INT NULL,
  idAgente INT NULL,
  idSubagente INT NULL,
  idFichero INT NULL,
  IBAN VARCHAR(34),
  Coberturas VARCHAR(500),
  BienesAsegurados VARCHAR(500),
  Garantias VARCHAR(500),
  Matricula VARCHAR(20),
  FechaAceptacionPresupuesto DATETIME NULL,
  FechaAlta DATETIME NULL,
  FechaModificacion DATETIME NULL,
  FechaEnvioCompania DATETIME NULL,
  FechaEfecto DATETIME NULL,
  FechaVencimiento DATETIME NULL,
  FOREIGN KEY (idDuracion) REFERENCES enumeraciones (idEnumeracion),
  FOREIGN KEY (idTipoCobro) REFERENCES enumeraciones (idEnumeracion),
  FOREIGN KEY (idTipoPago) REFERENCES enumeraciones (idEnumeracion),
  FOREIGN KEY (idCompania) REFERENCES companias (idCompania),
  FOREIGN KEY (idRamo) REFERENCES ramos (idRamo),
  FOREIGN KEY (idAgente) REFERENCES agentes (idAgente),
  FOREIGN KEY (idSubagente) REFERENCES subagentes (idSubagente),
  FOREIGN KEY (idFichero) REFERENCES ficheros (idFichero)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE entidadespolizas (
  idEntidadPoliza INT AUTO_INCREMENT PRIMARY KEY,
  idPoliza INT NOT NULL,
  idEntidad INT NOT NULL,
  idDireccion INT NULL,
  EsTomador BOOLEAN NOT NULL DEFAULT 0,
  EsPagador BOOLEAN NOT NULL DEFAULT 0,
  EsPropietario BOOLEAN NOT NULL DEFAULT 0,
  EsConductorHabitual BOOLEAN NOT NULL DEFAULT 0,
  EsConductorOcasional BOOLEAN NOT NULL DEFAULT 0,
  Telefono1 VARCHAR(30),
  Telefono2 VARCHAR(30),
  Email VARCHAR(150),
  FOREIGN KEY (idPoliza) REFERENCES polizassg (idPoliza),
  FOREIGN KEY (idEntidad) REFERENCES entidades (idEntidad),
  FOREIGN KEY (idDireccion) REFERENCES direcciones (idDireccion)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE documentosasolicitar (
  idDocumentoASolicitar INT AUTO_INCREMENT PRIMARY KEY,
  idRamo INT NOT NULL,
  idTipo INT NOT NULL,
  Descripcion VARCHAR(255),
  FOREIGN KEY (idRamo) REFERENCES ramos (idRamo),
  FOREIGN KEY (idTipo) REFERENCES enumeraciones (idEnumeracion)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE documentospolizassg (
  idDocumentoPoliza INT AUTO_INCREMENT PRIMARY KEY,
  idPoliza INT NULL,
  idFichero INT NULL,
  idDocumentoASolicitar INT NULL,
  Descripcion VARCHAR(255),
  Fecha DATETIME NULL,
  FechaComprobacion DATETIME NULL,
  FOREIGN KEY (idPoliza) REFERENCES polizassg (idPoliza),
  FOREIGN KEY (idFichero) REFERENCES ficheros (idFichero),
  FOREIGN KEY (idDocumentoASolicitar) REFERENCES documentosasolicitar (idDocumentoASolicitar)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE cuentascorreo (
  idCuentaCorreo INT AUTO_INCREMENT PRIMARY KEY,
  Codigo VARCHAR(20) NOT NULL UNIQUE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE correos (
  idCorreo INT AUTO_INCREMENT PRIMARY KEY,
  idCuentaCorreo INT NULL,
  Asunto VARCHAR(255),
  Cuerpo TEXT,
  Remitente VARCHAR(150),
  Destinatario VARCHAR(150),
  Copia VARCHAR(150),
  Fecha DATETIME NULL,
  Enviado BOOLEAN NOT NULL DEFAULT 0,
  FOREIGN KEY (idCuentaCorreo) REFERENCES cuentascorreo (idCuentaCorreo)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Filas de referencia que el código busca por su código.
INSERT INTO enumeraciones (Codigo, Descripcion) VALUES
  ('DUR.A', 'Duración anual'),
  ('TIPFIC.PRESUPUESTO', 'Fichero de presupuesto'),
  ('TIPFIC.DOCPOL', 'Documento de póliza'),
  ('SEXO.HOMBRE', 'Hombre'), ('SEXO.MUJER', 'Mujer'), ('SEXO.SININFORMAR', 'Sin informar'),
  ('TIPDIR.CORREO', 'Dirección de correo'),
  ('TCO.A', 'Anual'), ('TCO.S', 'Semestral'), ('TCO.T', 'Trimestral'), ('TCO.B', 'Bimestral'),
  ('TCO.C', 'Cuatrimestral'), ('TCO.M', 'Mensual'), ('TCO.U', 'Pago único'),
  ('TIPP.CIA', 'Cobro por la compañía'), ('TIPP.CO', 'Cobro por la correduría'), ('TIPP.BA', 'Cobro por banco');

INSERT INTO companias (Codigo, Nombre) VALUES
  ('0002', 'PLUS ULTRA'), ('0008', 'GENERALI'), ('0011', 'ARAG'), ('0013', 'OCASO'), ('0017', 'CASER'),
  ('0021', 'ALLIANZ'), ('0025', 'GENERALI ON'), ('0026', 'HELVETIA'), ('0027', 'AXA'), ('0030', 'MAPFRE'),
  ('0043', 'PELAYO'), ('0045', 'FIATC'), ('0046', 'METROPOLIS'), ('0048', 'RACE'), ('0051', 'REALE');

INSERT INTO ramos (Codigo, Nombre) VALUES
  ('1', 'AUTOS'), ('1-2', 'MOTOS'), ('1-4', 'CAMIONES'), ('2-1', 'SALUD'), ('2-4', 'ASISTENCIA'),
  ('3', 'HOGAR'), ('3-2', 'COMERCIOS'), ('3-4', 'COMUNIDADES'), ('7-1', 'VIDA-RIESGO'), ('7-3', 'DECESOS'),
  ('8-3', 'EMBARCACIONES'), ('10-1', 'DEFENSA JURÍDICA'), ('9999', 'OTROS');

INSERT INTO agentes (Codigo, Nombre) VALUES ('3', 'Agente por defecto');

INSERT INTO cuentascorreo (Codigo) VALUES ('DEFECTO');

INSERT INTO municipios (Codigo, Nombre) VALUES
  ('28079', 'MADRID'), ('28065', 'GETAFE'), ('08019', 'BARCELONA'), ('46250', 'VALENCIA'), ('41091', 'SEVILLA');
