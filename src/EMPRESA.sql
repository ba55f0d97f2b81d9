CREATE TABLE EMPRESA (
    CODEMPRESA int NOT NULL PRIMARY KEY,
    USUGRA varchar(50),
    NOMFANTASIA varchar(100),
    NOMCONTRIBUYENTE varchar(100),
    RUCCONTRIBUYENTE varchar(20),
    NOMREPRESENTANTE varchar(100),
    RUCREPRESENTANTE varchar(20),
    DESEMPRESA varchar(200),
    DIRECCION varchar(200),
    TELEFONO varchar(50),
    EMAIL varchar(100),
    NUMREGPATRONAL varchar(50),
    RETENTOR int,
    FECGRA datetime,
    MEMBRETE image
)
