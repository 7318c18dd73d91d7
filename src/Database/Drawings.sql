CREATE TABLE Tbl_Variabili (
    IdDimensione INT NOT NULL PRIMARY KEY,
    IdTraduzione INT,
    Variabile TEXT COLLATE NOCASE,
    Dimensione DOUBLE,
    Modalita INT
);
CREATE TABLE Tbl_AssociazioneQuoteDisegniModelli (
    IDTipologiaScambiatore INT,
    GUIDSerie TEXT COLLATE NOCASE,
    GUIDScambiatore TEXT COLLATE NOCASE,
    IDSetQuote TEXT COLLATE NOCASE,
    IDDisegno INT
);
CREATE TABLE Tbl_Quote (
    CodiceSet TEXT COLLATE NOCASE,
    IdDimensione INT,
    Valore DOUBLE
);
CREATE TABLE Tbl_Disegni (
    IDDisegno INT NOT NULL PRIMARY KEY,
    PathDisegno TEXT COLLATE NOCASE
);
