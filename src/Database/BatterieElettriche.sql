CREATE TABLE Tbl_GeometrieBatterieAlettate (
    CodiceBatteria INT NOT NULL PRIMARY KEY,
    GUIDGeometria TEXT COLLATE NOCASE,
    Descrizione TEXT COLLATE NOCASE,
    Sigla TEXT COLLATE NOCASE,
    DiamEster DOUBLE,
    PassoRanghi DOUBLE,
    PassoTubi DOUBLE,
    FattoreAttrAria DOUBLE,
    SpessoreAletta DOUBLE,
    AltezzaAletta DOUBLE,
    FatCorAl DOUBLE,
    FatRidAumSup DOUBLE,
    PSQ TEXT COLLATE NOCASE,
    AlCS INT
);
CREATE TABLE Tbl_GeometrieTuboliscio (
    CodiceBatteria INT NOT NULL PRIMARY KEY,
    GUIDGeometria TEXT COLLATE NOCASE,
    Descrizione TEXT COLLATE NOCASE,
    Sigla TEXT COLLATE NOCASE,
    DiamEster DOUBLE,
    PassoRanghi DOUBLE,
    PassoTubi DOUBLE,
    FattoreAttrAria DOUBLE,
    FattoreHeatAria DOUBLE,
    PSQ TEXT COLLATE NOCASE,
    AlCS INT
);
CREATE TABLE Tbl_AltezzaAletta (
    AltezzaAlettaID INT NOT NULL PRIMARY KEY,
    AltezzaAletta DOUBLE,
    GUIDAltezzaAletta TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_PassiAlette (
    PassiAletteID INT NOT NULL PRIMARY KEY,
    PassoAletta DOUBLE,
    GUIDPassoAletta TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_SpessoreAletta (
    SpessoreAlettaID INT NOT NULL PRIMARY KEY,
    SpessoreAletta DOUBLE,
    GUIDSpessoreAletta TEXT COLLATE NOCASE
);
