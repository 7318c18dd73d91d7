CREATE TABLE Tbl_Connections (
    IdConnessione INT NOT NULL PRIMARY KEY,
    Descrizione TEXT COLLATE NOCASE,
    DiamEsterno DOUBLE,
    DiamInterno DOUBLE,
    ConnectionUID TEXT COLLATE NOCASE,
    OrderID INT,
    PressureID INT
);
CREATE TABLE Tbl_ConnectionsPressure (
    IdPressione INT NOT NULL PRIMARY KEY,
    Pressione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    OrderID INT
);
CREATE TABLE Tbl_Connections_PP (
    IdConnessione INT NOT NULL PRIMARY KEY,
    NomeConnessione TEXT COLLATE NOCASE,
    Codice TEXT COLLATE NOCASE,
    OrderID INT
);
CREATE TABLE Tbl_AssociazioneConnessioni (
    IdConnessione1 INT,
    IdConnessione2 INT
);
