-- TAPuntoGClave: base de datos del terminal (cTClienteClave).
CREATE TABLE ClaveTAPunto (
  ClaEmpId VARCHAR(10) NOT NULL,
  ClaIDSecuencia INT NOT NULL,
  ClaFechaCreado DATETIME,
  ClaFechaVence DATETIME,
  ClaVersion VARCHAR(10),
  ClaIDAlgoritmo INT,
  ClaClave VARCHAR(200),
  PRIMARY KEY (ClaEmpId, ClaIDSecuencia)
);

CREATE TABLE TransPuntoOff (
  TpfIDClave INT
);
