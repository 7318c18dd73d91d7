CREATE TABLE Tbl_Materiali (
    MaterialID INT NOT NULL PRIMARY KEY,
    Description TEXT COLLATE NOCASE,
    IdTraduzione INT,
    ThermalConductivity DOUBLE,
    Density DOUBLE,
    Price DOUBLE
);
CREATE TABLE Tbl_Materiale_Tipologia (
    MaterialUID TEXT COLLATE NOCASE,
    IndiceEnum INT,
    PRIMARY KEY (MaterialUID, IndiceEnum)
);
CREATE TABLE Tbl_Tipologie (
    IndiceEnum INT,
    Descrizione TEXT COLLATE NOCASE,
    ORDERID INT
);
CREATE TABLE Tbl_Coeff_CondTermica (
    GUIDMateriale TEXT COLLATE NOCASE,
    CoeffA DOUBLE,
    CoeffB DOUBLE,
    CoeffC DOUBLE
);
