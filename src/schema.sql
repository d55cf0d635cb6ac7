-- The tables that CRLDR80 keeps its rules in, and the payroll program's tables that it reads.
-- MariaDB; table names in upper case, as the component's SQL writes them.

CREATE TABLE REM_REGRA (
    regCodRegra      VARCHAR(8)  NOT NULL PRIMARY KEY,
    regDenominacao   VARCHAR(32),
    regTipo          SMALLINT
);

CREATE TABLE REM_REGRA_FONTE (
    regCodRegra      VARCHAR(8)   NOT NULL,
    regNroSegmento   SMALLINT     NOT NULL,
    regTextoSegmento VARCHAR(250),
    PRIMARY KEY (regCodRegra, regNroSegmento)
);

CREATE TABLE SIS_CODEXEC (
    CodRegra   VARCHAR(8)  NOT NULL,
    NroLinha   SMALLINT    NOT NULL,
    Rotulo     VARCHAR(20),
    CodOp      SMALLINT,
    Oper1      SMALLINT,
    Oper2      SMALLINT,
    Aux1       SMALLINT,
    Aux2       SMALLINT,
    Constante  VARCHAR(32),
    Desvio     SMALLINT,
    LinFonte   SMALLINT,
    PRIMARY KEY (CodRegra, NroLinha)
);

CREATE TABLE RUBRICA (
    rubCodEmpresa    VARCHAR(3) NOT NULL,
    rubCodigoRubrica SMALLINT   NOT NULL,
    rubCodigoRegra   VARCHAR(8),
    PRIMARY KEY (rubCodEmpresa, rubCodigoRubrica)
);

CREATE TABLE REGINTERNO (
    rgiCodigo   VARCHAR(8) NOT NULL PRIMARY KEY,
    rgiTipoDado SMALLINT
);

CREATE TABLE ESTRUT_CAMPO_USUARIO (
    ecuUsuNroSeql       SMALLINT NOT NULL PRIMARY KEY,
    ecuUsuTipoCampo     SMALLINT,
    ecuUsuTamanhoCampo  SMALLINT
);
