CREATE TABLE Tbl_Programmi (
    Programma TEXT COLLATE NOCASE NOT NULL PRIMARY KEY,
    Tabella TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_InfoLingue (
    IdLingua INT NOT NULL PRIMARY KEY,
    Nome TEXT COLLATE NOCASE,
    NomeInternazionale TEXT COLLATE NOCASE,
    Icona TEXT COLLATE NOCASE NOT NULL DEFAULT '',
    Def BIT NOT NULL DEFAULT 0,
    Enabled INT NOT NULL DEFAULT -1
);
CREATE TABLE Tbl_DizionarioComune (
    IdTraduzione INT NOT NULL,
    IdLingua INT NOT NULL,
    Traduzione TEXT COLLATE NOCASE,
    InTraduzione BIT NOT NULL DEFAULT 0,
    Tradotto BIT NOT NULL DEFAULT 0,
    PRIMARY KEY (IdTraduzione, IdLingua)
);
