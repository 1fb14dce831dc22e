-- TAPuntoGClave: base de datos central (cTGestionClave) y de servidor TAPunto (cTServerClave).
CREATE TABLE ClaveCliente (
  EmpId VARCHAR(10) NOT NULL,
  ClaIDSecuencia INT NOT NULL,
  ClaFechaCreado DATETIME,
  ClaFechaVence DATETIME,
  ClaVersion VARCHAR(10),
  ClaIDAlgoritmo INT,
  ClaActiva INT,
  ClaIDEstado INT,
  ClaFechaEstado DATETIME,
  PRIMARY KEY (EmpId, ClaIDSecuencia)
);

CREATE TABLE ClaveClienteDato (
  CldEmpId VARCHAR(10) NOT NULL,
  CldIDSecuencia INT NOT NULL,
  CldClaveK VARCHAR(200),
  CldClaveKEK VARCHAR(200),
  CldClaveKCT VARCHAR(200),
  CldClaveKEKCT VARCHAR(200),
  CldIDClave INT,
  PRIMARY KEY (CldEmpId, CldIDSecuencia)
);

CREATE TABLE ClaveTAPunto (
  ClaTAPEmpId VARCHAR(10) NOT NULL,
  ClaTAPIDSecuencia INT NOT NULL,
  ClaTAPFechaCreado DATETIME,
  ClaTAPFechaVence DATETIME,
  ClaTAPVersion VARCHAR(10),
  ClaTAPIDAlgoritmo INT,
  ClaTAPClave VARCHAR(200),
  ClaTAPClaveKCT VARCHAR(200),
  ClaTAPClaveKEKCT VARCHAR(200),
  PRIMARY KEY (ClaTAPEmpId, ClaTAPIDSecuencia)
);

CREATE TABLE TransPunto (
  TpoIDClave INT,
  TpoAprobado INT,
  TpoReverso INT,
  TpoLote INT
);

CREATE TABLE TransPuntoST (
  TpsIDClave INT,
  TpsAprobado INT,
  TpsReverso INT,
  TpsLote INT
);

CREATE TABLE ParamSistema (
  ParSisId INT NOT NULL PRIMARY KEY,
  ParSisValor VARCHAR(100)
);

CREATE TABLE LogEventos (
  LogFecha DATETIME,
  LogHora VARCHAR(8),
  LogMensaje VARCHAR(200),
  LogIdTipo INT
);

-- Dias de validez de una clave.
INSERT INTO ParamSistema (ParSisId, ParSisValor) VALUES (12, '180');
